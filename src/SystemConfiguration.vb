''' <summary>
''' Loads every APPMGR row and builds one SystemModule for each row whose FUNCTION is '0'. The
''' modules are sorted by Serial when the first row has one, otherwise by SEQ_Num. PrepareUpdate
''' renumbers Serial from 0 in list order before calling each module's PrepareUpdate.
''' </summary>
Public Class SystemConfiguration
    <ComponentModel.DisplayName("Модули")>
    Public Property SystemModules As New List(Of SystemModule)
    Public Property APPMGR As DataTable
    Public ReadOnly Property HasSerial As Boolean
        Get
            If APPMGR.Rows.Count > 0 AndAlso APPMGR.Columns.Contains("Serial") AndAlso Not APPMGR.Rows(0).IsNull("Serial") Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public Sub New()
        APPMGR = MSSqlHelper.UserDbGlobalMSSqlHelper.LoadDataTable("SELECT * FROM APPMGR", True)
        Dim sort = If(HasSerial, "Serial", "SEQ_Num")

        For Each row As DataRow In APPMGR.Select("[FUNCTION]='0'", sort)
            SystemModules.Add(New SystemModule(Me.APPMGR, row))

        Next
    End Sub

    Public Sub PrepareUpdate()
        Dim i = 0
        For Each sm In SystemModules
            sm.Serial = i
            sm.PrepareUpdate()
            i += 1
        Next
    End Sub

End Class
