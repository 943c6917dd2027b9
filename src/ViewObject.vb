' Wraps rows of a TelvaRaDSManager's data set in a late-bound object. Calling code can read and
' write columns as members, follow configured relations to detail tables, index and enumerate row
' sets, and call Add or Delete. A top-level instance is built from a module and a view name, and
' LoadRecord points it at the master table. Each navigation step creates a new ViewObject that
' shares the same manager and carries the row it came from, so the caller can move back up. Option
' Compare Text makes the `=` string comparisons in this file ignore case.
Option Compare Text

Imports System.Collections.Generic
Imports System.Dynamic

Public Class ViewObject
    Inherits DynamicObject
    Implements IEnumerable


    ''' <summary>
    ''' Walks either a DataRowCollection or a DataRow array by index. It builds a fresh ViewObject
    ''' for each position, and every yielded object gets the same parent row.
    ''' </summary>
    Class ViewObjectEnumerator
        Implements IEnumerator
        Dim _rows As IEnumerable
        Dim _parentRow As DataRow
        Dim _manager As TelvaRaDSManager
        Dim _table As DataTable

        ''' <summary>
        ''' -1 places the cursor before the first row, so the first MoveNext lands on index 0;
        ''' reading Current before MoveNext indexes at -1 and throws.
        ''' </summary>
        Dim _current As Integer = -1

        Sub New(rows As IEnumerable, parentRow As DataRow, manager As TelvaRaDSManager, table As DataTable)
            _rows = rows
            _parentRow = parentRow
            _manager = manager
            _table = table
        End Sub

        Public ReadOnly Property Current As Object Implements IEnumerator.Current
            Get
                Dim vo As ViewObject
                ' Anything that is not a DataRowCollection is cast to DataRow(), the only other
                ' type GetEnumerator passes in.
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

        ''' <summary>
        ''' Advances first and bounds-checks afterwards, so an empty set returns False on the very
        ''' first call.
        ''' </summary>
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            _current += 1
            If TypeOf _rows Is DataRowCollection Then
                Return _current < DirectCast(_rows, DataRowCollection).Count
            Else
                Return _current < DirectCast(_rows, DataRow()).Length
            End If
        End Function
    End Class

    Private _Manager As TelvaRaDSManager
    Private Property Manager As TelvaRaDSManager
        Get
            Return _Manager
        End Get
        Set(value As TelvaRaDSManager)
            _Manager = value
        End Set
    End Property

    Private _DataTable As DataTable
    Private Property DataTable As DataTable
        Get
            Return _DataTable
        End Get
        Set(value As DataTable)
            _DataTable = value
        End Set
    End Property

    Private mDataRow As DataRow
    Private Property DataRow As DataRow
        Get
            ' Falls back to the first row; a filtered set or an empty table gives Nothing.
            If mDataRow Is Nothing AndAlso DataRows Is Nothing AndAlso DataTable.Rows.Count > 0 Then
                'Get first row
                mDataRow = DataTable.Rows(0)
            End If
            Return mDataRow
        End Get
        Set(value As DataRow)
            mDataRow = value
        End Set
    End Property

    Private _ParentRow As DataRow
    Private Property ParentRow As DataRow
        Get
            Return _ParentRow
        End Get
        Set(value As DataRow)
            _ParentRow = value
        End Set
    End Property

    ''' <summary>
    ''' Set only on relation results. When present, it rather than DataTable.Rows drives indexing
    ''' and enumeration, and it stops the DataRow getter from falling back to row 0.
    ''' </summary>
    Private _DataRows As DataRow()
    Private Property DataRows As DataRow()
        Get
            Return _DataRows
        End Get
        Set(value As DataRow())
            _DataRows = value
        End Set
    End Property

    ''' <summary>
    ''' Looked up by name on every access; Nothing when the data set has no table named VIEW.
    ''' </summary>
    Private ReadOnly Property ViewTable As DataTable
        Get
            Return Manager.DS.Tables("VIEW")
        End Get
    End Property

    Private ReadOnly Property ViewRow As DataRow
        Get
            ' Returns Nothing when the VIEW table is missing or empty; its columns are then not
            ' offered as members.
            If ViewTable IsNot Nothing AndAlso ViewTable.Rows.Count > 0 Then
                Return ViewTable.Rows(0)
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property DataSet As TelvaRaDataSet
        Get
            Return Manager.DS
        End Get
    End Property

    ''' <summary>
    ''' Hands the global MS SQL helper's current connection and transaction to a new manager.
    ''' DataTable is still Nothing afterwards, so LoadRecord must run before any member access.
    ''' </summary>
    Public Sub New(moduleName As String, viewName As String, calcs As CommonRes.ICalculations)
        Manager = New TelvaRaDSManager(MSSqlHelper.GlobalMSSqlHelper.Connection, MSSqlHelper.GlobalMSSqlHelper.Transaction)
        Manager.Init(moduleName, viewName, calcs)
    End Sub

    Sub New(ds As TelvaRaDSManager, table As DataTable, row As DataRow)
        Manager = ds
        DataTable = table
        DataRow = row
    End Sub

    ''' <summary>
    ''' rowIndex must lie within DataTable.Rows, or the indexer throws.
    ''' </summary>
    Sub New(ds As TelvaRaDSManager, table As DataTable, rowIndex As Integer)
        Manager = ds
        DataTable = table
        DataRow = DataTable.Rows(rowIndex)
    End Sub

    ''' <summary>
    ''' Used by relation navigation, which afterwards replaces DataRows, DataRow and ParentRow as
    ''' the relation type needs.
    ''' </summary>
    Private Sub New(ds As TelvaRaDSManager, table As DataTable)
        Manager = ds
        DataTable = table
        ' On an empty table DataRow stays unset, and the lazy getter gives Nothing.
        If DataTable.Rows.Count > 0 Then
            DataRow = DataTable.Rows(0)
        End If
    End Sub

    Public Sub LoadRecord(KeyVal As Object, Optional IsFirstCall As Boolean = False)
        Manager.LoadRecord(KeyVal, IsFirstCall)
        ' The loaded master row becomes current (row 0, taken on first use).
        DataTable = Manager.DS.Tables(Manager.MasterTable)
        ' Without clearing it, the previous record's row would stay current after the reload.
        DataRow = Nothing
    End Sub

    Public Sub AddNew(ClearDS As Boolean)
        ' DataTable must already be set, normally by LoadRecord, before this runs.
        Manager.AddNew(ClearDS)
        ' The new record is the last row of the master table.
        DataRow = DataTable.Rows(DataTable.Rows.Count - 1)
    End Sub

    Public Sub Save()
        Manager.Save()
    End Sub

    ''' <summary>
    ''' Columns of the current table take priority over VIEW columns, and VIEW columns are writable
    ''' only from the master table's object. Returning False makes the late binder raise its
    ''' member-not-found error.
    ''' </summary>
    Public Overrides Function TrySetMember(binder As SetMemberBinder, value As Object) As Boolean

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
        Return False

    End Function

    ''' <summary>
    ''' Lookup order is: current table columns, then VIEW columns (master object only), then
    ''' relations whose MasterTable is this table, then the parent table's name. The first match
    ''' wins, so a column named like a relation hides that relation.
    ''' </summary>
    Public Overrides Function TryGetMember(binder As GetMemberBinder, ByRef result As Object) As Boolean


        If DataTable.Columns.Contains(binder.Name) Then
            If DataRow IsNot Nothing Then
                ' Reads go through DataSet.SafeGet, while writes in TrySetMember assign directly.
                result = DataSet.SafeGet(binder.Name, DataRow)
                Return True
            Else
                Return False
            End If
        ElseIf DataTable.TableName = Manager.MasterTable AndAlso ViewRow IsNot Nothing AndAlso ViewTable.Columns.Contains(binder.Name) Then
            result = ViewRow(binder.Name)
            Return True
        Else
            Dim relNode As System.Xml.XmlElement
            ' A matching node needs a Name equal to the member name and a first child named
            ' Relation whose MasterTable is this table; a Relation that is not the first child is
            ' not seen.
            For Each relNode In Manager.xmlDataTables
                If relNode.Attributes("Name").Value = binder.Name AndAlso
                                relNode.FirstChild.Name = "Relation" AndAlso
                                    relNode.FirstChild.Attributes("MasterTable").Value = DataTable.TableName Then
                    Dim masterColName As String = relNode.FirstChild.Attributes("MasterFld").Value
                    Dim detailColName As String = relNode.FirstChild.Attributes("DetailFld").Value
                    Dim RelType As Integer = 0
                    If relNode.FirstChild.Attributes("RelType") IsNot Nothing Then
                        RelType = CommonRes.GetInt(relNode.FirstChild.Attributes("RelType").Value)
                    End If
                    Dim DetailTable As DataTable = Manager.DS.Tables(binder.Name)
                    Dim dtRowFilter As String
                    ' RelType 2 or 3 yields the filtered detail rows. A string key A'B gives
                    ' CODE='A''B', a number 5 gives ID=5, and a null key gives "1=0", an
                    ' empty set.
                    If RelType = TelvaRaDSManager.pmgtOneToMany Or RelType = TelvaRaDSManager.pmgtManyToMany Then
                        If DetailTable.Columns(detailColName).DataType Is GetType(String) AndAlso Not DataRow.IsNull(masterColName) Then
                            dtRowFilter = String.Format("{0}='{1}'", detailColName, DataRow(masterColName).ToString().Replace("'", "''"))
                        ElseIf Not DataRow.IsNull(masterColName) Then
                            dtRowFilter = String.Format("{0}={1}", detailColName, DataRow(masterColName))
                        Else
                            dtRowFilter = "1=0"
                        End If
                        ' The private constructor first picks row 0 of the whole detail table. The
                        ' next two lines replace that with the filtered rows and their first row,
                        ' or Nothing when none match.
                        Dim vo As New ViewObject(Manager, DetailTable)
                        vo.DataRows = DetailTable.Select(dtRowFilter)
                        vo.DataRow = vo.DataRows.FirstOrDefault()
                        ' Lets the detail object return to this row by asking for the master
                        ' table's name.
                        vo.ParentRow = DataRow
                        result = vo
                    Else
                        ' Any other RelType ignores the key and wraps row 0 of the whole
                        ' detail table, or no row when that table is empty.
                        Dim vo As New ViewObject(Manager, DetailTable)
                        vo.ParentRow = DataRow
                        result = vo
                    End If
                    Return True
                End If
            Next
            ' Back-navigation: asking a detail object for its parent table's name returns a
            ' ViewObject on the parent row.
            If ParentRow IsNot Nothing AndAlso ParentRow.Table.TableName = binder.Name Then
                result = New ViewObject(Manager, ParentRow.Table, ParentRow)
                Return True
            Else
                Return False
            End If
        End If

    End Function

    ''' <summary>
    ''' Only the first index is used, converted with CInt. For example, obj(2) on a relation result
    ''' picks the third filtered row, not the third row of the whole table; an index out of range
    ''' throws.
    ''' </summary>
    Public Overrides Function TryGetIndex(binder As GetIndexBinder, indexes() As Object, ByRef result As Object) As Boolean
        Dim vo As ViewObject
        If DataRows IsNot Nothing Then
            vo = New ViewObject(Manager, DataTable, DataRows(CInt(indexes(0))))
            vo.ParentRow = ParentRow
            result = vo
            Return True
        ElseIf DataTable IsNot Nothing Then
            vo = New ViewObject(Manager, DataTable, DataTable.Rows(CInt(indexes(0))))
            vo.ParentRow = ParentRow
            result = vo
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Delete calls DataRow.Delete on the current row, which marks it deleted, or removes it
    ''' outright if it was newly added. Add appends an empty row to the current table and returns it
    ''' wrapped. No column values are set here, including the relation key, and the new row is not
    ''' added to DataRows.
    ''' </summary>
    Public Overrides Function TryInvokeMember(binder As InvokeMemberBinder, args() As Object, ByRef result As Object) As Boolean

        If binder.Name = "Delete" Then
            If DataRow IsNot Nothing Then
                DataRow.Delete()
                Return True
            Else
                Return False
            End If
        ElseIf binder.Name = "Add" Then
            Dim row As DataRow = DataTable.NewRow
            DataTable.Rows.Add(row)
            Dim vo As New ViewObject(Manager, DataTable, row)
            vo.ParentRow = ParentRow
            result = vo
            Return True
        Else
            ' Any other name goes to DynamicObject, which reports no match.
            Return MyBase.TryInvokeMember(binder, args, result)
        End If

    End Function

    ''' <summary>
    ''' With no filtered rows, enumeration covers DataTable.Rows, which still lists rows marked
    ''' deleted, whereas Select's result leaves them out.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        If DataRows IsNot Nothing Then
            Return New ViewObjectEnumerator(DataRows, ParentRow, Manager, DataTable)
        Else
            Return New ViewObjectEnumerator(DataTable.Rows, ParentRow, Manager, DataTable)
        End If
    End Function

End Class
