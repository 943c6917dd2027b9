''' <summary>
''' Pairs a parameter name with its value, both set by the constructor.
''' </summary>
Public Class TelvaRaSqlParameter
    Public Property Name As String
    Public Property Value As Object
    Public Sub New(name As String, value As Object)
        Me.Name = name
        Me.Value = value
    End Sub
End Class
