''' <summary>
''' A value read from an XML attribute, with the prefixed text ("!setting" or "=formula") it came
''' from kept in Formula so that ToXml can write the source back instead of the resolved value.
''' </summary>
Public Class XmlAttributeValue(Of T)
    Public Property Value As T
    Public Property Formula As String

    Public Sub New()
    End Sub

    Public Sub New(value As T)
        Me.Value = value
    End Sub

    ''' <summary>The text to write back: the formula when there is one, else the value.</summary>
    Public ReadOnly Property XmlValue As String
        Get
            If Not String.IsNullOrEmpty(Formula) Then Return Formula
            If Value Is Nothing Then Return Nothing
            Return Value.ToString()
        End Get
    End Property

    Public Shared Widening Operator CType(value As T) As XmlAttributeValue(Of T)
        Return New XmlAttributeValue(Of T)(value)
    End Operator

    Public Shared Widening Operator CType(value As XmlAttributeValue(Of T)) As T
        If value Is Nothing Then Return Nothing
        Return value.Value
    End Operator

    Public Overrides Function ToString() As String
        Return XmlValue
    End Function
End Class
