' A test form where the user types an expression and a grid of named parameters, then evaluates
' the expression with CalcExp and shows the result. On load, the expression box is filled from
' TestExpression and the grid is bound to a two-column string table. Each press of the test button
' rebuilds the calculator's variables from that table before evaluating. Calls to the external
' functions len and sum are answered by the CalcExternalFunction handler. Text compare mode makes
' that handler's function-name match case-insensitive.
Option Compare Text

Imports System.Globalization

Public Class frmExpTest

    Dim WithEvents m_Calc As New CalcExp With {.ExternalFunctions = {"len", "sum"}}
    Dim m_Params As DataTable

    Public TestExpression As String = ""

    Private Sub frmExpTest_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' TestExpression must be assigned before the form loads for it to appear here.
        txtExp.Text = TestExpression
        InitGrid()
    End Sub

    Private Sub btnTest_Click(sender As Object, e As EventArgs) Handles btnTest.Click
        Dim strName As String
        Dim varVal As Object
        Try
            ' Clearing first stops variables from deleted or renamed rows being kept between runs.
            m_Calc.Variables.Clear()
            For Each dr As DataRow In m_Params.Rows
                ' Rows missing either a name or a value are skipped.
                If Not (dr.IsNull("ParName") Or dr.IsNull("ParValue")) Then
                    strName = dr("ParName").ToString
                    ' A value starting with a double quote becomes text with every quote removed,
                    ' so "abc" gives abc. Any other value is parsed as a number, so 3.5 gives 3.5.
                    ' A parse failure lands in the Catch block and is shown to the user.
                    If dr("ParValue").ToString.StartsWith("""") Then
                        varVal = dr("ParValue").ToString.Replace("""", "")
                    Else
                        varVal = _CDbl(dr("ParValue"))
                    End If
                    m_Calc.Variables.Add(strName, varVal)
                End If

            Next
            txtResult.Text = CStr(m_Calc.evaluate(txtExp.Text))
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Тест", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    Private Sub InitGrid()
        Dim dgTextCol As DataGridViewColumn
        dgPar.AutoGenerateColumns = False

        dgTextCol = New DataGridViewTextBoxColumn
        dgTextCol.HeaderText = "Параметър"
        dgTextCol.Name = "ParName"
        dgTextCol.Width = 150
        dgTextCol.DataPropertyName = "ParName"
        dgPar.Columns.Add(dgTextCol)

        dgTextCol = New DataGridViewTextBoxColumn
        dgTextCol.HeaderText = "Стойност"
        dgTextCol.Name = "ParValue"
        dgTextCol.Width = 150
        dgTextCol.DataPropertyName = "ParValue"
        dgPar.Columns.Add(dgTextCol)


        m_Params = New DataTable
        m_Params.Columns.Add("ParName", GetType(String))
        m_Params.Columns.Add("ParValue", GetType(String))
        dgPar.DataSource = m_Params

    End Sub

    ''' <summary>
    ''' Strings are parsed with '.' as the decimal separator whatever the current culture, so "2.5"
    ''' gives 2.5. Other values go through the culture-dependent conversion.
    ''' </summary>
    Private Function _CDbl(ByVal exp As Object) As Double

        If TypeOf exp Is String Then
            Dim nfi As New NumberFormatInfo
            nfi.NumberDecimalSeparator = "."
            nfi.PercentDecimalSeparator = "."
            nfi.CurrencyDecimalSeparator = "."
            Return Convert.ToDouble(exp, nfi)
        Else
            Return Convert.ToDouble(exp)
        End If

    End Function


    Private Sub m_Calc_CalcExternalFunction(e As CalcExternalFunctionEventArgs) Handles m_Calc.CalcExternalFunction

        Select Case e.FuncName
            Case "sum"
                Dim total As Double = 0.0
                For i = 0 To e.FuncArgs.Count - 1
                    total += e.FuncArgs(i)
                Next
                e.Result = total
            Case "len"
                ' Returns the character count of the first argument's text, so "abc" gives 3.
                e.Result = e.FuncArgs(0).ToString().Length
        End Select

    End Sub

End Class
