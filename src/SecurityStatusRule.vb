''' <summary>
''' Describes one permitted status transition from FromStatus to ToStatus; SecurityStatus.CheckRules
''' accepts it when AllowRole is empty or the current user holds that role.
''' </summary>
Public Class SecurityStatusRule
    Public Property FromStatus As String
    Public Property ToStatus As String
    Public Property AllowRole As String
    Public Property NotifyRole As String
    Public Sub New(fromStatus As String, toStatus As String, allowRole As String, notifyRole As String)
        Me.FromStatus = fromStatus
        Me.ToStatus = toStatus
        Me.AllowRole = allowRole
        Me.NotifyRole = notifyRole
    End Sub
End Class
