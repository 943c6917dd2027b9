' Wraps one ODBC connection to a FoxPro database with four reusable commands and a data adapter
' that share it, and offers scalar, non-query, fill and update calls on top of them. Callers build
' SQL with positional "?" placeholders, and each call rewrites the shared select command or, for
' updates, regenerates the insert, update and delete statements from the DataTable's columns and
' primary key. Each call opens the connection only if it is closed and closes it again only if it
' opened it, so calls made inside BeginTransaction stay on the one open connection until commit or
' rollback. A shared instance can be created lazily or seeded with an existing connection.
Option Compare Text

Imports System.Data.Odbc

''' <summary>
''' Class that can be used to access Microsoft FoxPro database.
''' </summary>

Public Class FoxProHelper
    Implements IDisposable
    Implements IDbHelper

    ''' <summary>
    ''' Either created by the string constructor or supplied by the caller; isMyConnection records
    ''' which, and Dispose closes it only in the first case.
    ''' </summary>
    Private odbcConnection As OdbcConnection
    ''' <summary>
    ''' Set by BeginTransaction and attached to all four commands; stays set after commit or
    ''' rollback until Dispose.
    ''' </summary>
    Private odbcTransaction As OdbcTransaction
    Private odbcDataAdapter As OdbcDataAdapter

    ''' <summary>
    ''' The select command is also reused by ExecuteScalar and the string ExecuteNonQuery, so every
    ''' such call replaces its text and parameters.
    ''' </summary>
    Private odbcSelectCommand As OdbcCommand
    Private odbcInsertCommand As OdbcCommand
    Private odbcUpdateCommand As OdbcCommand
    Private odbcDeleteCommand As OdbcCommand

    ''' <summary>
    ''' False only when the connection was handed in, so the caller keeps ownership and Dispose
    ''' leaves it open.
    ''' </summary>
    Private isMyConnection As Boolean = True
    ''' <summary>
    ''' True when BeginTransaction found the connection closed and opened it, telling commit and
    ''' rollback to close it again.
    ''' </summary>
    Private transactionOpenedConnection As Boolean = False

    Private Shared globalHelper As FoxProHelper

    Public Overloads Shared ReadOnly Property GlobalFoxProHelper As FoxProHelper
        Get
            ' Created on first access from a fixed connection string, unless
            ' InitGlobalFoxProHelper ran first.
            If globalHelper Is Nothing Then
                globalHelper = New FoxProHelper("Driver={Microsoft Visual FoxPro Driver};sourcedb=M:\Data01\m2mdata.dbc;sourcetype=DBC;exclusive=No;backgroundfetch=Yes;collate=Machine;null=Yes;deleted=Yes")
            End If
            Return globalHelper
        End Get
    End Property

    Public Overloads Shared Sub InitGlobalFoxProHelper(conn As OdbcConnection)
        ' Has no effect once the shared instance exists, so it must run before the first read of
        ' GlobalFoxProHelper to take effect.
        If globalHelper Is Nothing Then
            globalHelper = New FoxProHelper(conn)
        End If
    End Sub

    Public Shared Sub DisposeGlobalOdbcHelper()
        If Not globalHelper Is Nothing Then
            globalHelper.Dispose()
            ' Clearing the field lets the next GlobalFoxProHelper access build a fresh instance.
            globalHelper = Nothing
        End If
    End Sub

    Public Sub New()
        Throw New Exception("Not implemented: Empty connection string")
    End Sub

    Public Sub New(odbcConn As OdbcConnection)
        isMyConnection = False
        odbcConnection = odbcConn
        Init()
    End Sub

    Public Sub New(connectionString As String)
        odbcConnection = New OdbcConnection()
        odbcConnection.ConnectionString = connectionString
        Init()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not odbcSelectCommand Is Nothing Then
            odbcSelectCommand.Dispose()
            odbcSelectCommand = Nothing
        End If
        If Not odbcUpdateCommand Is Nothing Then
            odbcUpdateCommand.Dispose()
            odbcUpdateCommand = Nothing
        End If
        If Not odbcInsertCommand Is Nothing Then
            odbcInsertCommand.Dispose()
            odbcInsertCommand = Nothing
        End If
        If Not odbcDeleteCommand Is Nothing Then
            odbcDeleteCommand.Dispose()
            odbcDeleteCommand = Nothing
        End If

        If Not odbcDataAdapter Is Nothing Then
            odbcDataAdapter.Dispose()
            odbcDataAdapter = Nothing
        End If
        If Not odbcTransaction Is Nothing Then
            odbcTransaction.Dispose()
            odbcTransaction = Nothing
        End If
        If Not odbcConnection Is Nothing Then
            ' A caller-supplied connection is only dropped from this helper, not disposed.
            If (isMyConnection) Then
                odbcConnection.Dispose()
            End If
            odbcConnection = Nothing
        End If
    End Sub

    Public ReadOnly Property Connection As IDbConnection Implements IDbHelper.Connection
        Get
            Return odbcConnection
        End Get
    End Property

    Public ReadOnly Property Transaction As IDbTransaction Implements IDbHelper.Transaction
        Get
            Return odbcTransaction
        End Get
    End Property

    Public ReadOnly Property SelectCommand As IDbCommand Implements IDbHelper.SelectCommand
        Get
            Return odbcSelectCommand
        End Get
    End Property

    Public ReadOnly Property UpdateCommand As IDbCommand Implements IDbHelper.UpdateCommand
        Get
            Return odbcUpdateCommand
        End Get
    End Property

    Public ReadOnly Property InsertCommand As IDbCommand Implements IDbHelper.InsertCommand
        Get
            Return odbcInsertCommand
        End Get
    End Property

    Public ReadOnly Property DeleteCommand As IDbCommand Implements IDbHelper.DeleteCommand
        Get
            Return odbcDeleteCommand
        End Get
    End Property

    Public ReadOnly Property DataAdapter As IDbDataAdapter Implements IDbHelper.DataAdapter
        Get
            Return odbcDataAdapter
        End Get
    End Property

    Private Sub Init()
        ' All commands are created from this connection, so they run on it and can join its
        ' transaction.
        odbcSelectCommand = odbcConnection.CreateCommand()
        odbcSelectCommand.CommandTimeout = 120
        odbcInsertCommand = odbcConnection.CreateCommand()
        odbcUpdateCommand = odbcConnection.CreateCommand()
        odbcDeleteCommand = odbcConnection.CreateCommand()

        ' The adapter holds the same command objects, so the Prepare methods that rewrite them
        ' change what Fill and Update execute.
        odbcDataAdapter = New OdbcDataAdapter()
        odbcDataAdapter.SelectCommand = odbcSelectCommand
        odbcDataAdapter.InsertCommand = odbcInsertCommand
        odbcDataAdapter.UpdateCommand = odbcUpdateCommand
        odbcDataAdapter.DeleteCommand = odbcDeleteCommand
    End Sub

    Public Function OpenConnection() As Boolean Implements IDbHelper.OpenConnection
        ' Returns True only when this call did the opening; a connection in any other state is
        ' left alone and yields False, which callers use to decide whether to close it afterwards.
        If (odbcConnection.State = ConnectionState.Closed) Then
            odbcConnection.Open()
            Return True
        End If
        Return False
    End Function

    Public Sub CloseConnection() Implements IDbHelper.CloseConnection
        Try
            ' Resets the transaction flag even if Close fails; any exception from Close is
            ' swallowed.
            transactionOpenedConnection = False
            If (odbcConnection.State <> ConnectionState.Closed) Then
                odbcConnection.Close()
            End If
        Catch

        End Try
    End Sub

    Public Function BeginTransaction() As IDbTransaction Implements IDbHelper.BeginTransaction
        ' Remembers whether opening happened here, so a connection that was already open is not
        ' closed by commit or rollback.
        transactionOpenedConnection = OpenConnection()
        odbcTransaction = odbcConnection.BeginTransaction(System.Data.IsolationLevel.ReadUncommitted)
        ' An ODBC command run on a connection with a pending transaction must carry that
        ' transaction, so every command is attached.
        odbcSelectCommand.Transaction = odbcTransaction
        odbcInsertCommand.Transaction = odbcTransaction
        odbcUpdateCommand.Transaction = odbcTransaction
        odbcDeleteCommand.Transaction = odbcTransaction
        Return odbcTransaction
    End Function

    Public Sub CommitTransaction() Implements IDbHelper.CommitTransaction
        ' The connection is closed only if BeginTransaction opened it; otherwise it stays open for
        ' the caller.
        odbcTransaction.Commit()
        If (transactionOpenedConnection) Then
            CloseConnection()
        End If
    End Sub

    Public Sub RollbackTransaction() Implements IDbHelper.RollbackTransaction
        Try
            ' A failed rollback is swallowed, and the connection is still closed in Finally when
            ' BeginTransaction opened it.
            odbcTransaction.Rollback()
        Catch

        Finally
            If (transactionOpenedConnection) Then
                CloseConnection()
            End If
        End Try
    End Sub

    Public Sub Update(ByVal dataTable As DataTable) Implements IDbHelper.Update
        ' Statements are rebuilt from the table each time, so the table's TableName must be the
        ' database table name and its PrimaryKey must be set for update and delete to find rows.
        PrepareUpdateCommand(dataTable)
        PrepareInsertCommand(dataTable)
        PrepareDeleteCommand(dataTable)
        odbcDataAdapter.Update(dataTable)
    End Sub

    Public Sub Update(ByVal dataRows() As DataRow) Implements IDbHelper.Update
        ' A Nothing or empty array does nothing; otherwise the commands are built from the first
        ' row's table, so all rows are expected to belong to that table.
        If Not dataRows Is Nothing AndAlso dataRows.Length > 0 Then
            Dim dataTable As DataTable = dataRows(0).Table
            PrepareUpdateCommand(dataTable)
            PrepareInsertCommand(dataTable)
            PrepareDeleteCommand(dataTable)
            odbcDataAdapter.Update(dataRows)
        End If
    End Sub

    ''' <summary>
    ''' Execute single value query to database. Optionally one can pass parameters supported by the given DB. 
    ''' </summary>
    ''' <param name="odbc">oDBC string</param>
    ''' <param name="params">optional parameters</param>
    ''' <returns>value</returns>
    Public Function ExecuteScalar(ByVal odbc As String, ParamArray params() As Object) As Object Implements IDbHelper.ExecuteScalar
        Dim connectionOpened As Boolean

        Try
            ' Inside a transaction the connection is already open, so this returns False and the
            ' Finally block leaves it open.
            connectionOpened = OpenConnection()
            PrepareSelectCommand(odbc, params)
            Return odbcSelectCommand.ExecuteScalar()
        Catch ex As Exception
            Throw ex
        Finally
            If (connectionOpened) Then CloseConnection()
        End Try
    End Function

    Public Overloads Function ExecuteNonQuery(ByVal odbc As String, ParamArray params() As Object) As Integer Implements IDbHelper.ExecuteNonQuery
        Dim connectionOpened As Boolean

        Try
            connectionOpened = OpenConnection()
            ' Runs through the shared select command, so the statement need not be a query and any
            ' earlier select setup is overwritten.
            PrepareSelectCommand(odbc, params)
            Return odbcSelectCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            If (connectionOpened) Then CloseConnection()
        End Try
    End Function

    Public Overloads Function ExecuteNonQuery(command As IDbCommand) As Integer Implements IDbHelper.ExecuteNonQuery
        Dim connectionOpened As Boolean

        Try
            ' Only the helper's own connection is opened; the command runs as given, so it must
            ' use this connection to benefit.
            connectionOpened = OpenConnection()
            Return command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            If (connectionOpened) Then CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' Load data table from the given SELECT statement.
    ''' </summary>
    ''' <param name="odbc">string</param>
    ''' <param name="fillSchema">Get schema information</param>
    ''' <param name="params">Parameters</param>
    ''' <returns>DataTable</returns>
    Public Function LoadDataTable(ByVal odbc As String, ByVal fillSchema As Boolean, ParamArray params() As Object) As DataTable Implements IDbHelper.LoadDataTable
        Dim dt As New DataTable()
        ' Without a transaction the adapter opens and closes a closed connection itself during
        ' Fill, so no explicit open is needed.
        FillDataTable(dt, odbc, fillSchema, params)
        Return dt
    End Function

    ''' <summary>
    ''' Fill data table from the given SELECT statement.
    ''' </summary>
    ''' <param name="dt">DataTable</param>
    ''' <param name="odbc">String</param>
    ''' <param name="fillSchema">Get schema information</param>
    ''' <param name="params">Parameters</param>
    Public Sub FillDataTable(ByVal dt As DataTable, ByVal odbc As String, ByVal fillSchema As Boolean, ParamArray params() As Object) Implements IDbHelper.FillDataTable
        PrepareSelectCommand(odbc, params)

        If fillSchema Then
            ' FillSchema adds columns, keys and auto-increment flags from the source before rows
            ' are loaded, and CheckSchema then adjusts the auto-increment columns.
            odbcDataAdapter.FillSchema(dt, SchemaType.Source)
            CheckSchema(dt)
        End If

        odbcDataAdapter.Fill(dt)
    End Sub

    ''' <summary>
    ''' Fill dataset table from the given SELECT statement.
    ''' </summary>
    ''' <param name="ds">DataSet</param>
    ''' <param name="odbc">String</param>
    ''' <param name="fillSchema">Get schema information</param>
    ''' <param name="params">Parameters</param>
    Public Sub FillDataSet(ByVal ds As DataSet, ByVal odbc As String, ByVal fillSchema As Boolean, ParamArray params() As Object)
        PrepareSelectCommand(odbc, params)

        If fillSchema Then
            ' Unlike FillDataTable, the schema here is not passed through CheckSchema, so
            ' auto-increment seeds keep the values read from the source.
            odbcDataAdapter.FillSchema(ds, SchemaType.Source)
        End If

        odbcDataAdapter.Fill(ds)
    End Sub

    Public Sub FillDataTable(ByVal dt As DataTable) Implements IDbHelper.FillDataTable
        ' Re-runs whatever the select command currently holds, typically the statement set by the
        ' last FillDataTable or LoadDataTable.
        odbcDataAdapter.Fill(dt)
    End Sub

    Public Sub FillSchema(ByVal dt As DataTable, ByVal sql As String, ParamArray params() As Object) Implements IDbHelper.FillSchema
        PrepareSelectCommand(sql, params)
        odbcDataAdapter.FillSchema(dt, SchemaType.Source)
        CheckSchema(dt)
    End Sub

    Public Sub AddParameter(ByVal command As IDbCommand, ByVal paramName As String, ByVal paramType As DbType, ByVal paramSize As Integer, ByVal paramDirection As ParameterDirection, ByVal paramValue As Object) Implements IDbHelper.AddParameter
        ' The created parameter is assigned to an OdbcParameter, so the command is expected to be
        ' an ODBC command.
        Dim p As OdbcParameter = command.CreateParameter()
        p.ParameterName = paramName
        p.Direction = paramDirection
        p.DbType = paramType
        ' A size of zero or less leaves Size unset.
        If (paramSize > 0) Then p.Size = paramSize
        ' Only Nothing leaves Value unset.
        If (paramValue IsNot Nothing) Then p.Value = paramValue
        command.Parameters.Add(p)
    End Sub

    ''' <summary>
    ''' Prepares the select command with the given statement and parameters.
    ''' </summary>
    ''' <param name="sql">String</param>
    ''' <param name="params">Parameters</param>
    Private Sub PrepareSelectCommand(ByVal sql As String, ParamArray params() As Object)
        ' Clearing first keeps parameters from the previous call from being bound to the new
        ' statement.
        odbcSelectCommand.Parameters.Clear()
        odbcSelectCommand.CommandType = CommandType.Text
        odbcSelectCommand.CommandText = sql

        If Not params Is Nothing Then
            ' Values bind by position to the "?" marks in the text; the name is ignored by ODBC.
            ' Example: "select * from T where a=? and b=?" with (5, Nothing) binds 5 and
            ' DBNull.Value.
            For i As Integer = 0 To params.Length - 1
                odbcSelectCommand.Parameters.AddWithValue("?", GetForParam(params(i)))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Prepares the update command for the given data table. Column mappings are set to DataTable
    ''' </summary>
    ''' <param name="dataTable">DataTable</param>
    Private Sub PrepareUpdateCommand(ByVal dataTable As DataTable)
        Dim param As IDataParameter
        Dim paramName As String
        Dim origParams As String = ""
        Dim updateStatement As String = "update [" & dataTable.TableName & "] set "
        Dim sep As String = ""

        odbcUpdateCommand.Parameters.Clear()
        odbcUpdateCommand.CommandType = CommandType.Text
        odbcUpdateCommand.CommandText = ""

        'SET
        For Each col As DataColumn In dataTable.Columns
            ' Hidden and auto-increment columns are left out of SET; key columns that are not
            ' auto-increment are written with their current value.
            If col.ColumnMapping <> MappingType.Hidden AndAlso Not col.AutoIncrement Then
                paramName = "?"
                param = odbcUpdateCommand.CreateParameter()
                param.ParameterName = paramName
                param.SourceColumn = col.ColumnName

                ' String and byte array columns get an explicit type and size; other columns keep
                ' the parameter's defaults.
                SetOdbcDbType(DirectCast(param, OdbcParameter), col)
                odbcUpdateCommand.Parameters.Add(param)

                updateStatement = updateStatement & sep & "[" & col.ColumnName & "]" & "=" & paramName
                sep = ","
            End If
        Next

        'WHERE
        For Each col As DataColumn In dataTable.PrimaryKey
            param = odbcUpdateCommand.CreateParameter()
            paramName = "?"
            param.ParameterName = paramName
            param.SourceColumn = col.ColumnName
            param.SourceVersion = DataRowVersion.Original
            odbcUpdateCommand.Parameters.Add(param)

            If Not origParams = "" Then origParams = origParams + " and "
            origParams = origParams & "[" & col.ColumnName & "]" & "=" & paramName
        Next

        ' Parameters are positional. The SET parameters are added before the key parameters, the
        ' same order their placeholders appear in the text. The key parameters bind the Original
        ' row version, so a row whose key was edited is still found. Example: "update [T] set
        ' [Name]=?,[Qty]=? where [Id]=?".
        updateStatement = updateStatement & " where " & origParams
        odbcUpdateCommand.CommandText = updateStatement

    End Sub

    ''' <summary>
    ''' Prepares the insert command for the given data table. Column mappings are set to DataTable
    ''' </summary>
    ''' <param name="dataTable">DataTable</param>
    Private Sub PrepareInsertCommand(ByVal dataTable As DataTable)
        Dim param As IDataParameter
        Dim paramName As String
        Dim insertStatement As String = "insert into [" & dataTable.TableName & "]"
        Dim columns As String = ""
        Dim values As String = ""

        Dim sep As String = ""
        Dim selIdent As String = ""

        odbcInsertCommand.Parameters.Clear()
        odbcInsertCommand.CommandType = CommandType.Text
        odbcInsertCommand.CommandText = ""

        ' Example for columns Id (auto-increment), Name and Qty: "insert into [T] ([Name],[Qty])
        ' values (?,?);select [Id],[Name],[Qty] from [T] where [Id]=@@IDENTITY".
        For Each col As DataColumn In dataTable.Columns
            If col.ColumnMapping <> MappingType.Hidden Then
                ' Auto-increment columns are not inserted; their value comes from the database,
                ' and if several exist only the last one is kept for the follow-up select.
                If Not col.AutoIncrement Then
                    paramName = "?"
                    param = odbcInsertCommand.CreateParameter
                    param.ParameterName = paramName
                    param.SourceColumn = col.ColumnName

                    SetOdbcDbType(DirectCast(param, OdbcParameter), col)
                    odbcInsertCommand.Parameters.Add(param)

                    columns = columns & sep & "[" & col.ColumnName & "]"
                    values = values & sep & paramName

                    sep = ","
                Else
                    selIdent = "[" & col.ColumnName & "]"
                End If
            End If
        Next

        insertStatement = insertStatement & " (" & columns & ") values (" & values & ")"
        ' The trailing select returns the new row by its generated identity, so the adapter can
        ' copy the database values, including the new key, back into the DataRow.
        If (selIdent.Length > 0) Then
            ' sep is "," only when at least one column was inserted, which keeps the select list
            ' valid when the identity is the sole column.
            insertStatement = insertStatement & ";select " & selIdent & sep & columns & " from [" & dataTable.TableName & "] where " & selIdent & "=@@IDENTITY"
        End If
        odbcInsertCommand.CommandText = insertStatement
    End Sub

    ''' <summary>
    ''' Prepares the delete command for the given data table. Column mappings are set to DataTable
    ''' </summary>
    ''' <param name="dataTable">DataTable</param>
    Private Sub PrepareDeleteCommand(ByVal dataTable As DataTable)
        Dim param As IDataParameter
        Dim paramName As String
        Dim origParams As String = ""
        Dim deleteStatement As String

        odbcDeleteCommand.Parameters.Clear()
        odbcDeleteCommand.CommandType = CommandType.Text
        odbcDeleteCommand.CommandText = ""

        ' Key values bind from the Original row version, which is the version a deleted row still
        ' holds. Example: a key of Id and Line gives "delete from [T] where [Id]=? and [Line]=?".
        For Each col As DataColumn In dataTable.PrimaryKey
            param = odbcDeleteCommand.CreateParameter()
            paramName = "?"
            param.ParameterName = paramName
            param.SourceColumn = col.ColumnName
            param.SourceVersion = DataRowVersion.Original
            odbcDeleteCommand.Parameters.Add(param)

            If Not origParams = "" Then origParams = origParams + " and "
            origParams = origParams & "[" & col.ColumnName & "]" & "=" & paramName
        Next

        deleteStatement = "delete from [" & dataTable.TableName & "] where " & origParams
        odbcDeleteCommand.CommandText = deleteStatement
    End Sub

    ''' <summary>
    ''' Prepares command property
    ''' </summary>
    ''' <param name="odbcParameter">OdbcParameter</param>
    ''' <param name="dataColumn">Reference data column</param>
    Private Sub SetOdbcDbType(ByVal odbcParameter As OdbcParameter, ByVal dataColumn As DataColumn)
        ' Matches on the full type name; only String and Byte() columns are handled, all others
        ' pass through unchanged.
        Select Case dataColumn.DataType.ToString()
            Case "System.String"
                ' Every string column ends up as DbType.String; Size is copied from MaxLength only
                ' when MaxLength is 8000 or less.
                If dataColumn.MaxLength > 8000 Then
                    odbcParameter.DbType = DbType.String
                Else
                    If dataColumn.MaxLength > 4000 Then
                        odbcParameter.DbType = DbType.String
                        odbcParameter.Size = dataColumn.MaxLength
                    Else
                        odbcParameter.DbType = DbType.String
                        odbcParameter.Size = dataColumn.MaxLength
                    End If
                End If
            Case "System.Byte[]"
                odbcParameter.DbType = DbType.Binary
        End Select
    End Sub


    ''' <summary>
    ''' Adjust max/min values
    ''' </summary>
    ''' <param name="dataTable">DataTable</param>
    Private Sub CheckSchema(ByVal dataTable As DataTable)
        For Each col As DataColumn In dataTable.Columns
            ' A seed and step of -1 give new rows keys -1, -2, -3 and so on, kept apart from the
            ' positive keys loaded from the database until the insert's select returns the real
            ' value.
            If col.AutoIncrement Then
                col.AutoIncrementStep = -1
                col.AutoIncrementSeed = -1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Nézd meg, hogy egy paraméternek "null"-t adtál-e át . Ha igen, akkor add vissza paraméterként a "DBNull.Value"-t, 
    ''' mert máskép lehet baj.
    ''' </summary>
    ''' <param name="v">egy paraméter</param>
    ''' <returns>a átírt paraméter</returns>
    Public Function GetForParam(ByVal v As Object) As Object
        ' A String or Date that compares equal to Nothing, its default value, is also sent as
        ' DBNull.Value; every other value, including other types' defaults, passes through
        ' unchanged.
        If (v Is Nothing) Then Return DBNull.Value
        If (TypeOf (v) Is String) Then
            If (v = Nothing) Then Return DBNull.Value
            Return v
        End If
        If (TypeOf (v) Is Date) Then
            If (v = Nothing) Then Return DBNull.Value
            Return v
        End If
        Return v
    End Function

End Class
