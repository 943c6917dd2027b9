' Wraps a dataset manager's tables as a dynamic object, so late-bound code can read and write a
' current row's columns by member name, walk to related detail tables and back to a parent row,
' index into rows and enumerate them. TryGetMember tries names in a fixed order: the current
' table's columns, then the VIEW table's first row when the current table is the master table,
' then XML table definitions whose Relation names this table as master, and last the parent row's
' table. Each navigation builds a new ViewObject that shares the same manager and carries a table,
' an optional filtered row set and a parent row. Objects built from a module and view name get
' their table only from LoadRecord, so it must run before member access or AddNew. Option Compare
' Text makes the name comparisons here case-insensitive.
Option Compare Text
Imports System.Dynamic
Imports System.Xml
Public Class ViewObject
    Inherits DynamicObject
    Implements System.Collections.IEnumerable
    ''' <summary>
    ''' Backing field for DataRow, kept apart so the getter can fall back to the table's first row
    ''' when nothing was set.
    ''' </summary>
    Private mDataRow As DataRow
    ''' <summary>
    ''' Passed to every ViewObject made by navigation, indexing, Add or enumeration, so all of them
    ''' work on the same dataset.
    ''' </summary>
    Private Property Manager As TelvaRaDSManager
    Private Property DataTable As DataTable
    Private Property DataRow As DataRow
        Get
            ' With no row set, the first row of DataTable is used; a filtered set or an empty
            ' table gives Nothing.
            If mDataRow Is Nothing AndAlso DataRows Is Nothing AndAlso DataTable.Rows.Count > 0 Then
                mDataRow = DataTable.Rows(0)
            End If
            Return mDataRow
        End Get
        Set(value As DataRow)
            mDataRow = value
        End Set
    End Property
    ''' <summary>
    ''' Row of the table this object was reached from; set by the relation branch of TryGetMember
    ''' and passed on through indexing, Add and enumeration, so a child can name its parent's table
    ''' to get back to it.
    ''' </summary>
    Private Property ParentRow As DataRow
    Private ReadOnly Property ViewTable() As DataTable
        Get
            Return Manager.DS.Tables("VIEW")
        End Get
    End Property
    Private ReadOnly Property ViewRow() As DataRow
        Get
            If ViewTable IsNot Nothing AndAlso ViewTable.Rows.Count > 0 Then
                Return ViewTable.Rows(0)
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Filtered rows of a one-to-many or many-to-many child; when set, indexing and enumeration use
    ''' it instead of all table rows, and the DataRow getter stops falling back to row 0.
    ''' </summary>
    Private Property DataRows As DataRow()
    Public ReadOnly Property DataSet As TelvaRaDataSet
        Get
            Return Manager.DS
        End Get
    End Property

    Public Sub New(moduleName As String, viewName As String, calcs As CommonRes.ICalculations)
        ' Builds the manager on the global helper's connection and transaction; DataTable stays
        ' unset until LoadRecord.
        Manager = New TelvaRaDSManager(MSSqlHelper.GlobalMSSqlHelper.Connection, MSSqlHelper.GlobalMSSqlHelper.Transaction)
        Manager.Init(moduleName, viewName, calcs)
    End Sub
    Public Sub New(ds As TelvaRaDSManager, table As DataTable, row As DataRow)
        Manager = ds
        DataTable = table
        DataRow = row
    End Sub
    Public Sub New(ds As TelvaRaDSManager, table As DataTable, rowIndex As Integer)
        Manager = ds
        DataTable = table
        DataRow = DataTable.Rows(rowIndex)
    End Sub
    ''' <summary>
    ''' Starts on row 0 if the table has one; the relation branch of TryGetMember then sets
    ''' DataRows, DataRow and ParentRow itself.
    ''' </summary>
    Private Sub New(ds As TelvaRaDSManager, table As DataTable) 'Used by internal functions only 
        Manager = ds
        DataTable = table
        If DataTable.Rows.Count > 0 Then
            DataRow = DataTable.Rows(0)
        End If
    End Sub
    Public Sub LoadRecord(KeyVal As Object, Optional ByVal IsFirstCall As Boolean = False)
        Manager.LoadRecord(KeyVal, IsFirstCall)
        ' Moving to the master table is what enables the VIEW-row members in TryGetMember and
        ' TrySetMember.
        DataTable = Manager.DS.Tables(Manager.MasterTable)
        ' Clearing the row lets the DataRow getter take the first row of the newly loaded table on
        ' next access.
        DataRow = Nothing
    End Sub
    Public Sub AddNew(ClearDS As Boolean)
        Manager.AddNew(ClearDS)
        ' The table's last row becomes current, so a row appended by Manager.AddNew is the one
        ' later member access reads and writes.
        DataRow = DataTable.Rows(DataTable.Rows.Count - 1)
    End Sub
    Public Sub Save()
        Manager.Save()
    End Sub
    Public Overrides Function TrySetMember(binder As SetMemberBinder, value As Object) As Boolean
        ' Columns of the current table win over VIEW fields with the same name; returning False
        ' makes the late-bound assignment fail.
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
        Else
            Return False
        End If
    End Function
    Public Overrides Function TryGetMember(binder As GetMemberBinder, ByRef result As Object) As Boolean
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
            'Looking for related (by key) Table
            For Each el As XmlElement In Manager.xmlDataTables
                If el.Attributes("Name").Value = binder.Name Then 'This is a table that we looking for

                    If el.FirstChild.Name = "Relation" AndAlso el.FirstChild.Attributes("MasterTable").Value = DataTable.TableName Then 'This table related to current master table by key 
                        Dim masterFld As String = el.FirstChild.Attributes("MasterFld").Value
                        Dim detailFld As String = el.FirstChild.Attributes("DetailFld").Value
                        ' A missing RelType attribute gives 0.
                        Dim relType As Integer = 0
                        If el.FirstChild.Attributes("RelType") IsNot Nothing Then
                            relType = CommonRes.GetInt(el.FirstChild.Attributes("RelType").Value)
                        End If
                        Dim filter As String
                        Dim dt As DataTable = Manager.DS.Tables(binder.Name)
                        ' One-to-many and many-to-many relations get a filtered row set; any other
                        ' type gives a child over the whole table with its first row current.
                        If relType = TelvaRaDSManager.pmgtOneToMany Or relType = TelvaRaDSManager.pmgtManyToMany Then
                            If dt.Columns(detailFld).DataType Is GetType(String) AndAlso Not DataRow.IsNull(masterFld) Then
                                ' String keys are quoted with inner quotes doubled, e.g. master
                                ' value O'Brien and detail field Name give Name='O''Brien'.
                                filter = String.Format("{0}='{1}'", detailFld, DataRow(masterFld).ToString().Replace("'", "''"))
                            Else
                                If Not DataRow.IsNull(masterFld) Then
                                    filter = String.Format("{0}={1}", detailFld, DataRow(masterFld))
                                Else
                                    ' A null master key gives a filter matching no rows, so the
                                    ' child has an empty DataRows and no current row.
                                    filter = "1=0" 'MS45613
                                End If
                            End If
                            Dim vo As New ViewObject(Manager, dt)
                            vo.DataRows = dt.Select(filter)
                            vo.DataRow = vo.DataRows.FirstOrDefault()
                            vo.ParentRow = DataRow
                            result = vo
                        Else
                            Dim vo As New ViewObject(Manager, dt)
                            vo.ParentRow = DataRow
                            result = vo
                        End If


                        Return True
                    End If
                End If
            Next
            'Looking for upper level table
            If ParentRow IsNot Nothing AndAlso ParentRow.Table.TableName = binder.Name Then
                result = New ViewObject(Manager, ParentRow.Table, ParentRow)
                Return True
            Else
                Return False
            End If
        End If
    End Function
    Public Overrides Function TryGetIndex(binder As GetIndexBinder, indexes() As Object, ByRef result As Object) As Boolean
        ' The index goes through CInt, so vo(2) on a filtered child gives the third matching row,
        ' not the table's third row.
        If DataRows IsNot Nothing Then
            Dim vo As New ViewObject(Manager, DataTable, DataRows(CInt(indexes(0))))
            vo.ParentRow = Me.ParentRow
            result = vo
            Return True
        ElseIf DataTable IsNot Nothing Then
            Dim vo As New ViewObject(Manager, DataTable, DataTable.Rows(CInt(indexes(0))))
            vo.ParentRow = Me.ParentRow
            result = vo
            Return True
        Else
            Return False 'We can't resolve index to database table 
        End If
    End Function
    Public Overrides Function TryInvokeMember(binder As InvokeMemberBinder, args() As Object, ByRef result As Object) As Boolean
        ' DataRow.Delete marks an existing row as deleted in the table, while a row added since
        ' the last AcceptChanges is removed outright.
        If binder.Name = "Delete" Then
            If DataRow IsNot Nothing Then
                DataRow.Delete()
                Return True
            Else
                Return False
            End If
        ElseIf binder.Name = "Add" Then
            ' Add appends a blank row to the whole table and returns an object on it that keeps
            ' this object's ParentRow.
            Dim row As DataRow = DataTable.NewRow
            DataTable.Rows.Add(row)
            Dim vo As New ViewObject(Manager, DataTable, row)
            vo.ParentRow = ParentRow
            result = vo
            Return True
        Else
            ' Any other method name goes to DynamicObject, whose default returns False.
            Return MyBase.TryInvokeMember(binder, args, result)
        End If
    End Function
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        If DataRows IsNot Nothing Then
            Return New ViewObjectEnumerator(DataRows, ParentRow, Manager, DataTable)
        Else
            Return New ViewObjectEnumerator(DataTable.Rows, ParentRow, Manager, DataTable)
        End If
    End Function
    Public Class ViewObjectEnumerator
        Implements System.Collections.IEnumerator
        Private ReadOnly _rows As IEnumerable
        ''' <summary>
        ''' Starts before the first row, so Current is meaningful only after MoveNext has returned
        ''' True.
        ''' </summary>
        Private _current As Integer = -1
        Private ReadOnly _parentRow As DataRow
        Private ReadOnly _manager As TelvaRaDSManager
        Private ReadOnly _table As DataTable
        Public Sub New(rows As IEnumerable, parentRow As DataRow, manager As TelvaRaDSManager, table As DataTable)
            _rows = rows
            _parentRow = parentRow
            _manager = manager
            _table = table

        End Sub

        Public ReadOnly Property Current As Object Implements IEnumerator.Current
            Get
                Dim vo As ViewObject
                ' The source is either the table's DataRowCollection or a filtered DataRow array;
                ' each read of Current builds a new wrapper for the row.
                If TypeOf _rows Is DataRowCollection Then
                    vo = New ViewObject(_manager, _table, DirectCast(_rows, DataRowCollection)(_current))
                Else
                    vo = New ViewObject(_manager, _table, DirectCast(_rows, DataRow())(_current))
                End If
                vo.ParentRow = _parentRow
                Return vo
            End Get
        End Property

        Public Sub Reset() Implements IEnumerator.Reset
            _current = -1
        End Sub

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            ' Advances first, then checks against the count, so an empty source returns False on
            ' the first call.
            _current += 1
            If TypeOf _rows Is DataRowCollection Then
                Return _current < DirectCast(_rows, DataRowCollection).Count
            Else
                Return _current < DirectCast(_rows, DataRow()).Length
            End If

        End Function
    End Class
End Class
