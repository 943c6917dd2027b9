' Wraps one SqlConnection together with five reusable SqlCommand objects (select, batch select,
' insert, update, delete) and one SqlDataAdapter, all created in Init. Each query method opens the
' connection only if it is closed and closes it again only if it opened it, so calls made inside
' an open connection or a transaction leave it open. BeginTransaction attaches one transaction to
' every command, and CommitTransaction or RollbackTransaction close the connection only when
' BeginTransaction opened it. Batch methods collect statements into a single command text with
' renumbered parameters, run them in one round trip and map each result set back to its entry in
' order. Cached loads keep copied DataTables in DataCache.GlobaDataCache, keyed by query text and
' parameters.
Option Compare Text
Imports System.Data.SqlClient
Imports System.Text
Public Class MSSqlHelper
    Implements IDisposable
#Region "Global MSSqlHelper..."
    ''' <summary>
    ''' Shared default instance created by InitGlobalMSSqlHelper; LoadDataTableFromCache runs its
    ''' validation query through this instance, not through the instance the method is called on.
    ''' </summary>
    Private Shared globalHelper As MSSqlHelper
    Private Shared userDbGlobalHelper As MSSqlHelper
    ''' <summary>
    ''' Throws instead of creating an instance on demand, so InitGlobalMSSqlHelper must be called
    ''' first.
    ''' </summary>
    Public Shared ReadOnly Property GlobalMSSqlHelper() As MSSqlHelper
        Get
            If globalHelper Is Nothing Then
                Throw New Exception("GlobalMSSqlHelper is not initialized")
            Else
                Return globalHelper
            End If
        End Get
    End Property
    Public Shared ReadOnly Property UserDbGlobalMSSqlHelper() As MSSqlHelper
        Get
            If userDbGlobalHelper Is Nothing Then
                Throw New Exception("UserDbGlobalMSSqlHelper is not initialized")
            Else
                Return userDbGlobalHelper
            End If
        End Get
    End Property

    ''' <summary>
    ''' Lets callers test for the second shared instance without triggering the exception thrown by
    ''' UserDbGlobalMSSqlHelper.
    ''' </summary>
    Public Shared ReadOnly Property IsUserDbGlobalMSSqlHelperInitialized() As Boolean
        Get
            If userDbGlobalHelper Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' The first call wins; later calls are ignored even when they pass a different connection. The
    ''' instance is built with the borrowed-connection constructor, so it does not own conn.
    ''' </summary>
    Public Shared Sub InitGlobalMSSqlHelper(ByVal conn As SqlConnection)
        If globalHelper Is Nothing Then
            globalHelper = New MSSqlHelper(conn)
        End If
    End Sub
    Public Shared Sub InitUserDbGlobalMSSqlHelper(ByVal conn As SqlConnection)
        If userDbGlobalHelper Is Nothing Then
            userDbGlobalHelper = New MSSqlHelper(conn)
        End If
    End Sub
    ''' <summary>
    ''' Clearing the field lets InitGlobalMSSqlHelper create a new instance later. Because the
    ''' instance was built from a borrowed connection, Dispose drops that connection without closing
    ''' or disposing it.
    ''' </summary>
    Public Shared Sub DisposeGlobalMSSqlHelper()
        If globalHelper IsNot Nothing Then
            globalHelper.Dispose()
            globalHelper = Nothing
        End If
    End Sub
#End Region
#Region "Constructors, Dispose"
    ''' <summary>
    ''' Always throws, so every usable instance needs a connection, a connection string or server
    ''' details.
    ''' </summary>
    Public Sub New()
        Throw New Exception("Not implemented: Empty connection string")
    End Sub
    ''' <summary>
    ''' Borrowed connection: with isMyConnection False, Dispose only drops the reference and leaves
    ''' closing and disposing to the owner.
    ''' </summary>
    Public Sub New(ByVal sqlConn As SqlConnection)
        isMyConnection = False
        sqlConnection = sqlConn
        Init()
    End Sub
    Public Sub New(ByVal connectionString As String)
        sqlConnection = New SqlConnection
        ' Adds a ";" separator when one is missing, then the local machine name as WSID so the
        ' server can see the workstation. For example, "Server=a;Database=b" becomes
        ' "Server=a;Database=b;WSID=<machine>;". A Nothing string yields ";WSID=<machine>;".
        Dim sb As New SqlClient.SqlConnectionStringBuilder(connectionString & IIf(connectionString IsNot Nothing AndAlso connectionString.EndsWith(";"), "", ";") & $"WSID={My.Computer.Name};")
        ' MARS allows another command to run on this connection while a reader, such as the batch
        ' reader, is still open.
        sb.MultipleActiveResultSets = True
        ' A password containing "-" is replaced by the result of ConnectionPassword.Decrypt; any
        ' other password is used as given.
        If sb.Password.Contains("-") Then sb.Password = ConnectionPassword.Decrypt(sb.Password)
        sqlConnection.ConnectionString = sb.ToString
        Init()
    End Sub
    Public Sub New(ByVal server As String, ByVal db As String)
        Dim myConnectionString As String
        ' Uses Windows authentication. Server and database are concatenated in as given, with no
        ' WSID and no MARS, unlike the string constructor.
        myConnectionString = ("Integrated Security=SSPI;Data Source=" _
                    + (server + (";Initial Catalog=" + db)))
        sqlConnection = New SqlConnection
        sqlConnection.ConnectionString = myConnectionString
        Init()
    End Sub
    Public Sub New(ByVal server As String, ByVal db As String, ByVal user As String, ByVal password As String)
        ' Uses a SQL login. None of the WSID, MARS or password handling of the string constructor
        ' applies here.
        Dim constr As String = $"data source={server};initial catalog={db};user id={user};Password={password}"
        sqlConnection = New SqlConnection
        sqlConnection.ConnectionString = constr
        Init()
    End Sub
    ''' <summary>
    ''' Reads the appSettings key "Conn.ConnectionString", which must be present. The builder round
    ''' trip normalizes the string, and the string constructor then adds WSID and MARS and may
    ''' decrypt the password.
    ''' </summary>
    Public Shared Function CreateInstance() As MSSqlHelper
        Dim reader = New System.Configuration.AppSettingsReader()
        Dim connString As String = CStr(reader.GetValue("Conn.ConnectionString", GetType(String)))
        Dim builder = New SqlConnectionStringBuilder(connString)
        Return New MSSqlHelper(builder.ConnectionString)
    End Function


    ''' <summary>
    ''' Releases the commands and the adapter first, then the transaction, and the connection last,
    ''' and only when this instance created it. Every field ends up Nothing, so the instance cannot
    ''' be used after Dispose.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        'Dispose sql command customizations
        If sqlSelectCommand IsNot Nothing Then
            sqlSelectCommand.Dispose()
            sqlSelectCommand = Nothing
        End If
        If sqlBatchSelectCommand IsNot Nothing Then
            sqlBatchSelectCommand.Dispose()
            sqlBatchSelectCommand = Nothing
        End If
        If sqlUpdateCommand IsNot Nothing Then
            sqlUpdateCommand.Dispose()
            sqlUpdateCommand = Nothing
        End If
        If sqlInsertCommand IsNot Nothing Then
            sqlInsertCommand.Dispose()
            sqlInsertCommand = Nothing
        End If
        If sqlDeleteCommand IsNot Nothing Then
            sqlDeleteCommand.Dispose()
            sqlDeleteCommand = Nothing
        End If
        If sqlDataAdapter IsNot Nothing Then
            sqlDataAdapter.Dispose()
            sqlDataAdapter = Nothing
        End If
        ' Disposing a SqlTransaction that was neither committed nor rolled back rolls it back on
        ' the server.
        If sqlTransaction IsNot Nothing Then
            sqlTransaction.Dispose()
            sqlTransaction = Nothing
        End If
        If sqlConnection IsNot Nothing Then
            If isMyConnection Then
                sqlConnection.Dispose()
            End If
            sqlConnection = Nothing
        End If
    End Sub

#End Region
#Region "Public Propeties"
    Private sqlConnection As SqlConnection
    Private sqlTransaction As SqlTransaction
    Private sqlDataAdapter As SqlDataAdapter
    Private sqlSelectCommand As SqlCommand
    Private sqlInsertCommand As SqlCommand
    Private sqlUpdateCommand As SqlCommand
    Private sqlDeleteCommand As SqlCommand
    ''' <summary>
    ''' True for every constructor except the SqlConnection one, which marks the connection as
    ''' borrowed.
    ''' </summary>
    Private isMyConnection As Boolean = True
    ''' <summary>
    ''' Records whether BeginTransaction opened the connection, so that commit or rollback close it
    ''' only in that case and leave a connection the caller opened untouched.
    ''' </summary>
    Private transactionOpenedConnection As Boolean = False

    ''' <summary>
    ''' These properties expose the live objects. Any text or parameters a caller sets on them are
    ''' replaced by the next Prepare call.
    ''' </summary>
    Public ReadOnly Property Connection() As SqlConnection
        Get
            Return sqlConnection
        End Get
    End Property
    Public ReadOnly Property Transaction() As SqlTransaction
        Get
            Return sqlTransaction
        End Get
    End Property
    Public ReadOnly Property SelectCommand() As SqlCommand
        Get
            Return sqlSelectCommand
        End Get
    End Property
    Private sqlBatchSelectCommand As SqlCommand
    Public ReadOnly Property BatchSelectCommand() As SqlCommand
        Get
            Return sqlBatchSelectCommand
        End Get
    End Property
    Public ReadOnly Property UpdateCommand() As SqlCommand
        Get
            Return sqlUpdateCommand
        End Get
    End Property
    Public ReadOnly Property InsertCommand() As SqlCommand
        Get
            Return sqlInsertCommand
        End Get
    End Property
    Public ReadOnly Property DeleteCommand() As SqlCommand
        Get
            Return sqlDeleteCommand
        End Get
    End Property
    Public ReadOnly Property DataAdapter() As SqlDataAdapter
        Get
            Return sqlDataAdapter
        End Get
    End Property
#End Region
#Region "Init and loggin variables"     ' Logging to DB
    ''' <summary>
    ''' Logging state. doLog defaults to False, and while it is False every logging method returns
    ''' at once.
    ''' </summary>
    Private doLog As Boolean
    Private userID As Integer
    Private userName As String
    Private winUser As String
    Private computer As String
    ''' <summary>
    ''' Per-instance number written to the SID column so that log rows from one helper instance can
    ''' be grouped.
    ''' </summary>
    Private sid As Integer
    ''' <summary>
    ''' Every command is created from the same connection. Only the select and batch commands get a
    ''' 3600-second timeout; the others keep the SqlCommand default of 30 seconds. The adapter
    ''' shares these command objects, so the Prepare methods change what Fill and Update execute.
    ''' </summary>
    Private Sub Init()
        sqlSelectCommand = sqlConnection.CreateCommand
        sqlSelectCommand.CommandTimeout = 3600
        sqlBatchSelectCommand = sqlConnection.CreateCommand
        sqlBatchSelectCommand.CommandTimeout = 3600
        sqlInsertCommand = sqlConnection.CreateCommand
        sqlUpdateCommand = sqlConnection.CreateCommand
        sqlDeleteCommand = sqlConnection.CreateCommand
        sqlDataAdapter = New SqlDataAdapter
        sqlDataAdapter.SelectCommand = sqlSelectCommand
        sqlDataAdapter.InsertCommand = sqlInsertCommand
        sqlDataAdapter.UpdateCommand = sqlUpdateCommand
        sqlDataAdapter.DeleteCommand = sqlDeleteCommand

        ' Read while the constructor runs, so the user fields are filled only if doLog is already
        ' true at that point. Without a CurrentUser, userID stays 0 and userName stays Nothing.
        If doLog Then
            If CurrentUser IsNot Nothing Then
                userID = CurrentUser.EmployeeID
                userName = CurrentUser.UserName
            End If
            computer = My.Computer.Name
            winUser = Environment.UserName
            sid = Math.Abs(New Random().Next() + DateTime.Now.Millisecond)
        End If
    End Sub
#End Region
#Region "Connection methods"
    ''' <summary>
    ''' Tagastab kas connection avameine tähendas connection loomist. 
    ''' Connection pole olemas IIF EI OLE connectionitesess algatatud.
    ''' </summary>
    Public Function OpenConnection() As Boolean
        ' Returns True only when this call actually opened the connection. Callers keep that flag
        ' and close only what they opened. For example, inside a transaction ExecuteScalar gets
        ' False here and leaves the connection open. Only the Closed state triggers Open; any
        ' other state returns False.
        If sqlConnection.State = ConnectionState.Closed Then
            sqlConnection.Open()
            Return True
        End If
        Return False
    End Function
    Public Sub CloseConnection()
        ' Clears transactionOpenedConnection before closing, and swallows any exception thrown by
        ' Close.
        Try
            transactionOpenedConnection = False
            If sqlConnection.State <> ConnectionState.Closed Then sqlConnection.Close()
        Catch
        End Try
    End Sub

#End Region
#Region "Transaction methods"
    ''' <summary>
    ''' SqlClient requires every command on a connection with a pending local transaction to carry
    ''' that transaction, so it is assigned to all five commands. The transaction uses
    ''' ReadUncommitted isolation. A second call before commit or rollback fails, because
    ''' SqlConnection allows only one local transaction at a time.
    ''' </summary>
    Public Function BeginTransaction() As SqlTransaction
        transactionOpenedConnection = OpenConnection()
        sqlTransaction = sqlConnection.BeginTransaction(IsolationLevel.ReadUncommitted)
        sqlSelectCommand.Transaction = sqlTransaction
        sqlBatchSelectCommand.Transaction = sqlTransaction
        sqlInsertCommand.Transaction = sqlTransaction
        sqlUpdateCommand.Transaction = sqlTransaction
        sqlDeleteCommand.Transaction = sqlTransaction
        ' The log row is written through the select command, which now carries the transaction, so
        ' a rollback discards it as well.
        InsertLogRow("cmd", "BeginTrans")
        Return sqlTransaction
    End Function
    Public Sub CommitTransaction()
        sqlTransaction.Commit()
        InsertLogRow("cmd", "Commit")
        ' Closes only when BeginTransaction opened the connection; a connection the caller opened
        ' stays open.
        If transactionOpenedConnection Then CloseConnection()
    End Sub

    ''' <summary>
    ''' Rollback transaction. If this call is within a try/catch block, the 
    ''' original exception (if any) is not lost in a finally block.
    ''' </summary>
    Public Sub RollbackTransaction()
        ' Rollback errors are swallowed, and the Finally block still closes a connection that the
        ' transaction opened.
        Try
            sqlTransaction.Rollback()
        Catch
            ' don't throw if the rollback fails
            ' most likely reason: the SQL Server has rolled back the transaction on its own (i.e. in case of deadlock)
        Finally
            If transactionOpenedConnection Then CloseConnection()
        End Try
    End Sub
#End Region
#Region "Update - unusefull"
    ''' <summary>
    ''' Rebuilds all three data-modifying commands from the table's schema before the adapter runs
    ''' them. The log text is captured before Update because the adapter accepts changes afterwards,
    ''' which resets RowState and the original values that PrepareLogRows reads. The log row is
    ''' written only if Update succeeds.
    ''' </summary>
    Public Sub Update(ByVal dataTable As DataTable)
        PrepareUpdateCommand(dataTable)
        PrepareInsertCommand(dataTable)
        PrepareDeleteCommand(dataTable)
        Dim logRows As String = PrepareLogRows(dataTable)
        sqlDataAdapter.Update(dataTable)
        If Not String.IsNullOrEmpty(logRows) Then
            InsertLogRow("upd", logRows)
        End If
    End Sub
    ''' <summary>
    ''' Takes the table schema from the first row, so every row must belong to that table. This
    ''' overload writes no log rows.
    ''' </summary>
    Public Sub Update(ByVal dataRows As DataRow())
        If dataRows Is Nothing OrElse dataRows.Length = 0 Then
            Return
        End If

        Dim dataTable As DataTable = dataRows(0).Table
        PrepareUpdateCommand(dataTable)
        PrepareInsertCommand(dataTable)
        PrepareDeleteCommand(dataTable)
        sqlDataAdapter.Update(dataRows)
    End Sub
#End Region
#Region "Select methods"
    Public Function ExecuteScalar(ByVal sql As String, ByVal ParamArray params() As Object) As Object
        Dim connectionOpened As Boolean
        Try

            connectionOpened = OpenConnection()
            PrepareSelectCommand(sql, params)
            Return sqlSelectCommand.ExecuteScalar()
        Catch ex As Exception
            Throw (ex)
        Finally
            If connectionOpened Then CloseConnection()
        End Try
    End Function
    ''' <summary>
    ''' Kept in step with sqlBatchSelectCommand.CommandText: the n-th entry belongs to the n-th
    ''' statement and to the n-th result set.
    ''' </summary>
    Private Batch As List(Of BatchCommand)
    ''' <summary>
    ''' Alustab batch käsu jada.
    ''' Järgnevad käsud juhi: MSSqlHelper.AddBatchCommand
    ''' ja MSSqlHelper.ExecuteBatch
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub BeginBatch()
        ' Resets the list and the batch command together so that entries, statement text and
        ' parameters stay aligned.
        Batch = New List(Of BatchCommand)
        sqlBatchSelectCommand.Parameters.Clear()
        sqlBatchSelectCommand.CommandType = CommandType.Text
        sqlBatchSelectCommand.CommandText = String.Empty
    End Sub
    ''' <summary>
    ''' Lisab uue päringu käsku jada.
    ''' </summary>
    ''' <param name="sql">SQL päring</param>
    '''<param name="reference">
    ''' Viide (objekt), kui päringu tulemuse peab hiljem
    ''' rakendama ja vastav operatsioon vajab vastavat objekti viidet. 
    ''' Tulemuse rakendamine käivitatakse sündmusega ExecteBatchCallback
    ''' Kui ExecteBatchAssignTo käivitamisel antakse parameetri fieldToSet mittetühi väärtus,
    ''' siis valitakse comand, mille reference väärtus on DataRow ja sinna 
    ''' määratakse parameetrile fieldToSet loetud tulemus.
    ''' </param>
    ''' <remarks></remarks>
    Public Function AddBatchCommand(ByVal sql As String, ByVal reference As Object, ByVal ParamArray params() As Object) As Object
        ' Starts a batch implicitly when none exists. Each statement's "@PARAM" tokens are renamed
        ' with its 1-based position so that parameters from different statements cannot collide.
        ' For example, the second statement "SELECT x FROM t WHERE id=@PARAM0" becomes
        ' "...id=@PARAM_2_0", and its first value is bound to @PARAM_2_0.
        Try
            If Batch Is Nothing Then
                BeginBatch()
            End If
            Dim batchCommand As New BatchCommand
            batchCommand.QueryString = sql
            batchCommand.Reference = reference
            batchCommand.Parameters = params
            Batch.Add(batchCommand)
            ' Runs after Batch.Add, so Count is this statement's own number. String.Replace is
            ' case-sensitive, so only upper-case "@PARAM" is renamed.
            sql = sql.Replace("@PARAM", $"@PARAM_{Batch.Count}_")
            ' Statements are separated by ";" and a line break so the whole batch executes as one
            ' command.
            sqlBatchSelectCommand.CommandText &= sql & ";" & vbCrLf
            If Not (params Is Nothing) Then
                For i As Integer = 0 To params.Length - 1
                    AddParameter(sqlBatchSelectCommand, $"@PARAM_{Batch.Count}_" & i, params(i))
                Next
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Viivitamata täidab batch käskude jada
    ''' </summary>
    ''' <param name="callback">
    ''' Meetod, millele edastatakse vastavalt AddBatchCommand-ile
    ''' module parameetritele antud reference objekt ning tulemusena 
    ''' esimese fieldset esimene väärtus
    ''' </param>
    ''' <remarks>Batchi käskude jada täiedetud ja tühja. Seega ei pea
    ''' mustandiks läinud jada parast eraldi tyhendama</remarks>
    Public Sub ExecteBatch(ByVal callback As Action(Of Object, Object))
        ' Reads only the first row of each result set and passes its first column, together with
        ' the matching Reference, to callback. A result set with no rows skips the callback but
        ' still advances i. Each statement must produce exactly one result set, or later results
        ' are paired with the wrong entries.
        Dim connectionOpened As Boolean
        Dim i As Integer
        Try
            ' Returning inside Try still runs Finally, so even an empty call resets the batch;
            ' connectionOpened stays False, so nothing is closed.
            If Batch Is Nothing OrElse Batch.Count = 0 Then Return
            connectionOpened = OpenConnection()
            Dim reader = sqlBatchSelectCommand.ExecuteReader
            Using reader
                Do
                    While reader.Read
                        callback(Batch(i).Reference, reader(0))
                        Exit While
                    End While
                    i += 1
                Loop While reader.NextResult
            End Using
        Catch ex As Exception
            Throw ex
        Finally
            If connectionOpened Then CloseConnection()
            ' The batch is reset whether execution succeeded or threw, so a failed batch never
            ' leaks into the next one.
            Batch = New List(Of BatchCommand)
            sqlBatchSelectCommand.Parameters.Clear()
            sqlBatchSelectCommand.CommandType = CommandType.Text
            sqlBatchSelectCommand.CommandText = String.Empty
        End Try
    End Sub
    ''' <summary>
    ''' Writes the first column of each result set's first row into column fieldToSet of the
    ''' matching Reference. Entries whose Reference is not a DataRow are skipped, but they still
    ''' consume their result set.
    ''' </summary>
    Public Sub ExecteBatch(ByVal fieldToSet As String)
        Dim connectionOpened As Boolean
        Dim i As Integer
        Try
            If Batch Is Nothing OrElse Batch.Count = 0 Then Return
            connectionOpened = OpenConnection()
            Dim reader = sqlBatchSelectCommand.ExecuteReader
            Using reader
                Do
                    While reader.Read
                        If TypeOf Batch(i).Reference Is DataRow Then
                            Batch(i).Reference(fieldToSet) = reader(0)
                        End If
                        Exit While
                    End While
                    i += 1
                Loop While reader.NextResult
            End Using
        Catch ex As Exception
            Throw ex
        Finally
            If connectionOpened Then CloseConnection()
            Batch = New List(Of BatchCommand)
            sqlBatchSelectCommand.Parameters.Clear()
            sqlBatchSelectCommand.CommandType = CommandType.Text
            sqlBatchSelectCommand.CommandText = String.Empty
        End Try
    End Sub
    ''' <summary>
    ''' Same open/close pattern as ExecuteScalar, with no logging. InsertLogRow writes its rows
    ''' through this overload, so it must not log itself.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal sql As String, ByVal ParamArray params() As Object) As Integer
        Dim connectionOpened As Boolean
        Try
            connectionOpened = OpenConnection()
            PrepareSelectCommand(sql, params)
            Return sqlSelectCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw (ex)
        Finally
            If connectionOpened Then CloseConnection()
        End Try
    End Function
    ''' <summary>
    ''' Only this helper's connection is opened, so the command should use that connection and carry
    ''' the active transaction, if any. The command is logged under "qry" only after it succeeds.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal command As SqlClient.SqlCommand) As Integer
        Dim connectionOpened As Boolean
        Try
            connectionOpened = OpenConnection()
            Dim res As Integer = command.ExecuteNonQuery
            InsertLogRow("qry", command)
            Return res
        Catch ex As Exception
            Throw (ex)
        Finally
            If connectionOpened Then CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' Passing True for fillSchema loads keys and column types before the data, including negative
    ''' auto-increment seeds (see CheckSchema).
    ''' </summary>
    Public Function LoadDataTable(ByVal sql As String, ByVal fillSchema As Boolean, ByVal ParamArray params() As Object) As DataTable
        Dim dt As New DataTable
        FillDataTable(dt, sql, fillSchema, params)
        Return dt
    End Function
    ''' <summary>
    ''' Lae DataTable Cache-st. Kui sobivat ei leidu, siis lae tabel otse andmebaasist
    ''' ning salvestae see Cache-sse
    ''' </summary>
    ''' <param name="sql">SQL SELECT päringukood.</param>
    ''' <param name="validateSql">
    ''' Päring, millega kontrollitakse kas cache on veel kehtiv.
    ''' Päringu koodi näide:
    ''' SELECT CASE 
    '''    WHEN EXISTS (SELECT * FROM AddressBook WHERE modified > @PARAM0) THEN 0
    '''    ELSE 1
    '''    END
    ''' Kui selline päring tagastab 0 siis andmed pole enam kehtiv ning kui 1 
    ''' siis vastupidiselt kehtiv.
    ''' </param>
    ''' <param name="params">Päringu Parameters kollektsioon.</param>
    ''' <returns>DataTable objekti paring.</returns>
    ''' <remarks>Cache-meetod kontrollib ka, kas Parameters objektid on identsed</remarks>
    Public Function LoadDataTableFromCache(ByVal sql As String, ByVal validateSql As String, ByVal ParamArray params() As Object) As DataTable

        ' The cache key is the query text plus the parameter values, compared through
        ' DataCacheItem.Equals. The newest matching entry is checked first because entries are
        ' ordered by LoadTime, descending.
        Dim newItem As New DataCacheItem
        newItem.QueryString = sql
        newItem.Parameters.AddRange(params)

        Dim item As DataCacheItem = Nothing
        For Each cached In DataCache.GlobaDataCache.OrderByDescending(Function(c) c.LoadTime)
            If cached.Equals(newItem) Then
                item = cached
                Exit For
            End If
        Next
        If item IsNot Nothing Then
            ' An empty validateSql means a cached entry never goes stale. Otherwise the query runs
            ' on the global helper with the entry's LoadTime as @PARAM0 and is read through
            ' GetBool, so the global helper must be initialized.
            If String.IsNullOrEmpty(validateSql) OrElse GetBool(GlobalMSSqlHelper.ExecuteScalar(validateSql, item.LoadTime)) Then
                ' Returns a copy so that changes made by the caller never alter the cached data.
                Return item.Data.Copy
            Else
                ' The stale entry is dropped, and a fresh entry is inserted below.
                DataCache.GlobaDataCache.Remove(item)
            End If
        End If
        Dim dt As New DataTable
        FillDataTable(dt, sql, False, params)
        ' The cache keeps its own copy and the caller receives the original table, so neither can
        ' change the other.
        newItem.Data = dt.Copy
        newItem.LoadTime = Date.Now
        ' Inserted at the front, where the newest-first search reaches it first.
        DataCache.GlobaDataCache.Insert(0, newItem)
        Return dt
    End Function

    ''' <summary>
    ''' A timeout of 0 means entries never expire. For example, with an entry loaded 40 seconds ago,
    ''' a timeout of 60 returns a copy, while a timeout of 30 removes the entry and reloads the
    ''' data.
    ''' </summary>
    Public Function LoadDataTableFromCache(ByVal sql As String, ByVal cacheTimeoutSeconds As Integer, ByVal ParamArray params() As Object) As DataTable
        Dim newItem As New DataCacheItem
        newItem.QueryString = sql
        newItem.Parameters.AddRange(params)

        Dim item As DataCacheItem = Nothing
        For Each cached In DataCache.GlobaDataCache.OrderByDescending(Function(c) c.LoadTime)
            If cached.Equals(newItem) Then
                item = cached
                Exit For
            End If
        Next
        If item IsNot Nothing Then
            If cacheTimeoutSeconds = 0 OrElse (Date.Now - item.LoadTime).TotalSeconds < cacheTimeoutSeconds Then
                Return item.Data.Copy
            Else
                DataCache.GlobaDataCache.Remove(item)
            End If
        End If
        Dim dt As New DataTable
        FillDataTable(dt, sql, False, params)
        newItem.Data = dt.Copy
        newItem.LoadTime = Date.Now
        DataCache.GlobaDataCache.Insert(0, newItem)
        Return dt
    End Function

    ''' <summary>
    ''' The adapter opens and closes the connection itself when it is closed. When fillSchema is
    ''' True, the source schema is loaded first and auto-increment columns are switched to negative
    ''' numbering.
    ''' </summary>
    Public Sub FillDataTable(ByVal dt As DataTable, ByVal sql As String, ByVal fillSchema As Boolean, ByVal ParamArray params() As Object)
        PrepareSelectCommand(sql, params)

        If fillSchema Then
            sqlDataAdapter.FillSchema(dt, SchemaType.Source)
            CheckSchema(dt)
        End If

        sqlDataAdapter.Fill(dt)
    End Sub

    ''' <summary>
    ''' Unlike FillDataTable, this leaves auto-increment columns at the seeds loaded with the
    ''' schema.
    ''' </summary>
    Public Sub FillDataSet(ByVal ds As DataSet, ByVal sql As String, ByVal fillSchema As Boolean, ByVal ParamArray params() As Object)
        PrepareSelectCommand(sql, params)

        If fillSchema Then
            sqlDataAdapter.FillSchema(ds, SchemaType.Source)
        End If

        sqlDataAdapter.Fill(ds)
    End Sub
    ''' <summary>
    ''' Reuses whatever the select command currently holds, so it must follow a call that prepared
    ''' it. Logging also overwrites the select command.
    ''' </summary>
    Public Sub FillDataTable(ByVal dt As DataTable)
        sqlDataAdapter.Fill(dt)
        Return
    End Sub

    ''' <summary>
    ''' Uses SchemaType.Mapped, while the fill methods use Source, and then applies the same
    ''' negative auto-increment numbering.
    ''' </summary>
    Public Sub FillSchema(ByVal dt As DataTable, ByVal sql As String, ByVal ParamArray params() As Object)
        PrepareSelectCommand(sql, params)

        sqlDataAdapter.FillSchema(dt, SchemaType.Mapped)

        CheckSchema(dt)
    End Sub
#End Region
#Region "private methods"
    ''' <summary>
    ''' Size is set only when positive, and Value only when not Nothing; otherwise both keep the
    ''' SqlParameter defaults.
    ''' </summary>
    Sub AddParameter(ByVal command As SqlClient.SqlCommand, ByVal paramName As String, ByVal paramType As SqlDbType, ByVal paramSize As Integer, ByVal paramDirection As System.Data.ParameterDirection, ByVal paramValue As Object)
        Dim param As SqlClient.SqlParameter = command.CreateParameter()
        param.ParameterName = paramName
        param.Direction = paramDirection
        param.SqlDbType = paramType
        If paramSize > 0 Then param.Size = paramSize
        If paramValue IsNot Nothing Then param.Value = paramValue
        command.Parameters.Add(param)
    End Sub
    Private Sub AddParameter(ByVal command As SqlCommand, ByVal name As String, ByVal value As Object)
        ' The bound value comes from GetForParam, but the type checks below test the original
        ' value. A StringAsVarChar is sent as VarChar with a size taken from its Len, and a
        ' JournalDetailAttributeCollection as a table-valued parameter of type
        ' exact.DimensionsTableType.
        Dim param As SqlClient.SqlParameter = command.Parameters.AddWithValue(name, GetForParam(value))
        If TypeOf (value) Is StringAsVarChar Then
            param.SqlDbType = SqlDbType.VarChar
            param.Size = value.Len
        End If
        If TypeOf (value) Is JournalDetailAttributeCollection Then
            param.SqlDbType = SqlDbType.Structured
            param.TypeName = "exact.DimensionsTableType"
        End If
    End Sub
    ''' <summary>
    ''' Prepare select command - clear existing parameters and set command text
    ''' Loob parameetrite automaatselt ning tagastab parameetrite deklaratsioonid (DECLARE...)
    ''' </summary>
    Private Function PrepareSelectCommand(ByVal sql As String, ByVal ParamArray params() As Object) As String
        ' Clears the previous parameters, binds the new ones, and returns the DECLARE lines
        ' followed by the query: a script that reproduces the call with literal values.
        Dim declarations As String = String.Empty
        sqlSelectCommand.Parameters.Clear()
        sqlSelectCommand.CommandType = CommandType.Text
        sqlSelectCommand.CommandText = sql
        If Not params Is Nothing Then
            For i As Integer = 0 To params.Length - 1
                ' A TelvaRaSqlParameter supplies its own name. Any other value is named by
                ' position. In ExecuteScalar("... @PARAM0 ... @PARAM1", x, y), x is @PARAM0 and y
                ' is @PARAM1.
                If TypeOf (params(i)) Is TelvaRaSqlParameter Then
                    AddParameter(sqlSelectCommand, $"@{CType(params(i), TelvaRaSqlParameter).Name}", CType(params(i), TelvaRaSqlParameter).Value)
                    declarations &= GetParameterDeclarations(params(i), i) & Environment.NewLine
                Else
                    AddParameter(sqlSelectCommand, "@PARAM" & CStr(i), params(i))
                    declarations &= GetParameterDeclarations(params(i), i) & Environment.NewLine
                End If
            Next
        End If
        Return declarations & sql
    End Function
    ''' <summary>
    ''' Tagastab parameetri väärtuse DECLARE
    ''' </summary>
    ''' <param name="value">Parameetri väärtus</param>
    ''' <param name="index">Parameetri index</param>
    ''' <returns>String</returns>
    Private Function GetParameterDeclarations(value As Object, index As Integer) As String
        ' Turns one value into a T-SQL DECLARE statement with a literal, named the same way as the
        ' bound parameter. For example, index 2 with value 5 gives "DECLARE @PARAM2 INT = 5". A
        ' value of a type not listed, or Nothing, leaves declaration as Nothing.
        Dim declaration As String
        Dim sqlParameterName As String
        If TypeOf (value) Is TelvaRaSqlParameter Then
            sqlParameterName = $"@{CType(value, TelvaRaSqlParameter).Name}"
        Else
            sqlParameterName = $"@PARAM{index}"
        End If


        If TypeOf (value) Is Date Then
            declaration = $"DECLARE {sqlParameterName} DATETIME"
            ' Only the date part is written ('yyyy-MM-dd'), so any time of day is dropped from the
            ' literal.
            If Not value Is Nothing Then declaration &= $" = '{value:yyyy-MM-dd}'"
        ElseIf TypeOf (value) Is Integer OrElse TypeOf (value) Is Short OrElse TypeOf (value) Is Byte Then
            declaration = $"DECLARE {sqlParameterName} INT"
            If Not value Is Nothing Then declaration &= $" = {value}"
        ElseIf TypeOf (value) Is Long Then
            declaration = $"DECLARE {sqlParameterName} BIGINT"
            If Not value Is Nothing Then declaration &= $" = {value}"
        ElseIf TypeOf (value) Is Single OrElse TypeOf (value) Is Double Then
            declaration = $"DECLARE {sqlParameterName} FLOAT"
            ' Strips culture group and decimal separators. For example, "1 234,5" becomes
            ' "1234.5".
            If Not value Is Nothing Then declaration &= $" = {value.ToString.Replace(",", ".").Replace(" ", "")}"
        ElseIf TypeOf (value) Is Decimal Then
            declaration = $"DECLARE {sqlParameterName} DECIMAL(10,8)"
            If Not value Is Nothing Then declaration &= $" = {value.ToString.Replace(",", ".").Replace(" ", "")}"
        ElseIf TypeOf (value) Is Boolean Then
            declaration = $"DECLARE {sqlParameterName} INT"
            If Not value Is Nothing Then
                ' Booleans are declared as INT and written as 1 or 0.
                If value Then
                    declaration &= " = 1"
                Else
                    declaration &= " = 0"
                End If
            End If
        ElseIf TypeOf (value) Is String OrElse TypeOf (value) Is StringAsVarChar Then
            declaration = $"DECLARE {sqlParameterName} VARCHAR(MAX)"
            If Not value Is Nothing Then declaration &= $" = '{value}'"
        ElseIf TypeOf (value) Is Char Then
            declaration = $"DECLARE {sqlParameterName} CHAR"
            If Not value Is Nothing Then declaration &= $" = '{value}'"
        ElseIf TypeOf (value) Is JournalDetailAttributeCollection Then
            ' Declares a table variable and adds one INSERT line for each attribute, holding its
            ' AttrID and Value.
            declaration = $"DECLARE {sqlParameterName} exact.DimensionsTableType"
            If Not value Is Nothing Then
                For Each v As JournalDetailAttribute In CType(value, JournalDetailAttributeCollection)
                    declaration &= Environment.NewLine
                    declaration &= $"INSERT INTO {sqlParameterName}"
                    declaration &= Environment.NewLine
                    declaration &= $"VALUES('{v.AttrID}','{v.Value}')"
                    declaration &= Environment.NewLine
                Next
            End If
        End If

        Return declaration
    End Function
    Private Sub PrepareBatchSelectCommand(ByVal sql As String, ByVal ParamArray params() As Object)
        sqlSelectCommand.Parameters.Clear()
        sqlSelectCommand.CommandType = CommandType.Text
        sqlSelectCommand.CommandText = sql
        If Not params Is Nothing Then
            For i As Integer = 0 To params.Length - 1
                AddParameter(sqlSelectCommand, "@PARAM" & CStr(i), params(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Prepare update command - clear existing parameters and set command text
    ''' </summary>
    Private Sub PrepareUpdateCommand(ByVal dataTable As DataTable)
        ' SETs every visible, writable, non-auto-increment column to @Param plus the column
        ' ordinal, and matches rows on the primary key's original values, so the table must have a
        ' PrimaryKey. For example, with columns ID (key, ordinal 0) and Name (ordinal 1) it builds
        ' "update [Person] set [Name]=@Param1 where [ID]=@Original_ID0".
        Dim updateSql As String = "update [" & dataTable.TableName & "] set "
        Dim whereSql As String = ""
        Dim fieldSeparator As String = ""
        Dim parameter As IDataParameter
        Dim parameterName As String
        sqlUpdateCommand.Parameters.Clear()
        sqlUpdateCommand.CommandType = CommandType.Text
        sqlUpdateCommand.CommandText = ""

        For Each column As DataColumn In dataTable.Columns
            If column.ColumnMapping <> MappingType.Hidden AndAlso Not column.ReadOnly AndAlso Not column.AutoIncrement Then
                parameterName = "@Param" & column.Ordinal.ToString
                parameter = sqlUpdateCommand.CreateParameter
                parameter.ParameterName = parameterName
                parameter.SourceColumn = column.ColumnName

                ' Only string and byte-array columns get an explicit type; every other type is
                ' left for SqlClient to infer from the value.
                SetSqlDbType(parameter, column)

                sqlUpdateCommand.Parameters.Add(parameter)

                updateSql = updateSql & fieldSeparator & "[" & column.ColumnName & "]=" & parameterName
                fieldSeparator = ","
            End If
        Next

        For Each column As DataColumn In dataTable.PrimaryKey
            parameter = sqlUpdateCommand.CreateParameter
            parameterName = "@Original_ID" & column.Ordinal.ToString
            parameter.ParameterName = parameterName
            parameter.SourceColumn = column.ColumnName
            ' Binding the original version lets a row whose key was edited still find its stored
            ' record.
            parameter.SourceVersion = DataRowVersion.Original
            sqlUpdateCommand.Parameters.Add(parameter)

            If whereSql <> "" Then whereSql = whereSql & " and "
            whereSql = whereSql & "[" & column.ColumnName & "]=" & parameterName
        Next

        updateSql = updateSql & " where " & whereSql

        sqlUpdateCommand.CommandText = updateSql
    End Sub

    ''' <summary>
    ''' Prepare insert command - clear existing parameters and set command text
    ''' </summary>
    Private Sub PrepareInsertCommand(ByVal dataTable As DataTable)
        ' Inserts every visible, writable, non-auto-increment column. When the table has an
        ' identity column, the command also reads the new row back by SCOPE_IDENTITY so the
        ' adapter can copy the server's values into the DataRow. For example: "insert into
        ' [Person] ([Name]) values (@Param1);select [ID],[Name] from [Person] where
        ' [ID]=SCOPE_IDENTITY()".
        Dim insertSql As String = "insert into [" & dataTable.TableName & "]"
        Dim fields As String = ""
        Dim parameters As String = ""
        Dim fieldSeparator As String = ""
        Dim paramSeparator As String = ""
        Dim autoIncrementColumn As String = ""
        Dim parameter As IDataParameter
        Dim parameterName As String

        sqlInsertCommand.Parameters.Clear()
        sqlInsertCommand.CommandType = CommandType.Text
        sqlInsertCommand.CommandText = ""

        For Each column As DataColumn In dataTable.Columns
            If column.ColumnMapping <> MappingType.Hidden Then
                If column.AutoIncrement Then
                    ' If the table has more than one auto-increment column, only the last one is
                    ' used.
                    autoIncrementColumn = "[" & column.ColumnName & "]"
                End If
                If Not column.ReadOnly AndAlso Not column.AutoIncrement Then
                    parameterName = "@Param" & column.Ordinal.ToString
                    parameter = sqlInsertCommand.CreateParameter
                    parameter.ParameterName = parameterName
                    parameter.SourceColumn = column.ColumnName

                    SetSqlDbType(parameter, column)

                    sqlInsertCommand.Parameters.Add(parameter)
                    fields = fields & fieldSeparator & "[" & column.ColumnName & "]"
                    parameters = parameters & paramSeparator & parameterName
                    paramSeparator = ","
                    fieldSeparator = ","
                End If
            End If
        Next

        insertSql = insertSql & " (" & fields & ") values (" & parameters & ")"
        If autoIncrementColumn.Length > 0 Then
            ' fieldSeparator is "," only when at least one field was added, so with no fields the
            ' statement reads "select [ID] from ...".
            insertSql = insertSql & ";select " & autoIncrementColumn & fieldSeparator & fields & " from [" & dataTable.TableName & "] where " & autoIncrementColumn & "=SCOPE_IDENTITY()"
        End If
        sqlInsertCommand.CommandText = insertSql
    End Sub

    ''' <summary>
    ''' Prepare delete command - clear existing parameters and set command text
    ''' </summary>
    Private Sub PrepareDeleteCommand(ByVal dataTable As DataTable)
        ' Deletes by the primary key's original values, the only ones a deleted DataRow still
        ' holds.
        Dim deleteSql As String
        Dim whereSql As String = ""
        Dim parameter As IDataParameter
        Dim parameterName As String

        sqlDeleteCommand.Parameters.Clear()
        sqlDeleteCommand.CommandType = CommandType.Text
        sqlDeleteCommand.CommandText = ""

        For Each column As DataColumn In dataTable.PrimaryKey
            parameter = sqlDeleteCommand.CreateParameter
            parameterName = "@Original_ID" & column.Ordinal.ToString
            parameter.ParameterName = parameterName
            parameter.SourceColumn = column.ColumnName
            parameter.SourceVersion = DataRowVersion.Original
            sqlDeleteCommand.Parameters.Add(parameter)

            If whereSql <> "" Then whereSql = whereSql & " and "
            whereSql = whereSql & "[" & column.ColumnName & "]=" & parameterName
        Next

        deleteSql = "delete from [" & dataTable.TableName & "] where " & whereSql

        sqlDeleteCommand.CommandText = deleteSql
    End Sub
    ''' <summary>
    ''' Set column specific info (SqlDbType, MaxLength) for parameter
    ''' </summary>
    ''' <param name="sqlParameter">Database parameter</param>
    ''' <param name="dataColumn">ADO column</param>
    Private Sub SetSqlDbType(ByVal sqlParameter As SqlClient.SqlParameter, ByVal dataColumn As DataColumn)
        ' Strings longer than 8000 characters become NText, 4001 to 8000 become VarChar, and all
        ' others NVarChar with the column's MaxLength. An unrestricted column has a MaxLength of
        ' -1, which gives NVarChar with Size -1, meaning nvarchar(max). Byte arrays become Image.
        Dim typeName As String = dataColumn.DataType.ToString
        If typeName = "System.String" Then
            If dataColumn.MaxLength > 8000 Then
                sqlParameter.SqlDbType = SqlDbType.NText
            ElseIf dataColumn.MaxLength > 4000 Then
                sqlParameter.SqlDbType = SqlDbType.VarChar
                sqlParameter.Size = dataColumn.MaxLength
            Else
                sqlParameter.SqlDbType = SqlDbType.NVarChar
                sqlParameter.Size = dataColumn.MaxLength
            End If
        ElseIf typeName = "System.Byte[]" Then
            sqlParameter.SqlDbType = SqlDbType.Image
        End If
    End Sub

    ''' <summary>
    ''' New local rows then get keys -1, -2 and so on, which cannot collide with the server's
    ''' positive identities until the insert command's read-back replaces them.
    ''' </summary>
    Private Sub CheckSchema(ByVal dataTable As DataTable)
        For Each column As DataColumn In dataTable.Columns
            If column.AutoIncrement Then
                column.AutoIncrementStep = -1
                column.AutoIncrementSeed = -1
            End If
        Next
    End Sub
#End Region
#Region "Logging"
    ''' <summary>
    ''' One queued batch statement. Reference is handed back to the caller, or written to, when the
    ''' matching result set is read.
    ''' </summary>
    Public Class BatchCommand
        Public Property QueryString As String
        Public Property Parameters As Object()
        Private _Reference As Object

        Public Property Reference As Object
            Get
                Return _Reference
            End Get
            Set(value As Object)
                _Reference = value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Builds the log text from row states, so it must run before the adapter accepts changes.
    ''' Added rows list every visible, non-empty column. Modified rows list the original key values
    ''' followed by each changed column's current value. Deleted rows list every visible original
    ''' value. It returns "" when logging is off.
    ''' </summary>
    Private Function PrepareLogRows(ByVal dt As DataTable) As String
        If Not doLog Then Return ""
        Dim builder = New StringBuilder()
        For Each dr As DataRow In dt.Rows
            If dr.RowState = DataRowState.Added Then
                builder.Append("INSERT ").AppendLine(dt.TableName)
                For Each column As DataColumn In dt.Columns
                    ' A DBNull value's ToString is "", so null columns are skipped together with
                    ' empty strings.
                    If dr(column).ToString <> "" AndAlso column.ColumnMapping <> MappingType.Hidden Then
                        builder.Append(column.ColumnName).Append("=").AppendLine(dr(column).ToString)
                    End If
                Next
            ElseIf dr.RowState = DataRowState.Modified Then
                builder.Append("UPDATE ").AppendLine(dt.TableName)
                For Each column In dt.PrimaryKey
                    builder.Append(column.ColumnName).Append("=").AppendLine(dr(column, DataRowVersion.Original).ToString)
                Next
                For Each column As DataColumn In dt.Columns
                    If dr(column, DataRowVersion.Original).ToString <> _
                    dr(column, DataRowVersion.Current).ToString AndAlso _
                    column.ColumnMapping <> MappingType.Hidden Then
                        builder.Append(column.ColumnName).Append("=").AppendLine(dr(column).ToString)
                    End If
                Next
            ElseIf dr.RowState = DataRowState.Deleted Then
                builder.Append("DELETE ").AppendLine(dt.TableName)
                For Each column As DataColumn In dt.Columns
                    If column.ColumnMapping <> MappingType.Hidden Then
                        builder.Append(column.ColumnName).Append("=").AppendLine(dr(column, DataRowVersion.Original).ToString)
                    End If
                Next
            End If
        Next
        PrepareLogRows = builder.ToString
    End Function
    ''' <summary>
    ''' Logs the command text followed by one "name=value" line for each parameter.
    ''' </summary>
    Private Sub InsertLogRow(ByVal context As String, ByVal cmd As SqlClient.SqlCommand)
        If Not doLog Then Return
        Dim builder = New StringBuilder()
        builder.AppendLine(cmd.CommandText)
        For Each p As SqlClient.SqlParameter In cmd.Parameters
            builder.Append(p.ParameterName).Append("=").AppendLine(p.Value.ToString)
        Next
        Me.InsertLogRow(context, builder.ToString)
    End Sub
    ''' <summary>
    ''' Writes through the parameterized ExecuteNonQuery, which does not log, so logging cannot
    ''' recurse. It runs on the select command, so it joins any open transaction and replaces that
    ''' command's prepared text and parameters.
    ''' </summary>
    Private Sub InsertLogRow(ByVal context As String, ByVal cmd As String)
        If Not doLog Then Return
        Dim sql As String = _
            "INSERT INTO _Log (Date,UserID,UserName,WinUser,Computer,SID,Context,Cmd) VALUES " & vbCrLf & _
            "                (@PARAM0,@PARAM1,@PARAM2,@PARAM3,@PARAM4,@PARAM5,@PARAM6,@PARAM7)"
        ' The values are passed in the same order as the @PARAM0 to @PARAM7 placeholders.
        Me.ExecuteNonQuery(sql, Date.Now, userID, userName, winUser, computer, sid, context, cmd)
    End Sub
#End Region

End Class
