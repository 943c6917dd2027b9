' Tracks a record's status against a list of valid statuses and a set of transition rules. Setting
' StatusAttribute reloads the valid statuses from CommonRes. Setting CurrentStatus also records
' the first non-empty value as OriginalStatus. CheckRules decides whether a change from one status
' to another is allowed for the current user. Option Compare Text makes the status equality tests
' in CheckRules case-insensitive.
Option Compare Text

Public Class SecurityStatus
    Private mStatusAttribute As String
    Private mCurrentStatus As String
    Public Property Statuses As New List(Of String)
    Public Property Rules As New List(Of SecurityStatusRule)
    Public Property CurrentStatus As String
        Get
            Return mCurrentStatus
        End Get
        Set(value As String)
            mCurrentStatus = value
            ' Only the first non-empty assignment sticks, so setting "Draft" and then "Open"
            ' leaves OriginalStatus as "Draft".
            If String.IsNullOrEmpty(Me.OriginalStatus) Then
                Me.OriginalStatus = value
            End If

        End Set
    End Property
    Public Property OriginalStatus As String

    Public Property StatusAttribute As String
        Get
            Return mStatusAttribute
        End Get
        Set(value As String)
            mStatusAttribute = value
            ' The list is cleared before loading, so a new attribute replaces the list rather than
            ' extending it, and an empty attribute leaves it empty.
            Statuses.Clear()

            If Not String.IsNullOrEmpty(mStatusAttribute) Then
                Dim dt As DataTable = CommonRes.GetInternalAttributeValues(mStatusAttribute)
                For Each dr As DataRow In dt.Rows
                    Statuses.Add(dr("Value"))
                Next
            End If
        End Set
    End Property

    Public Sub New()

    End Sub
    Public Sub New(statusAttribute As String)
        Me.StatusAttribute = statusAttribute
    End Sub

    Public Function CheckRules(fromValue As String, toValue As String) As Boolean
        ' With no rules at all every transition is allowed; once any rule exists, only listed
        ' from/to pairs can pass.
        If Rules.Count = 0 Then Return True
        For Each rule As SecurityStatusRule In Rules.Where(Function(r) r.FromStatus = fromValue AndAlso r.ToStatus = toValue)
            ' An empty AllowRole opens the transition to everyone; otherwise one matching rule
            ' whose role the user holds is enough.
            If String.IsNullOrEmpty(rule.AllowRole) OrElse CommonRes.CurrentUser.IsInRole(rule.AllowRole, False) Then
                Return True
            End If
        Next
        Return False
    End Function


End Class
