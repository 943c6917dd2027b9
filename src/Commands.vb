' Opens the edit card for an entity by its ID, asking a database function for the entity type when
' none is passed. Option Compare Text makes the type match ignore case. Errors, unsupported types
' included, go to ShowErr and never reach the caller.
Option Compare Text

Public Class Commands
    'Handles - команды пользовательского уровня.
    Public Enum CommandType
        None = 0
        ShowEntity = 1
    End Enum

    Public Shared Sub ShowEntity(ByVal entityID As String, Optional ByVal entityType As String = "")
        Try
            If String.IsNullOrEmpty(entityType) Then
                entityType = GetStr(GlobalMSSqlHelper.ExecuteScalar("select exact.GetEntityType(@PARAM0)", entityID))
                ' An unresolved type ends the call quietly, with no message.
                If String.IsNullOrEmpty(entityType) Then Return
            End If

            Dim act As IRKbaseAction
            Dim fmCard As Form

            Select Case entityType
                Case "Comp"
                    act = LoadProgram("ComponentDefinition", "BOM")
                    fmCard = act.DoAction("edit_component", entityID)
                    fmCard.Show()

                Case Else
                    Throw New NotImplementedException("CustCommon.UICommands.ShowEntity")
            End Select
        Catch ex As Exception
            ShowErr(ex)
        End Try
    End Sub

End Class
