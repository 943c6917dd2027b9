Option Compare Text

Imports System.Text.RegularExpressions
Imports System.Xml

Public Class TelvaRaDataSet


    Inherits DataSet

    ''' <summary>
    ''' Late-bound, so a member called on it that the object lacks fails only when that line runs,
    ''' and a call made while it is Nothing throws NullReferenceException.
    ''' </summary>
    Protected mParent As Object '-- to hold the reference to the datapagemanagement object

    ''' <summary>
    ''' Assigned through ThisViewCalcs, whose setter also points the object's ParentDS back at this
    ''' data set. Row_Changed and Row_Deleted call it without a Nothing check.
    ''' </summary>
    Protected mThisViewCalcs As LocalCalcs
    ''' <summary>
    ''' Row_Changed combines this with the relation type to decide whether counters are written into
    ''' an added row.
    ''' </summary>
    Protected mWindowsForms As Boolean
    ''' <summary>
    ''' While True, Column_Changed returns at once, so the writes that fill a new row trigger no
    ''' calculation. SafeGetNewRow sets it and does not clear it; Row_Changed clears it after
    ''' handling an added row.
    ''' </summary>
    Protected mIsAdding As Boolean

    ''' <summary>
    ''' Row_Changed does its added-row work (counters, master key, defaults) only while this is
    ''' False.
    ''' </summary>
    Protected mIsLoading As Boolean '-- True to avoid assignement of default values etc...

    Protected mCurrentIndex As Integer '-- to save current row if in single record layout
    Protected mMaxIndex As Integer

    ''' <summary>
    ''' Column_Changed moves the mode from None to Update on any handled change but leaves Insert
    ''' unchanged; None and Insert are set only through DataSetMode.
    ''' </summary>
    Enum TelvaRaDataSetModes
        DataSetModeNone = 0
        DataSetModeInsert = 1
        DataSetModeUpdate = 2
    End Enum

    Protected mDataSetMode As TelvaRaDataSetModes

    Protected mMasterDelete As Boolean '-- true if we're deleteing from the master (avoid local calculation as it'll be done in calculateafterdelete)

    ''' <summary>
    ''' TableRelState looks up the current row of a table here by table name.
    ''' </summary>
    Protected mcolCurrentRow As New CommonRes.TelvaRaDictionary

    '-- Common Calculation class
    Protected mCommonCalcs As CommonRes.ICalculations


    '-- Table-Views Dictionary (?)
    Protected mTablesViews As New CommonRes.TelvaRaDictionary

    '-- DataSet Tag
    Protected mTag As String

    Private _ChangeDescription As String

    Public Property ChangeDescription() As String
        Get
            Return _ChangeDescription
        End Get
        Set(ByVal value As String)
            _ChangeDescription = value
        End Set
    End Property

    '-- Constructor
    Sub New(ByVal WindowsForms As Boolean)
        ' Row_Changed uses this flag in a bitwise test with the relation type to decide on counter
        ' assignment.
        mWindowsForms = WindowsForms

        ' Subscribing here, before any table exists, makes every table added later pass through
        ' Tables_Changed and receive its column, row and delete handlers.
        AddHandler Tables.CollectionChanged, AddressOf Tables_Changed

    End Sub

    '-- Constructor
    Sub New()
        ' Defaults to Windows Forms, which in Row_Changed allows counters to be written into added
        ' rows.
        mWindowsForms = True

        AddHandler Tables.CollectionChanged, AddressOf Tables_Changed

    End Sub

    '-- *** Public Properties ***
    Public Property Tag() As String
        Get
            Return mTag
        End Get
        Set(ByVal value As String)
            mTag = value
        End Set
    End Property

    ''' <summary>
    ''' returns the adding state to avoid calculations and validation
    ''' </summary>
    ''' <returns>true if inserting state</returns>
    ''' <remarks>use to avoid calculations in calculate routines</remarks>
    Public Property IsAdding() As Boolean
        Get
            Return mIsAdding

        End Get
        Set(ByVal value As Boolean)
            mIsAdding = value
        End Set
    End Property

    ''' <summary>
    ''' If we're in windows forms environment, this property returns true
    ''' </summary>
    ''' <remarks>If we're in windows forms environment, this property returns true</remarks>
    Public Property IsWindowsForms() As Boolean
        Get
            Return mWindowsForms
        End Get
        Set(ByVal value As Boolean)
            mWindowsForms = value
        End Set
    End Property

    ''' <summary>
    ''' Property to read/write an instance of the common calculation class 
    ''' </summary>
    ''' <remarks>Property to read/write an instance of the common calculation class 
    ''' for more info see dataAdapter.DoCalculation</remarks>
    Public Property CommonCalcs() As CommonRes.ICalculations
        Get
            Return mCommonCalcs
        End Get
        Set(ByVal value As CommonRes.ICalculations)
            mCommonCalcs = value
        End Set
    End Property

    ''' <summary>
    ''' Get tables-views collection
    ''' </summary>
    Public ReadOnly Property TablesViews() As CommonRes.TelvaRaDictionary
        Get
            Return mTablesViews
        End Get
    End Property

    ''' <summary>
    ''' Current row for all tables
    ''' </summary>
    Public Property CurrentRow() As CommonRes.TelvaRaDictionary
        Get
            Return mcolCurrentRow
        End Get
        Set(ByVal value As CommonRes.TelvaRaDictionary)
            mcolCurrentRow = value
        End Set
    End Property

    ''' <summary>
    ''' TRUE if deleting from the master (avoid local calculation as it'll be done in calculateafterdelete)
    ''' </summary>
    Public Property MasterDelete() As Boolean
        Get
            Return mMasterDelete
        End Get
        Set(ByVal value As Boolean)
            mMasterDelete = value
        End Set
    End Property

    ''' <summary>
    ''' Data Set current mode
    ''' </summary>
    Public Property DataSetMode() As TelvaRaDataSetModes
        Get
            Return mDataSetMode
        End Get
        Set(ByVal value As TelvaRaDataSetModes)
            mDataSetMode = value
        End Set
    End Property


    Public Property CurrentIndex() As Integer
        Get
            Return mCurrentIndex
        End Get
        Set(ByVal value As Integer)
            mCurrentIndex = value
        End Set
    End Property

    Public Property MaxIndex() As Integer
        Get
            Return mMaxIndex
        End Get
        Set(ByVal value As Integer)
            mMaxIndex = value
        End Set
    End Property

    '-- Load mode prop to avoid default value
    Public Property IsLoading() As Boolean
        Get
            Return mIsLoading
        End Get
        Set(ByVal value As Boolean)
            mIsLoading = value
        End Set
    End Property

    '-- Reference to the page management object
    Public Property ParentPageMgt() As Object
        Get
            Return mParent
        End Get
        Set(ByVal value As Object)
            mParent = value
        End Set
    End Property


    '-- difined on page creation
    Public Property ThisViewCalcs() As LocalCalcs
        Get
            Return mThisViewCalcs
        End Get
        Set(ByVal value As LocalCalcs)
            mThisViewCalcs = value
            ' Links the calculation object back to this data set so its local calculations can
            ' read and write tables here; assigning Nothing only clears the field.
            If mThisViewCalcs IsNot Nothing Then mThisViewCalcs.ParentDS = Me
        End Set
    End Property

    '-- *** Public functions ***
    '-- Provided due to an exception thrown by the program
    '-- if one uses tabledataset.item("field",0).value to access a field value in an empty tabledataset object
    '-- so, we implemented the safeget routines to retrieve values from dataTable object & datarow object
    ''' <summary>
    ''' get a value from a dataTable
    ''' </summary>
    ''' <param name="tableName">Table Name</param>
    ''' <param name="columnName">Column Name</param>
    ''' <param name="rowNum">row index (0 by default)</param>
    ''' <returns>corresponding value</returns>
    ''' <remarks>catches the exception thrown by the program
    ''' if one uses tabledataset.item("field",0).value to access a field value in an empty tabledataset object</remarks>
    Public Function SafeGet(ByVal tableName As String, ByVal columnName As String, Optional ByVal rowNum As Integer = 0) As Object
        ' tableName must name a table in this set, since Tables returns Nothing for an unknown
        ' name. On a non-empty table rowNum must be within Rows, or the indexer throws; an empty
        ' table returns Nothing without checking rowNum.
        If Tables(tableName).Rows.Count > 0 Then
            Dim r As DataRow = Tables(tableName).Rows(rowNum)

            ' Values of a deleted row cannot be read through the default version, so a deleted row
            ' yields Nothing instead of an exception.
            If r.RowState = DataRowState.Deleted Then
                Return Nothing
            End If

            If r.IsNull(columnName) Then
                ' Null strings, dates and numbers come back as Nothing, so a caller's CStr gives
                ' "" and CInt gives 0; a null Boolean reads as False, and any other type returns
                ' DBNull.Value. Matching is on the CLR type name, so an Int32 column reports
                ' "Int32".
                Select Case r.Table.Columns(columnName).DataType.Name
                    Case "String"
                        Return Nothing
                    Case "DateTime"
                        Return Nothing
                    Case "Double", "Int32", "Int16", "Int64", "Integer", "Single"
                        Return Nothing
                    Case "Boolean"
                        Return False
                    Case Else
                        Return DBNull.Value
                End Select
            Else
                Return r(columnName)
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Same lookup as SafeGet but with display-friendly nulls: "" for strings and 0 for numbers,
    ''' while dates stay Nothing and Booleans False. There is no deleted-row check here.
    ''' </summary>
    Public Function SafeGet2(ByVal tableName As String, ByVal columnName As String, Optional ByVal rowNum As Integer = 0) As Object
        If Tables(tableName).Rows.Count > 0 Then
            Dim r As DataRow = Tables(tableName).Rows(rowNum)


            If r.IsNull(columnName) Then
                Select Case r.Table.Columns(columnName).DataType.Name
                    Case "String"
                        Return ""
                    Case "DateTime"
                        Return Nothing
                    Case "Double", "Int32", "Int16", "Int64", "Integer", "Single"
                        Return 0
                    Case "Boolean"
                        Return False
                    Case Else
                        Return DBNull.Value
                End Select
            Else
                Return r(columnName)
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' get a value from a given datarow object
    ''' </summary>
    ''' <param name="columnName">column name</param>
    ''' <param name="r">datarow</param>
    ''' <returns>corresponding value</returns>
    ''' <remarks>catches the exception thrown by the program
    ''' if one uses tableDataset.item("field",0).value to access a field value in an empty tabledataset object</remarks>
    Public Function SafeGet(ByVal columnName As String, ByVal r As DataRow) As Object
        ' A Nothing row reaches End Function without a Return, so the function yields Nothing.
        ' There is no deleted-row check in this overload.
        If r IsNot Nothing Then

            If r.IsNull(columnName) Then
                Select Case r.Table.Columns(columnName).DataType.Name
                    Case "String"
                        Return Nothing
                    Case "DateTime"
                        Return Nothing
                    Case "Double", "Int32", "Int16", "Int64", "Integer", "Single"
                        Return Nothing
                    Case "Boolean"
                        Return False
                    Case Else
                        Return DBNull.Value
                End Select
            Else
                Return r(columnName)
            End If
        End If
    End Function


    ''' <summary>
    ''' sets a value to a dataTable
    ''' </summary>
    ''' <param name="Value">value</param>
    ''' <param name="tableName">Table Name</param>
    ''' <param name="columnName">column/field Name</param>
    ''' <param name="rowNum">row Index default value = 0</param>
    Public Sub SafeSet(ByVal Value As Object, ByVal tableName As String, ByVal columnName As String, Optional ByVal rowNum As Integer = 0)
        ' An empty table makes this a silent no-op; on a non-empty table rowNum out of range
        ' throws from the Rows indexer.
        If Tables(tableName).Rows.Count > 0 Then
            Dim v As Object
            Dim r As DataRow = Tables(tableName).Rows(rowNum)

            ' Any value whose ToString is empty is stored as DBNull, so an empty string can never
            ' be stored, even in a String column.
            If Value Is Nothing OrElse Value Is DBNull.Value OrElse Value.ToString = "" Then
                v = DBNull.Value
            Else
                ' Converts to the column's CLR type with VB conversion rules: CInt rounds half to
                ' even, so "2.5" stores 2 and "3.7" stores 4, and an unparsable date or number
                ' throws InvalidCastException. Types not listed pass through unchanged and the
                ' column converts them on assignment.
                Select Case r.Table.Columns(columnName).DataType.Name
                    Case "String"
                        v = CStr(Value)
                    Case "DateTime"
                        v = CDate(Value)
                    Case "Double", "Single"
                        v = CDbl(Value)
                        ' A division such as 1/0 gives Infinity, which a database numeric column
                        ' cannot hold, so non-finite results are stored as DBNull.
                        If Double.IsInfinity(v) Or Double.IsNaN(v) Or Double.IsNegativeInfinity(v) Or Double.IsPositiveInfinity(v) Then
                            v = DBNull.Value
                        End If
                    Case "Int32", "Int16", "Integer"
                        v = CInt(Value)
                    Case "Int64"
                        v = CLng(Value)
                    Case Else
                        v = Value
                End Select
            End If

            ' Writing only on a real change keeps unchanged values from raising ColumnChanged and
            ' rerunning the whole Column_Changed chain. Equals compares boxed values, so DBNull
            ' against DBNull counts as equal, but the same number in a different CLR type does
            ' not.
            If Not r.Item(columnName).Equals(v) Then
                r.Item(columnName) = v
            End If
        End If
    End Sub

    ''' <summary>
    ''' SafeSetRoutine : sets a value to a dataTable
    ''' </summary>
    ''' <param name="Value">value</param>
    ''' <param name="tableName">Table Name</param>
    ''' <param name="columnName">Column Name</param>
    ''' <param name="rowNum">row Index default value = 0</param>
    Public Sub SafeSet(ByVal Value As Object, ByVal tableName As String, ByVal columnName As String, ByVal rowNum As Integer, ByVal addRowIfNone As Boolean)
        ' Unlike the overload above, a rowNum past the end is a no-op instead of an exception, and
        ' an empty table can get a new row, but only when rowNum is 0.
        Dim r As DataRow

        Dim hasAddedRow As Boolean = False

        If Tables(tableName).Rows.Count = 0 Then
            If addRowIfNone And (rowNum = 0) Then
                ' The row comes from SafeGetNewRow with counters and master key already filled,
                ' and stays detached until the value below is written.
                r = SafeGetNewRow(tableName)
                hasAddedRow = True
            Else
                Exit Sub
            End If
        ElseIf Tables(tableName).Rows.Count > rowNum Then
            r = Tables(tableName).Rows(rowNum)
        Else
            Exit Sub
        End If

        Dim v As Object

        If Value Is Nothing OrElse Value Is DBNull.Value OrElse Value.ToString = "" Then
            v = DBNull.Value
        Else
            Select Case r.Table.Columns(columnName).DataType.Name
                Case "String"
                    v = CStr(Value)
                Case "DateTime"
                    v = CDate(Value)
                Case "Double", "Single"
                    v = CDbl(Value)
                    If Double.IsInfinity(v) Or Double.IsNaN(v) Or Double.IsNegativeInfinity(v) Or Double.IsPositiveInfinity(v) Then
                        v = DBNull.Value
                    End If
                Case "Int32", "Int16", "Integer"
                    v = CInt(Value)
                Case "Int64"
                    v = CLng(Value)
                Case Else
                    v = Value
            End Select
        End If

        If Not r.Item(columnName).Equals(v) Then
            r.Item(columnName) = v
        End If

        ' Adding after the write means Row_Changed sees the row with this value already in place.
        If hasAddedRow Then
            Tables(tableName).Rows.Add(r)
        End If

    End Sub

    ''' <summary>
    ''' Accumulate time across calls of the DataRow overload of SafeSet and are never reset here:
    ''' sw1 covers the null test and conversion, sw2 the type conversion only, and sw3 the
    ''' compare-and-write, including any ColumnChanged handlers that the write runs.
    ''' </summary>
    Public sw1 As New Stopwatch
    Public sw2 As New Stopwatch
    Public sw3 As New Stopwatch

    ''' <summary>
    ''' sets a value to a datarow object
    ''' </summary>
    ''' <param name="Value">value to assign</param>
    ''' <param name="columnName">Column Name</param>
    ''' <param name="r">datarow object</param>
    Public Sub SafeSet(ByVal Value As Object, ByVal columnName As String, ByVal r As DataRow)
        ' A Nothing row is ignored. This overload is the one the dependency evaluators use, so its
        ' writes raise Column_Changed on the target row's table.
        If r Is Nothing Then Exit Sub
        sw1.Start()

        Dim v As Object

        If Value Is Nothing OrElse Value Is DBNull.Value OrElse
                Value.ToString = "" Then
            v = DBNull.Value
        Else
            sw2.Start()
            Select Case r.Table.Columns(columnName).DataType.Name
                Case "String"
                    v = CStr(Value)
                Case "DateTime"
                    v = CDate(Value)
                Case "Double", "Single"
                    v = CDbl(Value)
                    If Double.IsInfinity(v) Or Double.IsNaN(v) Or Double.IsNegativeInfinity(v) Or Double.IsPositiveInfinity(v) Then
                        v = DBNull.Value
                    End If
                Case "Int32", "Int16", "Integer"
                    v = CInt(Value)
                Case "Int64"
                    v = CLng(Value)
                Case Else
                    v = Value
            End Select
            sw2.Stop()
        End If
        sw1.Stop()
        sw3.Start()
        If Not r.Item(columnName).Equals(v) Then
            r.Item(columnName) = v
        End If
        sw3.Stop()
    End Sub

    ''' <summary>
    ''' Adds a new Row object to a existing datatable
    ''' </summary>
    ''' <param name="strTableName">name of the table to add the row to</param>
    ''' <returns>the new datarow</returns>
    Public Function SafeGetNewRow(ByVal strTableName As String) As DataRow
        ' NewRow returns a detached row holding the column defaults; the caller must add it to the
        ' table. Without a parent the row is returned with no counters or master key.
        Dim dt As DataTable = Tables(strTableName)
        Dim dr As DataRow = dt.NewRow()

        Dim xmlTableElement As XmlElement

        If mParent Is Nothing Then
            Return dr
        End If

        ' Set before any column is written so that, if these writes raise ColumnChanged,
        ' Column_Changed returns early.
        mIsAdding = True

        ' The loop variable is declared outside the loop, so after Exit For it still holds the
        ' matching XML element; the code below assumes the table is described there.
        For Each xmlTableElement In mParent.xmlDataTables
            If xmlTableElement.GetAttribute("Name") = strTableName Then
                Exit For
            End If
        Next

        ' Each counter's value is written into the column of the same name, and the whole
        ' collection is stored on the table under the key Counters.
        Dim counters As Collection = mParent.GetTableCounters(dt)
        For Each counter As CommonRes.DBCounter In counters
            dr(counter.CounterName) = counter.CounterVal
        Next
        dr.Table.ExtendedProperties("Counters") = counters

        Dim element As XmlElement
        ' The XmlNodeList indexer returns Nothing when the element has no Relation child, so
        ' tables without a relation skip the master copy.
        element = CType(xmlTableElement.GetElementsByTagName("Relation")(0), XmlElement)

        If element IsNot Nothing Then
            ' Copies the master value from the master table's first row into the detail field, so
            ' the master table must already hold a row; for example, with DetailFld OrderId,
            ' MasterTable Orders and MasterFld Id, the new row gets Orders.Rows(0)("Id").
            dr(element.GetAttribute("DetailFld")) = Tables(element.GetAttribute("MasterTable")).Rows(0)(element.GetAttribute("MasterFld"))
        End If

        Return dr
    End Function

    ''' <summary>
    ''' Builds a detached row without parent logic, filling each column that disallows nulls with 1
    ''' through SafeSet, so an Int32 column gets 1 and a String column gets "1".
    ''' </summary>
    Public Function SafeGetNewRow2(ByVal strTableName As String) As DataRow
        Dim dt As DataTable = Tables(strTableName)
        Dim dr As DataRow = dt.NewRow()
        For Each dc As DataColumn In dt.Columns
            If Not dc.AllowDBNull Then
                SafeSet(1, dc.ColumnName, dr)
            End If
        Next
        Return dr
    End Function


    '-- *** Private functions ***

    Public mI As Integer
    ''' <summary>
    ''' Stays Nothing until the first AddDependancy call; while it is Nothing, the dependency
    ''' evaluators return at once.
    ''' </summary>
    Private mLocalDependancies As List(Of DependancyObject)

    '-- Column_Changed() : -- Event fired on any column value change : triggers local calculation (if defined)
    Private Sub Column_Changed(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        ' mI counts nested Column_Changed calls across all tables, because the steps below write
        ' other columns through SafeSet and re-enter this handler. Only the outermost call, when
        ' mI falls back to 0, ends the edit. For example, editing Qty gives mI 1; a recalculated
        ' Total enters at mI 2 and leaves at 1 without EndEdit; then the Qty call leaves at 0 and
        ' calls EndEdit. Every exit path decrements it once.
        mI = mI + 1

        Try

            If mIsAdding Then
                mI -= 1
                Exit Sub
            End If

            ' Order matters: KeysManager, then common calculations, then dependency formulas, then
            ' the view's local calculation, so each step sees values written by the earlier ones.
            mParent.KeysManager(e.Column.ColumnName, e.Column.Table.TableName)

            If mCommonCalcs IsNot Nothing Then
                mCommonCalcs.DoCalculation(Me, e.Column.ColumnName, e.Column.Table.TableName, e.Row)
            End If

            UpdateLocalDependancies(e.Column.Table.TableName, e.Column.ColumnName, e.Row)

            If mThisViewCalcs IsNot Nothing Then
                mThisViewCalcs.DoLocalCalculation(Me, e.Column.ColumnName, e.Column.Table.TableName, e.Row)
            End If

            If mDataSetMode <> TelvaRaDataSetModes.DataSetModeInsert Then
                mDataSetMode = TelvaRaDataSetModes.DataSetModeUpdate
            End If


        Catch ex As Exception
            mI -= 1
            Throw ex
        End Try
        mI -= 1
        If mI = 0 Then
            e.Row.EndEdit()

        End If
    End Sub

    ''' <summary>
    ''' RowChanged fires for add, change, commit and other actions; only Add outside loading is
    ''' handled here.
    ''' </summary>
    Private Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        Dim xmlTableElement As XmlElement

        If mParent Is Nothing Then
            Exit Sub
        End If

        Try
            If e.Action = DataRowAction.Add And Not mIsLoading Then
                mIsAdding = True

                ' If no element matches, the loop variable ends on the last element, which is why
                ' el below checks the Name again before using its Relation.
                For Each xmlTableElement In mParent.xmlDataTables
                    If xmlTableElement.GetAttribute("Name") = e.Row.Table.TableName Then
                        Exit For
                    End If
                Next

                ' relType stays -1 when the table has no Relation element or is not in the data
                ' model. -1 matches no Case below, which matters because el is Nothing then.
                Dim relType As Integer = -1

                Dim el As XmlElement = If(xmlTableElement.GetAttribute("Name") = e.Row.Table.TableName, CType(xmlTableElement.GetElementsByTagName("Relation")(0), XmlElement), Nothing)
                If el IsNot Nothing Then relType = CInt(el.GetAttribute("RelType"))

                ' And on a Boolean and an Integer is bitwise, with True as -1: True And -1 is -1
                ' and True And 2 is 2, both nonzero, so counters are written for any relType
                ' except 0; when not in Windows Forms, False is 0 and the test fails.
                If mWindowsForms And relType Then
                    Dim counters As Collection = mParent.GetTableCounters(e.Row.Table)
                    For Each counter As CommonRes.DBCounter In counters
                        e.Row(counter.CounterName) = counter.CounterVal
                    Next
                    e.Row.Table.ExtendedProperties("Counters") = counters
                End If


                ' The writes in these cases happen while mIsAdding is True, so Column_Changed
                ' skips them.
                Select Case relType
                    Case TelvaRaDSManager.pmgtOneToOneIns
                        ' For a one-to-one insert relation whose master field is not the master's
                        ' DataTablePK, the detail's value is pushed up into the master's first
                        ' row; otherwise the master's value is copied down into the detail.
                        If mParent.GetXmlTable(el.GetAttribute("MasterTable")).GetAttribute("DataTablePK") <> el.GetAttribute("MasterFld") Then
                            Tables(el.GetAttribute("MasterTable")).Rows(0).Item(el.GetAttribute("MasterFld")) = e.Row.Item(el.GetAttribute("DetailFld"))
                        Else
                            e.Row.Item(el.GetAttribute("DetailFld")) = Tables(el.GetAttribute("MasterTable")).Rows(0)(el.GetAttribute("MasterFld"))
                        End If
                    Case TelvaRaDSManager.pmgtOneToOneNIns, TelvaRaDSManager.pmgtOneToMany
                        e.Row.Item(el.GetAttribute("DetailFld")) = Tables(el.GetAttribute("MasterTable")).Rows(0)(el.GetAttribute("MasterFld"))

                    Case Is > TelvaRaDSManager.pmgtOneToMany
                        ' The relation is looked up by the name MasterTable & "To" & DetailTable;
                        ' GetParentRow with a relation name that does not exist throws
                        ' ArgumentException.
                        e.Row.GetParentRow(el.GetAttribute("MasterTable") & "To" & el.GetAttribute("DetailTable"))
                End Select


                ' Cleared before the post-insert calculation so that values it writes run through
                ' Column_Changed normally.
                mIsAdding = False

                ' ThisViewCalcs must be set for these relation types, since it is called without a
                ' Nothing check.
                If relType >= TelvaRaDSManager.pmgtOneToMany Then
                    ThisViewCalcs.CalculateFieldsAfterTableRowInserted(xmlTableElement.GetAttribute("Name"), Me, e.Row)
                End If

                e.Row.Table.ExtendedProperties("Active") = True

                ' Runs after Active is set and mIsAdding is cleared, so KeysManager sees the row
                ' as an active table row.
                PerformDefaultValues(e.Row)

            End If


        Catch ex As Exception
            ' Clears the flag so later edits are not skipped. The message box appears only outside
            ' a global SQL transaction, and whatever the original exception, callers receive a
            ' NullReferenceException carrying its message.
            mIsAdding = False
            If MSSqlHelper.GlobalMSSqlHelper.Transaction Is Nothing Then
                MsgBox(My.Resources.JalvoLia.strNewLineError, MsgBoxStyle.Critical, "DraroVo")
            End If
            Throw New NullReferenceException(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Default values come from NewRow instead of an assignment through the row's indexer, so
    ''' Column_Changed has not passed those columns to KeysManager; this sends each column whose
    ''' DefaultValue is not DBNull through it.
    ''' </summary>
    Private Sub PerformDefaultValues(ByVal row As DataRow)
        For Each dc As DataColumn In row.Table.Columns
            If Not IsDBNull(dc.DefaultValue) Then
                mParent.KeysManager(dc.ColumnName, row.Table.TableName)
            End If
        Next
    End Sub


    Private Sub Row_Deleted(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)

        Try

            ' Runs after the row is marked deleted, and is skipped during a master delete. Errors
            ' are shown and swallowed here, unlike Row_Changed, which rethrows.
            If e.Action = DataRowAction.Delete And Not mMasterDelete Then

                ThisViewCalcs.CalculateFieldsAfterTableRowDeleted(e.Row.Table.TableName, Me)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, , "Row_Deleted event ERROR:")
        End Try
    End Sub

    Private Sub Tables_Changed(ByVal sender As Object, ByVal e As System.ComponentModel.CollectionChangeEventArgs)
        ' Only additions are handled; the KEYS table gets no handlers, so changes to it never
        ' start calculations.
        If e.Action = System.ComponentModel.CollectionChangeAction.Add Then
            Dim dt As DataTable = CType(e.Element, DataTable)

            If dt.TableName = "KEYS" Then Exit Sub

            AddHandler dt.ColumnChanged, AddressOf Column_Changed
            AddHandler dt.RowChanged, AddressOf Row_Changed
            AddHandler dt.RowDeleted, AddressOf Row_Deleted

            Dim element As XmlElement

            ' The event handlers are attached before this check, so tables added without a parent
            ' still raise calculations; only the Updatable flag needs the parent.
            If mParent Is Nothing Then Exit Sub

            element = mParent.GetXmlTable(dt.TableName)

            If element IsNot Nothing Then
                ' CBool on the attribute text throws when the attribute is missing or not Boolean
                ' text; ExtendedProperties.Add throws if the key already exists on that table.
                dt.ExtendedProperties.Add("Updatable", CBool(element.GetAttribute("Updatable")))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes rows but keeps tables, columns and relations; the KEYS table keeps its rows.
    ''' </summary>
    Public Sub ResetTables()
        Dim i As Integer

        For i = Tables.Count - 1 To 0 Step -1
            If Tables(i).TableName <> "KEYS" Then
                Tables(i).Clear()
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns the first relation in Relations order whose child table has the name, compared
    ''' case-insensitively, or Nothing when none exists.
    ''' </summary>
    Public Function FindRelationByChild(ByVal TableName As String) As DataRelation
        For Each relation As DataRelation In Relations
            If relation.ChildTable.TableName = TableName Then
                Return relation
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the live (not deleted) siblings of the table's current row: the rows sharing its
    ''' parent through the first relation where this table is a child, or all live rows of the table
    ''' when that row has no parent. For example, a current line under an order with three lines,
    ''' one deleted, gives an array of two.
    ''' </summary>
    Public Function TableRelState(ByVal TableName As String) As DataRow()
        Dim r As DataRow = CurrentRow(TableName)
        Dim liveRows() As DataRow


        ' Exit Function returns Nothing here and when no relation is found; an all-deleted set
        ' also returns Nothing, because liveRows is never allocated.
        If r Is Nothing Then
            Exit Function
        End If

        Dim relation As DataRelation
        Dim relfound As Boolean

        For Each relation In Relations
            If relation.ChildTable.TableName = TableName Then
                relfound = True
                Exit For
            End If
        Next

        If Not relfound Then Exit Function

        If r.GetParentRow(relation) IsNot Nothing Then
            Dim childRows() As DataRow

            childRows = r.GetParentRow(relation).GetChildRows(relation)

            Dim m As Integer = -1
            Dim i As Integer
            For i = 0 To childRows.Length - 1
                If Not childRows(i).RowState = DataRowState.Deleted Then
                    m = m + 1
                    ReDim Preserve liveRows(m)
                    liveRows(m) = childRows(i)
                End If
            Next
        Else
            Dim m As Integer = -1
            For Each row As DataRow In Tables(TableName).Rows
                If Not row.RowState = DataRowState.Deleted Then
                    m = m + 1
                    ReDim Preserve liveRows(m)
                    liveRows(m) = row
                End If
            Next

        End If
        Return liveRows

    End Function

    Public Function GetParentRow(ByVal r As DataRow) As DataRow
        Dim rel_child As DataRelation = FindRelationByChild(r.Table.TableName)

        If rel_child Is Nothing Then
            Return Nothing
        Else
            Return r.GetParentRow(rel_child)
        End If
    End Function

    ''' <summary>
    ''' The pattern accepts only word characters inside each bracket pair, so a name with spaces or
    ''' dots is not seen as a reference. A formula such as "[T].[A]*[T].[B]" for slave C registers
    ''' two entries, A to C and B to C, that share one Compute.
    ''' </summary>
    Public Sub AddDependancy(ByVal slaveTable As String, ByVal slaveField As String, ByVal compute As String, ByVal isAttached As Boolean)
        Dim rgx As New Regex("\[(?<Table>\w+)\]\.\[(?<Field>\w+)\]")

        Dim dependancy As DependancyObject
        Dim dependancies As New List(Of DependancyObject)

        If mLocalDependancies Is Nothing Then
            mLocalDependancies = New List(Of DependancyObject)
        End If

        ' The matches come from compute as passed in. A field that the inlining below brings in
        ' becomes a master too, so in the example below C depends on B and on A.
        For Each m As Match In rgx.Matches(compute)
            'get master table and file
            Dim masterTable As String = m.Groups("Table").Value
            Dim masterField As String = m.Groups("Field").Value
            ' An existing pair is skipped both against the registered list and against the entries
            ' built in this call, so registering the same formula twice adds nothing.
            If (From dp In mLocalDependancies Where dp.MasterTable = masterTable AndAlso dp.MasterField = masterField AndAlso dp.SlaveTable = slaveTable AndAlso dp.SlaveField = slaveField).Count = 0 Then
                If (From dp In dependancies Where dp.MasterTable = masterTable AndAlso dp.MasterField = masterField AndAlso dp.SlaveTable = slaveTable AndAlso dp.SlaveField = slaveField).Count = 0 Then
                    dependancy = New DependancyObject
                    dependancy.MasterTable = masterTable
                    dependancy.MasterField = masterField
                    dependancy.SlaveField = slaveField
                    dependancy.SlaveTable = slaveTable
                    dependancy.IsAttached = isAttached

                    ' A reference to a field that is itself a computed slave is replaced by that
                    ' field's formula in parentheses, so a chain resolves to base fields. With
                    ' [T].[B] registered as "[T].[A]*2", adding C as "[T].[B]+1" stores
                    ' "([T].[A]*2)+1". Only formulas registered earlier are inlined, so register
                    ' dependencies in calculation order.
                    For Each d In (From dp In mLocalDependancies Where (dp.SlaveTable = masterTable AndAlso dp.SlaveField = masterField))
                        compute = compute.Replace(String.Format("[{0}].[{1}]", masterTable, masterField), "(" & d.Compute & ")")
                        ' The inlined formula reads d's master, so the new field depends on it too.
                        If (From dp In dependancies Where dp.MasterTable = d.MasterTable AndAlso dp.MasterField = d.MasterField).Count = 0 Then dependancies.Add(New DependancyObject With {.MasterTable = d.MasterTable, .MasterField = d.MasterField, .SlaveTable = slaveTable, .SlaveField = slaveField, .IsAttached = isAttached})
                    Next
                    dependancies.Add(dependancy)
                End If
            End If
        Next
        ' Every entry added in this call receives the final formula with all inlining applied;
        ' entries registered earlier for the same slave keep the text they had.
        For Each d In dependancies
            d.Compute = compute
        Next
        mLocalDependancies.AddRange(dependancies)
    End Sub

    ''' <summary>
    ''' Evaluates each entry whose slave is this table and field, running the same SELECT once per
    ''' registered master of that slave and writing the result through SafeSet, which raises
    ''' Column_Changed on r.
    ''' </summary>
    Public Sub CalculateLocalValue(ByVal slaveTable As String, ByVal slaveField As String, ByVal r As DataRow)
        Dim rgx As Regex
        Dim lstParams As List(Of Object)
        Dim sql As String
        Dim field As String
        Dim table As String
        Dim val As Object

        If mLocalDependancies Is Nothing Then Exit Sub
        If r.RowState = DataRowState.Deleted Then Exit Sub

        rgx = New Regex("\[(?<Table>\w+)\]\.\[(?<Field>\w+)\]")

        For Each d In (From l In mLocalDependancies Where (l.SlaveTable = slaveTable AndAlso l.SlaveField = slaveField))
            lstParams = New List(Of Object)

            sql = String.Format("SELECT ({0})", d.Compute)

            For Each m As Match In rgx.Matches(d.Compute)
                field = m.Groups("Field").Value
                table = m.Groups("Table").Value
                ' Only the field name is checked against r's table and the value is taken from r
                ' whatever the table part says; references to fields r lacks remain bracketed in
                ' the SQL text. "[L].[Qty]*[L].[Price]" becomes "SELECT (@PARAM0*@PARAM1)" with
                ' Qty and Price in that order.
                If r.Table.Columns.Contains(field) Then
                    ' Replace changes every occurrence, so in "[L].[A]+[L].[A]" the first match
                    ' turns both into @PARAM0, and the second match adds a value with no
                    ' placeholder.
                    sql = sql.Replace(String.Format("[{0}].[{1}]", table, field), String.Format("@PARAM{0}", lstParams.Count))
                    lstParams.Add(r.Item(field))
                End If
            Next

            val = MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar(sql, lstParams.ToArray)

            SafeSet(val, d.SlaveField, r)
        Next
    End Sub

    ''' <summary>
    ''' Called from Column_Changed with the changed column. The first pass evaluates, in one SELECT,
    ''' every formula in the same table that reads this field and writes the results back to r;
    ''' after FORCELOOP, formulas in other tables are evaluated once per live row of each slave
    ''' table.
    ''' </summary>
    Public Sub UpdateLocalDependancies(ByVal masterTable As String, ByVal masterField As String, ByVal r As DataRow)
        Dim rgx As Regex
        Dim lstParams As List(Of Object)
        Dim rowParams As List(Of Object)
        Dim lstKeys As List(Of String)

        Dim field As String
        Dim table As String
        Dim sql As String

        Dim sqlSelect As String
        Dim separator As String

        Dim dt As DataTable
        Dim tableFound As String
        Dim colFound As String

        Dim dependencyGroups As List(Of IGrouping(Of String, DependancyObject))

        If mLocalDependancies Is Nothing Then Exit Sub
        If r.RowState = DataRowState.Deleted Then Exit Sub

        rgx = New Regex("\[(?<Table>\w+)\]\.\[(?<Field>\w+)\]")

        lstParams = New List(Of Object)
        rowParams = New List(Of Object)
        lstKeys = New List(Of String)

        sqlSelect = String.Empty
        separator = String.Empty

        ' Each formula becomes an aliased column, ( formula ) AS '[T].[F]', so one query returns
        ' all same-table results and the alias tells where each one goes.
        For Each d In (From l In mLocalDependancies Where (l.MasterTable = masterTable AndAlso l.MasterField = masterField AndAlso l.MasterTable = l.SlaveTable))
            d.SQL = String.Format("({0})", d.Compute)
            sqlSelect = String.Concat(sqlSelect, separator, String.Format("({0}) AS '[{1}].[{2}]'", d.Compute, d.SlaveTable, d.SlaveField))
            separator = ", "
            For Each m As Match In rgx.Matches(d.Compute)
                field = m.Groups("Field").Value
                table = m.Groups("Table").Value
                ' A reference to the slave's own table takes r's value; a reference to another
                ' table takes that table's first row, or DBNull when it is empty.
                If d.SlaveTable = table Then
                    If r.Table.Columns.Contains(field) Then
                        sqlSelect = sqlSelect.Replace(String.Format("[{0}].[{1}]", table, field), String.Format("@PARAM{0}", lstParams.Count))
                        d.SQL = d.SQL.Replace(String.Format("[{0}].[{1}]", table, field), String.Format("@PARAM{0}", lstParams.Count))
                        lstParams.Add(r.Item(field))
                        lstKeys.Add(String.Format("[{0}].[{1}]", table, field))
                    End If
                Else
                    If Tables(table).Columns.Contains(field) Then
                        sqlSelect = sqlSelect.Replace(String.Format("[{0}].[{1}]", table, field), String.Format("@PARAM{0}", lstParams.Count))
                        d.SQL = d.SQL.Replace(String.Format("[{0}].[{1}]", table, field), String.Format("@PARAM{0}", lstParams.Count))
                        If Tables(table).Rows.Count > 0 Then
                            lstParams.Add(Tables(table).Rows(0).Item(field))
                        Else
                            lstParams.Add(DBNull.Value)
                        End If
                        lstKeys.Add(String.Format("[{0}].[{1}]", table, field))
                    End If
                End If
            Next
        Next

        If String.IsNullOrEmpty(sqlSelect) Then GoTo FORCELOOP

        ' lstKeys.Contains compares case-sensitively while the filter above follows Option Compare
        ' Text, so a master name spelled in a different case from the formula passes the filter
        ' but skips the query here.
        If Not lstKeys.Contains(String.Format("[{0}].[{1}]", masterTable, masterField)) Then
            GoTo FORCELOOP
        End If

        sqlSelect = "SELECT " & sqlSelect
        dt = MSSqlHelper.GlobalMSSqlHelper.LoadDataTable(sqlSelect, False, lstParams.ToArray)

        tableFound = String.Empty
        colFound = String.Empty

        If dt.Rows.Count > 0 Then
            For Each c As DataColumn In dt.Columns
                ' An alias such as [T].[Total] splits on the dot into [T] and [Total], and the
                ' brackets are stripped, so the value goes to column Total of r; the table part is
                ' not checked in this pass.
                If c.ColumnName.Contains(".") Then
                    tableFound = c.ColumnName.Split(".")(0)
                    colFound = c.ColumnName.Split(".")(1)
                    tableFound = tableFound.Replace("[", "").Replace("]", "")
                    colFound = colFound.Replace("[", "").Replace("]", "")
                    SafeSet(dt.Rows(0).Item(c), colFound, r)
                End If
            Next
        End If


FORCELOOP:
        ' Same-table entries are excluded here because the first pass handled them, and grouping
        ' by slave table gives one query template per target table.
        dependencyGroups = (From d In mLocalDependancies Where d.MasterTable = masterTable AndAlso d.MasterField = masterField AndAlso d.MasterTable <> d.SlaveTable).GroupBy(Function(d) d.SlaveTable).ToList

        ' The trailing lookahead rejects a reference that is followed, through only letters,
        ' digits, spaces and quotes, by a single quote, so the quoted aliases such as '[L].[Net]'
        ' are left intact when the per-row pass rewrites references.
        rgx = New Regex("((?!\'[\w\s]*[\\']*[\w\s]*)\[(?<Table>\w+)\]\.\[(?<Field>\w+)\](?![\w\s]*[\\']*[\w\s]*\'))")

        ' sqlSelect, separator and lstParams carry over from earlier passes, so each per-row query
        ' also repeats those expressions with their parameter numbers.
        For Each dependencyGroup In dependencyGroups

            For Each d In dependencyGroup
                d.SQL = String.Format("({0})", d.Compute)
                sqlSelect = String.Concat(sqlSelect, separator, String.Format("({0}) AS '[{1}].[{2}]'", d.Compute, d.SlaveTable, d.SlaveField))
                separator = ", "
                For Each m As Match In rgx.Matches(d.Compute)
                    field = m.Groups("Field").Value
                    table = m.Groups("Table").Value
                    ' Master-table references are bound once from r into lstParams and shared by
                    ' every slave row.
                    If d.MasterTable = table Then
                        If r.Table.Columns.Contains(field) Then
                            sqlSelect = sqlSelect.Replace(String.Format("[{0}].[{1}]", table, field), String.Format("@PARAM{0}", lstParams.Count))
                            d.SQL = d.SQL.Replace(String.Format("[{0}].[{1}]", table, field), String.Format("@PARAM{0}", lstParams.Count))
                            lstParams.Add(r.Item(field))
                            lstKeys.Add(String.Format("[{0}].[{1}]", table, field))
                        End If
                    End If
                Next
            Next

            sql = sqlSelect

            ' For master Orders.Discount and slave Lines.Net =
            ' "[Lines].[Price]*(1-[Orders].[Discount])", the template holds @PARAM0 for Discount;
            ' each line row then turns [Lines].[Price] into @PARAM1 and supplies its own Price
            ' after the shared values.
            For Each row As DataRow In Tables(dependencyGroup.Key).Rows
                If Not row.RowState = DataRowState.Deleted Then
                    ' The template and the shared values are restored for each row, so one row's
                    ' placeholders never reach the next row.
                    sqlSelect = sql
                    rowParams.Clear()
                    rowParams.AddRange(lstParams)
                    For Each m As Match In rgx.Matches(sqlSelect)
                        field = m.Groups("Field").Value
                        table = m.Groups("Table").Value
                        If table = dependencyGroup.Key AndAlso row.Table.Columns.Contains(field) Then
                            sqlSelect = sqlSelect.Replace(String.Format("[{0}].[{1}]", table, field), String.Format("@PARAM{0}", rowParams.Count))
                            rowParams.Add(row.Item(field))
                            lstKeys.Add(String.Format("[{0}].[{1}]", table, field))
                        End If
                    Next

                    ' lstKeys is never cleared, so once the group pass has recorded the changed
                    ' field this check passes for every row of the group.
                    If String.IsNullOrEmpty(sqlSelect) OrElse Not lstKeys.Contains(String.Format("[{0}].[{1}]", masterTable, masterField)) Then
                        GoTo NEXTROW
                    End If

                    ' When the first pass ran, the carried text already begins with SELECT, so the
                    ' prefix is added only when it is absent.
                    If Not sqlSelect.StartsWith("SELECT") Then sqlSelect = "SELECT " & sqlSelect
                    dt = MSSqlHelper.GlobalMSSqlHelper.LoadDataTable(sqlSelect, False, rowParams.ToArray)

                    tableFound = String.Empty
                    colFound = String.Empty

                    ' Same-table results carried in from the first pass are returned too, but the
                    ' table check below keeps them off the slave row.
                    If dt.Rows.Count > 0 Then
                        For Each c As DataColumn In dt.Columns
                            If c.ColumnName.Contains(".") Then
                                tableFound = c.ColumnName.Split(".")(0)
                                colFound = c.ColumnName.Split(".")(1)
                                tableFound = tableFound.Replace("[", "").Replace("]", "")
                                colFound = colFound.Replace("[", "").Replace("]", "")
                                ' This slave table's results go to the slave row, which in turn
                                ' raises Column_Changed on it.
                                If tableFound = dependencyGroup.Key Then SafeSet(dt.Rows(0).Item(c), colFound, row)
                            End If
                        Next
                    End If
                End If
NEXTROW:
            Next

        Next

    End Sub

    ''' <summary>
    ''' Gives the first registered formula for a computed field, wrapped in parentheses so it can be
    ''' substituted into a larger expression, or the plain [table].[field] reference when the field
    ''' is not computed.
    ''' </summary>
    Public Function GetDependancySQL(ByVal tableName As String, ByVal fieldName As String) As String
        Dim d As DependancyObject

        If mLocalDependancies IsNot Nothing Then
            d = (From l In mLocalDependancies Where Not String.IsNullOrEmpty(l.SlaveTable) AndAlso l.SlaveTable = tableName AndAlso Not String.IsNullOrEmpty(l.SlaveField) AndAlso l.SlaveField = fieldName).FirstOrDefault()
            If d IsNot Nothing Then
                Return String.Format("({0})", d.Compute)
            End If
        End If

        Return String.Format("[{0}].[{1}]", tableName, fieldName)
    End Function

    Private Class DependancyObject
        Private _MasterTable As String
        Private _MasterField As String
        Private _SlaveTable As String
        Private _SlaveField As String
        Private _Compute As String
        Private _SQL As String
        Private _IsAttached As Boolean
        Private _Parents As List(Of DependancyObject)

        Public Sub New()

        End Sub

        Public Property MasterTable() As String
            Get
                Return _MasterTable
            End Get
            Set(ByVal value As String)
                _MasterTable = value
            End Set
        End Property

        Public Property MasterField() As String
            Get
                Return _MasterField
            End Get
            Set(ByVal value As String)
                _MasterField = value
            End Set
        End Property

        Public Property SlaveTable() As String
            Get
                Return _SlaveTable
            End Get
            Set(ByVal value As String)
                _SlaveTable = value
            End Set
        End Property

        Public Property SlaveField() As String
            Get
                Return _SlaveField
            End Get
            Set(ByVal value As String)
                _SlaveField = value
            End Set
        End Property

        Public Property Compute() As String
            Get
                Return _Compute
            End Get
            Set(ByVal value As String)
                _Compute = value
            End Set
        End Property

        ''' <summary>
        ''' Overwritten on each UpdateLocalDependancies pass with the formula in parentheses and its
        ''' references replaced by placeholders, so it reflects only the latest evaluation.
        ''' </summary>
        Public Property SQL() As String
            Get
                Return _SQL
            End Get
            Set(ByVal value As String)
                _SQL = value
            End Set
        End Property

        ''' <summary>
        ''' True when a formula is present; entries made by AddDependancy get one assigned at the
        ''' end of that call.
        ''' </summary>
        Public ReadOnly Property IsComputed() As Boolean
            Get
                Return Not String.IsNullOrEmpty(Compute)
            End Get
        End Property

        Public Property IsAttached() As Boolean
            Get
                Return _IsAttached
            End Get
            Set(ByVal value As Boolean)
                _IsAttached = value
            End Set
        End Property


        Public Property Parents() As List(Of DependancyObject)
            Get
                Return _Parents
            End Get
            Set(ByVal value As List(Of DependancyObject))
                _Parents = value
            End Set
        End Property
    End Class
End Class
