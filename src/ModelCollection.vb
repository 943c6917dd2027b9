''' <summary>
''' Presents the rows of a DataTable, a DataRow array or a single DataRow as a list of T models,
''' wrapping each row in a fresh T when it is read. The sources are checked in the order DataTable,
''' then DataRows, then DataRow, and Count, Item, IndexOf and enumeration all follow that order. Add
''' writes the item's row into the underlying table, so the rows, not the T instances, carry the
''' collection's state.
''' </summary>
Public Class ModelCollection(Of T As {ModelItem, New})
    Implements IList(Of T)

    Public Property DataTable As DataTable
    Public Property DataRows As DataRow()
    Public Property DataRow As DataRow

    Public Sub New(dt As DataTable)
        DataTable = dt
    End Sub
    Public Sub New(dr As DataRow())
        DataRows = dr
    End Sub
    Public Sub New(dr As DataRow)
        DataRow = dr
    End Sub

    ''' <summary>
    ''' Built from a row array or a row, the row goes into the table owning the first element, so
    ''' at least one row must exist, and joins the collection's rows.
    ''' </summary>
    Public Sub Add(item As T) Implements ICollection(Of T).Add
        If DataTable IsNot Nothing Then
            DataTable.Rows.Add(item.DataRow)
        Else
            ' A collection built from one row becomes an array holding that row, so the new row
            ' can be appended after it.
            If DataRows Is Nothing Then DataRows = {DataRow}
            DataRows(0).Table.Rows.Add(item.DataRow)
            DataRows = DataRows.Append(item.DataRow).ToArray()
        End If
    End Sub

    Public Sub Clear() Implements ICollection(Of T).Clear
    End Sub

    Public Function Contains(item As T) As Boolean Implements ICollection(Of T).Contains
    End Function

    Public Sub CopyTo(array() As T, arrayIndex As Integer) Implements ICollection(Of T).CopyTo
        ' Copies items 0 to Count - 1 into consecutive slots starting at arrayIndex: with
        ' arrayIndex 2 and three rows, slots 2, 3 and 4 are filled.
        For i = arrayIndex To arrayIndex + Count - 1
            array(i) = Item(i - arrayIndex)
        Next
    End Sub

    Public ReadOnly Property Count As Integer Implements ICollection(Of T).Count
        Get
            ' A source passed as Nothing leaves all three properties empty, and Count is then 0.
            If DataTable IsNot Nothing Then Return DataTable.Rows.Count
            If DataRows IsNot Nothing Then Return DataRows.Length
            If DataRow IsNot Nothing Then Return 1
            Return 0
        End Get
    End Property

    Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of T).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Public Function Remove(item As T) As Boolean Implements ICollection(Of T).Remove

    End Function

    Public Function IndexOf(item As T) As Integer Implements IList(Of T).IndexOf
        Dim lNdx As Integer = -1

        If DataTable IsNot Nothing Then
            For Each r As DataRow In DataTable.Rows
                lNdx += 1
                ' Matching is by reference on the underlying DataRow, because each read creates a
                ' new T, so model instances are never the same object twice.
                If item.DataRow Is r Then Return lNdx
            Next
        ElseIf DataRows IsNot Nothing Then
            For Each r As DataRow In DataRows
                lNdx += 1
                If item.DataRow Is r Then Return lNdx
            Next
        ElseIf DataRow IsNot Nothing Then
            If item.DataRow Is DataRow Then Return 0
        End If

        Return -1
    End Function

    Public Sub Insert(index As Integer, item As T) Implements IList(Of T).Insert
    End Sub

    Default Public Property Item(index As Integer) As T Implements IList(Of T).Item
        Get
            ' Each access builds a new T; for a single-row source, any index other than 0 returns
            ' a model whose DataRow is left unset.
            Dim model As New T
            If DataTable IsNot Nothing Then
                model.DataRow = DataTable.Rows(index)
            ElseIf DataRows IsNot Nothing Then
                model.DataRow = DataRows(index)
            ElseIf DataRow IsNot Nothing Then
                If index = 0 Then
                    model.DataRow = DataRow
                End If
            End If

            Return model
        End Get
        Set(value As T)
            ' Replacing an item by index is refused with ReadOnlyException.
            Throw New ReadOnlyException
        End Set
    End Property

    Public Sub RemoveAt(index As Integer) Implements IList(Of T).RemoveAt
    End Sub

    Public Iterator Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        ' Models are created lazily, one per row, as the enumeration advances.
        If DataTable IsNot Nothing Then
            For Each r As DataRow In DataTable.Rows
                Dim model As New T
                model.DataRow = r
                Yield model
            Next
        ElseIf DataRows IsNot Nothing Then
            For Each r As DataRow In DataRows
                Dim model As New T
                model.DataRow = r
                Yield model
            Next
        ElseIf DataRow IsNot Nothing Then
            Dim model As New T
            model.DataRow = DataRow
            Yield model
        End If
    End Function

    Public Iterator Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        ' Same row walk as the generic enumerator, for non-generic callers.
        If DataTable IsNot Nothing Then
            For Each r As DataRow In DataTable.Rows
                Dim model As New T
                model.DataRow = r
                Yield model
            Next
        ElseIf DataRows IsNot Nothing Then
            For Each r As DataRow In DataRows
                Dim model As New T
                model.DataRow = r
                Yield model
            Next
        ElseIf DataRow IsNot Nothing Then
            Dim model As New T
            model.DataRow = DataRow
            Yield model
        End If
    End Function
End Class
