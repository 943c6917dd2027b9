' Holds module-level helpers: a scalar SQL runner over a shared connection and optional
' transaction, typed single-row table lookups, and a set of small text, number and date functions
' prefixed "af". Every typed afFileLookUp overload hands off to the Object overload. That overload
' builds a SELECT against one table, binds the search value as @PARAM0 and runs it through
' MSSqlHelper.GlobalMSSqlHelper, and the caller's overload then converts the result or sets a
' default. ExecuteSqlFunc reads the field behind Conn and CurrentTransaction, so Conn must be set
' before it runs. Option Compare Text makes string comparisons written with = here, as in afCase,
' case-insensitive.
Option Compare Text
Imports System.Data.SqlClient
Public Module ExternalFunc
    Public WebFlag As Boolean

    Private mConn As SqlConnection
    Public Property Conn() As SqlConnection
        Get
            Return mConn
        End Get
        Set(ByVal value As SqlConnection)
            mConn = value
        End Set
    End Property

    ''' <summary>
    ''' While this is set, every command ExecuteSqlFunc builds joins this transaction; Nothing runs
    ''' commands without one.
    ''' </summary>
    Public CurrentTransaction As SqlTransaction

    ''' <summary>
    ''' Runs qs on the shared connection and returns ExecuteScalar's result, the first column of the
    ''' first row. Parameters must hold only SqlParameter objects, since each item is cast in the
    ''' For Each. A SqlException shows its message in a box, and the function then returns Nothing.
    ''' </summary>
    Public Function ExecuteSqlFunc(qs As String, Parameters As Collection) As Object

        Dim ConnectionOpenedByMe As Boolean
        ' The command binds mConn before its State is read, so Conn must already hold a connection
        ' when this runs.
        Dim DBcmd = New SqlClient.SqlCommand(qs, mConn)
        Try
            ' ConnectionOpenedByMe records that this call opened the connection, so the Finally block closes only
            ' a connection it opened. A connection the caller left open, for example under a
            ' transaction, stays open.
            If mConn.State <> ConnectionState.Open Then
                mConn.Open()
                ConnectionOpenedByMe = True
            End If
            If CurrentTransaction IsNot Nothing Then
                DBcmd.Transaction = CurrentTransaction
            End If

            ' A SqlParameter can belong to only one command's collection at a time, so each call
            ' needs parameter objects that no other command holds.
            For Each par As SqlClient.SqlParameter In Parameters
                DBcmd.Parameters.Add(par)
            Next
            Return DBcmd.ExecuteScalar

        Catch ex As SqlClient.SqlException
            MsgBox(ex.Message, , "ExecuteSqlFunc")
        Finally
            ' And evaluates both sides, and the close happens only when the connection is open and
            ' this call opened it.
            If mConn.State = ConnectionState.Open And ConnectionOpenedByMe Then
                mConn.Close()
            End If
        End Try

    End Function

#Region "afFileLookup"
    ''' <summary>
    ''' Returns the field's text through ReturnValue. When no value is found, ReturnValue is the
    ''' empty string and the result is False.
    ''' </summary>
    Public Function afFileLookUp(ByVal TableName As String, ByRef ReturnValue As String, ReturnFieldName As String, SearchFieldName As String, SearchData As Object) As Boolean
        Dim dbval As Object
        ' dbval is declared As Object, so overload resolution picks the Object overload here
        ' instead of recursing into this one. The same holds for each typed overload below.
        If afFileLookUp(TableName, dbval, ReturnFieldName, SearchFieldName, SearchData) Then
            ReturnValue = dbval.ToString
            Return True
        Else
            ReturnValue = String.Empty
            Return False
        End If
    End Function

    ''' <summary>
    ''' A failed lookup also sets False, so only the return value tells a missing row from a stored
    ''' False.
    ''' </summary>
    Public Function afFileLookUp(ByVal TableName As String, ByRef ReturnValue As Boolean, ReturnFieldName As String, SearchFieldName As String, SearchData As Object) As Boolean
        Dim dbval As Object
        If afFileLookUp(TableName, dbval, ReturnFieldName, SearchFieldName, SearchData) Then
            ReturnValue = GetBool(dbval)
            Return True
        Else
            ReturnValue = False
            Return False
        End If
    End Function

    ''' <summary>
    ''' On failure ReturnValue is Nothing, which lets the caller tell no row apart from a False
    ''' value.
    ''' </summary>
    Public Function afFileLookUp(ByVal TableName As String, ByRef ReturnValue As Boolean?, ReturnFieldName As String, SearchFieldName As String, SearchData As Object) As Boolean
        Dim dbval As Object
        If afFileLookUp(TableName, dbval, ReturnFieldName, SearchFieldName, SearchData) Then
            ReturnValue = GetBool(dbval)
            Return True
        Else
            ReturnValue = Nothing
            Return False
        End If
    End Function

    ''' <summary>
    ''' The non-nullable numeric overloads set 0 on failure, and their nullable twins set Nothing
    ''' instead.
    ''' </summary>
    Public Function afFileLookUp(ByVal TableName As String, ByRef ReturnValue As Long, ReturnFieldName As String, SearchFieldName As String, SearchData As Object) As Boolean
        Dim dbval As Object
        If afFileLookUp(TableName, dbval, ReturnFieldName, SearchFieldName, SearchData) Then
            ReturnValue = GetLong(dbval)
            Return True
        Else
            ReturnValue = 0
            Return False
        End If
    End Function

    Public Function afFileLookUp(ByVal TableName As String, ByRef ReturnValue As Long?, ReturnFieldName As String, SearchFieldName As String, SearchData As Object) As Boolean
        Dim dbval As Object
        If afFileLookUp(TableName, dbval, ReturnFieldName, SearchFieldName, SearchData) Then
            ReturnValue = GetLong(dbval)
            Return True
        Else
            ReturnValue = Nothing
            Return False
        End If
    End Function

    Public Function afFileLookUp(ByVal TableName As String, ByRef ReturnValue As Double, ReturnFieldName As String, SearchFieldName As String, SearchData As Object) As Boolean
        Dim dbval As Object
        If afFileLookUp(TableName, dbval, ReturnFieldName, SearchFieldName, SearchData) Then
            ReturnValue = GetDbl(dbval)
            Return True
        Else
            ReturnValue = 0
            Return False
        End If
    End Function

    Public Function afFileLookUp(ByVal TableName As String, ByRef ReturnValue As Double?, ReturnFieldName As String, SearchFieldName As String, SearchData As Object) As Boolean
        Dim dbval As Object
        If afFileLookUp(TableName, dbval, ReturnFieldName, SearchFieldName, SearchData) Then
            ReturnValue = GetDbl(dbval)
            Return True
        Else
            ReturnValue = Nothing
            Return False
        End If
    End Function

    Public Function afFileLookUp(ByVal TableName As String, ByRef ReturnValue As Integer, ReturnFieldName As String, SearchFieldName As String, SearchData As Object) As Boolean
        Dim dbval As Object
        If afFileLookUp(TableName, dbval, ReturnFieldName, SearchFieldName, SearchData) Then
            ReturnValue = GetInt(dbval)
            Return True
        Else
            ReturnValue = 0
            Return False
        End If
    End Function

    Public Function afFileLookUp(ByVal TableName As String, ByRef ReturnValue As Integer?, ReturnFieldName As String, SearchFieldName As String, SearchData As Object) As Boolean
        Dim dbval As Object
        If afFileLookUp(TableName, dbval, ReturnFieldName, SearchFieldName, SearchData) Then
            ReturnValue = GetInt(dbval)
            Return True
        Else
            ReturnValue = Nothing
            Return False
        End If
    End Function

    ''' <summary>
    ''' Assigning Nothing to a Date gives its default value, midnight on 1 January of year 1.
    ''' </summary>
    Public Function afFileLookUp(ByVal TableName As String, ByRef ReturnValue As Date, ReturnFieldName As String, SearchFieldName As String, SearchData As Object) As Boolean
        Dim dbval As Object
        If afFileLookUp(TableName, dbval, ReturnFieldName, SearchFieldName, SearchData) Then
            ReturnValue = GetDate(dbval)
            Return True
        Else
            ReturnValue = Nothing
            Return False
        End If
    End Function

    Public Function afFileLookUp(ByVal TableName As String, ByRef ReturnValue As Date?, ReturnFieldName As String, SearchFieldName As String, SearchData As Object) As Boolean
        Dim dbval As Object
        If afFileLookUp(TableName, dbval, ReturnFieldName, SearchFieldName, SearchData) Then
            ReturnValue = GetDate(dbval)
            Return True
        Else
            ReturnValue = Nothing
            Return False
        End If
    End Function

    ''' <summary>
    ''' A Nothing SearchData returns False without running a query. A ReturnFieldName with no comma
    ''' yields one scalar value, and a comma yields the first row as a DataRow. Field names are
    ''' bracketed, but TableName goes into the SQL text unchanged.
    ''' </summary>
    Public Function afFileLookUp(ByVal TableName As String, ByRef ReturnValue As Object, _
                                            ReturnFieldName As String, SearchFieldName As String, SearchData As Object) As Boolean
        If SearchData Is Nothing Then
            ReturnValue = Nothing
            Return False
        End If
        Try
            Dim SelectString As String

            If ReturnFieldName.IndexOf(",") < 0 Then

                ' Example: table Customers, return field Name, search field Id gives SELECT [Name]
                ' FROM Customers WHERE [Id]=@PARAM0. A "]" inside a name is doubled so the bracket
                ' still closes there.
                SelectString = "SELECT [" & ReturnFieldName.Replace("]", "]]") & "] FROM " & TableName & " WHERE [" & SearchFieldName.Replace("]", "]]") & "]=@PARAM0"
                ReturnValue = MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar(SelectString, SearchData)

            Else

                ' "Name,City" becomes [Name],[City]. Spaces around commas end up inside the
                ' brackets, so the fields must be listed without them.
                SelectString = "SELECT [" & ReturnFieldName.Replace("]", "]]").Replace(",", "],[") & "] FROM " & TableName & " WHERE [" & SearchFieldName.Replace("]", "]]") & "]=@PARAM0"
                Dim da As New SqlDataAdapter
                Dim dt As New DataTable
                dt = MSSqlHelper.GlobalMSSqlHelper.LoadDataTable(SelectString, False, SearchData)
                If dt.Rows.Count > 0 Then
                    ' Several fields hand back the first row as a DataRow, and no rows give
                    ' Nothing.
                    ReturnValue = dt.Rows(0)
                Else
                    ReturnValue = Nothing
                End If

            End If
            Return ReturnValue IsNot Nothing
        Catch ex As SqlException
            ' After the message box, control falls off the end, so the function returns False and
            ' ReturnValue keeps the value it held on entry.
            MsgBox(ex.Message, , "afFileLookup")
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Adds ds.SafeGet for each field name in turn, passing 0 as the third argument. With no names,
    ''' UBound is -1, the loop is skipped and the result is 0.
    ''' </summary>
    Public Function afSum(ds As TelvaRaDataSet, ByVal TableName As String, ParamArray Fields() As String) As Double
        Dim ret As Double

        For i As Integer = 0 To UBound(Fields)
            ret += ds.SafeGet(TableName, Fields(i), 0)
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Same running sum, but each field is read through ds.SafeGet from the given row dr.
    ''' </summary>
    Public Function afSum(ds As TelvaRaDataSet, ByVal dr As DataRow, ParamArray Fields() As String) As Double
        Dim ret As Double

        For i As Integer = 0 To UBound(Fields)
            ret += ds.SafeGet(Fields(i), dr)
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Numbers pass through GetDbl, and Numeric -1 skips rounding. Otherwise the value is scaled by
    ''' 10^Numeric, formatted "#0" to a whole number and scaled back: 3.14159 with 2 gives 314.159,
    ''' then "314", then "3.14". Values that fail CheckForNum come back unchanged.
    ''' </summary>
    Public Function afStr(Expression As Object, Optional Numeric As Integer = -1) As Object
        If CheckForNum(Expression) Then
            Expression = GetDbl(Expression)
            If Numeric = -1 Then
                Return GetStr(Expression)
            End If
            Expression = Expression * 10 ^ Numeric
            Expression = Format(Expression, "#0")
            Return CStr(Expression / 10 ^ Numeric)
        End If
        Return Expression
    End Function

    ''' <summary>
    ''' Uses the same scale, format and scale-back steps as afStr but returns a Double. 12.3456 with
    ''' 2 gives 1234.56, then "1235", then 12.35. A negative Numeric rounds to tens or hundreds:
    ''' 1234 with -2 gives 1200.
    ''' </summary>
    Public Function afRound(NumExpression As Object, Numeric As Integer)
        NumExpression = GetDbl(NumExpression)
        NumExpression = NumExpression * 10 ^ Numeric
        NumExpression = Format(NumExpression, "#0")
        NumExpression = CDbl(NumExpression / 10 ^ Numeric)
        Return NumExpression
    End Function

    ''' <summary>
    ''' Trims both ends and turns each run of inner spaces into one, so "  a   b " becomes "a b".
    ''' Only the space character is treated this way.
    ''' </summary>
    Public Function afTrim(StrExpression As Object) As String

        Dim i As Integer
        Dim afResult As String, ch As String
        Dim afterNonBlank As Boolean

        StrExpression = Trim(StrExpression)
        afResult = ""

        If Len(StrExpression) > 0 Then
            For i = 1 To Len(StrExpression)
                ch = Mid(StrExpression, i, 1)
                ' afterNonBlank is set after a non-space character, so only the first space of a
                ' run is kept.
                If ch <> " " Or afterNonBlank Then
                    afResult = afResult & ch
                    If ch = " " Then
                        afterNonBlank = False
                    Else
                        afterNonBlank = True
                    End If
                End If
            Next
        End If

        Return afResult

    End Function

    ''' <summary>
    ''' Returns the smallest argument that passes CheckForNum, or Nothing when none does. Or
    ''' evaluates both sides, so on the first numeric argument afResult is still Nothing in the
    ''' comparison. NoFirst is what makes that argument the starting value.
    ''' </summary>
    Public Function afMin(ParamArray Numeric() As Object) As Object
        Dim i As Integer, afResult As Object
        Dim NoFirst As Boolean = True

        For i = 0 To UBound(Numeric)
            If CheckForNum(Numeric(i)) Then
                If (afResult > Numeric(i)) Or NoFirst Then
                    afResult = Numeric(i)
                    NoFirst = False
                End If
            End If
        Next i

        If NoFirst Then
            Return Nothing
        Else
            Return afResult
        End If
    End Function

    ''' <summary>
    ''' Index is zero-based into the arguments, and an index outside them throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Public Function afChoose(ByVal Index As Long, ParamArray afVariant() As Object) As Object
        Return (afVariant(Index))
    End Function

    ''' <summary>
    ''' afVariant holds pairs of match value and result, and the first pair whose match equals
    ''' CaseExpression gives the result. A list with fewer than two items or an odd count, or no
    ''' match, gives ElseExpression. afCase(2, "none", 1, "one", 2, "two") returns "two".
    ''' </summary>
    Public Function afCase(CaseExpression As Object, ElseExpression As Object, ParamArray afVariant() As Object) As Object
        If UBound(afVariant) < 1 Or (UBound(afVariant) + 1) Mod 2 <> 0 Then
            Return ElseExpression
        End If

        Dim i As Integer
        ' The count was checked to be even, so halving it gives the exact number of pairs.
        For i = 1 To (UBound(afVariant) + 1) / 2
            If CaseExpression = afVariant((i - 1) * 2) Then
                Return afVariant(i * 2 - 1)
            End If
        Next
        Return ElseExpression
    End Function

    ''' <summary>
    ''' When Expression1's OLE date is above 1, it counts its days from 31 Dec 1899, multiplies by
    ''' 1440 and adds Expression2's hours and minutes. 1 Jan 1900 with 02:30 gives 1*1440+150 =
    ''' 1590. A time-only Expression1 has an OLE value below 1, and its own time of day is used.
    ''' CLng rounds, so a time after 12:00 on Expression1 adds a day.
    ''' </summary>
    Public Function afMinutes(ByVal Expression1 As DateTime, Optional ByVal Expression2 As DateTime = Nothing) As Long
        Dim day As Long, hourPart As Integer, minutePart As Integer
        If Expression1.ToOADate > 1 Then
            day = CLng(Expression1.ToOADate) - CLng(#12/31/1899#.ToOADate)
            hourPart = Hour(Expression2)
            minutePart = Minute(Expression2)
            Return day * 1440 + hourPart * 60 + minutePart
        End If
        hourPart = Hour(Expression1)
        minutePart = Minute(Expression1)
        Return hourPart * 60 + minutePart
    End Function

    ''' <summary>
    ''' Only a String goes to Val. Any other type, numbers included, returns Nothing.
    ''' </summary>
    Public Function afVal(ByVal Expression) As Object
        If TypeName(Expression) = "String" Then
            Return Val(Expression)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike afVal, any value other than Nothing goes to Val, which reads leading numeric text, so
    ''' "12abc" gives 12.
    ''' </summary>
    Public Function afValue(ByVal Expression) As Object
        If Expression Is Nothing Then
            Return Nothing
        End If
        Return Val(Expression)
    End Function

    ''' <summary>
    ''' Whole OLE days less one: 1 Jan 1900 (OLE 2) gives 1. CLng rounds, so a time after 12:00 adds
    ''' a day.
    ''' </summary>
    Public Function afDateValue(ByVal DateExpression As Date) As Object
        Return CLng(DateExpression.ToOADate) - 1
    End Function

    ''' <summary>
    ''' The same count without the minus one, so 1 Jan 1900 gives 2.
    ''' </summary>
    Public Function afDays(ByVal DateExpression As Date) As Object
        Return CLng(DateExpression.ToOADate)
    End Function

    Public Function afTime() As Object
        Return Now
    End Function

    ''' <summary>
    ''' Builds a day fraction on the OLE scale: 6, 30, 0 gives about 0.2708, which is 06:30 on 30
    ''' Dec 1899. Hours beyond 24 move into later days.
    ''' </summary>
    Public Function afTime2(ByVal hours As Integer, ByVal minutes As Integer, ByVal seconds As Integer) As Object
        Return Date.FromOADate(hours / 24 + minutes / 24 / 60 + seconds / 24 / 60 / 60)
    End Function

    Public Function afToday() As Object
        Return Today()
    End Function

    ''' <summary>
    ''' The "dddd" format gives the full weekday name in the current culture.
    ''' </summary>
    Public Function afDayName(ByVal DateExpression) As Object
        Return Format(DateExpression, "dddd")
    End Function

    ''' <summary>
    ''' The format is "0.00" for 2 places and "0" for zero or fewer, so 3.14159 with 2 gives "3.14".
    ''' </summary>
    Public Function afFixed(ByVal Number As Double, ByVal NumDecimalPlaces As Long) As String
        Dim afFormat As String
        afFormat = IIf(NumDecimalPlaces > 0, "0." & New String("0", NumDecimalPlaces), "0")
        Return Format(Number, afFormat)
    End Function

    ''' <summary>
    ''' Adds 10^-(places+2) before formatting. With 2 places, 1.005 becomes 1.0051 and formats as
    ''' "1.01".
    ''' </summary>
    Public Function afFixedA(ByVal Number As Double, ByVal NumDecimalPlaces As Long) As String
        Number = Number + 10 ^ -(NumDecimalPlaces + 2)
        Dim afFormat As String
        If NumDecimalPlaces > 0 Then
            afFormat = "0." & New String("0", NumDecimalPlaces)
        Else
            afFormat = "0"
        End If
        Return Format(Number, afFormat)
    End Function

    ''' <summary>
    ''' Returns word number NumberWord, counting from 1, after trimming and collapsing runs of
    ''' spaces. "  a  b c" with 2 gives "b", and an out-of-range number gives "".
    ''' </summary>
    Public Function afGroup(ByVal TextExpression As String, ByVal NumberWord As Integer) As String
        TextExpression = Trim(TextExpression)
        While InStr(1, TextExpression, "  ", vbTextCompare) > 0
            TextExpression = Replace(TextExpression, "  ", " ", , , vbTextCompare)
        End While
        Dim Words() As String = Split(TextExpression, " ", , vbTextCompare)
        If NumberWord >= 1 And NumberWord <= UBound(Words) + 1 Then
            Return Words(NumberWord - 1)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' A count of zero or less returns "".
    ''' </summary>
    Public Function afRepeat(ByVal Expression As String, ByVal NumberRepeats As Integer) As String
        Dim afResult As String = "", i As Integer
        For i = 1 To NumberRepeats
            afResult = afResult & Expression
        Next
        Return afResult
    End Function

    ''' <summary>
    ''' A zero-based wrapper over InStr. A miss gives -1 and a match at the first character gives 0,
    ''' and case is ignored.
    ''' </summary>
    Public Function afFind(ByVal SearchText As String, ByVal TextExpression As String, Optional ByVal StartValue As Integer = 0) As Integer
        Return InStr(StartValue + 1, TextExpression, SearchText, vbTextCompare) - 1
    End Function

    Public Function afMonthName(ByVal DateExpression) As String
        Return Format(DateExpression, "MMMM")
    End Function

    Public Function afMonth(ByVal DateExpression) As Object
        Return Month(DateExpression)
    End Function

    ''' <summary>
    ''' Days are added on the OLE scale, so a fractional Days adds part of a day. A Nothing Days
    ''' returns DateExpression as given, and both Nothing return the default Date.
    ''' </summary>
    Public Function afAddDays(DateExpression As Object, Days As Object) As DateTime
        If Days Is Nothing And DateExpression Is Nothing Then
            Return Nothing
        ElseIf Days Is Nothing Then
            Return DateExpression
        Else
            Return Date.FromOADate(CDate(DateExpression).ToOADate + Days)
        End If
    End Function

    Public Function afABS(ByVal NumExpression) As Object
        Return Math.Abs(NumExpression)
    End Function

    ''' <summary>
    ''' Int rounds toward negative infinity, so -2.5 gives -3 where afAtmarkInt gives -2.
    ''' </summary>
    Public Function afInt(ByVal NumExpression) As Object
        Return Int(NumExpression)
    End Function

    ''' <summary>
    ''' Fix drops the fraction toward zero.
    ''' </summary>
    Public Function afAtmarkInt(ByVal NumExpression) As Object
        Return Fix(NumExpression)
    End Function

    Public Function afSQRT(ByVal NumExpression) As Object
        Return Math.Sqrt(NumExpression)
    End Function

    ''' <summary>
    ''' The result is a 1-based position, or 0 when not found, and a start below 1 is raised to 1.
    ''' </summary>
    Public Function afMatch(ByVal TextSearchedIn As Object, ByVal TextSearchedFor As Object, Optional ByVal StartingPosition As Integer = 1) As Object
        If StartingPosition < 1 Then StartingPosition = 1
        Return InStr(StartingPosition, TextSearchedIn, TextSearchedFor, vbTextCompare)
    End Function

    Public Function afYear(ByVal DateExpression) As Object
        DateExpression = CDate(DateExpression)
        Return Year(DateExpression)
    End Function

    ''' <summary>
    ''' Val turns the last two digits into a number, so a year ending in 05 gives 5.
    ''' </summary>
    Public Function afYear2(ByVal DateExpression) As Object
        DateExpression = CDate(DateExpression)
        Return Val(afRight(Year(DateExpression).ToString, 2))
    End Function

    ''' <summary>
    ''' The result is two-digit text, so unlike afYear2 a leading zero is kept.
    ''' </summary>
    Public Function afAtMarkYear(ByVal Expression) As Object
        Expression = CDate(Expression)
        Return Format(Expression, "yy")
    End Function

    ''' <summary>
    ''' A length of zero or less returns "", because Left throws on a negative length.
    ''' </summary>
    Public Function afLeft(ByVal Expression As Object, ByVal Lenght As Long) As String
        If Lenght > 0 Then
            Return Left(Expression, Lenght)
        Else
            Return ""
        End If
    End Function

    Public Function afRight(ByVal Expression As Object, ByVal Lenght As Long) As String
        If Lenght > 0 Then
            Return Right(Expression, Lenght)
        Else
            Return ""
        End If
    End Function

    Public Function afUpper(ByVal Expression) As Object
        Return UCase(Expression)
    End Function

    ''' <summary>
    ''' StartPosition is zero-based and shifted for 1-based Mid. A length of 0 means to the end, so
    ''' "abcdef" from 2 gives "cdef", and with length 2 gives "cd".
    ''' </summary>
    Public Function afMid(ByVal Expression As Object, ByVal StartPosition As Long, Optional ByVal lLenght As Long = 0) As Object
        If lLenght = 0 Then
            Return Mid(Expression, StartPosition + 1)
        Else
            Return Mid(Expression, StartPosition + 1, lLenght)
        End If
    End Function

    ''' <summary>
    ''' For a non-string, Nothing is returned, which as a Long becomes 0.
    ''' </summary>
    Public Function afLen(ByVal Expression) As Long
        If TypeName(Expression) = "String" Then
            Return Len(Expression)
        End If
        Return Nothing
    End Function


End Module
