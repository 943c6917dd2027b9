' Exposes rows of a dataset held by a shared manager as dynamic objects, so member reads and
' writes map onto column values. A name is tried first against the wrapped table's columns, then
' against the single VIEW row when the wrapper holds the master table, then against XML relation
' entries that yield a child wrapper over detail rows, and last against the table of the row the
' wrapper was reached from. Indexing and enumeration create one new wrapper per row, each keeping
' the same parent row, so navigation back up still works.
Option Compare Text

Imports System.Dynamic


''' <summary>
''' Class for services  
''' Designed for binding to UI
''' Bind(only) by control.UserName
''' CONS: can emulate only view fields !!!!
''' </summary>
''' <remarks></remarks>
''' <summary>
''' Dynamic wrapper over one row of a table, or over a filtered set of rows when produced by a list
''' relation.
''' </summary>
Public Class ViewObject : Inherits DynamicObject : Implements IEnumerable

    ''' <summary>
    ''' Passed unchanged to every child, indexed or enumerated wrapper, so they all read and write
    ''' the same dataset.
    ''' </summary>
    Private Property Manager As TelvaRaDSManager
    Private Property DataTable As DataTable
    Private mDataRow As DataRow
    Private Property DataRow() As DataRow
        Get
            ' Falls back to the first row on first read; a filtered set or an empty table gives Nothing.
            If mDataRow Is Nothing AndAlso DataRows Is Nothing AndAlso DataTable.Rows.Count > 0 Then mDataRow = DataTable.Rows(0)
            Return mDataRow
        End Get
        Set(ByVal value As DataRow)
            mDataRow = value
        End Set
    End Property
    ''' <summary>
    ''' Row of the master table this wrapper was reached through; TryGetMember returns it when the
    ''' member name equals its table name.
    ''' </summary>
    Private Property ParentRow As DataRow
    Private ReadOnly Property ViewTable As DataTable
        Get
            Return Manager.DS.Tables("VIEW")
        End Get
    End Property
    Private ReadOnly Property ViewRow As DataRow
        Get
            ' Stays Nothing when there is no VIEW table or it has no rows.
            Dim row As DataRow
            If ViewTable IsNot Nothing AndAlso ViewTable.Rows.Count > 0 Then
                row = ViewTable.Rows(0)
            End If
            Return row
        End Get
    End Property

    ''' <summary>
    ''' Set only on one-to-many and many-to-many relation results; when set, indexing and
    ''' enumeration walk this filtered snapshot instead of the whole table, and the DataRow getter
    ''' does not fall back to row 0.
    ''' </summary>
    Private Property DataRows As DataRow()

    Public ReadOnly Property DataSet As TelvaRaDataSet
        Get
            Return Manager.DS
        End Get
    End Property

    ''' <summary>
    ''' Leaves DataTable unset, so LoadRecord must run before any member access, indexing or AddNew.
    ''' </summary>
    Public Sub New(ByVal moduleName As String, ByVal viewName As String, ByVal calcs As ICalculations)
        Manager = New TelvaRaDSManager(GlobalMSSqlHelper.Connection, GlobalMSSqlHelper.Transaction)
        Manager.Init(moduleName, viewName, calcs)
    End Sub
    Public Sub New(ByVal ds As TelvaRaDSManager, ByVal table As DataTable, ByVal row As DataRow)
        Manager = ds
        DataTable = table
        DataRow = row
    End Sub
    ''' <summary>
    ''' An index outside the table's rows makes the DataRowCollection indexer throw.
    ''' </summary>
    Public Sub New(ByVal ds As TelvaRaDSManager, ByVal table As DataTable, ByVal rowIndex As Integer)
        Manager = ds
        DataTable = table
        DataRow = DataTable.Rows(rowIndex)
    End Sub
    ''' <summary>
    ''' Used for relation results; one-to-many callers overwrite the row chosen here with the first
    ''' filtered row.
    ''' </summary>
    Private Sub New(ByVal ds As TelvaRaDSManager, ByVal table As DataTable)
        Manager = ds
        DataTable = table
        If DataTable.Rows.Count > 0 Then DataRow = DataTable.Rows(0)
    End Sub

    ''' <summary>
    ''' Switches to the manager's master table and clears the row, so the next read falls back to
    ''' that table's first row.
    ''' </summary>
    Public Sub LoadRecord(ByVal KeyVal As Object, Optional ByVal IsFirstCall As Boolean = False)
        Manager.LoadRecord((KeyVal), IsFirstCall)
        DataTable = Manager.DS.Tables(Manager.MasterTable)
        DataRow = Nothing
    End Sub
    Public Sub AddNew(ByVal ClearDS As Boolean)
        Manager.AddNew(ClearDS)
        ' Takes the last row, which relies on the manager appending the new record at the end of
        ' this table.
        DataRow = DataTable.Rows(DataTable.Rows.Count - 1)
    End Sub
    Public Sub Save()
        Manager.Save()
    End Sub

    ''' <summary>
    ''' Returns False when the column exists but no row is current, and False, the Function default,
    ''' when no branch matches, so the binder raises the error.
    ''' </summary>
    Public Overrides Function TrySetMember(ByVal binder As System.Dynamic.SetMemberBinder, ByVal value As Object) As Boolean
        If DataTable.Columns.Contains(binder.Name) Then
            If DataRow IsNot Nothing Then
                DataRow(binder.Name) = value
                Return True
            Else
                Return False
            End If
        ElseIf DataTable.TableName = Manager.MasterTable AndAlso ViewRow IsNot Nothing AndAlso ViewTable.Columns.Contains(binder.Name) Then
            ViewRow(binder.Name) = value
            Return True
        End If
    End Function

    Public Overrides Function TryGetMember(ByVal binder As System.Dynamic.GetMemberBinder, ByRef result As Object) As Boolean
        If DataTable.Columns.Contains(binder.Name) Then
            If DataRow IsNot Nothing Then
                result = DataSet.SafeGet(binder.Name, DataRow)
                Return True
            Else
                Return False
            End If
        ElseIf DataTable.TableName = Manager.MasterTable AndAlso ViewRow IsNot Nothing AndAlso ViewTable.Columns.Contains(binder.Name) Then
            result = ViewRow(binder.Name)
            Return True
        Else
            'Relation???
            For Each elem As Xml.XmlElement In Manager.xmlDataTables
                If elem.Attributes("Name").Value = binder.Name Then
                    If elem.FirstChild.Name = "Relation" AndAlso
                      elem.FirstChild.Attributes("MasterTable").Value = DataTable.TableName Then
                        Dim masterFld As String = elem.FirstChild.Attributes("MasterFld").Value
                        Dim detailFld As String = elem.FirstChild.Attributes("DetailFld").Value

                        Dim relType As Integer = 0
                        ' A missing RelType attribute leaves 0.
                        If elem.FirstChild.Attributes("RelType") IsNot Nothing Then relType = GetInt(elem.FirstChild.Attributes("RelType").Value)

                        Dim filter As String
                        Dim detailTable As DataTable = Manager.DS.Tables(binder.Name)
                        Dim vo As ViewObject


                        If relType = TelvaRaDSManager.pmgtOneToMany Or relType = TelvaRaDSManager.pmgtManyToMany Then
                            If detailTable.Columns(detailFld).DataType Is GetType(String) AndAlso Not DataRow.IsNull(masterFld) Then
                                ' String keys are quoted with single quotes doubled, e.g. master
                                ' value AB'1 on detail field Code gives the filter Code='AB''1'.
                                filter = String.Format("{0}='{1}'", detailFld, Convert.ToString(DataRow(masterFld)).Replace("'", "''"))
                            Else
                                'Проверка не NULL (NULL возможен при выборки через DataView)
                                If Not DataRow.IsNull(masterFld) Then
                                    filter = String.Format("{0}={1}", detailFld, DataRow(masterFld))
                                Else
                                    ' Always false, so the child gets an empty DataRows, no
                                    ' current row, and its column reads return False.
                                    filter = "1=0"
                                End If
                            End If
                            vo = New ViewObject(Manager, detailTable)
                            vo.DataRows = detailTable.Select(filter)
                            ' Overrides the first-table-row choice the constructor made;
                            ' FirstOrDefault gives Nothing when the filter matched nothing.
                            vo.DataRow = vo.DataRows.FirstOrDefault()
                            vo.ParentRow = DataRow
                            result = vo
                        Else
                            ' Wraps the first detail row, or no row when the detail table is
                            ' empty.
                            vo = New ViewObject(Manager, detailTable)
                            vo.ParentRow = DataRow
                            result = vo
                        End If

                        Return True
                    End If
                End If
            Next
            'Parent
            If ParentRow IsNot Nothing AndAlso ParentRow.Table.TableName = binder.Name Then
                result = New ViewObject(Manager, ParentRow.Table, ParentRow)
                Return True
            End If
            Return False
        End If
    End Function

    Public Overrides Function TryGetIndex(ByVal binder As System.Dynamic.GetIndexBinder, ByVal indexes() As Object, ByRef result As Object) As Boolean
        Dim vo As ViewObject
        If DataRows IsNot Nothing Then
            ' Only the first index is used; on a relation result it counts within the filtered
            ' rows, e.g. index 1 is the second matching detail row.
            vo = New ViewObject(Manager, DataTable, DataRows(indexes(0)))
            vo.ParentRow = ParentRow
            result = vo
            Return True
        ElseIf DataTable IsNot Nothing Then
            vo = New ViewObject(Manager, DataTable, DataTable.Rows(indexes(0)))
            vo.ParentRow = ParentRow
            result = vo
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function TryInvokeMember(ByVal binder As System.Dynamic.InvokeMemberBinder, ByVal args() As Object, ByRef result As Object) As Boolean

        If binder.Name = "Delete" Then
            If DataRow IsNot Nothing Then
                ' DataRow.Delete marks the row Deleted, or removes it outright if it was only
                ' Added, so the change reaches the database when the manager saves.
                DataRow.Delete()
                Return True
            Else
                Return False
            End If
        ElseIf binder.Name = "Add" Then
            ' The row goes into the table, not into this wrapper's DataRows snapshot, and its
            ' columns start at their defaults.
            Dim row As DataRow = DataTable.NewRow()
            DataTable.Rows.Add(row)
            Dim vo As New ViewObject(Manager, DataTable, row)
            vo.ParentRow = ParentRow
            result = vo
            Return True
        Else
            ' Any other method name falls to DynamicObject, which reports it as unsupported.
            Return MyBase.TryInvokeMember(binder, args, result)
        End If

    End Function


#Region "IEnumerable"
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        ' A relation result enumerates only its filtered rows; any other wrapper enumerates every
        ' row of its table.
        If DataRows IsNot Nothing Then
            Return New ViewObjectEnumerator(DataRows, ParentRow, Manager, DataTable)
        Else
            Return New ViewObjectEnumerator(DataTable.Rows, ParentRow, Manager, DataTable)
        End If
    End Function

    ''' <summary>
    ''' Holds either a DataRowCollection or a DataRow array and branches on the runtime type at each
    ''' step.
    ''' </summary>
    Public Class ViewObjectEnumerator : Implements IEnumerator

        ''' <summary>
        ''' -1 places the cursor before the first row, so the first MoveNext lands on index 0.
        ''' </summary>
        Private _current As Integer = -1
        Private _rows As IEnumerable
        Private _parentRow As DataRow
        Private _manager As TelvaRaDSManager
        Private _table As DataTable

        Public Sub New(ByVal rows As IEnumerable, ByVal parentRow As DataRow, ByVal manager As TelvaRaDSManager, ByVal table As DataTable)
            Me._rows = rows
            Me._parentRow = parentRow
            Me._manager = manager
            Me._table = table
        End Sub

        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                ' A fresh wrapper is built on each read, but it writes through to the same
                ' underlying DataRow.
                Dim vo As ViewObject
                If TypeOf _rows Is DataRowCollection Then
                    vo = New ViewObject(_manager, _table, DirectCast(_rows, DataRowCollection)(_current))
                Else
                    vo = New ViewObject(_manager, _table, DirectCast(_rows, DataRow())(_current))
                End If

                vo.ParentRow = _parentRow
                Return vo
            End Get
        End Property

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            _current = -1
        End Sub

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            ' With two rows, the first two calls give indices 0 and 1 and return True; the third
            ' gives 2 and returns False.
            _current += 1
            If TypeOf _rows Is DataRowCollection Then
                Return _current < DirectCast(_rows, DataRowCollection).Count
            Else
                Return _current < DirectCast(_rows, DataRow()).Length
            End If
        End Function
    End Class
#End Region
End Class
