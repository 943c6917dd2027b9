' Wraps one ODBC connection with four reusable commands bound to a single OdbcDataAdapter, behind
' the IDbHelper interface. Queries and statements given as text all run through the select command
' with positional "?" parameters. Update regenerates the insert, update and delete text from a
' DataTable's schema and primary key, then lets the adapter write the changed rows. Each operation
' opens the connection only if it is closed and closes only what it opened, so a caller can keep
' it open across calls; transactions follow the same rule. Option Compare Text makes string
' comparisons in this file case-insensitive.
Option Compare Text

Imports System.Data.Odbc

Public Class OdbcHelper
    Implements IDisposable, IDbHelper

    Private odbcConnection As OdbcConnection
    Private odbcTransaction As OdbcTransaction
    Private odbcDataAdapter As OdbcDataAdapter
    Private odbcSelectCommand As OdbcCommand
    Private odbcInsertCommand As OdbcCommand
    Private odbcUpdateCommand As OdbcCommand
    Private odbcDeleteCommand As OdbcCommand

    ''' <summary>
    ''' False when the caller supplied the connection; Dispose then leaves that connection
    ''' undisposed.
    ''' </summary>
    Private isMyConnection As Boolean = True
    ''' <summary>
    ''' True only when BeginTransaction itself opened the connection, so commit and rollback close
    ''' it only in that case; CloseConnection resets it.
    ''' </summary>
    Private transactionOpenedConnection As Boolean = False

    ''' <summary>
    ''' Always throws, so every instance needs a connection or a connection string.
    ''' </summary>
    Public Sub New()
        Throw New Exception("Not implemented: Empty connection string")
    End Sub

    Public Sub New(ByVal odbcConn As OdbcConnection)
        isMyConnection = False
        odbcConnection = odbcConn
        Init()
    End Sub

    ''' <summary>
    ''' The helper owns this connection and disposes it, but does not open it here.
    ''' </summary>
    Public Sub New(ByVal connectionString As String)
        odbcConnection = New OdbcConnection()
        odbcConnection.ConnectionString = connectionString

        Init()
    End Sub

    ''' <summary>
    ''' Disposes the commands, the adapter and the transaction, but the connection only when it is
    ''' owned. Each field is set to Nothing, so a second call does nothing.
    ''' </summary>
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
            If isMyConnection Then
                odbcConnection.Dispose()
            End If

            odbcConnection = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Any change a caller makes to the insert, update or delete command is replaced by the next
    ''' Update, and every text query rewrites the select command.
    ''' </summary>
    Public ReadOnly Property Connection() As System.Data.IDbConnection Implements IDbHelper.Connection
        Get
            Return odbcConnection
        End Get
    End Property

    Public ReadOnly Property Transaction() As System.Data.IDbTransaction Implements IDbHelper.Transaction
        Get
            Return odbcTransaction
        End Get
    End Property

    Public ReadOnly Property SelectCommand() As System.Data.IDbCommand Implements IDbHelper.SelectCommand
        Get
            Return odbcSelectCommand
        End Get
    End Property

    Public ReadOnly Property UpdateCommand() As System.Data.IDbCommand Implements IDbHelper.UpdateCommand
        Get
            Return odbcUpdateCommand
        End Get
    End Property

    Public ReadOnly Property InsertCommand() As System.Data.IDbCommand Implements IDbHelper.InsertCommand
        Get
            Return odbcInsertCommand
        End Get
    End Property

    Public ReadOnly Property DeleteCommand() As System.Data.IDbCommand Implements IDbHelper.DeleteCommand
        Get
            Return odbcDeleteCommand
        End Get
    End Property

    Public ReadOnly Property DataAdapter() As System.Data.IDbDataAdapter Implements IDbHelper.DataAdapter
        Get
            Return odbcDataAdapter
        End Get
    End Property

    ''' <summary>
    ''' All four commands come from the same connection; only the select command gets a 120-second
    ''' timeout, and the others keep the provider default. The adapter's command slots point at
    ''' these same objects, which is why the Prepare methods rewrite them in place.
    ''' </summary>
    Private Sub Init()
        ' инициализация команд
        odbcSelectCommand = odbcConnection.CreateCommand()
        odbcSelectCommand.CommandTimeout = 120
        odbcInsertCommand = odbcConnection.CreateCommand()
        odbcUpdateCommand = odbcConnection.CreateCommand()
        odbcDeleteCommand = odbcConnection.CreateCommand()

        ' инициализация адаптера
        odbcDataAdapter = New OdbcDataAdapter()
        odbcDataAdapter.SelectCommand = odbcSelectCommand
        odbcDataAdapter.InsertCommand = odbcInsertCommand
        odbcDataAdapter.UpdateCommand = odbcUpdateCommand
        odbcDataAdapter.DeleteCommand = odbcDeleteCommand
    End Sub

    Public Function OpenConnection() As Boolean Implements IDbHelper.OpenConnection
        ' Any state other than Closed, Broken included, counts as open; the method then returns
        ' False without touching the connection.
        If odbcConnection.State = ConnectionState.Closed Then
            odbcConnection.Open()
            Return True
        End If

        ' открыто, значит открыто не нами
        Return False
    End Function

    Public Sub CloseConnection() Implements IDbHelper.CloseConnection
        Try
            ' Reset first so a later commit or rollback does not close the connection again;
            ' errors from Close are swallowed.
            transactionOpenedConnection = False

            If odbcConnection.State <> ConnectionState.Closed Then
                odbcConnection.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Function BeginTransaction() As System.Data.IDbTransaction Implements IDbHelper.BeginTransaction
        transactionOpenedConnection = OpenConnection()
        ' Uses ReadUncommitted isolation. All four commands get the transaction, because ADO.NET
        ' refuses to run a command without it on a connection that has a pending local
        ' transaction.
        odbcTransaction = odbcConnection.BeginTransaction(IsolationLevel.ReadUncommitted)

        odbcSelectCommand.Transaction = odbcTransaction
        odbcInsertCommand.Transaction = odbcTransaction
        odbcUpdateCommand.Transaction = odbcTransaction
        odbcDeleteCommand.Transaction = odbcTransaction

        Return odbcTransaction
    End Function

    Public Sub CommitTransaction() Implements IDbHelper.CommitTransaction
        odbcTransaction.Commit()

        If transactionOpenedConnection Then
            CloseConnection()
        End If
    End Sub

    Public Sub RollbackTransaction() Implements IDbHelper.RollbackTransaction
        Try
            ' A failed rollback is swallowed, and the Finally block still closes a connection that
            ' this transaction opened.
            odbcTransaction.Rollback()
        Catch ex As Exception
        Finally
            If transactionOpenedConnection Then
                CloseConnection()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The commands are rebuilt on each call, so schema changes are picked up. TableName must name
    ''' the database table, and PrimaryKey must be set because it supplies the WHERE clause for
    ''' update and delete. The adapter picks insert, update or delete for each row by its RowState.
    ''' </summary>
    Public Sub Update(ByVal dataTable As DataTable) Implements IDbHelper.Update
        PrepareUpdateCommand(dataTable)
        PrepareInsertCommand(dataTable)
        PrepareDeleteCommand(dataTable)

        odbcDataAdapter.Update(dataTable)
    End Sub

    Public Sub Update(ByVal dataRows() As DataRow) Implements IDbHelper.Update
        ' An empty or Nothing array does nothing. The commands come from the first row's table, so
        ' all rows must belong to that table.
        If Not dataRows Is Nothing AndAlso dataRows.Length > 0 Then
            Dim dataTable As DataTable = dataRows(0).Table

            PrepareUpdateCommand(dataTable)
            PrepareInsertCommand(dataTable)
            PrepareDeleteCommand(dataTable)

            odbcDataAdapter.Update(dataRows)
        End If
    End Sub

    Public Function ExecuteScalar(ByVal odbc As String, ByVal ParamArray params() As Object) As Object Implements IDbHelper.ExecuteScalar
        Dim connectionOpened As Boolean

        Try
            ' Runs on the shared select command, so inside a transaction it joins that
            ' transaction; the connection is closed only if this call opened it.
            connectionOpened = OpenConnection()

            PrepareSelectCommand(odbc, params)

            Return odbcSelectCommand.ExecuteScalar()
        Catch ex As Exception
            Throw ex
        Finally
            If connectionOpened Then
                CloseConnection()
            End If
        End Try
    End Function

    Public Function ExecuteNonQuery(ByVal odbc As String, ByVal ParamArray params() As Object) As Integer Implements IDbHelper.ExecuteNonQuery
        Dim connectionOpened As Boolean

        Try
            connectionOpened = OpenConnection()

            ' Statements reuse the select command, so FillDataTable(dt) afterwards would rerun
            ' this statement rather than the last query.
            PrepareSelectCommand(odbc, params)

            Return odbcSelectCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            If connectionOpened Then
                CloseConnection()
            End If
        End Try
    End Function

    Public Function ExecuteNonQuery(ByVal command As System.Data.IDbCommand) As Integer Implements IDbHelper.ExecuteNonQuery
        Dim connectionOpened As Boolean

        Try
            ' Only the helper's own connection is opened, so this matters only for a command
            ' created on that connection.
            connectionOpened = OpenConnection()

            Return command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            If connectionOpened Then
                CloseConnection()
            End If
        End Try
    End Function

    Public Function LoadDataTable(ByVal odbc As String, ByVal fillSchema As Boolean, ByVal ParamArray params() As Object) As DataTable Implements IDbHelper.LoadDataTable
        Dim dt As DataTable = New DataTable()
        FillDataTable(dt, odbc, fillSchema, params)

        Return dt
    End Function

    Public Sub FillDataTable(ByVal dt As DataTable, ByVal odbc As String, ByVal fillSchema As Boolean, ByVal ParamArray params() As Object) Implements IDbHelper.FillDataTable
        ' No connection handling is needed here, because Fill and FillSchema open a closed
        ' connection and close it again, and leave an open one open.
        PrepareSelectCommand(odbc, params)

        If fillSchema Then
            ' The schema is read and CheckSchema adjusts auto-increment columns before any row is
            ' added, so rows created locally get negative temporary keys.
            odbcDataAdapter.FillSchema(dt, SchemaType.Source)
            CheckSchema(dt)
        End If

        odbcDataAdapter.Fill(dt)
    End Sub

    Public Sub FillDataSet(ByVal ds As DataSet, ByVal odbc As String, ByVal fillSchema As Boolean, ByVal ParamArray params() As Object)
        PrepareSelectCommand(odbc, params)

        If fillSchema Then
            ' Unlike FillDataTable, this leaves auto-increment columns with the seed and step from
            ' the schema.
            odbcDataAdapter.FillSchema(ds, SchemaType.Source)
        End If

        odbcDataAdapter.Fill(ds)
    End Sub

    Public Sub FillDataTable(ByVal dt As DataTable) Implements IDbHelper.FillDataTable
        ' Reruns whatever text and parameters the select command last received, which suits
        ' refreshing a table.
        odbcDataAdapter.Fill(dt)
    End Sub

    Public Sub FillSchema(ByVal dt As DataTable, ByVal sql As String, ByVal ParamArray params() As Object) Implements IDbHelper.FillSchema
        PrepareSelectCommand(sql, params)
        ' Loads columns, keys and constraints but no rows.
        odbcDataAdapter.FillSchema(dt, SchemaType.Source)
        CheckSchema(dt)
    End Sub

    Public Sub AddParameter(ByVal command As System.Data.IDbCommand, ByVal paramName As String, ByVal paramType As System.Data.DbType, ByVal paramSize As Integer, ByVal paramDirection As System.Data.ParameterDirection, ByVal paramValue As Object) Implements IDbHelper.AddParameter
        ' The cast requires an OdbcCommand. Size is set only when positive and Value only when not
        ' Nothing, so an output parameter can be added with Nothing as its value.
        Dim param As OdbcParameter = command.CreateParameter()

        param.ParameterName = paramName
        param.Direction = paramDirection
        param.DbType = paramType

        If paramSize > 0 Then
            param.Size = paramSize
        End If

        If paramValue IsNot Nothing Then
            param.Value = paramValue
        End If

        command.Parameters.Add(param)
    End Sub


    Private Sub PrepareSelectCommand(ByVal sql As String, ByVal ParamArray params() As Object)
        ' Old parameters are cleared first. ODBC binds "?" markers by position, so params must
        ' follow marker order: ("select * from T where A=? and B=?", 5, "x") binds 5 to A and "x"
        ' to B. A params array of Nothing leaves no parameters.
        odbcSelectCommand.Parameters.Clear()
        odbcSelectCommand.CommandType = CommandType.Text
        odbcSelectCommand.CommandText = sql

        If params Is Nothing Then Return

        For i As Integer = 0 To params.Length - 1
            odbcSelectCommand.Parameters.AddWithValue("?", GetForParam(params(i)))
        Next
    End Sub

    Private Sub PrepareUpdateCommand(ByVal dataTable As DataTable)
        Dim param As IDataParameter = Nothing
        Dim name As String = Nothing
        Dim updateSql As String = "update [" & dataTable.TableName & "] set "
        Dim whereSql As String = ""
        Dim comma As String = ""

        odbcUpdateCommand.Parameters.Clear()
        odbcUpdateCommand.CommandType = CommandType.Text
        odbcUpdateCommand.CommandText = ""

        ' The SET list takes every column that is neither Hidden nor auto-increment, including
        ' non-auto key columns. For Id (auto-increment key), Name and Qty this gives update [T]
        ' set [Name]=?,[Qty]=? where [Id]=?, and parameters are added in that same order.
        For Each col As DataColumn In dataTable.Columns
            If col.ColumnMapping <> MappingType.Hidden AndAlso Not col.AutoIncrement Then
                name = "?"
                param = odbcUpdateCommand.CreateParameter()
                param.ParameterName = name
                param.SourceColumn = col.ColumnName
                SetOdbcDbType(param, col)
                odbcUpdateCommand.Parameters.Add(param)

                updateSql = updateSql + comma & "[" & col.ColumnName & "]" & "=" & name
                comma = ","
            End If
        Next

        For Each col As DataColumn In dataTable.PrimaryKey
            param = odbcUpdateCommand.CreateParameter()
            name = "?"
            param.ParameterName = name
            param.SourceColumn = col.ColumnName
            ' Binding the Original version lets a row whose key was edited still find its stored
            ' row.
            param.SourceVersion = DataRowVersion.Original
            odbcUpdateCommand.Parameters.Add(param)

            If whereSql <> "" Then
                whereSql = whereSql & " and "
            End If

            whereSql = whereSql & "[" & col.ColumnName & "]" & "=" & name
        Next

        updateSql = updateSql & " where " & whereSql

        odbcUpdateCommand.CommandText = updateSql
    End Sub

    Private Sub PrepareInsertCommand(ByVal dataTable As DataTable)
        Dim param As IDataParameter = Nothing
        Dim name As String = Nothing
        Dim sql As String = "insert into [" & dataTable.TableName & "]"
        Dim fields As String = ""
        Dim values As String = ""
        Dim comma As String = ""
        Dim idField As String = ""

        odbcInsertCommand.Parameters.Clear()
        odbcInsertCommand.CommandType = CommandType.Text
        odbcInsertCommand.CommandText = ""

        For Each col As DataColumn In dataTable.Columns
            If col.ColumnMapping <> MappingType.Hidden Then
                If Not col.AutoIncrement Then
                    name = "?"
                    param = odbcInsertCommand.CreateParameter()
                    param.ParameterName = name
                    param.SourceColumn = col.ColumnName
                    SetOdbcDbType(param, col)
                    odbcInsertCommand.Parameters.Add(param)

                    fields = fields & comma + "[" & col.ColumnName & "]"
                    values = values & comma & name
                    comma = ","
                Else
                    idField = "[" & col.ColumnName & "]"
                End If
            End If
        Next

        sql = sql & " (" & fields & ")" & " values (" & values & ")"

        ' The added select reads the new row back through @@IDENTITY, and the adapter copies its
        ' values into the DataRow, replacing the temporary negative key. Example: insert into [T]
        ' ([Name],[Qty]) values (?,?);select [Id],[Name],[Qty] from [T] where [Id]=@@IDENTITY.
        ' When no other column was inserted, comma is empty and the select lists only [Id].
        If idField.Length > 0 Then
            sql = sql & ";select " & idField & comma & fields & " from [" & dataTable.TableName & "] where " & idField & "=@@IDENTITY"
        End If

        odbcInsertCommand.CommandText = sql
    End Sub

    Private Sub PrepareDeleteCommand(dataTable As DataTable)
        Dim param As IDataParameter
        Dim paramName As String
        Dim whereSql As String = ""

        odbcDeleteCommand.Parameters.Clear()
        odbcDeleteCommand.CommandType = CommandType.Text
        odbcDeleteCommand.CommandText = ""

        ' Rows are matched only on the Original key values, so a delete does not depend on the
        ' other columns.
        For Each col As DataColumn In dataTable.PrimaryKey
            param = odbcDeleteCommand.CreateParameter()
            paramName = "?"
            param.ParameterName = paramName
            param.SourceColumn = col.ColumnName
            param.SourceVersion = DataRowVersion.Original
            odbcDeleteCommand.Parameters.Add(param)

            If whereSql <> "" Then
                whereSql = whereSql & " and "
            End If

            whereSql = whereSql & "[" & col.ColumnName & "]" & "=" & paramName
        Next

        Dim sql As String = "delete from [" & dataTable.TableName & "] where " & whereSql

        odbcDeleteCommand.CommandText = sql
    End Sub

    Private Sub SetOdbcDbType(ByVal odbcParameter As OdbcParameter, ByVal dataColumn As DataColumn)
        ' Strings get DbType.String with Size = MaxLength, except when MaxLength is over 8000,
        ' where no size is set. Byte arrays get DbType.Binary. Other types are left to inference
        ' from the value.
        Select Case dataColumn.DataType.ToString()
            ' Matches on the type's full name text, so only String and Byte() columns get an
            ' explicit type here.
            Case "System.String"
                If dataColumn.MaxLength > 8000 Then
                    odbcParameter.DbType = DbType.String
                ElseIf dataColumn.MaxLength > 4000 Then
                    odbcParameter.DbType = DbType.String
                    odbcParameter.Size = dataColumn.MaxLength
                Else
                    odbcParameter.DbType = DbType.String
                    odbcParameter.Size = dataColumn.MaxLength
                End If

            Case "System.Byte[]"
                odbcParameter.DbType = DbType.Binary
        End Select
    End Sub

    Private Sub CheckSchema(dataTable As DataTable)
        For Each col As DataColumn In dataTable.Columns
            If col.AutoIncrement Then
                ' Counting down from -1 gives locally added rows keys of -1, -2, -3 until the
                ' insert's read-back replaces them.
                col.AutoIncrementStep = -1
                col.AutoIncrementSeed = -1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Nothing becomes DBNull. Because v is Object, v = Nothing compares late-bound, so an empty
    ''' String and a Date equal to the default Date also become DBNull. GetForParam("") gives
    ''' DBNull.Value, while GetForParam("a") and GetForParam(0) return their argument unchanged.
    ''' </summary>
    Public Function GetForParam(ByVal v As Object) As Object
        ' для nullable и исправление ошибок (Convert.IsDBNull)
        Dim res As Object
        If v Is Nothing Then
            res = System.DBNull.Value
        Else
            If TypeOf v Is String Then
                If v = Nothing Then res = System.DBNull.Value Else res = v
            ElseIf TypeOf v Is DateTime Then
                If v = Nothing Then res = System.DBNull.Value Else res = v
            Else
                res = v
            End If
        End If
        Return res
    End Function

End Class
