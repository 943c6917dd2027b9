Option Compare Text

Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.IO
Imports Newtonsoft.Json
Imports ServiceModelEx

Partial Public Module CommonRes
    ''' <summary>
    ''' Standard Win32 message identifiers for key-up, key-down and their system-key forms (the
    ''' Alt-modified variants). They can be compared against a window message number such as
    ''' Message.Msg.
    ''' </summary>
    Public Const WM_KEYUP As Integer = &H101
    Public Const WM_KEYDOWN As Integer = &H100
    Public Const WM_SYSKEYUP As Integer = &H105
    Public Const WM_SYSKEYDOWN As Integer = &H104

    ''' <summary>
    ''' These three mouse-button constants have no As clause, so each takes the type of its
    ''' hexadecimal literal, which is Integer.
    ''' </summary>
    Public Const WM_LBUTTONDOWN = &H201
    Public Const WM_LBUTTONDBLCLK = &H203
    Public Const WM_LBUTTONUP = &H202

    Public Const WM_HSCROLL As Integer = &H114

    Public Const WM_VSCROLL As Integer = &H115

    ''' <summary>
    ''' The user whose EmployeeID UpdateTableLocalLog writes into CreatedBy and LastEditBy. It must
    ''' be assigned before that method runs, because the method reads it without a null check.
    ''' </summary>
    Public CurrentUser As TelvaRaUser

    Private Property mCurrentClient As TelvaRaClient
    ''' <summary>
    ''' Built lazily on first read from the "Client" preference, falling back to the "Company"
    ''' preference. If the user database helper is not yet initialized, or neither preference
    ''' exists, SettingStr yields an empty string. The client built from that empty name stays
    ''' cached until the setter replaces it, so the first read should come after the preferences
    ''' database is available.
    ''' </summary>
    Public Property CurrentClient As TelvaRaClient
        Get
            If mCurrentClient Is Nothing Then
                mCurrentClient = New TelvaRaClient(SettingStr("Client", SettingStr("Company")))
            End If
            Return mCurrentClient
        End Get
        Set(value As TelvaRaClient)
            mCurrentClient = value
        End Set
    End Property

    Public Const DEMO_VERSION As Boolean = False
    Public Const EXPIRE_DATE As DateTime = #1/1/2007#

    Private _MainWindow As Form
    Public Property MainWindow As Form
        Get
            Return _MainWindow
        End Get
        Set(value As Form)
            _MainWindow = value
        End Set
    End Property


    ''' <summary>
    ''' A Microsoft.VisualBasic.Collection, so positional access is 1-based and lookups by key are
    ''' case-insensitive.
    ''' </summary>
    Public GlobalSettings As Microsoft.VisualBasic.Collection = New Microsoft.VisualBasic.Collection
    Public MfgLotStrategy As String = "OrderSafe"
    Public DataConnection As SqlConnection
    Public UserConnection As SqlConnection
    Public ODBCConnStr As String

    ''' <summary>
    ''' Both scale factors start at 1, which means no scaling until someone assigns them.
    ''' </summary>
    Private _ScaleX As Double = 1
    Private _ScaleY As Double = 1
    Public Property ScaleX As Double
        Get
            Return _ScaleX
        End Get
        Set(value As Double)
            _ScaleX = value
        End Set
    End Property

    Public Property ScaleY As Double
        Get
            Return _ScaleY
        End Get
        Set(value As Double)
            _ScaleY = value
        End Set
    End Property

    ''' <summary>
    ''' Scales a font size by the horizontal factor relative to 8.25 points, the default WinForms
    ''' font size. For example, with ScaleX 1.5 a size of 8.25 gives 1.5 and a size of 11 gives 2.0
    ''' (1.5 × 11 / 8.25). ScaleY is not used here.
    ''' </summary>
    Public Function GetFontScale(fontSize As Double) As Double
        Return ScaleX * fontSize / 8.25
    End Function

    Private mRegistryPath As String
    Public Property RegistryPath() As String
        Get
            ' An unset or empty path falls back to the built-in registry key, so assigning an
            ' empty string restores the default.
            If String.IsNullOrEmpty(mRegistryPath) Then
                Return "SOFTWARE\\LANMEVIO\\RedKey\\"
            Else
                Return mRegistryPath
            End If
        End Get
        Set(value As String)
            mRegistryPath = value
        End Set
    End Property

    Private mCommonResManager As Resources.ResourceManager
    Public ReadOnly Property CommonResManager As Resources.ResourceManager
        Get
            ' Created on first access and cached for the process. The base name is looked up in
            ' the assembly that contains this module, and a wrong base name only surfaces as an
            ' exception when a resource is actually requested.
            If mCommonResManager Is Nothing Then
                mCommonResManager = New Resources.ResourceManager("JalvoLia.JalvoLia", System.Reflection.Assembly.GetExecutingAssembly)
            End If
            Return mCommonResManager
        End Get
    End Property

    Private mCustCommonResManager As Resources.ResourceManager
    Public ReadOnly Property CustCommonResManager As Resources.ResourceManager
        Get
            ' Assembly.Load throws if "CustCommon" cannot be resolved. In that case the field
            ' stays Nothing, so the next access tries the load again.
            If mCustCommonResManager Is Nothing Then
                Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.Load("CustCommon")
                mCustCommonResManager = New Resources.ResourceManager("CustCommon.CustCommon", asm)
            End If
            Return mCustCommonResManager
        End Get
    End Property

    ''' <summary>
    ''' Moves every character's code point by value, wrapping past either end of the Char range by
    ''' adding or subtracting Char.MaxValue. For example, with value 26, 'A' (65) becomes '[' (91),
    ''' and code 65530 becomes 65556 − 65535 = 21.
    ''' </summary>
    Private Function Shift(input As String, value As Integer) As String
        Dim maxValue As Integer = Convert.ToInt32(Char.MaxValue)
        Dim minValue As Integer = Convert.ToInt32(Char.MinValue)

        Dim buffer() As Char = input.ToCharArray()
        For i As Integer = 0 To buffer.Length - 1
            Dim shifted As Integer = Convert.ToInt32(buffer(i)) + value
            If (shifted > maxValue) Then
                shifted -= maxValue
            ElseIf shifted < minValue Then
                shifted += maxValue
            End If
            buffer(i) = Convert.ToChar(shifted)
        Next
        Return New String(buffer)
    End Function

    ''' <summary>
    ''' Shifts the input by 26 code points, then inserts six random characters drawn from codes 65
    ''' to 121, because Random.Next excludes its upper bound. Insert positions are 0, 2, 4, 6, 8 and
    ''' 10, each capped at the current length. The result is therefore always six characters longer
    ''' than the input, and for short inputs the random characters bunch at the end. For example,
    ''' "ab" shifts to "{|", and the inserts then interleave with those two characters.
    ''' </summary>
    Public Function Salt(input As String) As String
        Dim rand As New Random
        Dim result As String = Shift(input, 26)
        Dim randomChar As String
        For i As Integer = 0 To 5
            randomChar = Chr(rand.Next(65, 122))
            result = result.Insert(Math.Min(i * 2, result.Length), randomChar)
        Next
        Return result
    End Function

    Public Function Unsalt(input As String) As String
        Dim str2 As String = input
        Return str2
    End Function

    Public Function GoogleTranslate(sourceLanguage As String, targetLanguage As String, text As String) As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' AppSettings.GetValues returns Nothing for a missing key, which selects the default.
    ''' Otherwise only the first value is used, and CBool throws InvalidCastException if that text
    ''' is not a recognizable Boolean such as "True" or "False".
    ''' </summary>
    Public Function ConfigBool(name As String, Optional [default] As Boolean = False) As Boolean
        If System.Configuration.ConfigurationManager.AppSettings.GetValues(name) Is Nothing Then
            Return [default]
        End If
        Return CBool(System.Configuration.ConfigurationManager.AppSettings.GetValues(name)(0))
    End Function

    ''' <summary>
    ''' Same lookup as ConfigBool. A key that is present but empty returns the empty string, not the
    ''' default.
    ''' </summary>
    Public Function ConfigStr(name As String, Optional [default] As String = "") As String
        If System.Configuration.ConfigurationManager.AppSettings.GetValues(name) Is Nothing Then
            Return [default]
        End If
        Return System.Configuration.ConfigurationManager.AppSettings.GetValues(name)(0).ToString
    End Function

    ''' <summary>
    ''' Reads one named value from the FormulaConst table and hands its text, together with the
    ''' default, to ParseDouble.
    ''' </summary>
    Public Function ConstDbl(name As String, Optional [default] As Double = 0) As Double
        Return ParseDouble(CStr(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar("SELECT Value FROM FormulaConst WHERE Name=@PARAM0", name)), [default])
    End Function

    Public Function ConstDblToDate(name As String, cutDate As Date, Optional [default] As Double = 0) As Double
        ' A Date compared with Nothing tests for DateTime.MinValue, so an unset cutDate reads the
        ' current value through ConstDbl without a time-travel query.
        If cutDate = Nothing Then Return ConstDbl(name, [default])
        ' FOR SYSTEM_TIME AS OF is SQL Server's temporal-table syntax, so FormulaConst must be
        ' system-versioned. The value returned is the one in force at cutDate, which binds to
        ' @PARAM1. Results are cached with a timeout of 5 × 60 = 300, in the same unit as
        ' SETTINGS_TIMEOUT.
        Dim dt As DataTable = MSSqlHelper.GlobalMSSqlHelper.LoadDataTableFromCache("SELECT Value FROM FormulaConst FOR SYSTEM_TIME AS OF @PARAM1 WHERE Name=@PARAM0", 5 * 60, name, cutDate)
        ' No row as of the cut date means the constant did not exist then, so the default is
        ' returned.
        If dt.Rows.Count = 0 Then Return [default]
        Return ParseDouble(GetStr(dt.Rows(0)("Value")), [default])
    End Function

    Public Function ConstDecimal(name As String, Optional [default] As Double = 0) As Decimal
        ' The default is declared as Double and converted to Decimal before it is passed on, so
        ' callers pass Double literals even though the result is Decimal.
        Return ParseDecimal(CStr(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar("SELECT Value FROM FormulaConst WHERE Name=@PARAM0", name)), CType([default], Decimal))
    End Function

    Public Function ConstInt(name As String, Optional [default] As Integer = 0) As Integer
        Return GetInt(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar("SELECT Value FROM FormulaConst WHERE Name=@PARAM0", name), [default])
    End Function

    Public Function ConstStr(name As String) As String
        Return GetStr(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar("SELECT Value FROM FormulaConst WHERE Name=@PARAM0", name))
    End Function

    Public Function ConstBool(name As String) As Boolean
        Return GetBool(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar("SELECT Value FROM FormulaConst WHERE Name=@PARAM0", name))
    End Function

    ''' <summary>
    ''' The cache timeout used by every Setting overload that takes no timeout argument.
    ''' </summary>
    Public Const SETTINGS_TIMEOUT As Integer = 1800

    ' -- Settings
    Public Function SettingObject(name As String, timeout As Integer) As Object
        ' Returns Nothing before the user database helper is initialized, so early callers
        ' silently receive their defaults instead of an error.
        If Not MSSqlHelper.IsUserDbGlobalMSSqlHelperInitialized Then Return Nothing
        Dim dt As DataTable = MSSqlHelper.UserDbGlobalMSSqlHelper.LoadDataTableFromCache("SELECT Value FROM appmgr.tblPreferences WHERE Name=@PARAM0", timeout, name)
        ' Preference names must be unique: two or more matching rows raise an exception rather
        ' than picking one. Nothing is returned for zero rows or a NULL Value, and every typed
        ' overload below treats Nothing as "use the default".
        If dt.Rows.Count > 1 Then
            Throw New Exception($"Повече от една настройка {name} в tblPreferences")
        ElseIf dt.Rows.Count = 1 AndAlso Not dt.Rows(0).IsNull("Value") Then
            Return dt.Rows(0)("Value")
        End If
        Return Nothing
    End Function

    Public Function SettingObject(name As String) As Object
        Return SettingObject(name, SETTINGS_TIMEOUT)
    End Function

    ''' <summary>
    ''' The typed overloads all follow one pattern: fetch through SettingObject, convert with the
    ''' matching Get helper when a value exists, and otherwise return the caller's default.
    ''' Overloads without a default return False, String.Empty, 0 or Nothing instead.
    ''' </summary>
    Public Function SettingBool(name As String, timeout As Integer, [default] As Boolean) As Boolean
        Dim obj As Object = SettingObject(name, timeout)
        If Not obj Is Nothing Then
            Return GetBool(obj)
        Else
            Return [default]
        End If
    End Function

    Public Function SettingBool(name As String, [default] As Boolean) As Boolean
        Dim obj As Object = SettingObject(name, SETTINGS_TIMEOUT)
        If Not obj Is Nothing Then
            Return GetBool(obj)
        Else
            Return [default]
        End If
    End Function

    Public Function SettingBool(name As String, timeout As Integer) As Boolean
        Dim obj As Object = SettingObject(name, timeout)
        If Not obj Is Nothing Then
            Return GetBool(obj)
        Else
            Return False
        End If
    End Function

    Public Function SettingBool(name As String) As Boolean
        Dim obj As Object = SettingObject(name, SETTINGS_TIMEOUT)
        If Not obj Is Nothing Then
            Return GetBool(obj)
        Else
            Return False
        End If
    End Function

    Public Function SettingStr(name As String, timeout As Integer, [default] As String) As String
        Dim obj = SettingObject(name, timeout)
        If Not obj Is Nothing Then
            Return GetStr(obj)
        Else
            Return [default]
        End If
    End Function

    Public Function SettingStr(name As String, [default] As String) As String
        Dim obj As Object = SettingObject(name, SETTINGS_TIMEOUT)
        If Not obj Is Nothing Then
            Return GetStr(obj)
        Else
            Return [default]
        End If
    End Function

    Public Function SettingStr(name As String, timeout As Integer) As String
        Dim obj As Object = SettingObject(name, timeout)
        If Not obj Is Nothing Then
            Return GetStr(obj)
        Else
            Return String.Empty
        End If
    End Function

    Public Function SettingStr(name As String) As String
        Dim obj = SettingObject(name, SETTINGS_TIMEOUT)
        If Not obj Is Nothing Then
            Return GetStr(obj)
        Else
            Return String.Empty
        End If
    End Function

    Public Function SettingDbl(name As String, timeout As Integer, [default] As Double) As Double
        Dim obj = SettingObject(name, timeout)
        If Not obj Is Nothing Then
            Return GetDbl(obj)
        Else
            Return [default]
        End If
    End Function

    Public Function SettingDbl(name As String, [default] As Double) As Double
        Dim obj As Object = SettingObject(name, SETTINGS_TIMEOUT)
        If Not obj Is Nothing Then
            Return GetDbl(obj)
        Else
            Return [default]
        End If
    End Function

    Public Function SettingDbl(name As String, timeout As Integer) As Double
        Dim obj As Object = SettingObject(name, timeout)
        If Not obj Is Nothing Then
            Return GetDbl(obj)
        Else
            Return 0
        End If
    End Function

    Public Function SettingDbl(name As String) As Double
        Dim obj = SettingObject(name, SETTINGS_TIMEOUT)
        If Not obj Is Nothing Then
            Return GetDbl(obj)
        Else
            Return 0
        End If
    End Function

    Public Function SettingInt(name As String, timeout As Integer, [default] As Integer) As Integer
        Dim obj = SettingObject(name, timeout)
        If Not obj Is Nothing Then
            Return GetInt(obj)
        Else
            Return [default]
        End If
    End Function

    Public Function SettingInt(name As String, [default] As Integer) As Integer
        Dim obj = SettingObject(name, SETTINGS_TIMEOUT)
        If Not obj Is Nothing Then Return GetInt(obj) Else Return [default]
    End Function

    Public Function SettingInt(name As String) As Integer
        Dim obj As Object = SettingObject(name, SETTINGS_TIMEOUT)
        If Not obj Is Nothing Then Return GetInt(obj) Else Return 0
    End Function


    Public Function SettingDate(name As String, timeout As Integer, [default] As DateTime) As DateTime
        Dim obj = SettingObject(name, timeout)
        If Not obj Is Nothing Then Return GetDate(obj) Else Return [default]
    End Function

    Public Function SettingDate(name As String, [default] As DateTime) As DateTime
        Dim obj = SettingObject(name, SETTINGS_TIMEOUT)
        If Not obj Is Nothing Then Return GetDate(obj) Else Return [default]
    End Function

    Public Function SettingDate(name As String, timeout As Integer) As DateTime
        Dim obj = SettingObject(name, timeout)
        ' Returning Nothing from a DateTime function yields DateTime.MinValue, so callers test for
        ' that value rather than for null.
        If Not obj Is Nothing Then Return GetDate(obj) Else Return Nothing
    End Function

    Public Function SettingDate(name As String) As DateTime
        Dim obj = SettingObject(name, SETTINGS_TIMEOUT)
        If Not obj Is Nothing Then Return GetDate(obj) Else Return Nothing
    End Function

    '-- GetInternalAttributeValues
    Public Function GetInternalAttributeValues(attrID As String) As DataTable
        ' Rows whose Obsolete is NULL count as not obsolete. Disabled rows are still returned with
        ' their Disabled flag, and rows come back in Serial order.
        Dim sql As String = "SELECT avsv.Value, avsv.Description, avsv.DescriptionEng , avsv.Disabled
FROM AttrValueSetValues avsv
WHERE avsv.AttrID=@PARAM0 AND ISNULL(avsv.Obsolete, 0)=0
ORDER BY Serial"

        Return MSSqlHelper.GlobalMSSqlHelper.LoadDataTable(sql, False, attrID)
    End Function

    Public Function GetReportPath(report As String) As String
        Dim localPath As String
        Dim ar As New System.Configuration.AppSettingsReader()
        ' ReportsPath is the default folder. When it is empty, Path.Combine("", report) returns
        ' the bare report name, which then resolves against the current directory.
        localPath = CommonRes.ConfigStr("ReportsPath", "")
        Dim cloudClient As String = ConfigStr("CloudClient", "")
        ' A configured CloudClient overrides ReportsPath. The report is first fetched through the
        ' deploy client if needed, and the path then points under the user's ApplicationData, for
        ' example ...\DraroVo\<client>\reports\<report>.
        If Not String.IsNullOrEmpty(cloudClient) Then
            ServiceClient.GlobalDeployClient.DownloadReportIfNeeded(cloudClient, report)
            localPath = System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "DraroVo", cloudClient, "reports")
        End If
        Return System.IO.Path.Combine(localPath, report)
    End Function

    ''' <summary>
    ''' Only tables whose FirstMaster extended property reads "True" are stamped, compared
    ''' case-insensitively under Option Compare Text. For each, the primary-key value is taken from
    ''' the first row only. A table with no rows, no DataTablePK property, or a missing key column
    ''' is skipped.
    ''' </summary>
    Public Sub UpdateLocalLog(mDS As TelvaRaDataSet)
        For Each table As DataTable In mDS.Tables
            If table.ExtendedProperties.ContainsKey("FirstMaster") AndAlso GetStr(table.ExtendedProperties("FirstMaster")) = "True" Then
                Dim pkFieldName As String = String.Empty
                Dim recordID As Object = Nothing
                If table.ExtendedProperties.ContainsKey("DataTablePK") Then
                    pkFieldName = GetStr(table.ExtendedProperties("DataTablePK"))
                End If
                If Not String.IsNullOrEmpty(pkFieldName) AndAlso table.Rows.Count > 0 AndAlso table.Columns.Contains(pkFieldName) Then
                    recordID = table.Rows(0)(pkFieldName)
                End If
                If Not String.IsNullOrEmpty(pkFieldName) AndAlso recordID IsNot Nothing Then
                    UpdateTableLocalLog(table.TableName, pkFieldName, recordID)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' These INFORMATION_SCHEMA lookups match on the name only, not the schema, so a same-named
    ''' object in any schema makes the count positive.
    ''' </summary>
    Public Function ColumnExists(tableName As String, columnName As String) As Boolean
        Dim sql As String = "SELECT COUNT(*) FROM   INFORMATION_SCHEMA.COLUMNS
WHERE  TABLE_NAME = @PARAM0
AND COLUMN_NAME = @PARAM1"
        Return GetInt(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar(sql, tableName, columnName)) > 0
    End Function

    Public Function TableExists(tableName As String) As Boolean
        Dim sql As String = "SELECT COUNT(*) FROM   INFORMATION_SCHEMA.TABLES
WHERE  TABLE_NAME = @PARAM0"
        Return GetInt(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar(sql, tableName)) > 0
    End Function

    Public Function ProcedureExists(procedureName As String) As Boolean
        Dim sql As String = "SELECT COUNT(*) FROM INFORMATION_SCHEMA.ROUTINES
WHERE ROUTINE_TYPE='PROCEDURE' AND ROUTINE_NAME=@PARAM0"
        Return GetInt(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar(sql, procedureName)) > 0
    End Function

    Public Sub UpdateTableLocalLog(tableName As String, tablePrimaryKey As String, recordId As Object)
        Dim sql As String = "SELECT TOP 1 TABLE_TYPE FROM INFORMATION_SCHEMA.TABLES
WHERE TABLE_NAME = @PARAM0"

        ' Only base tables are stamped. Views, and names that match nothing, fall through without
        ' doing anything.
        Dim dt As DataTable = MSSqlHelper.GlobalMSSqlHelper.LoadDataTableFromCache(sql, 0, tableName)
        If dt.Rows.Count = 1 AndAlso GetStr(dt.Rows(0)("TABLE_TYPE")) = "BASE TABLE" Then
            sql = "SELECT COLUMN_NAME FROM   INFORMATION_SCHEMA.COLUMNS
WHERE  TABLE_NAME = @PARAM0
AND COLUMN_NAME IN ('CreatedBy', 'CreatedOn', 'LastEditBy', 'LastEditOn')"
            Dim dtColumns As DataTable = MSSqlHelper.GlobalMSSqlHelper.LoadDataTableFromCache(sql, 0, tableName)
            ' The view is sorted on COLUMN_NAME because DataView.Find searches the sort key. Find
            ' returns -1 for each audit column missing from the table, and that column is then
            ' added.
            Dim dv As New DataView(dtColumns, "", "COLUMN_NAME", DataViewRowState.CurrentRows)
            If dv.Find("CreatedBy") < 0 Then
                CreateColumn(tableName, "CreatedBy", "INT")
            End If
            If dv.Find("CreatedOn") < 0 Then
                CreateColumn(tableName, "CreatedOn", "DATETIME")
            End If
            If dv.Find("LastEditBy") < 0 Then
                CreateColumn(tableName, "LastEditBy", "INT")
            End If
            If dv.Find("LastEditOn") < 0 Then
                CreateColumn(tableName, "LastEditOn", "DATETIME")
            End If
            ' The cached column list is dropped once columns were added, so a later call sees them.
            If dv.Count < 4 Then DataCache.GlobaDataCache.RemoveAll(Function(c) c.QueryString = sql)
            ' Square brackets inside the names are doubled so the identifiers stay quoted.
            ' CreatedBy is kept once set, and CreatedOn stores only the date part, while
            ' LastEditOn keeps the full timestamp.
            sql = $"UPDATE [{tableName.Replace("]", "]]")}] 
SET 
LastEditBy=@PARAM1, 
LastEditOn=GETDATE(),
CreatedBy=ISNULL(CreatedBy, @PARAM1),
CreatedOn=ISNULL(CreatedOn, CONVERT(DATE, GETDATE()))
WHERE [{tablePrimaryKey.Replace("]", "]]")}]=@PARAM0"
            ' recordId fills @PARAM0 and the employee ID fills @PARAM1, following the positional
            ' parameter order used by every query in this module.
            MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar(sql, recordId, CurrentUser.EmployeeID)
        End If
    End Sub

    Public Sub CreateColumn(tableName As String, columnName As String, dataType As String)
        Dim sql As String = $"ALTER TABLE [{tableName.Replace("]", "]]")}]
ADD {columnName} {dataType} NULL"
        MSSqlHelper.GlobalMSSqlHelper.ExecuteNonQuery(sql)
    End Sub

    ''' <summary>
    ''' Locates and loads a view or program assembly, trying three sources in priority order: a
    ''' CloudClient download, a per-project config key "&lt;module&gt;.&lt;project&gt;", and then
    ''' ViewsPath followed by AltViewsPath. assemblyDir is both an output, the folder the assembly
    ''' came from, and in the last branch an input that replaces moduleName as the subfolder under
    ''' the views root. isProgram inserts a "Programs" folder level.
    ''' </summary>
    Public Function LoadAssembly(moduleName As String, projectName As String, isProgram As Boolean, ByRef assemblyDir As String) As System.Reflection.Assembly
        Dim viewsPath As String = ConfigStr("ViewsPath", "")
        Dim altViewsPath As String = ConfigStr("AltViewsPath", "")
        Dim customProjectPath As String = ConfigStr($"{moduleName}.{projectName}", "")
        Dim cloudClient As String = ConfigStr("CloudClient", "")

        If Not String.IsNullOrEmpty(cloudClient) Then
            assemblyDir = System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "DraroVo", cloudClient, moduleName)
            If isProgram Then
                ServiceClient.GlobalDeployClient.DownloadProgramIfNeeded(cloudClient, moduleName, projectName)
                assemblyDir = System.IO.Path.Combine(assemblyDir, "Programs")
            Else
                ServiceClient.GlobalDeployClient.DownloadViewIfNeed(cloudClient, moduleName, projectName)
            End If

            assemblyDir = System.IO.Path.Combine(assemblyDir, projectName, "bin")
            ' The directory is checked before the file so that a failed download produces a
            ' directory error instead of a missing-file error.
            If Not System.IO.Directory.Exists(assemblyDir) Then
                Throw New IO.DirectoryNotFoundException($"Directory {assemblyDir} not found!")
            End If
            Dim assemblyFileName As String = System.IO.Path.Combine(assemblyDir, projectName & ".dll")
            If System.IO.File.Exists(assemblyFileName) Then
                Return Reflection.Assembly.LoadFrom(assemblyFileName)
            Else
                Throw New IO.FileNotFoundException($"File {assemblyFileName} not found!")
            End If
        ElseIf Not String.IsNullOrEmpty(customProjectPath) Then
            assemblyDir = customProjectPath
            ' The custom path is first tried as the project folder itself,
            ' <path>\bin\<project>.dll. Only then is it tried as a root holding
            ' <module>[\Programs]\<project>\bin\<project>.dll.
            Dim assemblyFileName = System.IO.Path.Combine(System.IO.Path.Combine(customProjectPath, "bin"), projectName & ".dll")
            If FileExistsOrLoaded(assemblyFileName) Then
                Return Reflection.Assembly.LoadFrom(assemblyFileName)
            Else
                assemblyDir = System.IO.Path.Combine(customProjectPath, moduleName)
                If isProgram Then
                    assemblyDir = System.IO.Path.Combine(assemblyDir, "Programs")
                End If
                assemblyDir = System.IO.Path.Combine(assemblyDir, projectName)
                assemblyFileName = System.IO.Path.Combine(System.IO.Path.Combine(assemblyDir, "bin"), projectName & ".dll")
                If FileExistsOrLoaded(assemblyFileName) Then
                    Return Reflection.Assembly.LoadFrom(assemblyFileName)
                Else
                    Throw New System.Configuration.ConfigurationErrorsException($"Project Path for project {moduleName}.{projectName} not found!")
                End If
            End If
        Else
            ' The caller's value is saved so the AltViewsPath attempt is built from it rather than
            ' on top of the path assembled for ViewsPath. For example, ViewsPath "C:\V", module
            ' "Sales", project "Orders", isProgram True and an empty assemblyDir give
            ' C:\V\Sales\Programs\Orders\bin\Orders.dll.
            Dim backupAssemblyDir As String = assemblyDir
            If Not String.IsNullOrEmpty(viewsPath) Then
                If String.IsNullOrEmpty(assemblyDir) Then
                    assemblyDir = System.IO.Path.Combine(viewsPath, moduleName)
                Else
                    assemblyDir = System.IO.Path.Combine(viewsPath, assemblyDir)
                End If
                If isProgram Then
                    assemblyDir = System.IO.Path.Combine(assemblyDir, "Programs")
                End If
                assemblyDir = System.IO.Path.Combine(assemblyDir, projectName)
                Dim assemblyFileName = System.IO.Path.Combine(System.IO.Path.Combine(assemblyDir, "bin"), projectName & ".dll")
                If FileExistsOrLoaded(assemblyFileName) Then
                    Return Reflection.Assembly.LoadFrom(assemblyFileName)
                End If
            End If

            assemblyDir = backupAssemblyDir
            If Not String.IsNullOrEmpty(altViewsPath) Then
                If String.IsNullOrEmpty(assemblyDir) Then
                    assemblyDir = System.IO.Path.Combine(altViewsPath, moduleName)
                Else
                    assemblyDir = System.IO.Path.Combine(altViewsPath, assemblyDir)
                End If
                If isProgram Then
                    assemblyDir = System.IO.Path.Combine(assemblyDir, "Programs")
                End If
                assemblyDir = System.IO.Path.Combine(assemblyDir, projectName)
                Dim assemblyFileName = System.IO.Path.Combine(System.IO.Path.Combine(assemblyDir, "bin"), projectName & ".dll")
                If FileExistsOrLoaded(assemblyFileName) Then
                    Return Reflection.Assembly.LoadFrom(assemblyFileName)
                End If
            End If

            ' Reached only when neither root is configured or neither yields the DLL.
            Throw New System.Configuration.ConfigurationErrorsException($"Could not find path to {moduleName}.{projectName}")
        End If
    End Function

    ''' <summary>
    ''' Each character the platform forbids in file names becomes '-'. On Windows, for example,
    ''' "a/b:c" becomes "a-b-c".
    ''' </summary>
    Public Function SafeFileName(fileName As String) As String
        Dim invalidChars() As Char = IO.Path.GetInvalidFileNameChars
        For Each c As Char In invalidChars
            fileName = fileName.Replace(c, "-"c)
        Next
        Return fileName
    End Function

    Private mLoadedAssemblyFiles As List(Of String)
    ''' <summary>
    ''' Remembers every path once seen on disk, so later calls for the same exact string return True
    ''' without checking the file system again, even if the file has since disappeared. Paths that
    ''' differ only in case count as new entries.
    ''' </summary>
    Private Function FileExistsOrLoaded(fileName As String) As Boolean
        If mLoadedAssemblyFiles Is Nothing Then mLoadedAssemblyFiles = New List(Of String)
        If mLoadedAssemblyFiles.Contains(fileName) Then Return True
        If IO.File.Exists(fileName) Then
            mLoadedAssemblyFiles.Add(fileName)
            Return True
        End If
        Return False
    End Function


#Region "Formula To SQL"
    ''' <summary>
    ''' The function-style parsers run first because they match double-quoted arguments such as
    ''' attrvalue("X"). Converting quotes to single quotes beforehand would stop them matching. The
    ''' operator symbols are then padded with spaces, so "A&amp;~B" becomes "A AND  NOT B".
    ''' </summary>
    Public Function FormulaToSQL(formula As String) As String
        formula = ParseInFormula(formula)
        formula = ParseStartsFormula(formula)
        formula = ParseAttrValueFormula(formula)
        formula = ParseAttrExistsFormula(formula)
        formula = formula.Replace("""", "'")
        formula = formula.Replace("&", " AND ")
        formula = formula.Replace("|", " OR ")
        formula = formula.Replace("~", " NOT ")
        Return formula
    End Function

    Private Function ParseAttrValueFormula(formula As String) As String
        ' Attribute IDs may contain only word characters, '/', '-', '_' and whitespace. The
        ' function name matches case-insensitively.
        Dim attrValueFormula As New System.Text.RegularExpressions.Regex("attrvalue\(""(?<AttrValue>[\w/\-_\s]+)""\)", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Compiled)
        For Each attrMatch As System.Text.RegularExpressions.Match In attrValueFormula.Matches(formula)
            Dim attrID As String = attrMatch.Groups("AttrValue").Value
            Dim attrDataType As String = CStr(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar("SELECT DataType FROM Attributes WHERE ID=@PARAM0", attrID))
            Dim toDecimal As Boolean = False
            ' Under Option Compare Text these type names match in any case. An ID with no row in
            ' Attributes matches none of them and gets the plain text subquery.
            If attrDataType = "int" OrElse attrDataType = "float" OrElse attrDataType = "dbl" Then
                toDecimal = True
            End If
            Dim newFormulaPart As String
            If toDecimal Then
                ' The generated subquery refers to c.ID, so the SQL this formula is embedded in
                ' must alias the component table as c.
                newFormulaPart = $"exact.ParseFloat((SELECT TOP 1 Value FROM exact.ComponentAttr WHERE ComponentID=c.ID AND AttrID='{attrID}'))"
            Else
                newFormulaPart = $"(SELECT TOP 1 Value FROM exact.ComponentAttr WHERE ComponentID=c.ID AND AttrID='{attrID}')"
            End If
            ' String.Replace substitutes every occurrence of the matched text at once. Matches are
            ' taken from the original formula, so a repeated attribute simply finds nothing left
            ' to replace on later iterations.
            formula = formula.Replace(attrMatch.Value, newFormulaPart)
        Next
        Return formula
    End Function

#End Region

End Module
