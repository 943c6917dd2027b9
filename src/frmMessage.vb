''' <summary>
''' Shows message text in a modal dialog; ShowError builds one, shows it, then disposes it.
''' </summary>
Public Class frmMessage

    Public Shared Sub ShowError(message As String)
        Dim ErrMessage As New frmMessage
        ErrMessage.Show(message)
        ErrMessage.Dispose()
    End Sub

    Public Shadows Function Show(message As String) As DialogResult
        txtMessage.Text = message
        Return ShowDialog()
    End Function
End Class
