' Republishes progress reports through one module-level event, so every subscriber receives what
' OnProgresFeedBack passes.
Imports Ionic.Zip
Imports System.Data.SqlClient

Partial Public Module CommonRes
    Public Event ProgressFeedBack As ProgressFeedBackEventHandler
    Public Sub OnProgresFeedBack(ByVal sender As Object, ByVal e As ProgressFeedBackEventArgs)
        RaiseEvent ProgressFeedBack(sender, e)
    End Sub
End Module
