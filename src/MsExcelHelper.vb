Option Compare Text

Imports System.Data.OleDb

''' <summary>
''' Служебный класс для работы с MsExcel.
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
    ''' Выбрасывает исключение так как подключение с пустой строкой не имеет смысла.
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
    ''' Создание подключения по имени файла.
    ''' </summary>
    ''' <param name="fileName">Имя файла.</param>
    Sub New(fileName As String)
        Dim connectionString As String
        ' HDR=NO means the first sheet row is read as data and columns get provider names F1, F2
        ' and so on.
        connectionString = String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;HDR=NO""", fileName)
        oleDbConnection = New OleDbConnection(connectionString)
        Init()
    End Sub

    ''' <summary>
    ''' Создание подключения по имени файла.
    ''' </summary>
    ''' <param name="fileName">Имя файла.</param>
    ''' <param name="fromFirstRowWithHeaders">Нумерация столбцов с первой строки- наличие заголовков.</param>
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
    ''' Возвращает подключение к БД.
    ''' </summary>
    Public ReadOnly Property Connection() As IDbConnection Implements IDbHelper.Connection
        Get
            Return oleDbConnection
        End Get
    End Property

    ''' <summary>
    ''' Возвращает текущую транзакцию.
    ''' </summary>
    Public ReadOnly Property Transaction() As IDbTransaction Implements IDbHelper.Transaction
        Get
            Return oleDbTransaction
        End Get
    End Property

    ''' <summary>
    ''' Возвращает команду для выборки данных.
    ''' </summary>
    Public ReadOnly Property SelectCommand() As IDbCommand Implements IDbHelper.SelectCommand
        Get
            Return oleDbSelectCommand
        End Get
    End Property

    ''' <summary>
    ''' Возвращает команду для обновления количества.
    ''' </summary>
    Public ReadOnly Property UpdateCommand() As IDbCommand Implements IDbHelper.UpdateCommand
        Get
            Return oleDbUpdateCommand
        End Get
    End Property

    ''' <summary>
    ''' Возвращает команду для вставки.
    ''' </summary>
    Public ReadOnly Property InsertCommand() As IDbCommand Implements IDbHelper.InsertCommand
        Get
            Return oleDbInsertCommand
        End Get
    End Property

    ''' <summary>
    ''' Возвращает команду для удаления.
    ''' </summary>
    Public ReadOnly Property DeleteCommand() As IDbCommand Implements IDbHelper.DeleteCommand
        Get
            Return oleDbDeleteCommand
        End Get
    End Property

    ''' <summary>
    ''' Возвращает даптер для работы с таблицей в БД.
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
    ''' Устанавливает соединение с базой данных.
    ''' </summary>
    ''' <returns>Возвращает, если соединение было до этого открыто т.е. там стоит False </returns>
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
    ''' Разрывает соединение с базой данных.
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
    ''' Начинает транзакцию.
    ''' </summary>
    ''' <returns>Возвращает йптекш транзакции.</returns>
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
    ''' Подтверждает транзакцию.
    ''' </summary>
    Public Sub CommitTransaction() Implements IDbHelper.CommitTransaction
        oleDbTransaction.Commit()
        If transactionOpenedConnection Then
            CloseConnection()
        End If
    End Sub

    ''' <summary>
    ''' Откатывает транзакцию.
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
    ''  Сохраняет записи таблицы в базе данных.
    ''</summary>
    ''<param name="dataTable">Таблица.</param> 
    Public Sub Update(dataTable As DataTable) Implements IDbHelper.Update
        'тстроим команд для изменений
        PrepareUpdateCommand(dataTable)
        'устанавливаем команды БД
        PrepareInsertCommand(dataTable)
        'устанавливаем команды БД
        PrepareDeleteCommand(dataTable)
        'вызываем метод адаптера по изменению таблицы в БД
        oleDbDataAdapter.Update(dataTable)
    End Sub

    ''' <summary>
    ''' Сохраняет записи таблицы в базе данных.
    ''' </summary>
    ''' <param name="dataRows">Массив измененных строк данных.</param> 
    Public Sub Update(ByVal dataRows() As DataRow) Implements IDbHelper.Update
        ' An array that is Nothing or empty does nothing. Otherwise every row is taken to belong
        ' to the table of the first row.
        If Not dataRows Is Nothing AndAlso dataRows.Length > 0 Then
            Dim dt As DataTable = dataRows(0).Table

            'строим команд для изменений
            PrepareUpdateCommand(dt)
            'устанавливаем команды БД
            PrepareInsertCommand(dt)
            'устанавливаем команды БД
            PrepareDeleteCommand(dt)
            'вызываем метод адаптера по изменению таблицы в БД
            oleDbDataAdapter.Update(dataRows)
        End If
    End Sub

    ''' <summary>
    ''' Выполняет скалярную команду.
    ''' </summary>
    ''' <param name="oleDb">Текст команды.</param>
    ''' <param name="params">Параметры команды.</param>
    ''' <returns>Возвращает значение единственного поля возвращаемого командой.</returns>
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
    ''' Выполняет SQL-команду.
    ''' </summary>
    ''' <param name="oleDb">Текст команды.</param>
    ''' <param name="params">Параметры команды.</param>
    ''' <returns>Возвращает количество затронутых записей.</returns>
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
    ''' Выполняет любую команду, которая не возвращает ни идентификаторов, ни значений.
    ''' </summary>
    ''' <param name="command">Команда.</param>
    ''' <returns>Возвращает количество затронутых записей.</returns>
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
    ''' Загружает таблицу данных.
    ''' </summary>
    ''' <param name="oleDb">Текст команды.</param>
    ''' <param name="fillSchema">Заполнять схему таблицы.</param>
    ''' <param name="params">Параметры команды.</param>
    ''' <returns>Возвращает таблицу данных.</returns>
    Public Function LoadDataTable(oleDb As String, fillSchema As Boolean, ByVal ParamArray params() As Object) As DataTable Implements IDbHelper.LoadDataTable
        Dim dt As New DataTable()

        FillDataTable(dt, oleDb, fillSchema, params)
        Return dt
    End Function

    ''' <summary>
    ''' Заружает базу Excel по индексу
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
    ''' Загружает базу Excel по имени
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
    ''' Возвращает список таблицы-вкладок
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
    ''' Заполняет таблицу данных значениями.
    ''' </summary>
    ''' <param name="dt">Таблица данных.</param>
    ''' <param name="oleDb">Текст команды.</param>
    ''' <param name="params">Параметры команды.</param>
    ''' <param name="fillSchema">Заполнять схему таблицы.</param>
    ''' <remarks>Для открытия и закрытия соединения используется только текущее соединение, однако если в данный момент
    ''' имеет место транзакция, то только она, т.е. создатель транзакции должен ее закрыть и подтвердить или откатить. </remarks>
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
    ''' Загружает набор данных.
    ''' </summary>
    ''' <param name="ds">Набор данных.</param>
    ''' <param name="oleDb">Текст команды.</param>
    ''' <param name="params">Параметры команды.</param>
    ''' <param name="fillSchema">Заполнять схему таблицы.</param>
    ''' <remarks>Для открытия и закрытия соединения используется только текущее соединение, однако если в данный момент
    ''' имеет место транзакция, то только она, т.е. создатель транзакции должен ее закрыть и подтвердить или откатить. </remarks>
    Public Sub FillDataSet(ds As DataSet, oleDb As String, fillSchema As Boolean, ByVal ParamArray params() As Object)

        PrepareSelectCommand(oleDb, params)

        If fillSchema Then
            oleDbDataAdapter.FillSchema(ds, SchemaType.Source)
        End If

        oleDbDataAdapter.Fill(ds)

    End Sub

    ''' <summary>
    ''' Загружает таблицу данных.
    ''' </summary>
    ''' <param name="dt">Таблица данных.</param>
    Public Sub FillDataTable(dt As DataTable) Implements IDbHelper.FillDataTable
        ' This reuses whatever text and parameters the select command holds from the last prepare
        ' call.
        oleDbDataAdapter.Fill(dt)
    End Sub

    ''' <summary>
    ''' Загружает схему таблицы.
    ''' </summary>
    ''' <param name="dt">Таблица данных.</param>
    ''' <param name="oleDb">Текст команды.</param>
    ''' <param name="params">Параметры команды.</param>
    Public Sub FillSchema(dt As DataTable, sql As String, ByVal ParamArray params() As Object) Implements IDbHelper.FillSchema
        PrepareSelectCommand(sql, params)

        oleDbDataAdapter.FillSchema(dt, SchemaType.Source)
        CheckSchema(dt)
    End Sub

    ''' <summary>
    ''' Добавляет параметр в команду.
    ''' </summary>
    ''' <param name="command">Команда.</param>
    ''' <param name="paramName">Имя параметра.</param>
    ''' <param name="paramType">Тип параметра.</param>
    ''' <param name="paramSize">Размер параметра.</param>
    ''' <param name="paramDirection">Направление параметра.</param>
    ''' <param name="paramValue">Значение параметра.</param>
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
        'очищаем список параметров запроса
        oleDbSelectCommand.Parameters.Clear()

        'устанавливаем тип команды
        oleDbSelectCommand.CommandType = CommandType.Text
        oleDbSelectCommand.CommandText = sql

        'заполняем параметры команды подстановочными значениями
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

        'очищаем список параметров запроса
        oleDbUpdateCommand.Parameters.Clear()

        'устанавливаем тип команды
        oleDbUpdateCommand.CommandType = CommandType.Text
        oleDbUpdateCommand.CommandText = ""

        'создаем параметр для каждого поля записи
        'а также готовим часть "update..set..."
        'command = update table set field1=@par1, field2=@par2
        '@par1 и @par2 - имена параметров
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

        'создаем параметры для первичного ключа
        'а также готовим часть "where..."
        'whereCommand = field1=@Original_par1 and field2=@Original_par2
        '@Original_par1 и @Original_par2 - имена параметров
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


        'склеиваем уровнение update с where
        command += " where " + whereCommand

        'устанавливаем текст команды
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

        'очищаем список параметров запроса
        oleDbInsertCommand.Parameters.Clear()

        'устанавливаем тип команды
        oleDbInsertCommand.CommandType = CommandType.Text
        oleDbInsertCommand.CommandText = ""

        'создаем параметр для каждого поля записи
        'а также готовим части "to_table (field1, field2) values (@par1, @par2)"
        'command = insert into to_table
        'fieldsCommand = (field1, field2)
        'valuesCommand = (@par1, @par2)
        '@par1 и @par2 - имена параметров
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

        'склеиваем все части
        command += " (" + fieldsCommand + ") values (" + valuesCommand + ")"

        'если возвращается значение идентификатора, то переворачиваем
        If incrementColName.Length > 0 Then
            command += ";select " + incrementColName + fieldSeparator + fieldsCommand + " from [" + dataTable.TableName + "] where " + incrementColName + "=@@IDENTITY"
        End If

        'устанавливаем текст команды
        oleDbInsertCommand.CommandText = command

    End Sub

    Private Sub PrepareDeleteCommand(dataTable As DataTable)
        Dim parameter As IDataParameter, parameterName As String
        Dim whereCommand As String = ""
        Dim deleteCommand As String
        'очищаем список параметров запроса
        oleDbDeleteCommand.Parameters.Clear()

        'устанавливаем тип команды
        oleDbDeleteCommand.CommandType = CommandType.Text
        oleDbDeleteCommand.CommandText = ""

        'создаем параметры для первичного ключа
        'а также готовим часть "where..."
        'whereCommand = field1=@Original_par1 and field2=@Original_par2
        '@Original_par1 и @Original_par2 - имена параметров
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

        'устанавливаем текст команды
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
    ''' В новых версиях МС SQL не принимает в голосном собрании брошенные бюллетени (с пропущеными), чтобы не терроризировали инженеров (узнал потом). Поэтому здесь это
    ''' </summary>
    ''' <param name="v">Параметр</param>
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
