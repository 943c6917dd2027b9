Imports System.Data

''' <summary>
''' One connection with at most one current transaction. BeginTransaction returns Nothing when a
''' transaction is already open, so a caller can tell whether it started the transaction itself
''' and should therefore be the one to commit or roll back it. OpenConnection reports success as
''' a Boolean rather than throwing through this contract.
''' </summary>
Public Interface IDbHelper
    ''' <summary>Соединение с физической базой данных</summary>
    ReadOnly Property Connection As System.Data.IDbConnection

    ''' <summary>Адаптер данных для загрузки множеств записей</summary>
    ReadOnly Property DataAdapter As System.Data.IDbDataAdapter

    ''' <summary>Команда удаления множеств записей</summary>
    ReadOnly Property DeleteCommand As System.Data.IDbCommand

    ''' <summary>Команда выборки множества записей</summary>
    ReadOnly Property SelectCommand As System.Data.IDbCommand

    ''' <summary>Команда вставки новой записи</summary>
    ReadOnly Property InsertCommand As System.Data.IDbCommand

    ''' <summary>Команда изменения существующей записи</summary>
    ReadOnly Property UpdateCommand As System.Data.IDbCommand

    ''' <summary>Возвращает текущую транзакцию БД</summary>
    ReadOnly Property Transaction As IDbTransaction

    ''' <summary>Начало транзакции</summary>
    ''' <returns>Объект транзакции или Nothing, если транзакция уже была начата</returns>
    Function BeginTransaction() As IDbTransaction

    ''' <summary>Откат текущей транзакции</summary>
    Sub RollbackTransaction()

    ''' <summary>Открытие соединения с физической базой данных</summary>
    Function OpenConnection() As Boolean

    ''' <summary>Закрытие соединения с физической базой данных</summary>
    Sub CloseConnection()

    ''' <summary>Сохранение текущей транзакции</summary>
    Sub CommitTransaction()

    ''' <summary>Выполнение не возвращающей результат команды</summary>
    Function ExecuteNonQuery(ByVal command As IDbCommand) As Integer

    ''' <summary>Выполнение не возвращающего результат запроса</summary>
    Function ExecuteNonQuery(ByVal sql As String, ByVal ParamArray par() As Object) As Integer

    ''' <summary>Выполнение запроса, возвращающего одно значение</summary>
    ''' <param name="sql">Выполняемый запрос</param>
    ''' <param name="par">Значения параметров выполняемой команды</param>
    Function ExecuteScalar(ByVal sql As String, ByVal ParamArray par() As Object) As Object

    ''' <summary>Заполнение таблицы данными по текущему запросу</summary>
    ''' <param name="dt">Таблица, в которую будут помещены выбранные данные</param>
    Sub FillDataTable(ByVal dt As DataTable)

    ''' <summary>Заполнение таблицы данными по заданному запросу</summary>
    ''' <param name="dt">Таблица, в которую будут помещены выбранные данные</param>
    ''' <param name="sql">Используемый для выборки SQL</param>
    ''' <param name="fillSchema">Если True, то для dt будет вызван метод FillSchema</param>
    ''' <param name="par">Значения параметров команды SELECT</param>
    Sub FillDataTable(ByVal dt As DataTable, ByVal sql As String, ByVal fillSchema As Boolean, ByVal ParamArray par() As Object)

    ''' <summary>Заполнение схемы указанной таблицы из заданного запроса</summary>
    ''' <param name="dt">Таблица, в которую будут помещены выбранные данные</param>
    ''' <param name="sql">Используемый для выборки SQL</param>
    ''' <param name="par">Значения параметров команды SELECT</param>
    Sub FillSchema(ByVal dt As DataTable, ByVal sql As String, ByVal ParamArray par() As Object)

    ''' <summary>Загрузка таблицы данных по заданному запросу</summary>
    ''' <param name="sql">Используемый для выборки SQL</param>
    ''' <param name="fillSchema">Если True, то требуется заполнение схемы таблицы данных</param>
    ''' <param name="par">Значения параметров команды SELECT</param>
    Function LoadDataTable(ByVal sql As String, ByVal fillSchema As Boolean, ByVal ParamArray par() As Object) As DataTable

    ''' <summary>Сохранение изменений в таблице данных в базе данных</summary>
    ''' <param name="dataTable">Сохраняемая таблица данных</param>
    Sub Update(ByVal dataTable As DataTable)

    ''' <summary>Сохранение изменений в таблице данных в базе данных</summary>
    ''' <param name="dataRows">Сохраняемые строки таблицы</param>
    Sub Update(ByVal dataRows() As DataRow)

    ''' <summary>Добавляет параметр в указанную команду</summary>
    Sub AddParameter(ByVal command As IDbCommand, ByVal paramName As String, ByVal paramType As DbType, ByVal paramSize As Integer, ByVal paramDirection As ParameterDirection, ByVal paramValue As Object)

End Interface
