Imports System.Data
Imports JalvoLia

''' <summary>The order view's calculations: VIEW.Total is the sum of the line amounts.</summary>
Public Class OrderCalcs
    Inherits LocalCalcs

    ''' <summary>
    ''' Rebuilds VIEW.Total from all line rows on each call, skipping null amounts and deleted rows,
    ''' whose fields can't be read: amounts 7.5, null and a deleted 4 give 7.5.
    ''' </summary>
    Private Sub SumLines(ds As TelvaRaDataSet)
        Dim total As Double = 0
        For Each r As DataRow In ds.Tables("ExOrderLine").Rows
            If r.RowState <> DataRowState.Deleted AndAlso Not r.IsNull("Amount") Then total += CDbl(r("Amount"))
        Next
        ds.SafeSet(total, "VIEW", "Total")
    End Sub

    Public Overrides Sub DoLocalCalculation(ByRef ds As TelvaRaDataSet, FieldName As String, TableName As String, Optional ByRef dr As DataRow = Nothing)
        ' Only a change to ExOrderLine.Amount re-sums; a change to any other field or table leaves
        ' Total unchanged here.
        If TableName = "ExOrderLine" AndAlso FieldName = "Amount" Then SumLines(ds)
    End Sub

    Public Overrides Sub CalculateViewFields(ByRef ds As TelvaRaDataSet)
        SumLines(ds)
    End Sub

    ''' <summary>
    ''' The deleted row's Amount drops out of the sum because SumLines skips rows in the Deleted
    ''' state.
    ''' </summary>
    Public Overrides Sub CalculateFieldsAfterTableRowDeleted(TableName As String, ByRef ds As TelvaRaDataSet)
        SumLines(ds)
    End Sub

    ''' <summary>
    ''' Inserting a row doesn't re-sum, so Total changes only once that row's Amount changes or the
    ''' view fields are recalculated.
    ''' </summary>
    Public Overrides Sub CalculateFieldsAfterTableRowInserted(TableName As String, ByRef ds As TelvaRaDataSet, ByRef dr As DataRow)
    End Sub

    Public Overrides Sub CalculateIndependentFields(TableName As String, ByRef ds As TelvaRaDataSet, ByRef dr As DataRow)
    End Sub

    Public Overrides Function CalcManager(strTable As String, strField As String) As Boolean
        Return False
    End Function

    Public Overrides Sub CallDE(ByRef ds As TelvaRaDataSet, FieldName As String, TableName As String, Optional ByRef dr As DataRow = Nothing)
    End Sub

    Public Overrides Sub ReCalculateAll(TableName As String, ByRef ds As TelvaRaDataSet, Optional dr As DataRow = Nothing)
    End Sub
End Class
