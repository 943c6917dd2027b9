Option Compare Text

Imports System.Data.OleDb

''' <summary>
''' Ñëóæåáíûé êëàññ äëÿ ðàáîòû ñ MsExcel.
''' </summary>
Public Class MSExcelHelper : Implements IDisposable
    Implements IDbHelper
    ''' <summary>
    ''' One connection feeds all four commands and the adapter, so they all share its open or closed
    ''' state and its transaction.
    ''' </summary>
    Private oleDbConnection As OleDbConnection
    Private oleDbTransaction As OleDbTransaction
    Private oleDbDataAdapter As OleDbDataAdapter
    Private oleDbSelectCommand As OleDbCommand
    Private oleDbInsertCommand As OleDbCommand
    Private oleDbUpdateCommand As OleDbCommand
    Private oleDbDeleteCommand As OleDbCommand
    ''' <summary>
    ''' False when the connection came from the caller; Dispose then leaves that connection alive
    ''' for the caller to dispose.
    ''' </summary>
    Private isMyConnection As Boolean = True
    ''' <summary>
    ''' Set only by BeginTransaction and reset by CloseConnection; Commit and Rollback close the
    ''' connection only if it is True.
    ''' </summary>
    Private transactionOpenedConnection As Boolean = False
    Private Shared globalHelper As MSExcelHelper
    Public Shared ReadOnly Property GlobalOleDbHelper As MSExcelHelper
        Get
            If globalHelper Is Nothing Then
                Throw New Exception("GlobalMSExcelDbHelper is not initialized")
            End If
            GlobalOleDbHelper = globalHelper
        End Get
    End Property

    ''' <summary>
    ''' Only the first call creates the helper; later calls are ignored, even when they pass a
    ''' different connection.
    ''' </summary>
    Public Shared Sub InitGlobalOleDbHelper(conn As OleDbConnection)
        ' The global helper always wraps a passed-in connection, so DisposeGlobalOleDbHelper never
        ' disposes that connection.
        If globalHelper Is Nothing Then
            globalHelper = New MSExcelHelper(conn)
        End If
    End Sub

    Public Shared Sub DisposeGlobalOleDbHelper()
        If Not globalHelper Is Nothing Then
            globalHelper.Dispose()
            globalHelper = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Âûáðàñûâàåò èñêëþ÷åíèå òàê êàê ïîäêëþ÷åíèå ñ ïóñòîé ñòðîêîé íå èìååò ñìûñëà.
    ''' </summary>
    Sub New()
        ' Every instance needs a connection, so the parameterless constructor always throws.
        Throw New Exception("Not implemented: Empty connection string")
    End Sub

    Sub New(oleDbConn As OleDbConnection)
        isMyConnection = False
        oleDbConnection = oleDbConn
        Init()
    End Sub

    ''' <summary>
    ''' Ñîçäàíèå ïîäêëþ÷åíèÿ ïî èìåíè ôàéëà.
    ''' </summary>
    ''' <param name="fileName">Èìÿ ôàéëà.</param>
    Sub New(fileName As String)
        Dim connectionString As String
        ' HDR=NO means the first sheet row is read as data and columns get provider names F1, F2
        ' and so on.
        connectionString = String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;HDR=NO""", fileName)
        oleDbConnection = New OleDbConnection(connectionString)
        Init()
    End Sub

    ''' <summary>
    ''' Ñîçäàíèå ïîäêëþ÷åíèÿ ïî èìåíè ôàéëà.
    ''' </summary>
    ''' <param name="fileName">Èìÿ ôàéëà.</param>
    ''' <param name="fromFirstRowWithHeaders">Íóìåðàöèÿ ñòîëáöîâ ñ ïåðâîé ñòðîêè- íàëè÷èå çàãîëîâêîâ.</param>
    Sub New(fileName As String, firstRowWithHeaders As Boolean)
        Dim connectionString As String
        If firstRowWithHeaders Then
            ' HDR=YES takes column names from the first row; IMEX=1 makes the provider read
            ' mixed-type columns as text.
            connectionString = String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;HDR=YES;IMEX=1""", fileName)
        Else
            connectionString = String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;HDR=NO;IMEX=1""", fileName)
        End If

        oleDbConnection = New OleDbConnection(connectionString)
        Init()
    End Sub

    ''' <summary>
    ''' Setting each field to Nothing makes a second Dispose a no-op, but any later call on this
    ''' instance will then fail.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not (oleDbSelectCommand Is Nothing) Then
            oleDbSelectCommand.Dispose()
            oleDbSelectCommand = Nothing
        End If
        If Not (oleDbUpdateCommand Is Nothing) Then
            oleDbUpdateCommand.Dispose()
            oleDbUpdateCommand = Nothing
        End If
        If Not (oleDbInsertCommand Is Nothing) Then
            oleDbInsertCommand.Dispose()
            oleDbInsertCommand = Nothing
        End If
        If Not (oleDbDeleteCommand Is Nothing) Then
            oleDbDeleteCommand.Dispose()
            oleDbDeleteCommand = Nothing
        End If
        If Not (oleDbDataAdapter Is Nothing) Then
            oleDbDataAdapter.Dispose()
            oleDbDataAdapter = Nothing
        End If
        If Not (oleDbTransaction Is Nothing) Then
            oleDbTransaction.Dispose()
            oleDbTransaction = Nothing
        End If
        If Not (oleDbConnection Is Nothing) Then
            ' A connection handed to the constructor belongs to the caller and is dropped here
            ' without being disposed.
            If isMyConnection Then
                oleDbConnection.Dispose()
            End If
            oleDbConnection = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Âîçâðàùàåò ïîäêëþ÷åíèå ê ÁÄ.
    ''' </summary>
    Public ReadOnly Property Connection() As IDbConnection Implements IDbHelper.Connection
        Get
            Return oleDbConnection
        End Get
    End Property

    ''' <summary>
    ''' Âîçâðàùàåò òåêóùóþ òðàíçàêöèþ.
    ''' </summary>
    Public ReadOnly Property Transaction() As IDbTransaction Implements IDbHelper.Transaction
        Get
            Return oleDbTransaction
        End Get
    End Property

    ''' <summary>
    ''' Âîçâðàùàåò êîìàíäó äëÿ âûáîðêè äàííûõ.
    ''' </summary>
    Public ReadOnly Property SelectCommand() As IDbCommand Implements IDbHelper.SelectCommand
        Get
            Return oleDbSelectCommand
        End Get
    End Property

    ''' <summary>
    ''' Âîçâðàùàåò êîìàíäó äëÿ îáíîâëåíèÿ êîëè÷åñòâà.
    ''' </summary>
    Public ReadOnly Property UpdateCommand() As IDbCommand Implements IDbHelper.UpdateCommand
        Get
            Return oleDbUpdateCommand
        End Get
    End Property

    ''' <summary>
    ''' Âîçâðàùàåò êîìàíäó äëÿ âñòàâêè.
    ''' </summary>
    Public ReadOnly Property InsertCommand() As IDbCommand Implements IDbHelper.InsertCommand
        Get
            Return oleDbInsertCommand
        End Get
    End Property

    ''' <summary>
    ''' Âîçâðàùàåò êîìàíäó äëÿ óäàëåíèÿ.
    ''' </summary>
    Public ReadOnly Property DeleteCommand() As IDbCommand Implements IDbHelper.DeleteCommand
        Get
            Return oleDbDeleteCommand
        End Get
    End Property

    ''' <summary>
    ''' Âîçâðàùàåò äàïòåð äëÿ ðàáîòû ñ òàáëèöåé â ÁÄ.
    ''' </summary>
    Public ReadOnly Property DataAdapter() As IDbDataAdapter Implements IDbHelper.DataAdapter
        Get
            Return oleDbDataAdapter
        End Get
    End Property

    Private Sub Init()
        oleDbSelectCommand = oleDbConnection.CreateCommand()
        ' Only the select command gets a 120-second timeout; the insert, update and delete
        ' commands keep the provider default of 30 seconds.
        oleDbSelectCommand.CommandTimeout = 120
        oleDbInsertCommand = oleDbConnection.CreateCommand()
        oleDbUpdateCommand = oleDbConnection.CreateCommand()
        oleDbDeleteCommand = oleDbConnection.CreateCommand()

        ' The adapter keeps references to these command objects, and the Prepare methods rewrite
        ' them in place, so the adapter picks up each new text.
        oleDbDataAdapter = New OleDbDataAdapter()
        oleDbDataAdapter.SelectCommand = oleDbSelectCommand
        oleDbDataAdapter.InsertCommand = oleDbInsertCommand
        oleDbDataAdapter.UpdateCommand = oleDbUpdateCommand
        oleDbDataAdapter.DeleteCommand = oleDbDeleteCommand
    End Sub

    ''' <summary>
    ''' Óñòàíàâëèâàåò ñîåäèíåíèå ñ áàçîé äàííûõ.
    ''' </summary>
    ''' <returns>Âîçâðàùàåò, åñëè ñîåäèíåíèå áûëî äî ýòîãî îòêðûòî ò.å. òàì ñòîèò False </returns>
    Public Function OpenConnection() As Boolean Implements IDbHelper.OpenConnection
        ' Returns True only when this call opened the connection. Every caller closes only in that
        ' case, so a connection that was already open, for example under a transaction, stays
        ' open.
        If oleDbConnection.State = ConnectionState.Closed Then
            oleDbConnection.Open()
            OpenConnection = True
        Else
            OpenConnection = False
        End If
    End Function

    ''' <summary>
    ''' Ðàçðûâàåò ñîåäèíåíèå ñ áàçîé äàííûõ.
    ''' </summary>
    Public Sub CloseConnection() Implements IDbHelper.CloseConnection
        Try
            transactionOpenedConnection = False
            ' Any error from Close is swallowed, so this method never throws.
            If Not (oleDbConnection.State = ConnectionState.Closed) Then
                oleDbConnection.Close()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Íà÷èíàåò òðàíçàêöèþ.
    ''' </summary>
    ''' <returns>Âîçâðàùàåò éïòåêø òðàíçàêöèè.</returns>
    Public Function BeginTransaction() As IDbTransaction Implements IDbHelper.BeginTransaction

        ' The flag records whether this call opened the connection, so the matching Commit or
        ' Rollback closes it only then.
        transactionOpenedConnection = OpenConnection()
        oleDbTransaction = oleDbConnection.BeginTransaction(IsolationLevel.ReadUncommitted)
        ' Each command must carry the transaction explicitly, or commands run on the connection
        ' while it is pending fail.
        oleDbSelectCommand.Transaction = oleDbTransaction
        oleDbInsertCommand.Transaction = oleDbTransaction
        oleDbUpdateCommand.Transaction = oleDbTransaction
        oleDbDeleteCommand.Transaction = oleDbTransaction

        Return oleDbTransaction

    End Function

    ''' <summary>
    ''' Ïîäòâåðæäàåò òðàíçàêöèþ.
    ''' </summary>
    Public Sub CommitTransaction() Implements IDbHelper.CommitTransaction
        oleDbTransaction.Commit()
        If transactionOpenedConnection Then
            CloseConnection()
        End If
    End Sub

    ''' <summary>
    ''' Îòêàòûâàåò òðàíçàêöèþ.
    ''' </summary>
    Public Sub RollbackTransaction() Implements IDbHelper.RollbackTransaction
        ' A failed rollback is swallowed, but the connection is still closed in Finally when
        ' BeginTransaction opened it.
        Try
            oleDbTransaction.Rollback()
        Catch
        Finally
            If transactionOpenedConnection Then
                CloseConnection()
            End If
        End Try
    End Sub

    ''' <summary>
    ''  Ñîõðàíÿåò çàïèñè òàáëèöû â áàçå äàííûõ.
    ''</summary>
    ''<param name="dataTable">Òàáëèöà.</param> 
    Public Sub Update(dataTable As DataTable) Implements IDbHelper.Update
        'òñòðîèì êîìàíä äëÿ èçìåíåíèé
        PrepareUpdateCommand(dataTable)
        'óñòàíàâëèâàåì êîìàíäû ÁÄ
        PrepareInsertCommand(dataTable)
        'óñòàíàâëèâàåì êîìàíäû ÁÄ
        PrepareDeleteCommand(dataTable)
        'âûçûâàåì ìåòîä àäàïòåðà ïî èçìåíåíèþ òàáëèöû â ÁÄ
        oleDbDataAdapter.Update(dataTable)
    End Sub

    ''' <summary>
    ''' Ñîõðàíÿåò çàïèñè òàáëèöû â áàçå äàííûõ.
    ''' </summary>
    ''' <param name="dataRows">Ìàññèâ èçìåíåííûõ ñòðîê äàííûõ.</param> 
    Public Sub Update(ByVal dataRows() As DataRow) Implements IDbHelper.Update
        ' An array that is Nothing or empty does nothing. Otherwise every row is taken to belong
        ' to the table of the first row.
        If Not dataRows Is Nothing AndAlso dataRows.Length > 0 Then
            Dim dt As DataTable = dataRows(0).Table

            'ñòðîèì êîìàíä äëÿ èçìåíåíèé
            PrepareUpdateCommand(dt)
            'óñòàíàâëèâàåì êîìàíäû ÁÄ
            PrepareInsertCommand(dt)
            'óñòàíàâëèâàåì êîìàíäû ÁÄ
            PrepareDeleteCommand(dt)
            'âûçûâàåì ìåòîä àäàïòåðà ïî èçìåíåíèþ òàáëèöû â ÁÄ
            oleDbDataAdapter.Update(dataRows)
        End If
    End Sub

    ''' <summary>
    ''' Âûïîëíÿåò ñêàëÿðíóþ êîìàíäó.
    ''' </summary>
    ''' <param name="oleDb">Òåêñò êîìàíäû.</param>
    ''' <param name="params">Ïàðàìåòðû êîìàíäû.</param>
    ''' <returns>Âîçâðàùàåò çíà÷åíèå åäèíñòâåííîãî ïîëÿ âîçâðàùàåìîãî êîìàíäîé.</returns>
    Public Function ExecuteScalar(ByVal oleDb As String, ByVal ParamArray params() As Object) As Object Implements IDbHelper.ExecuteScalar
        Dim connectionOpened As Boolean

        Try
            ' If the connection is already open, it is left open afterwards; it is closed only
            ' when this call opened it.
            connectionOpened = OpenConnection()
            PrepareSelectCommand(oleDb, params)
            Return oleDbSelectCommand.ExecuteScalar()
        Catch ex As Exception
            Throw (ex)
        Finally
            If connectionOpened Then
                CloseConnection()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Âûïîëíÿåò SQL-êîìàíäó.
    ''' </summary>
    ''' <param name="oleDb">Òåêñò êîìàíäû.</param>
    ''' <param name="params">Ïàðàìåòðû êîìàíäû.</param>
    ''' <returns>Âîçâðàùàåò êîëè÷åñòâî çàòðîíóòûõ çàïèñåé.</returns>
    Public Function ExecuteNonQuery(ByVal oleDb As String, ByVal ParamArray params() As Object) As Integer Implements IDbHelper.ExecuteNonQuery
        Dim connectionOpened As Boolean

        Try
            connectionOpened = OpenConnection()
            PrepareSelectCommand(oleDb, params)
            Return oleDbSelectCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            If (connectionOpened) Then
                CloseConnection()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Âûïîëíÿåò ëþáóþ êîìàíäó, êîòîðàÿ íå âîçâðàùàåò íè èäåíòèôèêàòîðîâ, íè çíà÷åíèé.
    ''' </summary>
    ''' <param name="command">Êîìàíäà.</param>
    ''' <returns>Âîçâðàùàåò êîëè÷åñòâî çàòðîíóòûõ çàïèñåé.</returns>
    Public Function ExecuteNonQuery(ByVal command As IDbCommand) As Integer Implements IDbHelper.ExecuteNonQuery
        Dim connectionOpened As Boolean

        Try
            ' The command is run as given. It is not tied to this helper's connection or
            ' transaction, so the caller must set both up.
            connectionOpened = OpenConnection()
            Return command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            If (connectionOpened) Then
                CloseConnection()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Çàãðóæàåò òàáëèöó äàííûõ.
    ''' </summary>
    ''' <param name="oleDb">Òåêñò êîìàíäû.</param>
    ''' <param name="fillSchema">Çàïîëíÿòü ñõåìó òàáëèöû.</param>
    ''' <param name="params">Ïàðàìåòðû êîìàíäû.</param>
    ''' <returns>Âîçâðàùàåò òàáëèöó äàííûõ.</returns>
    Public Function LoadDataTable(oleDb As String, fillSchema As Boolean, ByVal ParamArray params() As Object) As DataTable Implements IDbHelper.LoadDataTable
        Dim dt As New DataTable()

        FillDataTable(dt, oleDb, fillSchema, params)
        Return dt
    End Function

    ''' <summary>
    ''' Çàðóæàåò áàçó Excel ïî èíäåêñó
    ''' </summary>
    ''' <param name="sheetIndex"></param>
    ''' <returns></returns>
    Public Function LoadSheet(sheetIndex As Integer) As DataTable
        Dim connectionOpened As Boolean

        Try
            ' Keeping the connection open here lets the schema read and the sheet load below share
            ' a single open.
            connectionOpened = OpenConnection()
            ' The index counts rows of the table schema rowset, starting at 0; an index at or past
            ' the row count throws.
            Dim SchemaTable As DataTable = oleDbConnection.GetOleDbSchemaTable(Data.OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
            If SchemaTable.Rows.Count <= sheetIndex Then
                Throw New Exception("No sheet at index: " & sheetIndex)
            End If
            ' The sheet name is wrapped in brackets, so names with spaces or a trailing $ work as
            ' table names.
            LoadSheet = LoadDataTable("SELECT * FROM [" + SchemaTable.Rows(sheetIndex)("TABLE_NAME").ToString() + "] ", False)
        Catch ex As Exception
            Throw (ex)
        Finally
            If connectionOpened Then
                CloseConnection()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Çàãðóæàåò áàçó Excel ïî èìåíè
    ''' </summary>
    ''' <param name="sheetName"></param>
    ''' <returns></returns>
    Public Function LoadSheet(sheetName As String) As DataTable
        Dim connectionOpened As Boolean

        Try
            connectionOpened = OpenConnection()
            Dim sheetIndex As Integer = -1
            Dim SchemaTable As DataTable = oleDbConnection.GetOleDbSchemaTable(Data.OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
            For i As Integer = 0 To SchemaTable.Rows.Count - 1
                ' Sheet names ignore case, as in Excel, and the first sheet whose name contains the
                ' text wins.
                If SchemaTable.Rows(i)("TABLE_NAME").ToString.IndexOf(sheetName, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    sheetIndex = i
                    Exit For
                End If
            Next
            If sheetIndex < 0 OrElse SchemaTable.Rows.Count <= sheetIndex Then
                Throw New Exception("No sheet named: " & sheetName)
            End If
            LoadSheet = LoadDataTable("SELECT * FROM [" + SchemaTable.Rows(sheetIndex)("TABLE_NAME").ToString() + "] ", False)
        Catch ex As Exception
            Throw (ex)
        Finally
            If connectionOpened Then
                CloseConnection()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Âîçâðàùàåò ñïèñîê òàáëèöû-âêëàäîê
    ''' </summary>
    ''' <returns></returns>
    Public Function GetTables() As DataTable
        Dim connectionOpened As Boolean

        Try
            connectionOpened = OpenConnection()
            ' The connection is closed again before the schema table is returned to the caller.
            GetTables = oleDbConnection.GetOleDbSchemaTable(Data.OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
        Catch ex As Exception
            Throw (ex)
        Finally
            If connectionOpened Then
                CloseConnection()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Çàïîëíÿåò òàáëèöó äàííûõ çíà÷åíèÿìè.
    ''' </summary>
    ''' <param name="dt">Òàáëèöà äàííûõ.</param>
    ''' <param name="oleDb">Òåêñò êîìàíäû.</param>
    ''' <param name="params">Ïàðàìåòðû êîìàíäû.</param>
    ''' <param name="fillSchema">Çàïîëíÿòü ñõåìó òàáëèöû.</param>
    ''' <remarks>Äëÿ îòêðûòèÿ è çàêðûòèÿ ñîåäèíåíèÿ èñïîëüçóåòñÿ òîëüêî òåêóùåå ñîåäèíåíèå, îäíàêî åñëè â äàííûé ìîìåíò
    ''' èìååò ìåñòî òðàíçàêöèÿ, òî òîëüêî îíà, ò.å. ñîçäàòåëü òðàíçàêöèè äîëæåí åå çàêðûòü è ïîäòâåðäèòü èëè îòêàòèòü. </remarks>
    Public Sub FillDataTable(dt As DataTable, oleDb As String, fillSchema As Boolean, ByVal ParamArray params() As Object) Implements IDbHelper.FillDataTable
        ' Fill and FillSchema open a closed connection and close it afterwards; an open
        ' connection, such as one held by a transaction, is left as it is.
        PrepareSelectCommand(oleDb, params)
        If fillSchema Then
            ' When the schema is loaded first, autoincrement columns are reseeded by CheckSchema
            ' before any rows arrive.
            oleDbDataAdapter.FillSchema(dt, SchemaType.Source)
            CheckSchema(dt)
        End If
        oleDbDataAdapter.Fill(dt)
    End Sub

    ''' <summary>
    ''' Çàãðóæàåò íàáîð äàííûõ.
    ''' </summary>
    ''' <param name="ds">Íàáîð äàííûõ.</param>
    ''' <param name="oleDb">Òåêñò êîìàíäû.</param>
    ''' <param name="params">Ïàðàìåòðû êîìàíäû.</param>
    ''' <param name="fillSchema">Çàïîëíÿòü ñõåìó òàáëèöû.</param>
    ''' <remarks>Äëÿ îòêðûòèÿ è çàêðûòèÿ ñîåäèíåíèÿ èñïîëüçóåòñÿ òîëüêî òåêóùåå ñîåäèíåíèå, îäíàêî åñëè â äàííûé ìîìåíò
    ''' èìååò ìåñòî òðàíçàêöèÿ, òî òîëüêî îíà, ò.å. ñîçäàòåëü òðàíçàêöèè äîëæåí åå çàêðûòü è ïîäòâåðäèòü èëè îòêàòèòü. </remarks>
    Public Sub FillDataSet(ds As DataSet, oleDb As String, fillSchema As Boolean, ByVal ParamArray params() As Object)

        PrepareSelectCommand(oleDb, params)

        If fillSchema Then
            oleDbDataAdapter.FillSchema(ds, SchemaType.Source)
        End If

        oleDbDataAdapter.Fill(ds)

    End Sub

    ''' <summary>
    ''' Çàãðóæàåò òàáëèöó äàííûõ.
    ''' </summary>
    ''' <param name="dt">Òàáëèöà äàííûõ.</param>
    Public Sub FillDataTable(dt As DataTable) Implements IDbHelper.FillDataTable
        ' This reuses whatever text and parameters the select command holds from the last prepare
        ' call.
        oleDbDataAdapter.Fill(dt)
    End Sub

    ''' <summary>
    ''' Çàãðóæàåò ñõåìó òàáëèöû.
    ''' </summary>
    ''' <param name="dt">Òàáëèöà äàííûõ.</param>
    ''' <param name="oleDb">Òåêñò êîìàíäû.</param>
    ''' <param name="params">Ïàðàìåòðû êîìàíäû.</param>
    Public Sub FillSchema(dt As DataTable, sql As String, ByVal ParamArray params() As Object) Implements IDbHelper.FillSchema
        PrepareSelectCommand(sql, params)

        oleDbDataAdapter.FillSchema(dt, SchemaType.Source)
        CheckSchema(dt)
    End Sub

    ''' <summary>
    ''' Äîáàâëÿåò ïàðàìåòð â êîìàíäó.
    ''' </summary>
    ''' <param name="command">Êîìàíäà.</param>
    ''' <param name="paramName">Èìÿ ïàðàìåòðà.</param>
    ''' <param name="paramType">Òèï ïàðàìåòðà.</param>
    ''' <param name="paramSize">Ðàçìåð ïàðàìåòðà.</param>
    ''' <param name="paramDirection">Íàïðàâëåíèå ïàðàìåòðà.</param>
    ''' <param name="paramValue">Çíà÷åíèå ïàðàìåòðà.</param>
    Public Sub AddParameter(command As IDbCommand, paramName As String, paramType As DbType, paramSize As Integer, paramDirection As ParameterDirection, paramValue As Object) Implements IDbHelper.AddParameter
        ' DirectCast throws InvalidCastException when the command is not an OleDbCommand.
        Dim parameter As OleDbParameter = DirectCast(command.CreateParameter(), OleDbParameter)

        parameter.ParameterName = paramName
        parameter.Direction = paramDirection
        parameter.DbType = paramType
        ' A size of 0 or less leaves Size for the provider to infer.
        If paramSize > 0 Then
            parameter.Size = paramSize
        End If
        If paramValue IsNot Nothing Then
            parameter.Value = paramValue
        End If

        command.Parameters.Add(parameter)
    End Sub

    ''' <summary>
    ''' OLE DB binds parameters by position, not by name. Each value fills the next ? in the text,
    ''' so the order of params must match the markers. Example: "select * from [Sheet1$] where
    ''' [F1]=?" with "x" binds "x" to the single marker.
    ''' </summary>
    Private Sub PrepareSelectCommand(sql As String, ByVal ParamArray params() As Object)
        'î÷èùàåì ñïèñîê ïàðàìåòðîâ çàïðîñà
        oleDbSelectCommand.Parameters.Clear()

        'óñòàíàâëèâàåì òèï êîìàíäû
        oleDbSelectCommand.CommandType = CommandType.Text
        oleDbSelectCommand.CommandText = sql

        'çàïîëíÿåì ïàðàìåòðû êîìàíäû ïîäñòàíîâî÷íûìè çíà÷åíèÿìè
        If Not params Is Nothing Then
            For i As Integer = 0 To params.Length - 1
                ' Values pass through GetForParam, so Nothing, empty strings and the default
                ' DateTime are sent as DBNull.
                oleDbSelectCommand.Parameters.AddWithValue("?", GetForParam(params(i)))
            Next
        End If
    End Sub

    Private Sub PrepareUpdateCommand(dataTable As DataTable)
        Dim parameter As IDataParameter, parameterName As String
        Dim command As String = "update [" + dataTable.TableName + "] set "
        Dim whereCommand As String = ""
        Dim fieldSeparator As String = ""

        'î÷èùàåì ñïèñîê ïàðàìåòðîâ çàïðîñà
        oleDbUpdateCommand.Parameters.Clear()

        'óñòàíàâëèâàåì òèï êîìàíäû
        oleDbUpdateCommand.CommandType = CommandType.Text
        oleDbUpdateCommand.CommandText = ""

        'ñîçäàåì ïàðàìåòð äëÿ êàæäîãî ïîëÿ çàïèñè
        'à òàêæå ãîòîâèì ÷àñòü "update..set..."
        'command = update table set field1=@par1, field2=@par2
        '@par1 è @par2 - èìåíà ïàðàìåòðîâ
        For Each dataColumn As DataColumn In dataTable.Columns
            ' Hidden and autoincrement columns are left out of SET. The ? markers follow column
            ' order, matching the order the parameters are added. Example: columns A, Id
            ' (autoincrement), C give "update [T] set [A]=?,[C]=?".
            If Not dataColumn.ColumnMapping = MappingType.Hidden Then
                If Not dataColumn.AutoIncrement Then
                    parameterName = "?"
                    parameter = oleDbUpdateCommand.CreateParameter()
                    parameter.ParameterName = parameterName
                    parameter.SourceColumn = dataColumn.ColumnName
                    SetOleDbDbType(parameter, dataColumn)
                    oleDbUpdateCommand.Parameters.Add(parameter)

                    command += fieldSeparator + "[" + dataColumn.ColumnName + "]=" + parameterName
                    fieldSeparator = ","
                End If
            End If
        Next

        'ñîçäàåì ïàðàìåòðû äëÿ ïåðâè÷íîãî êëþ÷à
        'à òàêæå ãîòîâèì ÷àñòü "where..."
        'whereCommand = field1=@Original_par1 and field2=@Original_par2
        '@Original_par1 è @Original_par2 - èìåíà ïàðàìåòðîâ
        For Each dataColumn As DataColumn In dataTable.PrimaryKey
            parameter = oleDbUpdateCommand.CreateParameter()
            parameterName = "@Original_ID" + dataColumn.Ordinal.ToString
            parameter.ParameterName = parameterName
            parameter.SourceColumn = dataColumn.ColumnName
            parameter.SourceVersion = DataRowVersion.Original
            oleDbUpdateCommand.Parameters.Add(parameter)
            If Not whereCommand = "" Then
                whereCommand += " and "
            End If
            whereCommand += "[" + dataColumn.ColumnName + "]" + "=" + parameterName
        Next


        'ñêëåèâàåì óðîâíåíèå update ñ where
        command += " where " + whereCommand

        'óñòàíàâëèâàåì òåêñò êîìàíäû
        oleDbUpdateCommand.CommandText = command

    End Sub

    Private Sub PrepareInsertCommand(dataTable As DataTable)
        Dim parameter As IDataParameter, parameterName As String
        ' Example: columns Id (autoincrement) and Name give "insert into [T] ([Name]) values (?)".
        Dim command As String = "insert into [" + dataTable.TableName + "]"
        Dim valuesCommand As String = ""
        Dim fieldsCommand As String = ""
        Dim fieldSeparator As String = ""
        Dim incrementColName As String = ""

        'î÷èùàåì ñïèñîê ïàðàìåòðîâ çàïðîñà
        oleDbInsertCommand.Parameters.Clear()

        'óñòàíàâëèâàåì òèï êîìàíäû
        oleDbInsertCommand.CommandType = CommandType.Text
        oleDbInsertCommand.CommandText = ""

        'ñîçäàåì ïàðàìåòð äëÿ êàæäîãî ïîëÿ çàïèñè
        'à òàêæå ãîòîâèì ÷àñòè "to_table (field1, field2) values (@par1, @par2)"
        'command = insert into to_table
        'fieldsCommand = (field1, field2)
        'valuesCommand = (@par1, @par2)
        '@par1 è @par2 - èìåíà ïàðàìåòðîâ
        For Each dataColumn As DataColumn In dataTable.Columns
            If Not dataColumn.ColumnMapping = MappingType.Hidden Then
                If Not dataColumn.AutoIncrement Then
                    parameterName = "?"
                    parameter = oleDbInsertCommand.CreateParameter()
                    parameter.ParameterName = parameterName
                    parameter.SourceColumn = dataColumn.ColumnName
                    SetOleDbDbType(parameter, dataColumn)
                    oleDbInsertCommand.Parameters.Add(parameter)

                    fieldsCommand += fieldSeparator + "[" + dataColumn.ColumnName + "]"
                    valuesCommand += fieldSeparator + parameterName
                    fieldSeparator = ","
                Else
                    ' When several columns are autoincrement, only the last one is used for the
                    ' read-back select.
                    incrementColName = "[" + dataColumn.ColumnName + "]"
                End If
            End If
        Next

        'ñêëåèâàåì âñå ÷àñòè
        command += " (" + fieldsCommand + ") values (" + valuesCommand + ")"

        'åñëè âîçâðàùàåòñÿ çíà÷åíèå èäåíòèôèêàòîðà, òî ïåðåâîðà÷èâàåì
        If incrementColName.Length > 0 Then
            command += ";select " + incrementColName + fieldSeparator + fieldsCommand + " from [" + dataTable.TableName + "] where " + incrementColName + "=@@IDENTITY"
        End If

        'óñòàíàâëèâàåì òåêñò êîìàíäû
        oleDbInsertCommand.CommandText = command

    End Sub

    Private Sub PrepareDeleteCommand(dataTable As DataTable)
        Dim parameter As IDataParameter, parameterName As String
        Dim whereCommand As String = ""
        Dim deleteCommand As String
        'î÷èùàåì ñïèñîê ïàðàìåòðîâ çàïðîñà
        oleDbDeleteCommand.Parameters.Clear()

        'óñòàíàâëèâàåì òèï êîìàíäû
        oleDbDeleteCommand.CommandType = CommandType.Text
        oleDbDeleteCommand.CommandText = ""

        'ñîçäàåì ïàðàìåòðû äëÿ ïåðâè÷íîãî êëþ÷à
        'à òàêæå ãîòîâèì ÷àñòü "where..."
        'whereCommand = field1=@Original_par1 and field2=@Original_par2
        '@Original_par1 è @Original_par2 - èìåíà ïàðàìåòðîâ
        For Each dataColumn As DataColumn In dataTable.PrimaryKey
            parameter = oleDbDeleteCommand.CreateParameter()
            parameterName = "@Original_ID" + dataColumn.Ordinal.ToString
            parameter.ParameterName = parameterName
            parameter.SourceColumn = dataColumn.ColumnName
            parameter.SourceVersion = DataRowVersion.Original
            oleDbDeleteCommand.Parameters.Add(parameter)
            If Not whereCommand = "" Then
                whereCommand += " and "
            End If
            whereCommand += "[" + dataColumn.ColumnName + "]" + "=" + parameterName
        Next

        deleteCommand = "delete from [" + dataTable.TableName + "] where " + whereCommand

        'óñòàíàâëèâàåì òåêñò êîìàíäû
        oleDbDeleteCommand.CommandText = deleteCommand
    End Sub

    Private Sub SetOleDbDbType(oleDbParameter As OleDbParameter, dataColumn As DataColumn)
        ' Only String and Byte[] columns get an explicit type; other columns keep whatever type
        ' the provider infers from the value.
        Select Case dataColumn.DataType.ToString
            Case "System.String"    'nvarchar & ntext
                If dataColumn.MaxLength > 8000 Then
                    oleDbParameter.DbType = System.Data.DbType.String
                ElseIf dataColumn.MaxLength > 4000 Then
                    oleDbParameter.DbType = System.Data.DbType.String
                    oleDbParameter.Size = dataColumn.MaxLength
                Else
                    oleDbParameter.DbType = System.Data.DbType.String
                    oleDbParameter.Size = dataColumn.MaxLength
                End If
            Case "System.Byte[]"    'image
                oleDbParameter.DbType = System.Data.DbType.Object
        End Select
    End Sub

    ''' <summary>
    ''' With seed and step set to -1, new rows get keys -1, -2 and so on, which cannot clash with
    ''' the positive keys already loaded before the database assigns real ones.
    ''' </summary>
    Private Sub CheckSchema(dataTable As DataTable)
        For Each column As DataColumn In dataTable.Columns
            If column.AutoIncrement Then
                column.AutoIncrementStep = -1
                column.AutoIncrementSeed = -1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Â íîâûõ âåðñèÿõ ÌÑ SQL íå ïðèíèìàåò â ãîëîñíîì ñîáðàíèè áðîøåííûå áþëëåòåíè (ñ ïðîïóùåíûìè), ÷òîáû íå òåððîðèçèðîâàëè èíæåíåðîâ (óçíàë ïîòîì). Ïîýòîìó çäåñü ýòî
    ''' </summary>
    ''' <param name="v">Ïàðàìåòð</param>
    ''' <returns></returns>
    Public Function GetForParam(v As Object) As Object
        ' Nothing, an empty string and the default DateTime value all become DBNull. Any other
        ' value is passed through unchanged.
        If v Is Nothing Then
            Return DBNull.Value
        ElseIf TypeOf v Is String Then
            ' Under Option Compare Text, a string equals Nothing when it is empty, so "" is sent
            ' as DBNull.
            If v = Nothing Then
                Return DBNull.Value
            Else
                Return v
            End If
        ElseIf TypeOf v Is DateTime Then
            ' For a boxed DateTime, Nothing compares as the default DateTime, so only that value
            ' becomes DBNull.
            If v = Nothing Then
                Return DBNull.Value
            Else
                Return v
            End If
        Else
            Return v
        End If
    End Function


End Class
