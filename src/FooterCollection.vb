''' <summary>
''' Holds an ordered list of footer items, letting callers append with Add or put an item first with
''' Push. It converts the whole list to and from a Footer element whose Columns child holds one
''' Column per item.
''' </summary>
Public Class FooterCollection
    Inherits List(Of FooterItem)


    Public Overloads Sub Add(label As String, value As Object, format As String)
        Add(New FooterItem(label, value, format))
    End Sub
    Public Overloads Sub Add(label As String, value As Object, format As String, isBold As Boolean, isItalic As Boolean)

        Add(New FooterItem(label, value, format, isBold, isItalic))
    End Sub

    Public Overloads Sub Push(label As String, value As Object, format As String)
        ' Index 0 puts the new item ahead of every existing one, so repeated Push calls leave the
        ' most recently pushed item first.
        Insert(0, New FooterItem(label, value, format))
    End Sub
    Public Overloads Sub Push(label As String, value As String, format As String, isBold As Boolean, isItalic As Boolean)
        Insert(0, New FooterItem(label, value, format, isBold, isItalic))
    End Sub

    Public Sub New()
        MyBase.New
    End Sub

    Public Sub New(footer As XElement)
        For Each column As XElement In footer.Element("Columns").Elements("Column")
            Me.Add(New FooterItem(column))
        Next
    End Sub

    Public Function ToXml() As XElement
        Dim columns As New XElement("Columns")
        For Each line As FooterItem In Me
            columns.Add(line.ToXml)
        Next

        Return New XElement("Footer", columns)
    End Function

End Class
