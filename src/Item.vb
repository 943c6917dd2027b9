''' <summary>
''' One APPMGR row of the module tree: a module, view, program, report or posting. Serial is
''' written back into the row, so saving APPMGR keeps the order PrepareUpdate gives.
''' </summary>
Public MustInherit Class Item
    Public Property APPMGR As DataTable
    Public Property Row As DataRow

    Protected Sub New(dt As DataTable, dr As DataRow)
        APPMGR = dt
        Row = dr
    End Sub

    Public Overridable Sub Load()
    End Sub

    Public ReadOnly Property [MODULE] As String
        Get
            Return CommonRes.GetStr(Row("MODULE"))
        End Get
    End Property

    Public ReadOnly Property [FUNCTION] As String
        Get
            Return CommonRes.GetStr(Row("FUNCTION"))
        End Get
    End Property

    Public ReadOnly Property SEQ_Num As String
        Get
            Return CommonRes.GetStr(Row("SEQ_Num"))
        End Get
    End Property

    Public ReadOnly Property HasSerial As Boolean
        Get
            Return APPMGR.Rows.Count > 0 AndAlso APPMGR.Columns.Contains("Serial") AndAlso Not APPMGR.Rows(0).IsNull("Serial")
        End Get
    End Property

    Public Property Serial As Integer
        Get
            Return CommonRes.GetInt(Row("Serial"))
        End Get
        Set(value As Integer)
            Row("Serial") = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return CommonRes.GetStr(Row("Caption"))
    End Function
End Class
