Public Class CalcExpTests
    <Fact>
    Public Sub EvaluatesFormulaWithVariablesAndExternalFunction()
        Dim calc As New CalcExp()
        calc.ExternalFunctions = New String() {"rate"}
        AddHandler calc.CalcExternalFunction, Sub(e)
                                                  If e.FuncName = "rate" Then e.Result = CDbl(e.FuncArgs(0)) * 2
                                              End Sub
        calc.AddVariable("price", 12.5)
        calc.AddVariable("qty", 4)
        Assert.Equal(45.0, CDbl(calc.evaluate("price*qty*(1-rate(5)/100)")))
        calc.Variables("qty") = 2
        Assert.Equal(22.5, CDbl(calc.re_evaluate()))
    End Sub
End Class
