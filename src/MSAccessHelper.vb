Option Compare Text

Imports System.Data.OleDb

''' <summary>
''' Wrapper class for OleDb/MSAccess
''' </summary>
''' <remarks>This is NOT guarantee to work flawlessly -- more testing and coding required!</remarks>
Public Class MSAccessHelper
    Implements IDbHelper, IDisposable
#Region "Private fields"
    ''' <summary>
    ''' Connection to database
    ''' </summary>
    Private mConnection As OleDbConnection
    ''' <summary>
    ''' Optional Transaction object
    ''' </summary>
    Private mTransaction As OleDbTransaction
    ''' <summary>
    ''' DataAdapter used for DB access
    ''' </summary>
    ''' <remarks>CRUD operations are handled by DataAdapter, not directly by commands</remarks>
    Private mDataAdapter As OleDbDataAdapter
    ''' <summary>
    ''' Command for SELECT operations
    ''' </summary>
    Private mSelectCommand As OleDbCommand
    ''' <summary>
    ''' Command for INSERT operations
    ''' </summary>
    Private mInsertCommand As OleDbCommand
    ''' <summary>
    ''' Command for UPDATE operations
    ''' </summary>
    Private mUpdateCommand As OleDbCommand
    ''' <summary>
    ''' Command for DELETE operations
    ''' </summary>
    Private mDeleteCommand As OleDbCommand
    ''' <summary>
    ''' Command for retrieving autonumber from database
    ''' </summary>
    Private mAutoNumberCommand As OleDbCommand
    ''' <summary>
    ''' Indicate if connection is to be disposed/closed (or it is under outside control)
    ''' </summary>
    Private mIsMyConnection As Boolean = True
    ''' <summary>
    ''' Indicate if connection needs to be closed by this component after each method
    ''' </summary>
    Private mTransactionOpenedConnection As Boolean = False
    ''' <summary>
    ''' Autonumber (autoincrement) field
    ''' </summary>
    ''' <remarks>Used with MSAccess database to copy identity value into parent DataTable</remarks>
    Private mAutoNumberFieldName As String = ""
#End Region
#Region "Constructors"
    ''' <summary>
    ''' Default constructor (not supported: no connection string)
    ''' </summary>
    Public Sub New()
        ' Always throws, because there is no connection string to build a connection from.
        Throw New System.Exception("Not implemented: Empty connection string")
    End Sub
    ''' <summary>
    ''' Constructor for external connection
    ''' </summary>
    ''' <param name="sqlConn">External connection</param>
    ''' <remarks>
    ''' Constructure ensures that this instance does not close/dispose connection object
    ''' and it does not open/close database connection for each command
    ''' </remarks>
    Public Sub New(ByVal sqlConn As System.Data.IDbConnection)
        ' Will not close connection per command
        mIsMyConnection = False
        ' Use external connection
        mConnection = CType(sqlConn, OleDbConnection)
        ' Initialize command objects
        Init()
    End Sub
    ''' <summary>
    ''' Constructor to use new connection
    ''' </summary>
    ''' <param name="connString">MSAccess connection string</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal connString As String)
        ' Creates new connection object defined by connection string
        mConnection = New OleDbConnection

        ' Set the connection ConnectionString property with the given string.
        mConnection.ConnectionString = connString

        ' Initialize command objects
        Init()
    End Sub
    ''' <summary>
    ''' Constructor to use new connection
    ''' </summary>
    ''' <param name="dbFile">MSAccess database file name</param>
    ''' <param name="user">User name for database</param>
    ''' <param name="psw">Password for database</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal dbFile As String, _
                   ByVal user As String, _
                   ByVal psw As String)
        ' Creates new connection object defined by connection string
        mConnection = New OleDbConnection
        ' Set the connection ConnectionString property with the given string.
        mConnection.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;" & _
                                 "Data Source=" & dbFile & ";" & _
                                 "Jet OLEDB:Database Password=" & psw & ";" & _
                                 "Persist Security Info=True"

        Init()
    End Sub
#End Region
#Region "Destructor"
    ''' <summary>
    ''' Destructor
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub IDispose_Dispose() Implements System.IDisposable.Dispose
        ' Commands and the adapter are released before the transaction and the connection they
        ' refer to.
        If Not mSelectCommand Is Nothing Then
            mSelectCommand.Dispose()
            mSelectCommand = Nothing
        End If
        If Not mUpdateCommand Is Nothing Then
            mUpdateCommand.Dispose()
            mUpdateCommand = Nothing
        End If
        If Not mInsertCommand Is Nothing Then
            mInsertCommand.Dispose()
            mInsertCommand = Nothing
        End If
        If Not mDeleteCommand Is Nothing Then
            mDeleteCommand.Dispose()
            mDeleteCommand = Nothing
        End If
        If Not mAutoNumberCommand Is Nothing Then
            mAutoNumberCommand.Dispose()
            mAutoNumberCommand = Nothing
        End If
        If Not mDataAdapter Is Nothing Then
            mDataAdapter.Dispose()
            mDataAdapter = Nothing
        End If
        If Not mTransaction Is Nothing Then
            mTransaction.Dispose()
            mTransaction = Nothing
        End If
        ' A connection passed in from outside is never disposed, only released, because its owner
        ' still uses it.
        If Not mConnection Is Nothing Then
            ' Close all connections
            If mIsMyConnection Then
                ' Then:
                ' Connection is under our control
                ' We must close all connections
                mConnection.Dispose()
            End If
            mConnection = Nothing
        End If
    End Sub
#End Region
#Region "Properties"
    ''' <summary>
    ''' Connection object
    ''' </summary>
    Public ReadOnly Property Connection() As System.Data.IDbConnection Implements IDbHelper.Connection
        Get
            Return mConnection
        End Get
    End Property
    ''' <summary>
    ''' Transaction object (if any)
    ''' </summary>
    Public ReadOnly Property Transaction() As System.Data.IDbTransaction Implements IDbHelper.Transaction
        Get
            Return mTransaction
        End Get
    End Property
    ''' <summary>
    ''' SelectCommand object
    ''' </summary>
    Public ReadOnly Property SelectCommand() As System.Data.IDbCommand Implements IDbHelper.SelectCommand
        Get
            Return mSelectCommand
        End Get
    End Property
    ''' <summary>
    ''' UpdateCommand object
    ''' </summary>
    Public ReadOnly Property UpdateCommand() As System.Data.IDbCommand Implements IDbHelper.UpdateCommand
        Get
            Return mUpdateCommand
        End Get
    End Property
    ''' <summary>
    ''' InsertCommand object
    ''' </summary>
    Public ReadOnly Property InsertCommand() As System.Data.IDbCommand Implements IDbHelper.InsertCommand
        Get
            Return mInsertCommand
        End Get
    End Property
    ''' <summary>
    ''' DeleteCommand object
    ''' </summary>
    Public ReadOnly Property DeleteCommand() As System.Data.IDbCommand Implements IDbHelper.DeleteCommand
        Get
            Return mDeleteCommand
        End Get
    End Property
    Public ReadOnly Property DataAdapter() As System.Data.IDbDataAdapter Implements IDbHelper.DataAdapter
        Get
            Return mDataAdapter
        End Get
    End Property
#End Region
#Region "Init"
    ''' <summary>
    ''' Creates command and adapter objects
    ''' </summary>
    Private Sub Init()
        ' Creates a command object
        mSelectCommand = mConnection.CreateCommand
        mInsertCommand = mConnection.CreateCommand
        mUpdateCommand = mConnection.CreateCommand
        mDeleteCommand = mConnection.CreateCommand
        ' One adapter holds all four commands. The Update methods rebuild the insert, update and
        ' delete commands for each table before saving.
        mDataAdapter = New OleDbDataAdapter
        ' Populate all commands to dataAdapter
        mDataAdapter.SelectCommand = mSelectCommand
        mDataAdapter.InsertCommand = mInsertCommand
        mDataAdapter.UpdateCommand = mUpdateCommand
        mDataAdapter.DeleteCommand = mDeleteCommand

        ' Setup command for getting autonumber
        mAutoNumberCommand = mConnection.CreateCommand
        mAutoNumberCommand.CommandType = CommandType.Text
        ' @@IDENTITY returns the last autonumber generated on this connection, so this command
        ' must run on the same connection as the insert.
        mAutoNumberCommand.CommandText = "SELECT @@IDENTITY"

        ' Handle autonumbers
        AddHandler mDataAdapter.RowUpdated, AddressOf OnRowUpdated
    End Sub
#End Region
#Region "Connection/Transaction"
    ''' <summary>
    ''' Open connection
    ''' </summary>
    ''' <returns>True if connection is opened by this call (not already open)</returns>
    Function OpenConnection() As Boolean Implements IDbHelper.OpenConnection
        ' Returns True only when this call opened the connection. Callers close the connection
        ' only in that case, so a connection opened by an outside caller or by BeginTransaction
        ' stays open across calls.
        If mConnection.State = ConnectionState.Closed Then
            mConnection.Open()
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Close connection
    ''' </summary>
    Sub CloseConnection() Implements IDbHelper.CloseConnection
        ' Resets the flag before closing. Any exception from Close is swallowed, so the caller is
        ' never told whether Close succeeded.
        Try
            ' Indicate that next command will open connection
            mTransactionOpenedConnection = False
            ' Close connection only if it is not closed
            If mConnection.State <> ConnectionState.Closed Then
                mConnection.Close()
            End If
        Catch
            ' Don't care, but in general this is not very good solution
            ' (what if we need information if closing connection was successful or not?)

            ' Note: Current solution is fix to weird error with MSAccess connections.
            ' Maybe connection closing seems to give an error if other thread has connection
            ' allready made and if we're closing unsuccessful one...
            ' ... You should maybe look what causes the error, might be something important!... 
        End Try
    End Sub
    ''' <summary>
    ''' Begin transaction
    ''' </summary>
    Function BeginTransaction() As System.Data.IDbTransaction Implements IDbHelper.BeginTransaction
        ' Indicate that next command will open connection (and close it)
        mTransactionOpenedConnection = OpenConnection()
        ' Start database transaction
        mTransaction = mConnection.BeginTransaction
        ' Add transaction object to all commands
        mSelectCommand.Transaction = mTransaction
        ' Once a transaction is pending on an OleDb connection, every command run on it must carry
        ' that transaction. This includes the @@IDENTITY command used during Update.
        mInsertCommand.Transaction = mTransaction
        mUpdateCommand.Transaction = mTransaction
        mDeleteCommand.Transaction = mTransaction
        mAutoNumberCommand.Transaction = mTransaction
        ' Return transaction object
        Return mTransaction
    End Function
    ''' <summary>
    ''' Commit transaction
    ''' </summary>
    Sub CommitTransaction() Implements IDbHelper.CommitTransaction
        '  Commit transaction
        mTransaction.Commit()
        ' Close connection if it was opened by this instance
        If mTransactionOpenedConnection Then
            ' Closes only when BeginTransaction opened the connection; a connection that was
            ' already open stays open.
            CloseConnection()
        End If
    End Sub
    ''' <summary>
    ''' Rollback transaction
    ''' </summary>
    Sub RollbackTransaction() Implements IDbHelper.RollbackTransaction
        ' Errors from Rollback are swallowed. The Finally block still closes a connection that
        ' BeginTransaction opened.
        Try
            ' Try to rollback transaction
            mTransaction.Rollback()
        Catch
            ' Rollback fails (should we inform user or is this silent?)
            '(currently need for silent rollback, to work properly still try close connection.)
        Finally
            ' Close connection if it was opened by this instance
            If mTransactionOpenedConnection Then
                CloseConnection()
            End If
        End Try
    End Sub
#End Region
#Region "Data usage"
    Sub Update(ByVal dataTable As System.Data.DataTable) Implements IDbHelper.Update
        ' Prepare dataAdapter for updating database based on this datatable
        PrepareUpdateCommand(dataTable)
        ' The insert command must be prepared before mDataAdapter.Update runs, because preparing
        ' it sets mAutoNumberFieldName, which OnRowUpdated needs. All three commands are rebuilt
        ' on every call, so one instance can save different tables in turn.
        PrepareInsertCommand(dataTable)
        PrepareDeleteCommand(dataTable)
        ' Updates data
        mDataAdapter.Update(dataTable)
    End Sub
    Public Sub Update(ByVal dataRows() As System.Data.DataRow) Implements IDbHelper.Update
        ' Updates database based on given datarows (all rows must have the same table reference!)
        If (Not (dataRows Is Nothing)) AndAlso (dataRows.Length > 0) Then
            ' Commands are built from the first row's table only. A Nothing or empty array does
            ' nothing.
            Dim dataTable As System.Data.DataTable = dataRows(0).Table
            ' Prepare dataAdapter for updating database based on this datatable
            PrepareUpdateCommand(dataTable)
            PrepareInsertCommand(dataTable)
            PrepareDeleteCommand(dataTable)
            ' Updates data
            mDataAdapter.Update(dataRows)
        End If
    End Sub
#End Region
#Region "Execute commands"
    ''' <summary>
    ''' Executes sql command and returns first column of first row
    ''' </summary>
    ''' <param name="sql">Sql command</param>
    ''' <param name="par">Arguments</param>
    Function ExecuteScalar(ByVal sql As String, ByVal ParamArray par() As Object) As Object Implements IDbHelper.ExecuteScalar
        Dim ret As Object
        Dim connectionOpened As Boolean = False
        ' Select and Fill work without this, because the adapter opens and closes the connection
        ' itself. A direct ExecuteScalar needs an open connection.
        Try
            ' Open connection
            connectionOpened = OpenConnection()
            ' Prepare command object
            PrepareSelectCommand(sql, par)
            ' Return value
            ret = mSelectCommand.ExecuteScalar
        Catch ex As Exception
            ' In error situations we throw it back to caller
            Throw ex
        Finally
            ' Close connection if it was opened by this instance
            If connectionOpened Then
                CloseConnection()
            End If
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Executes sql command and returns affected rows
    ''' </summary>
    ''' <param name="sql">Sql command</param>
    ''' <param name="par">Arguments</param>
    Function ExecuteNonQuery(ByVal sql As String, ByVal ParamArray par() As Object) As Integer Implements IDbHelper.ExecuteNonQuery
        ' Reuses mSelectCommand. Any statement run here becomes the SQL that the one-argument
        ' FillDataTable runs on its next refresh.
        Dim ret As Integer
        Dim connectionOpened As Boolean = False
        Try
            ' Open connection
            connectionOpened = OpenConnection()
            ' Prepare command object
            PrepareSelectCommand(sql, par)
            ' Return value
            ret = mSelectCommand.ExecuteNonQuery
        Catch ex As Exception
            ' In error situations we throw it back to caller
            Throw ex
        Finally
            ' Close connection if it was opened by this instance
            If connectionOpened Then
                CloseConnection()
            End If
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' The given command must already be bound to this connection, and to the current transaction
    ''' if one is open. This method only opens the connection around it.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal command As System.Data.IDbCommand) As Integer Implements IDbHelper.ExecuteNonQuery
        Dim ret As Integer
        Dim connectionOpened As Boolean = False
        Try
            ' Open connection
            connectionOpened = OpenConnection()
            ' Return value
            ret = command.ExecuteNonQuery
        Catch ex As Exception
            ' In error situations we throw it back to caller
            Throw ex
        Finally
            ' Close connection if it was opened by this instance
            If connectionOpened Then
                CloseConnection()
            End If
        End Try
        Return ret
    End Function
#End Region
#Region "DataTable/Schema"
#Region "Data retrieval"
    ''' <summary>
    ''' Loads datatable
    ''' </summary>
    ''' <param name="sql">Sql command</param>
    ''' <param name="fillSchema">If true then schema information will be requested</param>
    ''' <param name="par">Parameters</param>
    ''' <returns>New dataTable object</returns>
    ''' <remarks>If schema is retrieved then different datatypes can be used efficiently!</remarks>
    Function LoadDataTable(ByVal sql As String, ByVal fillSchema As Boolean, ByVal ParamArray par() As Object) As System.Data.DataTable Implements IDbHelper.LoadDataTable
        ' Creates datatable
        Dim dt As DataTable = New DataTable()
        ' Fill existing datatable
        FillDataTable(dt, sql, fillSchema, par)
        Return dt
    End Function
    ''' <summary>
    ''' Fill existing datatable
    ''' </summary>
    ''' <param name="dt">Existing datatable object</param>
    ''' <param name="sql">Sql command</param>
    ''' <param name="fillSchema">If true then schema information will be requested</param>
    ''' <param name="par">Parameters</param>
    ''' <remarks>If schema is retrieved then different datatypes can be used efficiently!</remarks>
    Public Sub FillDataTable(ByVal dt As System.Data.DataTable, ByVal sql As String, ByVal fillSchema As Boolean, ByVal ParamArray par() As Object) Implements IDbHelper.FillDataTable
        ' Prepare dataAdapter for this sql
        PrepareSelectCommand(sql, par)
        ' Check if we need to fill schema information
        If fillSchema Then
            ' SchemaType.Source keeps the database column names and marks primary key and
            ' autoincrement columns. Update and delete depend on these to build their WHERE
            ' clauses and to find the autonumber column.
            mDataAdapter.FillSchema(dt, SchemaType.Source)
            ' Need to check schema for few known bugs!
            CheckSchema(dt)
        End If
        ' Fill table
        mDataAdapter.Fill(dt)
    End Sub
    ''' <summary>
    ''' Refresh datatable (without changing schema information)
    ''' </summary>
    ''' <param name="dt">Existing datatable object</param>
    ''' <remarks>
    '''     Normally same sql data is used in beginning and
    '''     therefore same sql data can be used to refresh it.
    ''' </remarks>
    Public Sub FillDataTable(ByVal dt As System.Data.DataTable) Implements IDbHelper.FillDataTable
        ' Fill existing datatable
        mDataAdapter.Fill(dt)
    End Sub
    ''' <summary>
    ''' Retrieve schema information
    ''' </summary>
    ''' <param name="dt">Existing datatable object</param>
    ''' <param name="sql">Sql command</param>
    ''' <param name="par">Parameters</param>
    ''' <remarks></remarks>
    Public Sub FillSchema(ByVal dt As System.Data.DataTable, ByVal sql As String, ByVal ParamArray par() As Object) Implements IDbHelper.FillSchema
        ' Prepare dataAdapter for this sql
        PrepareSelectCommand(sql, par)
        ' Fill schema information only
        mDataAdapter.FillSchema(dt, SchemaType.Source)
        ' Need to check schema for few known bugs!
        CheckSchema(dt)
    End Sub
    Public Function LoadSchemaExtended(ByVal tableName As String) As System.Data.DataTable
        Dim dt As DataTable
        Dim connectionOpened As Boolean = False
        ' GetOleDbSchemaTable needs an open connection, unlike Fill. The restriction order is
        ' catalog, schema, table, column; Nothing leaves a level unfiltered, so the result has one
        ' row per column of tableName.
        Try
            ' Open connection
            connectionOpened = OpenConnection()
            ' Fill table
            dt = mConnection.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, tableName, Nothing})
        Catch ex As Exception
            ' In error situations we throw it back to caller
            Throw ex
        Finally
            ' Close connection if it was opened by this instance
            If connectionOpened Then
                CloseConnection()
            End If
        End Try
        Return dt
    End Function
#End Region
#Region "Parameters"
    ''' <summary>
    ''' The command must be an OleDbCommand; otherwise TryCast yields Nothing and creating the
    ''' parameter fails.
    ''' </summary>
    Sub AddParameter(ByVal command As System.Data.IDbCommand, ByVal paramName As String, ByVal paramType As DbType, ByVal paramSize As Integer, ByVal paramDirection As ParameterDirection, ByVal paramValue As Object) Implements IDbHelper.AddParameter
        ' Declare a sqlParameter object
        Dim sqlParameter As OleDbParameter

        ' Create a parameter
        sqlParameter = TryCast(command, OleDbCommand).CreateParameter

        ' Populate information to sqlParameter (name and direction)
        sqlParameter.ParameterName = paramName
        sqlParameter.Direction = paramDirection
        ' Set string as VarChar type (without Unicode support)
        ' Set DateTime as Date type  (without time information)
        If paramType = DbType.DateTime Then
            sqlParameter.OleDbType = OleDbType.Date
        ElseIf paramType = DbType.String Then
            sqlParameter.OleDbType = OleDbType.VarChar
        ElseIf paramType = DbType.Object AndAlso TypeOf (paramValue) Is DateTime Then
            ' PrepareSelectCommand passes every value as DbType.Object, so DateTime values are
            ' caught here by their runtime type and bound as Date.
            sqlParameter.OleDbType = OleDbType.Date
        Else
            ' Any other type goes through DbType. For DbType.Object this leaves the provider to
            ' bind the value as a variant.
            sqlParameter.DbType = paramType
        End If
        ' Populate size information to sqlParameter
        If paramSize > 0 Then
            sqlParameter.Size = paramSize
        End If
        ' Populate value information to sqlParameter
        If paramValue Is Nothing Then
            ' Nothing is sent as DBNull.Value, so a missing argument reaches the database as NULL.
            sqlParameter.Value = DBNull.Value
        Else
            sqlParameter.Value = paramValue
        End If
        ' Add the parameter to the column collection of the internal command object
        command.Parameters.Add(sqlParameter)
    End Sub
#End Region
    ''' <summary>
    ''' Prepares select command 
    ''' </summary>
    ''' <param name="sql">Sql command</param>
    ''' <param name="par">Parameters</param>
    Private Sub PrepareSelectCommand(ByVal sql As String, ByVal ParamArray par() As Object)
        ' Clears parameters
        mSelectCommand.Parameters.Clear()
        ' Define CommandType as Text
        mSelectCommand.CommandType = CommandType.Text
        ' Define sql command
        mSelectCommand.CommandText = sql
        ' Define parameters
        ' Add parameters to command object
        If Not (par Is Nothing) Then
            Dim i As Integer
            For i = 0 To par.Length - 1
                ' Argument i binds to the i-th placeholder in the SQL text; the "@PARAM" names are
                ' labels only. A Nothing array adds no parameters.
                AddParameter(mSelectCommand, "@PARAM" & CStr(i), DbType.Object, 0, ParameterDirection.Input, par(i))
            Next
        End If
    End Sub
    ''' <summary>
    ''' Prepares UpdateCommand
    ''' </summary>
    ''' <param name="dataTable">DataTable to update</param>
    Private Sub PrepareUpdateCommand(ByVal dataTable As DataTable)
        ' Create two strings: first is for generated sql script and second is to store name of the parameters
        ' Id string is needed to generate sql script (Left part of point .Id = @Param0 and .id = 0)
        ' Param string is needed to generate Parameter list and this list will be used in name part by execute scalar
        Dim SqlTemp As String
        Dim SqlTempComma As String
        Dim ParamCol As String
        Dim ParamWhere As String
        Dim SqlParam As Data.IDataParameter

        ' Delete all parameters and set command text
        ' Every time we update different table (it is possible but command will be created for every table)
        mUpdateCommand.Parameters.Clear()
        mUpdateCommand.CommandType = CommandType.Text
        mUpdateCommand.CommandText = ""

        ' Create update statement (for all fields, even if only few fields are changed: this will decrease performance)
        SqlTemp = "update [" & dataTable.TableName & "] set "
        SqlTempComma = ""
        ParamWhere = ""

        ' Loop trough all columns in datacolumn and add all that are available (also ID column)
        ' Connection between parameter and database field is done with columnname
        For Each datatableColumn As DataColumn In dataTable.Columns
            ' Hidden columns are never written. Autoincrement columns are left out of SET. Primary
            ' key columns that are not autoincrement are included, with their current value.
            If datatableColumn.ColumnMapping = MappingType.Hidden Then
                Continue For
            End If
            If datatableColumn.AutoIncrement Then
                ' Can't update autonumbers!
                Continue For
            End If
            ' Create parameter name
            ParamCol = "@Param" & datatableColumn.Ordinal.ToString
            ' Set parameter to command
            SqlParam = mUpdateCommand.CreateParameter
            ' Names carry the column ordinal only to keep them distinct. Example: columns ID
            ' (autoincrement, 0), Name (1) and Qty (2) give "update [T] set
            ' [Name]=@Param1,[Qty]=@Param2 where [ID]=@Original_ID0".
            SqlParam.ParameterName = ParamCol
            SqlParam.SourceColumn = datatableColumn.ColumnName
            SetDbType(CType(SqlParam, OleDbParameter), datatableColumn)

            mUpdateCommand.Parameters.Add(SqlParam)

            ' Add this parameter to statement
            SqlTemp = SqlTemp & SqlTempComma & "[" & datatableColumn.ColumnName & "]=" & ParamCol
            ' Id column separator ,
            SqlTempComma = ","
        Next

        ' Where part for identifying updated row 
        ' Created from all primary key columns
        For Each datatableColumn As DataColumn In dataTable.PrimaryKey
            ' Now create where part
            SqlParam = mUpdateCommand.CreateParameter
            ' Create parameter name for where part (Original)
            ParamCol = "@Original_ID" & datatableColumn.Ordinal.ToString
            SqlParam.ParameterName = ParamCol
            SqlParam.SourceColumn = datatableColumn.ColumnName
            ' The WHERE keys use the Original row version, so a row whose key was edited is still
            ' found by its stored key.
            SqlParam.SourceVersion = DataRowVersion.Original
            mUpdateCommand.Parameters.Add(SqlParam)
            If ParamWhere <> "" Then
                ParamWhere = ParamWhere + " and "
            End If
            ParamWhere = ParamWhere + "[" + datatableColumn.ColumnName + "]=" + ParamCol
        Next

        ' The WHERE clause is built only from DataTable.PrimaryKey. The table needs a primary key,
        ' for example from FillSchema, or the statement ends in "where " with nothing after it.
        ' The same applies to the delete statement.
        SqlTemp = SqlTemp & " where " & ParamWhere

        mUpdateCommand.CommandText = SqlTemp
    End Sub
    ''' <summary>
    ''' Prepares InsertCommand
    ''' </summary>
    ''' <param name="dataTable">DataTable to update</param>
    Private Sub PrepareInsertCommand(ByVal dataTable As DataTable)
        ' Create two strings: first is for generated sql script and second is to store name of the parameters
        ' Id string is needed to generate sql script (Left part of point .Id = @Param0 and .id = 0)
        ' Param string is needed to generate Parameter list and this list will be used in name part by execute scalar
        Dim SqlTemp As String
        Dim SqlTempCol As String
        Dim SqlTempParam As String
        Dim SqlTempComma As String
        Dim SqlParam As Data.IDataParameter
        Dim ParamCol As String

        ' Delete all parameters and set command text
        ' Every time we update different table (it is possible but command will be created for every table)
        mAutoNumberFieldName = ""
        ' The autonumber name is cleared first, so a table with no autoincrement column does not
        ' inherit the name from a table saved earlier.
        mInsertCommand.Parameters.Clear()
        mInsertCommand.CommandType = CommandType.Text
        mInsertCommand.CommandText = ""

        ' Create insert statement (for all fields, even if only few fields are changed: this will decrease performance)
        SqlTemp = "insert into [" & dataTable.TableName & "]"
        SqlTempCol = ""
        SqlTempParam = ""
        SqlTempComma = ""

        ' Loop trough all columns in datacolumn and add all that are available (also ID column)
        ' Connection between parameter and database field is done with columnname
        For Each datatableColumn As DataColumn In dataTable.Columns
            If datatableColumn.ColumnMapping = MappingType.Hidden Then
                Continue For
            End If
            If datatableColumn.AutoIncrement Then
                ' Not add autoincrement value, save information that autonumber
                ' will need some jobs to get correct id value into datatable!
                mAutoNumberFieldName = datatableColumn.ColumnName
                Continue For
            End If

            ' Create parameter name
            ParamCol = "@Param" + datatableColumn.Ordinal.ToString
            ' Set parameter to command
            SqlParam = mInsertCommand.CreateParameter
            SqlParam.ParameterName = ParamCol
            SqlParam.SourceColumn = datatableColumn.ColumnName
            SetDbType(CType(SqlParam, OleDbParameter), datatableColumn)
            mInsertCommand.Parameters.Add(SqlParam)

            ' Add information to parameter connection
            ' Add this parameter to statement
            SqlTempCol = SqlTempCol & SqlTempComma & "[" & datatableColumn.ColumnName & "]" ' Column
            ' The column list and the value list grow in step, so the nth column always pairs with
            ' the nth placeholder. With the same table as above: "insert into [T] ([Name],[Qty])
            ' values (@Param1,@Param2)".
            SqlTempParam = SqlTempParam & SqlTempComma & ParamCol  ' Param
            ' Column separator ,
            SqlTempComma = ","
        Next

        ' All parameters handled
        ' Create combined commandstring
        SqlTemp = SqlTemp & " (" & SqlTempCol & ") values (" & SqlTempParam & ")"

        mInsertCommand.CommandText = SqlTemp
    End Sub
    ''' <summary>
    ''' Prepares DeleteCommand
    ''' </summary>
    ''' <param name="dataTable">DataTable to update</param>
    Private Sub PrepareDeleteCommand(ByVal dataTable As DataTable)
        ' Create two strings: first is for generated sql script and second is to store name of the parameters
        ' Id string is needed to generate sql script (Left part of point .Id = @Param0 and .id = 0)
        ' Param string is needed to generate Parameter list and this list will be used in name part by execute scalar
        Dim SqlTemp As String
        Dim ParamCol As String
        Dim ParamWhere As String
        Dim SqlParam As Data.IDataParameter

        ' Delete all parameters and set command text
        ' Every time we update different table (it is possible but command will be created for every table)
        mDeleteCommand.Parameters.Clear()
        mDeleteCommand.CommandType = CommandType.Text
        mDeleteCommand.CommandText = ""

        ParamWhere = ""

        ' Where part for identifying deleted row 
        ' Created from all primary key columns
        For Each datatableColumn As DataColumn In dataTable.PrimaryKey
            ' Now create where part
            SqlParam = mDeleteCommand.CreateParameter
            ' Create parameter name for where part (Original)
            ParamCol = "@Original_ID" & datatableColumn.Ordinal.ToString
            ' Same key naming and Original version as the update WHERE clause, so deleted rows are
            ' matched by the key they were loaded with.
            SqlParam.ParameterName = ParamCol
            SqlParam.SourceColumn = datatableColumn.ColumnName
            SqlParam.SourceVersion = DataRowVersion.Original
            mDeleteCommand.Parameters.Add(SqlParam)
            If ParamWhere <> "" Then
                ParamWhere = ParamWhere + " and "
            End If
            ParamWhere = ParamWhere + "[" + datatableColumn.ColumnName + "]=" + ParamCol
        Next

        ' Create delete statement
        SqlTemp = "delete from [" & dataTable.TableName & "] where " & ParamWhere

        mDeleteCommand.CommandText = SqlTemp
    End Sub
    ''' <summary>
    ''' Set parameter type information for particular parameter
    ''' </summary>
    ''' <param name="sqlParameter">Parameter to be published</param>
    ''' <param name="dataColumn">Column information</param>
    ''' <remarks>MSAccess does not need much of this code since many are already handled</remarks>
    Private Overloads Sub SetDbType(ByVal sqlParameter As OleDbParameter, ByVal dataColumn As DataColumn)
        ' Only strings, byte arrays and dates get an explicit type. Other column types keep the
        ' type the provider infers from the value.
        Select Case dataColumn.DataType.ToString
            Case "System.String"
                ' 255 is the Access text field limit. Longer strings go as LongVarChar with no
                ' size; shorter ones are sized to the column's MaxLength.
                If (dataColumn.MaxLength > 255) Then
                    sqlParameter.OleDbType = OleDbType.LongVarChar
                Else
                    sqlParameter.OleDbType = OleDbType.VarChar
                    sqlParameter.Size = dataColumn.MaxLength
                End If
            Case "System.Byte[]"
                sqlParameter.OleDbType = OleDbType.Binary
            Case "System.DateTime"
                sqlParameter.OleDbType = OleDbType.Date
        End Select
    End Sub
    ''' <summary>
    ''' Checking that schema information is correct (MS schema/filling may be buggy)
    ''' </summary>
    ''' <param name="dataTable">DataTable that need to be cheched</param>
    Private Sub CheckSchema(ByVal dataTable As DataTable)
        ' Auto increment column has possible bug
        For Each datatableColumn As DataColumn In dataTable.Columns
            ' Local autonumbers count down from -1, so rows added in memory get -1, -2, -3 and so
            ' on. This runs before Fill; each temporary key is overwritten by OnRowUpdated when
            ' the row is inserted.
            If datatableColumn.AutoIncrement Then
                ' With autoincrement: step -1, seed -1 works without problems
                datatableColumn.AutoIncrementStep = -1
                datatableColumn.AutoIncrementSeed = -1
            End If
        Next
    End Sub
    ''' <summary>
    ''' When autonumber has new value it is possible to update same value back into parent datatable
    ''' </summary>
    ''' <param name="sender">Sender of this event</param>
    ''' <param name="e">RowUpdateEventArgs for this event</param>
    Private Sub OnRowUpdated(ByVal sender As Object, ByVal e As System.Data.OleDb.OleDbRowUpdatedEventArgs)
        ' Runs inside the adapter's RowUpdated event, right after each row's statement, so SELECT
        ' @@IDENTITY reads the value the same connection just generated for this insert. The
        ' adapter keeps the connection open for the whole Update, so the query needs no open or
        ' close of its own.
        If Not (e.StatementType = StatementType.Insert) Then
            ' Only new row (insert) can have new value from database
            Exit Sub
        End If
        ' mAutoNumberFieldName is set by PrepareInsertCommand for the table being saved. Empty
        ' means that table has no autoincrement column, so there is no key to copy back. When the
        ' name is set, the value is read through CInt and replaces the row's temporary negative
        ' key.
        If mAutoNumberFieldName = "" Then
            ' No update for identity if there is wrong fieldname or wrong datatable
            Exit Sub
        End If
        ' Get new identity value from database and update it to existing datatable
        e.Row.Item(mAutoNumberFieldName) = CInt(mAutoNumberCommand.ExecuteScalar)

    End Sub
#End Region
End Class

''' <summary>
''' Holds a string value together with a length. Len stays 0 unless the two-argument constructor or
''' the property sets it, and ToString returns the held value.
''' </summary>
Public Class StringAsVarChar
    Private str As String
    Private m_Len As Integer

    Public Sub New(ByVal value As String)
        str = value
    End Sub
    Public Property Len() As Integer
        Get
            Return m_Len
        End Get
        Set(ByVal value As Integer)
            m_Len = value
        End Set
    End Property
    Public Sub New(ByVal value As String, ByVal len As Integer)
        str = value
        Me.Len = len
    End Sub
    Public Overrides Function ToString() As String
        Return str
    End Function
End Class
