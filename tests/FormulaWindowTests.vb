Imports System.Reflection
Imports System.Windows.Forms

Public Class FormulaWindowTests
    ''' <summary>
    ''' Searches all nested child controls and takes the first match; a name that is not found
    ''' throws on the index.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(form As Form, name As String) As T
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    <Fact>
    Public Sub ComputesWithGridParametersAndShowsErrorsInAMessageBox()
        Using form As New frmExpTest()
            ' Set before Show so that the window opens with this expression.
            form.TestExpression = "sum(x, 2, len(name)) + len(name)"
            form.Show()
            ' Lets the form finish loading so that the parameter grid has its DataTable bound.
            Application.DoEvents()
            Dim params = CType(Find(Of DataGridView)(form, "dgPar").DataSource, DataTable)
            params.Rows.Add("x", "1.5")
            ' The value is entered with its quotes, so name is the string abcd and len gives 4.
            params.Rows.Add("name", """abcd""")
            Dim button = Find(Of Button)(form, "btnTest")
            Assert.Equal("Изчисли", button.Text)
            button.PerformClick()
            ' The window's own sum and len answer: 1.5 + 2 + 4, then + 4.
            Assert.Equal("11.5", Find(Of TextBox)(form, "txtResult").Text)

            ' An expression that cannot be parsed, used to make the calculation fail.
            Find(Of TextBox)(form, "txtExp").Text = "2+*3"
            Dim caption As String = Nothing, message As String = Nothing
            ' PerformClick blocks while the modal message box is open, so a timer on the message
            ' loop finds the other open form, records its caption and text, and closes it.
            Dim closer As New Timer() With {.Interval = 100}
            AddHandler closer.Tick, Sub()
                                        For Each box As Form In Application.OpenForms
                                            If box IsNot form Then
                                                closer.Stop()
                                                caption = box.Text
                                                ' Mono's message box keeps its text in this field.
                                                Dim field = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                                If field IsNot Nothing Then message = CStr(field.GetValue(box))
                                                box.Close()
                                                Exit For
                                            End If
                                        Next
                                    End Sub
            closer.Start()
            button.PerformClick()
            closer.Dispose()
            Assert.Equal("Тест", caption)
            Assert.Equal("CalcExp: Invalid expression.", message)
            ' A failed calculation leaves the previous result in place.
            Assert.Equal("11.5", Find(Of TextBox)(form, "txtResult").Text)
        End Using
    End Sub
End Class
