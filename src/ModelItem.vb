''' <summary>
''' Wraps one DataRow and exposes its state, which requires DataRow to be set. GetParent builds a
''' DataTable.Select filter that compares masterField in the table masterTable of the same DataSet
''' with this row's detailField value. Strings are quoted with single quotes doubled (O'Neil gives
''' Name='O''Neil'), dates go between # in invariant MM/dd/yyyy HH:mm:ss, and other values are
''' formatted invariantly (42 gives Id=42). A null detail returns Nothing; otherwise the first match
''' is taken, so the master row must exist.
''' </summary>
Public Class ModelItem
    Public Property DataRow As DataRow

    Public Sub New()

    End Sub
    Public Sub New(ByVal dr As DataRow)
        Me.DataRow = dr
    End Sub

    Public ReadOnly Property IsDeleted As Boolean
        Get
            Return Me.DataRow.RowState = DataRowState.Deleted
        End Get
    End Property

    Public ReadOnly Property RowState As DataRowState
        Get
            Return Me.DataRow.RowState
        End Get
    End Property

    Public Function GetParent(ByVal masterTable As String, ByVal masterField As String, ByVal detailField As String) As ModelItem
        Dim sel As String

        ' A row without the foreign key has no parent.
        If Me.DataRow.IsNull(detailField) Then Return Nothing
        If Me.DataRow.Table.Columns(detailField).DataType = GetType(String) Then
            sel = String.Format("{0}='{1}'", masterField, Me.DataRow(detailField).ToString().Replace("'", "''"))
        ElseIf Me.DataRow.Table.Columns(detailField).DataType = GetType(Date) Then
            sel = String.Format(Globalization.CultureInfo.InvariantCulture, "{0}=#{1:MM/dd/yyyy HH:mm:ss}#", masterField, Me.DataRow(detailField))
        Else
            sel = String.Format(Globalization.CultureInfo.InvariantCulture, "{0}={1}", masterField, Me.DataRow(detailField))
        End If

        Return New ModelItem(Me.DataRow.Table.DataSet.Tables(masterTable).Select(sel)(0))
    End Function
End Class
