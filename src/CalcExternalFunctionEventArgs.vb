''' <summary>
''' Carries a call of a function (or an unknown name) that CalcExp does not know; the handler sets
''' Result, which becomes the value of the call.
''' </summary>
Public Class CalcExternalFunctionEventArgs
    Inherits EventArgs

    Public ReadOnly Property FuncName As String
    Public ReadOnly Property FuncArgs As ArrayList
    Public Property Result As Object

    Public Sub New(funcName As String, funcArgs As ArrayList)
        Me.FuncName = funcName
        Me.FuncArgs = funcArgs
    End Sub
End Class
