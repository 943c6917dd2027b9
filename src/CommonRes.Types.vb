' Shared declarations for the rest of the program: helpers that turn one- and two-character digit
' strings into Bulgarian number words, entry points that load a named program through LoadProgram
' and drive it with DoAction calls, and the small types those programs and forms exchange.
' TelvaRaDictionary is the common keyed store. ActiveForms keeps one shared instance of it for
' open forms, and PostingItem exposes one per item as ItemProperties. TelvaRaUser answers role
' questions by running SQL functions through GlobalMSSqlHelper, mostly for the global CurrentUser.
' TelvaRaClient wraps the bit-flag enum TelvaRaClients so client checks can be written as masks or
' lists. Option Compare Text makes every string = and Select Case in the module ignore case.
Option Compare Text
Option Explicit On

Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO.Compression
Imports System.Data.SqlClient
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json


Partial Public Module CommonRes

    ''' <summary>
    ''' Builds the words for a two-character number string. When the first character is "1", the
    ''' whole string is parsed and matched against 10 to 19. Otherwise the tens word ends in " и "
    ''' and the units word from ConvertDigit is appended. For "20" the units word is empty, so the
    ''' trailing " и " is cut off, giving "двадесет"; "25" gives "двадесет и пет". A leading "0"
    ''' adds no tens word, so "05" gives "пет". Count is passed straight to ConvertDigit. An empty
    ''' string throws in Substring, and non-digits throw in Integer.Parse.
    ''' </summary>
    Private Function ConvertTens(ByVal MyTens As String, ByVal Count As Integer) As String
        Dim Result As String = ""
        If MyTens.Substring(0, 1) = "1" Then

            ' A one-character "1" parses to 1, matches no case and returns an empty string.
            Select Case Integer.Parse(MyTens)
                Case 10
                    Result = "десет"
                Case 11
                    Result = "единадесет"
                Case 12
                    Result = "дванадесет"
                Case 13
                    Result = "тринадесет"
                Case 14
                    Result = "четиринадесет"
                Case 15
                    Result = "петнадесет"
                Case 16
                    Result = "шестнадесет"
                Case 17
                    Result = "седемнадесет"
                Case 18
                    Result = "осемнадесет"
                Case 19
                    Result = "деветнадесет"
            End Select

            Return Result
        End If


        ' Only the first and last characters are read here, so a longer string such as "205"
        ' yields "двадесет и пет".
        Select Case MyTens.Substring(0, 1)
            Case "2"
                Result = "двадесет и "
            Case "3"
                Result = "тридесет и "
            Case "4"
                Result = "четиридесет и "
            Case "5"
                Result = "петдесет и "
            Case "6"
                Result = "шестдесет и "
            Case "7"
                Result = "седемдесет и "
            Case "8"
                Result = "осемдесет и "
            Case "9"
                Result = "деветдесет и "
        End Select
        Result += ConvertDigit(MyTens.Substring(MyTens.Length - 1), Count)

        If Result.EndsWith(" и ") Then
            Result = Result.Remove(Result.Length - 3)
        Else : Result = Result.Trim
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Returns the word for one digit, or an empty string for "0". A Count of 2 switches one and
    ''' two to "една" and "две"; any other Count gives "един" and "два". Digits 3 to 9 are the same
    ''' either way. Non-numeric input throws in Integer.Parse.
    ''' </summary>
    Private Function ConvertDigit(ByVal MyDigit As String, ByVal Count As Integer) As String
        Dim Result As String = ""
        If Count = 2 Then
            Select Case Integer.Parse(MyDigit)
                Case 1
                    Result = "една"
                Case 2
                    Result = "две"
                Case 3
                    Result = "три"
                Case 4
                    Result = "четири"
                Case 5
                    Result = "пет"
                Case 6
                    Result = "шест"
                Case 7
                    Result = "седем"
                Case 8
                    Result = "осем"
                Case 9
                    Result = "девет"
                Case Else
                    Result = ""
            End Select
            Return Result
        End If

        Select Case Integer.Parse(MyDigit)
            Case 1
                Result = "един"
            Case 2
                Result = "два"
            Case 3
                Result = "три"
            Case 4
                Result = "четири"
            Case 5
                Result = "пет"
            Case 6
                Result = "шест"
            Case 7
                Result = "седем"
            Case 8
                Result = "осем"
            Case 9
                Result = "девет"
            Case Else
                Result = ""
        End Select
        Return Result
    End Function

    ''' <summary>
    ''' Requests rates for three days in order: the day before yesterday, yesterday and today. All
    ''' three are at midnight, since Date.Today has no time part. An exception from one call stops
    ''' the later days.
    ''' </summary>
    Public Sub DownloadCurrencyRates()
        Dim dtToday As New Date
        dtToday = Date.Today
        Dim crAction As IRKbaseAction
        crAction = LoadProgram("CurrencyRateUpdater", "Accounting")

        crAction.DoAction("DownloadRates", dtToday.AddDays(-2))
        crAction.DoAction("DownloadRates", dtToday.AddDays(-1))
        crAction.DoAction("DownloadRates", dtToday)
    End Sub

    ''' <summary>
    ''' Same pattern with a single "DownloadData" request; the ParamArray receives an empty array.
    ''' </summary>
    Public Sub DownloadElectricityData()
        Dim ebAction As IRKbaseAction = LoadProgram("ElectricityData", "TechEquipment")
        ebAction.DoAction("DownloadData")

    End Sub

    ''' <summary>
    ''' Plain holder pairing a counter name with its value.
    ''' </summary>
    Public Class DBCounter
        Public CounterVal As Long
        Public CounterName As String
    End Class

    ''' <summary>
    ''' Клас, който съдържа информация за активните форми
    ''' </summary>
    Public Class ActiveForms
        ''' <summary>
        ''' Shared across the whole process, so every caller of ActiveForms sees and changes the
        ''' same set.
        ''' </summary>
        Private Shared mForms As New TelvaRaDictionary

        Public Shared ReadOnly Property Forms() As TelvaRaDictionary
            Get
                Return mForms
            End Get
        End Property

        ''' <summary>
        ''' Empties the store without closing anything; the forms stay open.
        ''' </summary>
        Public Shared Sub Clear()
            mForms.Dictionary.Clear()
        End Sub
        ''' <summary>
        ''' Each pass takes a fresh enumerator, keeps only the first value and closes it after
        ''' leaving the For Each, so the dictionary is never changed while being enumerated. The
        ''' outer loop ends only when closing a form removes its entry from Forms; an entry that
        ''' stays after Close is picked again on the next pass. Every value must be a Form, or the
        ''' For Each conversion throws.
        ''' </summary>
        Public Shared Sub CloseAll()
            Do While mForms.Count > 0
                Dim f As Form
                For Each f In mForms.Dictionary.Values
                    Exit For
                Next
                f.Close()
            Loop
            Clear()
        End Sub
    End Class
    ''' <summary>
    ''' String codes for kinds of access events. Some codes are shorter than the constant names,
    ''' such as ProgramIn stored as "ProgIn" and ReportOpen as "RepOpen", so compare against the
    ''' constants, not the names.
    ''' </summary>
    Public Structure AccessType
        Public Const LogIn As String = "LogIn"
        Public Const LogOut As String = "LogOut"
        Public Const [Exit] As String = "Exit"
        Public Const FormIn As String = "FormIn"
        Public Const FormOut As String = "FormOut"
        Public Const ProgramIn As String = "ProgIn"
        Public Const ProgramOut As String = "ProgOut"
        Public Const ReportOpen As String = "RepOpen"
    End Structure
    ''' <summary>
    ''' Codes for user and group changes. The Change constants drop that word in their values; for
    ''' example, ChangeUserRights is "UserRights".
    ''' </summary>
    Public Structure UserChangeType
        Public Const AddUser As String = "AddUser"
        Public Const AddGroup As String = "AddGroup"
        Public Const ChangeUserData As String = "UserData"
        Public Const ChangeUserRights As String = "UserRights"
        Public Const ChangeUserGroup As String = "UserGroup"
        Public Const ChangeGroupData As String = "GroupData"
        Public Const ChangeGroupRights As String = "GroupRights"
    End Structure


    Public Structure ActionType
        Public Const Update As String = "Update"
        Public Const Add As String = "Add"
        Public Const Reverse As String = "Reverse"
        Public Const Reject As String = "Reject"
    End Structure
    ''' <summary>
    ''' Each member is its own bit (1, 2, 4, 8, 16), so kinds can be combined with Or and tested
    ''' with And; Materials Or Services is 6.
    ''' </summary>
    Public Enum EntityType
        Components = 1 << 0
        Materials = 1 << 1
        Services = 1 << 2
        Instruments = 1 << 3
        MeasurementInstruments = 1 << 4
    End Enum

    ''' <summary>
    ''' The data set and row are passed ByRef, so an implementation may replace the caller's
    ''' references, not only change their contents.
    ''' </summary>
    Public Interface ICalculations
        Sub DoCalculation(ByRef ds As TelvaRaDataSet, ByVal FieldName As String, ByVal TableName As String, Optional ByRef dr As DataRow = Nothing)
        Sub CalculateIndependentFields(ByVal TableName As String, ByRef ds As TelvaRaDataSet, ByRef dr As DataRow)
        Sub ReCalculateAll(ByVal TableName As String, ByRef ds As TelvaRaDataSet, Optional ByVal dr As DataRow = Nothing)
        Sub CallDE(ByRef ds As TelvaRaDataSet, ByVal FieldName As String, ByVal TableName As String, Optional ByRef dr As DataRow = Nothing)
    End Interface

    ''' <summary>
    ''' Keyed store on top of DictionaryBase whose members do not throw for a missing key. Adding an
    ''' existing key replaces the value, reading a missing key gives Nothing, and removing a missing
    ''' key does nothing.
    ''' </summary>
    Public Class TelvaRaDictionary
        Inherits DictionaryBase
        ''' <summary>
        ''' The argument order is value first and key second, the reverse of the Dictionary.Add call
        ''' inside.
        ''' </summary>
        Public Sub Add(ByVal Value As Object, ByVal Key As Object)
            ' the Dictionary() property is inherited from DictionaryBase
            ' and is the actual hash table that stores key and values

            If Dictionary.Contains(Key) Then
                Dictionary(Key) = Value
            Else : Dictionary.Add(Key, Value)
            End If

        End Sub

        Public Function Exist(ByVal Key As Object) As Boolean
            Dim ret As Boolean
            If Dictionary.Contains(Key) Then
                ret = True
            Else
                ret = False
            End If

            Return ret

        End Function

        ''' <summary>
        ''' Any exception in the lookup, such as the hash table rejecting a Nothing key, is
        ''' swallowed and the getter returns Nothing. A missing key and a stored Nothing therefore
        ''' look the same.
        ''' </summary>
        Default Public Property Item(ByVal Key As Object) As Object

            ' again the Dictionary() connects you to the
            ' base-class hash table
            Get
                Dim res As Object
                Try
                    If Exist(Key) Then
                        res = Dictionary(Key)
                    End If
                Catch ex As Exception

                End Try

                Return res
            End Get

            Set(ByVal Value As Object)
                ' Assigning through the indexer adds the key if absent and replaces the value
                ' otherwise, like Add.
                Dictionary(Key) = Value
            End Set
        End Property

        Public Sub Remove(ByVal Key As Object)
            If Dictionary.Contains(Key) Then
                Dictionary.Remove(Key)
            End If

        End Sub

        ''' <summary>
        ''' Republishes the base class's protected Dictionary as public so outside code, such as
        ''' ActiveForms.Clear, can reach the table directly.
        ''' </summary>
        Public ReadOnly Property Dictionary() As System.Collections.IDictionary
            Get
                Return MyBase.Dictionary
            End Get
        End Property

        ''' <summary>
        ''' Returns the position of key in the current enumeration order of the keys, or -1 if
        ''' absent. That order comes from the hash table, not from insertion, and may shift when
        ''' entries are added or removed. Every key must be a String, or the loop's conversion
        ''' throws. The = here ignores case under Option Compare Text, while Exist and Item use the
        ''' table's own key equality.
        ''' </summary>
        Public Function IndexOf(key As String) As Integer
            Dim i As Integer = -1

            ' Iterate over the keys and find the index of the key.
            For Each k As String In Dictionary.Keys
                i = i + 1
                If k = key Then
                    Return i
                End If
            Next
            Return -1
        End Function

    End Class

    ''' <summary>
    ''' Commands are named by a string, with any arguments following it; the download subs above
    ''' call it this way.
    ''' </summary>
    Public Interface IRKbaseAction
        Function DoAction(action As String, ParamArray params() As Object) As Object

    End Interface

    Public Interface IRKbaseItemObject
        Property Connection As Object
        ReadOnly Property ItemProperties As TelvaRaDictionary
        Sub Execute()
    End Interface

    Public Interface IWarningMgr
        Event StatusChanged As Action(Of Integer)
        Sub ShowUI()
    End Interface

    ''' <summary>
    ''' Carries a SQL connection and transaction for an item, plus its own property store.
    ''' </summary>
    Public Class PostingItem
        Implements IRKbaseItemObject

        Protected mConn As SqlConnection

        Public Property Connection As Object Implements IRKbaseItemObject.Connection
            Get
                Return mConn

            End Get
            Set(value As Object)
                ' Connection is typed Object for the interface, but the value lands in a
                ' SqlConnection field, so any other type throws InvalidCastException on
                ' assignment. Nothing is accepted.
                mConn = value
            End Set
        End Property

        ''' <summary>
        ''' One store per instance, created with the object and exposed read-only through
        ''' ItemProperties.
        ''' </summary>
        Protected mProperties As New TelvaRaDictionary
        Public Property Transaction As SqlTransaction
            Get
                Return mTrans
            End Get
            Set(value As SqlTransaction)
                mTrans = value
            End Set
        End Property

        Public Sub Execute() Implements IRKbaseItemObject.Execute

        End Sub

        Public ReadOnly Property ItemProperties As TelvaRaDictionary Implements IRKbaseItemObject.ItemProperties
            Get
                Return mProperties
            End Get
        End Property

        Protected mTrans As SqlTransaction
    End Class

    Public Interface IRKbaseBrowser
        Event ItemSelected As Action(Of Object)
        ReadOnly Property SelectedID() As Object
        Function [Next]() As Boolean
        Function Prev() As Boolean
        Sub ShowUI()

        ''' <summary>
        ''' Parameters can only be set, never read back through the interface.
        ''' </summary>
        WriteOnly Property Parameters() As List(Of Object)
        Sub SaveInitialData()

    End Interface

    ''' <summary>
    ''' One filter: a condition on a table field of a given type, plus a collection of values.
    ''' </summary>
    Public Class DFQFilter
        Protected mstrCondition As String
        Protected mstrFieldName As String
        Protected mstrTableName As String
        Protected mstrFieldType As String
        Property Condition() As String
            Get
                Return mstrCondition
            End Get
            Set(ByVal value As String)
                mstrCondition = value
            End Set
        End Property
        Property FieldName() As String
            Get
                Return mstrFieldName
            End Get
            Set(ByVal value As String)
                mstrFieldName = value
            End Set
        End Property
        Property FieldType() As String
            Get
                Return mstrFieldType
            End Get
            Set(ByVal value As String)
                mstrFieldType = value
            End Set
        End Property

        Property TableName() As String
            Get
                Return mstrTableName
            End Get
            Set(ByVal value As String)
                mstrTableName = value
            End Set
        End Property

        ''' <summary>
        ''' A VB Collection, which numbers items from 1; GetValue uses the same numbering.
        ''' </summary>
        Protected mFieldValues As New Collection

        Property FieldValues() As Collection
            Get
                Return mFieldValues
            End Get
            Set(ByVal value As Collection)
                mFieldValues = value
            End Set
        End Property

        ''' <summary>
        ''' Walks the values counting from 1 and returns the i-th as a String. With values "a" and
        ''' "b", GetValue(2) returns "b", while 3, 0 or any negative i returns an empty string. A
        ''' value CType cannot turn into a String throws.
        ''' </summary>
        Public Function GetValue(i As Integer) As String

            Dim j As Integer = 0
            For Each s As Object In FieldValues
                j = j + 1
                If j = i Then
                    Return CType(s, String)
                End If
            Next

            Return ""
        End Function
    End Class

    ''' <summary>
    ''' Can be placed only on methods; strName keeps the text given to the constructor.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public Class FieldNameAttribute
        Inherits Attribute

        Public strName As String

        Public Sub New(value As String)
            strName = value
        End Sub

    End Class

    Public Class ModuleData
        Public COUNTER As Integer
        Public Right As String
        Public Description As String
        Public [Module] As String
        Public HelpIndex As String
        Public mType As Integer

    End Class

    ''' <summary>
    ''' Carries a message with current and maximum progress values; all three stay settable after
    ''' construction, so a handler may change them.
    ''' </summary>
    Public Class ProgressFeedBackEventArgs
        Inherits EventArgs

        Protected mMessage As String
        Protected mMaxValue As Integer
        Protected mCurrentValue As Integer

        Public Sub New(Message As String, MaxValue As Integer, CurrentValue As Integer)
            mMessage = Message
            mMaxValue = MaxValue
            mCurrentValue = CurrentValue
        End Sub

        Public Property Message As String
            Get
                Return mMessage
            End Get
            Set(value As String)
                mMessage = value
            End Set
        End Property

        Public Property MaxValue As Integer
            Get
                Return mMaxValue
            End Get
            Set(value As Integer)
                mMaxValue = value
            End Set
        End Property

        Public Property CurrentValue As Integer
            Get
                Return mCurrentValue
            End Get
            Set(value As Integer)
                mCurrentValue = value
            End Set
        End Property
    End Class

    Public Delegate Sub ProgressFeedBackEventHandler(sender As Object, e As ProgressFeedBackEventArgs)

    ''' <summary>
    ''' The role checks that take no employee read the global CurrentUser, not this instance's
    ''' EmployeeID.
    ''' </summary>
    Public Class TelvaRaUser
        Public UserUCode As Integer
        Public UserName As String
        Public UserFullName As String
        Public Password As String
        Public Salt As String
        Public UserRights As String
        Public UserGroupName As String
        Public UserGroupUCode As String
        Public UserWaitTime As Integer
        Public UserMinimize As Boolean
        Public EmployeeID As Object
        Public EmployeeName As String
        Public EmployeeFullName As String
        Public Function IsInRole(roleCode As String, employeeID As Integer, Optional defaultVal As Boolean = False) As Boolean
            CheckRole(roleCode)
            Return GetBool(GlobalMSSqlHelper.ExecuteScalar("SELECT exact.IsInRole(@PARAM0, @PARAM1, @PARAM2)", employeeID, roleCode, defaultVal))
        End Function

        ''' <summary>
        ''' Same query, but the employee comes from CurrentUser.EmployeeID through GetInt, not from
        ''' this object.
        ''' </summary>
        Public Function IsInRole(roleCode As String, Optional defaultVal As Boolean = False) As Boolean
            CheckRole(roleCode)
            Return GetBool(GlobalMSSqlHelper.ExecuteScalar("SELECT exact.IsInRole(@PARAM0, @PARAM1, @PARAM2)", GetInt(CurrentUser.EmployeeID), roleCode, defaultVal))
        End Function

        ''' <summary>
        ''' Loads the rows of exact.RoleNotes for the logged-in employee and the role, and returns
        ''' each row's Notes as a string in row order. No rows gives an empty list.
        ''' </summary>
        Public Function RoleNotes(roleCode As String) As List(Of String)
            Dim notesTable As DataTable = GlobalMSSqlHelper.LoadDataTable("SELECT * FROM exact.RoleNotes(@PARAM0, @PARAM1)", False, GetInt(CurrentUser.EmployeeID), roleCode)
            Dim result As New List(Of String)

            For Each dr As DataRow In notesTable.Rows
                result.Add(GetStr(dr("Notes")))
            Next

            Return result
        End Function

        ''' <summary>
        ''' Returns True for any code.
        ''' </summary>
        Private Function CheckRole(roleCode As String) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' True when at least one EmployeeRole row has this Code; a count of zero gives False.
        ''' </summary>
        Public Function RoleExists(roleCode As String) As Boolean
            If GetInt(GlobalMSSqlHelper.ExecuteScalar("SELECT COUNT(*) from EmployeeRole WHERE Code=@PARAM0", roleCode)) = 0 Then
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Checks the global CurrentUser, not this object. No current user gives False; otherwise
        ''' the group name must equal "admin". Since Option Compare Text already ignores case,
        ''' ToLower does not change the result. A Nothing group name throws in ToLower.
        ''' </summary>
        Public Function IsAdmin() As Boolean
            If CurrentUser Is Nothing Then Return False

            Return CurrentUser.UserGroupName.ToLower = "admin"

        End Function
    End Class


    ''' <summary>
    ''' Wraps one TelvaRaClients value. IEquatable compares it with an enum value, not with another
    ''' TelvaRaClient.
    ''' </summary>
    Public Class TelvaRaClient
        Implements IEquatable(Of TelvaRaClients)

        Private _Client As TelvaRaClients

        Public Property Client() As TelvaRaClients
            Get
                Return _Client
            End Get
            Set(ByVal value As TelvaRaClients)
                _Client = value
            End Set
        End Property

        ''' <summary>
        ''' Names are matched without regard to case. An unknown name leaves Client at None, and a
        ''' Nothing name throws in ToLower. Two names map to LorveriaRaztovarna.
        ''' </summary>
        Public Sub New(name As String)
            Select Case name.ToLower
                Case "telraria"
                    Client = TelvaRaClients.Telraria
                Case "lorrobex"
                    Client = TelvaRaClients.Lorrobex
                Case "alrenor"
                    Client = TelvaRaClients.Alrenor
                Case "raltenor"
                    Client = TelvaRaClients.Raltenor
                Case "dravovex"
                    Client = TelvaRaClients.Dravovex
                Case "sped"
                    Client = TelvaRaClients.Sped
                Case "eldevia"
                    Client = TelvaRaClients.ELDEVIA
                Case "allazo", "tovaroraztovarna"
                    Client = TelvaRaClients.LorveriaRaztovarna
                Case "syredex"
                    Client = TelvaRaClients.Syredex
                Case "quanefen"
                    Client = TelvaRaClients.Quanefen
                Case "belvezo"
                    Client = TelvaRaClients.Belvezo
            End Select
        End Sub

        ''' <summary>
        ''' Display name for the client. None, or any value that is not a single listed client such
        ''' as a combination of bits, leaves name as Nothing.
        ''' </summary>
        Public ReadOnly Property CompanyName As String
            Get
                Dim name As String
                Select Case Client
                    Case TelvaRaClients.Lorrobex
                        name = "Фирма Алфа"
                    Case TelvaRaClients.Dravovex
                        name = "Фирма Бета"
                    Case TelvaRaClients.Alrenor
                        name = "Фирма Гама"
                    Case TelvaRaClients.Telraria
                        name = "Фирма Делта"
                    Case TelvaRaClients.Syredex
                        name = "Фирма Епсилон"
                    Case TelvaRaClients.Raltenor
                        name = "Фирма Зета"
                    Case TelvaRaClients.Sped
                        name = "Фирма Ета"
                    Case TelvaRaClients.Belvezo
                        name = "Фирма Тета"
                    Case TelvaRaClients.LorveriaRaztovarna
                        name = "Фирма Йота"
                    Case TelvaRaClients.ELDEVIA
                        name = "Фирма Капа"
                    Case TelvaRaClients.Quanefen
                        name = "Фирма Ламбда"
                End Select
                Return name
            End Get
        End Property

        ''' <summary>
        ''' Same mapping without the "Фирма" prefix, with the same Nothing for unlisted values.
        ''' </summary>
        Public ReadOnly Property ShortName As String
            Get
                Dim name As String
                Select Case Client
                    Case TelvaRaClients.Lorrobex
                        name = "Алфа"
                    Case TelvaRaClients.Dravovex
                        name = "Бета"
                    Case TelvaRaClients.Alrenor
                        name = "Гама"
                    Case TelvaRaClients.Telraria
                        name = "Делта"
                    Case TelvaRaClients.Syredex
                        name = "Епсилон"
                    Case TelvaRaClients.Raltenor
                        name = "Зета"
                    Case TelvaRaClients.Sped
                        name = "Ета"
                    Case TelvaRaClients.Belvezo
                        name = "Тета"
                    Case TelvaRaClients.LorveriaRaztovarna
                        name = "Йота"
                    Case TelvaRaClients.ELDEVIA
                        name = "Капа"
                    Case TelvaRaClients.Quanefen
                        name = "Ламбда"
                End Select
                Return name
            End Get
        End Property

        ''' <summary>
        ''' True when the client equals any listed value exactly. No arguments gives False, and a
        ''' combined value in the list matches only that exact combination.
        ''' </summary>
        Public Function IsAnyOf(ParamArray ClientList() As TelvaRaClients) As Boolean
            For Each listedClient As TelvaRaClients In ClientList
                If listedClient = Me.Client Then
                    Return True
                End If
            Next
            Return False
        End Function

        Public Function IsCustomsWarehouse() As Boolean
            ' The mask is 2016, the Or of bits 32 to 1024 (Sped through Belvezo). For example,
            ' Sped (32) And 2016 is 32, which is non-zero, so the result is True. Telraria (1) And
            ' 2016 is 0, so it is False. A client of None always gives False.
            Return (Client And (TelvaRaClients.Sped Or TelvaRaClients.ELDEVIA Or TelvaRaClients.LorveriaRaztovarna Or TelvaRaClients.Syredex Or TelvaRaClients.Quanefen Or TelvaRaClients.Belvezo)) <> 0
        End Function

        Public Overloads Function Equals(other As TelvaRaClients) As Boolean Implements IEquatable(Of TelvaRaClients).Equals
            Return Client = other
        End Function

        ''' <summary>
        ''' These operators apply only with the wrapper on the left and the enum on the right, as in
        ''' client = TelvaRaClients.Sped. A Nothing wrapper throws when Equals is called.
        ''' </summary>
        Public Shared Operator =(c1 As TelvaRaClient, c2 As TelvaRaClients) As Boolean
            Return c1.Equals(c2)
        End Operator

        Public Shared Operator <>(c1 As TelvaRaClient, c2 As TelvaRaClients) As Boolean
            Return Not (c1 = c2)
        End Operator

        ''' <summary>
        ''' True when the client shares at least one bit with the mask. For example, Sped with (Sped
        ''' Or Belvezo) gives 32, which is True.
        ''' </summary>
        Public Shared Operator And(c1 As TelvaRaClient, c2 As TelvaRaClients) As Boolean
            Return CBool(c1.Client And c2)
        End Operator
        ''' <summary>
        ''' True whenever either side is non-zero: None Or None is False, but None Or Telraria is
        ''' True.
        ''' </summary>
        Public Shared Operator Or(c1 As TelvaRaClient, c2 As TelvaRaClients) As Boolean
            Return CBool(c1.Client Or c2)
        End Operator
        ''' <summary>
        ''' True whenever the two values differ; Sped Xor Sped is 0, so the result is False.
        ''' </summary>
        Public Shared Operator Xor(c1 As TelvaRaClient, c2 As TelvaRaClients) As Boolean
            Return CBool(c1.Client Xor c2)
        End Operator

    End Class

    ''' <summary>
    ''' Each client is a single bit, so masks such as the one in IsCustomsWarehouse work. None is 0
    ''' and matches no mask.
    ''' </summary>
    Public Enum TelvaRaClients
        None = 0
        Telraria = 1 << 0
        Lorrobex = 1 << 1
        Alrenor = 1 << 2
        Raltenor = 1 << 3
        Dravovex = 1 << 4
        Sped = 1 << 5
        ELDEVIA = 1 << 6
        LorveriaRaztovarna = 1 << 7
        Syredex = 1 << 8
        Quanefen = 1 << 9
        Belvezo = 1 << 10
    End Enum

    ''' <summary>
    ''' Pairs a table with a title and subtitle.
    ''' </summary>
    Public Class XMLReportData
        Private _Data As DataTable
        Private _Title As String
        Private _Subtitle As String

        Public Property Data As DataTable
            Get
                Return _Data
            End Get
            Set(value As DataTable)
                _Data = value
            End Set
        End Property

        Public Property Title As String
            Get
                Return _Title
            End Get
            Set(value As String)
                _Title = value
            End Set
        End Property

        Public Property Subtitle As String
            Get
                Return _Subtitle
            End Get
            Set(value As String)
                _Subtitle = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Names one table field; the constructor sets both parts together.
    ''' </summary>
    Public Class LogChangesField
        Private _TableName As String
        Private _FieldName As String
        Public Property TableName As String
            Get
                Return _TableName
            End Get
            Set(value As String)
                _TableName = value
            End Set
        End Property
        Public Property FieldName As String
            Get
                Return _FieldName
            End Get
            Set(value As String)
                _FieldName = value
            End Set
        End Property
        Public Sub New(table As String, field As String)
            TableName = table
            FieldName = field
        End Sub
    End Class

    ''' <summary>
    ''' Pairs display text with a value and a Disabled flag.
    ''' </summary>
    Public Class ListItem
        Private strItemText As String
        Private vItemVal As Object

        Public Sub New(Text As String, Value As Object)
            strItemText = Text
            vItemVal = Value
        End Sub

        Public Property ItemText As String
            Get
                ' Assigning to the property's own name sets the getter's return value.
                ItemText = strItemText
            End Get
            Set(value As String)
                strItemText = value
            End Set
        End Property

        Public Property ItemVal As Object
            Get
                ItemVal = vItemVal
            End Get
            Set(value As Object)
                vItemVal = value
            End Set
        End Property

        Protected mDisabled As Boolean
        Public Property Disabled As Boolean
            Get
                Return mDisabled
            End Get
            Set(value As Boolean)
                mDisabled = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Display text with a fixed-size array of values.
    ''' </summary>
    Public Class ListItem2
        Private strItemText As String
        Private itemValues() As Object
        Public Property ItemText As String
            Get
                ItemText = strItemText
            End Get
            Set(value As String)
                strItemText = value
            End Set
        End Property

        Public Property ItemVal As Object
            Get
                ' Returns the stored array itself, so changes made through it change this item.
                Return itemValues
            End Get
            Set(value As Object)
                ' The value is stored as Object(); a non-array value throws InvalidCastException,
                ' and Nothing clears the array.
                itemValues = value
            End Set
        End Property

        ''' <summary>
        ''' Creates iSize slots, indexed 0 to iSize - 1; an iSize of 0 gives an empty array.
        ''' </summary>
        Public Sub New(iSize As Integer)
            ReDim itemValues(iSize - 1)
        End Sub
    End Class


End Module
