''' <summary>
''' Drives the CalcExp formula engine: variables are registered, then a formula string is evaluated.
''' Names the engine does not know are passed to the CalcExternalFunction event, and its handler
''' answers by setting e.Result. The tests cover operator precedence, the built-in step, string and
''' logic functions, and parse checks that run without evaluating.
''' </summary>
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
        ' rate(5) returns 10 from the handler, so the result is 12.5·4·(1 − 10/100) = 45.
        Assert.Equal(45.0, CDbl(calc.evaluate("price*qty*(1-rate(5)/100)")))
        calc.Variables("qty") = 2
        ' re_evaluate reuses the formula with the changed qty: 12.5·2·0.9 = 22.5.
        Assert.Equal(22.5, CDbl(calc.re_evaluate()))
    End Sub

    <Fact>
    Public Sub OperatorsFollowTheirPrecedenceLevels()
        Dim calc As New CalcExp()
        ' Comparisons and ^ bind tighter than * and +; - before ^ is unary and binds tighter still.
        Assert.Equal(14.0, CDbl(calc.evaluate("2+3*4")))
        ' Read as 1 + (2=3) = 1 + 0 = 1.
        Assert.Equal(1.0, CDbl(calc.evaluate("1+2=3")))
        Assert.Equal(4.0, CDbl(calc.evaluate("-2^2")))
        ' ^ is read left to right: (2^3)^2 = 64, not 2^9.
        Assert.Equal(64.0, CDbl(calc.evaluate("2^3^2")))
        Assert.Equal(2L, calc.evaluate("10\4"))
        Assert.Equal(120, calc.evaluate("5!"))
        Assert.Equal(1.0, CDbl(calc.evaluate("(4+7)>=10 & ~(1<>1) | 0")))
        ' The text 01 compared with the number 1 is unequal, so it is not read as a number.
        Assert.Equal(1.0, CDbl(calc.evaluate("""01""<>1")))
    End Sub

    <Fact>
    Public Sub BuiltInFunctionsAnswerWithVariables()
        Dim calc As New CalcExp()
        calc.AddVariable("amount", 3000)
        calc.AddVariable("code", "b")
        calc.AddVariable("my-name", "sofia")
        ' An amount of 3000 passes 1000 and stops at the first limit it does not exceed, 5000,
        ' which gives 0.02.
        Assert.Equal(0.02, CDbl(calc.evaluate("steple(amount, 1000, 0.01, 5000, 0.02, 0.03)")))
        Assert.Equal(20.0, CDbl(calc.evaluate("stepe(code, ""A"", 10, ""B"", 20, 0)")))
        Assert.Equal("r2", calc.evaluate("step2e(1, 3, 1, 2, ""r1"", 1, 3, ""r2"", ""d"")"))
        ' stepl needs a strict less-than: 10 is not below 10 but is below 20.
        Assert.Equal("mid", calc.evaluate("stepl(10, 10, ""low"", 20, ""mid"", ""high"")"))
        ' The variable my-name is reached as my_name.
        Assert.Equal("SOF-00042", calc.evaluate("concat(ucase(left(my_name, 3)), ""-"", padleft(42, 5, ""0""))"))
        Assert.Equal("b", calc.evaluate("split(""a;b;c"", "";"", 2)"))
        ' mid counts its start from 0, while split counts its part from 1.
        Assert.Equal("cde", calc.evaluate("mid(""abcdef"", 2, 3)"))
        Assert.Equal("no", calc.evaluate("iif(amount<1000, ""yes"", ""no"")"))
        Assert.Equal(True, calc.evaluate("in(code, ""a"", ""B"")"))
        Assert.Equal(12.01, CDbl(calc.evaluate("round(10.005*1.2, 2)")))
    End Sub

    <Fact>
    Public Sub InspectsFormulaAndRejectsBadOnes()
        Dim calc As New CalcExp()
        calc.ExternalFunctions = New String() {"sum"}
        calc.DoTokens("iif(sum(a, 2)>1, SQRT(x), concat(""len(1)"", 1))")
        ' Names come back lowercased, in order of first use; len inside a string literal is not a
        ' keyword.
        Assert.Equal(New List(Of String) From {"iif", "sum", "sqrt", "concat"}, calc.GetKeywords())
        Assert.True(calc.CheckBrackets("(a+(b*2))+len("")"")"))
        Assert.False(calc.CheckBrackets("(a+(b*2)"))
        ' An unknown name asks the handler; a wrong argument count or a broken formula throws.
        AddHandler calc.CalcExternalFunction, Sub(e) If e.FuncName = "rate" Then e.Result = 5
        Assert.Equal(10.0, CDbl(calc.evaluate("rate*2")))
        Assert.Throws(Of Exception)(Function() calc.evaluate("iif(1, 2)"))
        Assert.Throws(Of Exception)(Function() calc.evaluate("2+*3"))
        calc.AddVariable("x", 1)
        Assert.Throws(Of ArgumentException)(Sub() calc.AddVariable("X", 2))
    End Sub
End Class
