''' <summary>
''' Marks a parameter as a date range: its Value is the start date and its Value2 the end date.
''' </summary>
Public Class Period
End Class
