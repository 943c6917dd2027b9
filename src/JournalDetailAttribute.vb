' Holds one dimension attribute of a journal detail as an XML "Dim" element, and only Value,
' AttrID and Weight are serialized. The attribute name and the value descriptions load lazily from
' the database through the global MSSqlHelper, with the descriptions coming from
' procAttrDescriptions.
Option Compare Text

Imports System.ServiceModel
Imports System.Data.SqlClient
Imports System.Xml.Serialization

<Serializable()> _
<XmlType(TypeName:="Dim")> _
Public Class JournalDetailAttribute


    <XmlIgnore()>
    Public Property GlJournalDetailID As Integer

    <XmlIgnore()>
    Public Property AttrValueSetID As Integer?

    Public Property Value As String

    Public Property AttrID As String

    Private mAttributeName As String
    ''' <summary>
    ''' Each read queries the database while the stored name is still empty.
    ''' </summary>
    <XmlIgnore()>
    Public Property AttributeName As String
        Get
            If String.IsNullOrEmpty(mAttributeName) Then
                LoadAttributeNameFromDB()
            End If
            Return mAttributeName
        End Get
        Set(ByVal value As String)
            mAttributeName = value
        End Set
    End Property

    Private mValueDescription As String
    <XmlIgnore()>
    Public Property ValueDescription As String
        Get
            ' With no description set, the raw Value is returned instead.
            If String.IsNullOrEmpty(mValueDescription) Then
                Return Value
            Else
                Return mValueDescription
            End If
        End Get
        Set(ByVal value As String)
            ' Option Compare Text makes this comparison case-insensitive, so setting "ABC" over
            ' "abc" keeps "abc".
            If mValueDescription <> value Then
                mValueDescription = value
            End If
        End Set
    End Property

    <XmlIgnore()>
    Public Property ValueDescriptionEng As String


    Private mWeight As Double
    Public Property Weight As Double

        Get
            ' Nothing for a Double is 0, so a zero weight reads as 1, and other weights come back
            ' rounded to 8 decimals.
            If mWeight = Nothing Then
                Return 1
            Else
                Return Math.Round(mWeight, 8)
            End If
        End Get

        Set(ByVal value As Double)
            mWeight = Math.Round(value, 8)
        End Set

    End Property

    Private Function TrimToLen(ByVal value As String, ByVal len As Integer) As String
        If len > 0 AndAlso value.Length > len Then
            Return value.Substring(0, len)
        Else
            Return value
        End If
    End Function
    Public Sub LoadDescriptionsFromDB()
        ' Loads only while both descriptions are unset or still equal Value. The properties are
        ' passed ByRef, so VB copies them into temporaries and writes the results back through
        ' their setters after the call.
        If String.IsNullOrEmpty(ValueDescription) OrElse ValueDescription = Value Then
            If String.IsNullOrEmpty(ValueDescriptionEng) OrElse ValueDescriptionEng = Value Then
                GetAttrDescriptions(AttrID, Value, ValueDescription, ValueDescriptionEng, IsSystem)
            End If
        End If
    End Sub

    Public Sub LoadAttributeNameFromDB()
        AttributeName = MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar("SELECT a.Name FROM Attributes a WHERE a.ID=@PARAM0", AttrID)
    End Sub

    <XmlIgnore()>
    Public Property IsSystem As Boolean

    Public Sub New()
        Weight = 1
    End Sub

    Public Shared Sub GetAttrDescriptions(ByVal AttrID As String, ByVal Value As String, ByRef Description As String, ByRef Description2 As String, ByRef IsSystem As Boolean)
        Dim sql As String = "EXEC procAttrDescriptions @PARAM0, @PARAM1, @PARAM2"
        ' The procedure gets AttrID, Nothing and Value in that order. When it returns no rows, the
        ' ByRef outputs keep their values.
        Dim result As DataTable = MSSqlHelper.GlobalMSSqlHelper.LoadDataTableFromCache(sql, String.Empty, AttrID, Nothing, Value)
        If result.Rows.Count > 0 Then
            Description = CommonRes.GetStr(result.Rows(0)("Description"))
            Description2 = CommonRes.GetStr(result.Rows(0)("Description2"))
            IsSystem = CommonRes.GetBool(result.Rows(0)("IsSystem"))
        End If
    End Sub
End Class
