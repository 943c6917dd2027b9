''' <summary>
''' The query cache that MSSqlHelper.LoadDataTableFromCache reads and fills, newest entries first.
''' </summary>
Public Class DataCache
    Public Shared ReadOnly GlobaDataCache As New List(Of DataCacheItem)
End Class

''' <summary>
''' One cached query result. Two items are equal when their query text and every parameter are.
''' </summary>
Public Class DataCacheItem
    Public Property QueryString As String
    Public Property Parameters As New List(Of Object)
    Public Property Data As DataTable
    Public Property LoadTime As Date

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other = TryCast(obj, DataCacheItem)
        If other Is Nothing OrElse other.QueryString <> QueryString OrElse other.Parameters.Count <> Parameters.Count Then Return False
        For i As Integer = 0 To Parameters.Count - 1
            If Not Object.Equals(Parameters(i), other.Parameters(i)) Then Return False
        Next
        Return True
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return If(QueryString, "").GetHashCode()
    End Function
End Class
