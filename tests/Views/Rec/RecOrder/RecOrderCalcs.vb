''' <summary>
''' The view's own calculations: keeps VIEW.Total as the sum of the line amounts and notes every
''' call the data set makes into it.
''' </summary>
Public Class RecOrderCalcs
    Inherits LocalCalcs

    ''' <summary>
    ''' Records each callback in arrival order, so tests can check which hooks the data set called.
    ''' </summary>
    Public ReadOnly Property Calls As New List(Of String)

    ''' <summary>
    ''' Skipping deleted rows avoids reading a deleted row's values, and null amounts add nothing.
    ''' </summary>
    Private Sub SumLines(ds As TelvaRaDataSet)
        Dim total As Double = 0
        For Each r As DataRow In ds.Tables("RecLine").Rows
            If r.RowState <> DataRowState.Deleted AndAlso Not r.IsNull("Amount") Then total += CDbl(r("Amount"))
        Next
        ds.SafeSet(total, "VIEW", "Total")
    End Sub

    Public Overrides Sub DoLocalCalculation(ByRef ds As TelvaRaDataSet, FieldName As String, TableName As String, Optional ByRef dr As DataRow = Nothing)
        Calls.Add(TableName & "." & FieldName)
        ' Only a change to RecLine.Amount triggers a new sum; other fields are only logged.
        If TableName = "RecLine" AndAlso FieldName = "Amount" Then SumLines(ds)
    End Sub

    Public Overrides Sub CalculateViewFields(ByRef ds As TelvaRaDataSet)
        Calls.Add("view")
        SumLines(ds)
    End Sub

    Public Overrides Sub CalculateFieldsAfterTableRowInserted(TableName As String, ByRef ds As TelvaRaDataSet, ByRef dr As DataRow)
        Calls.Add("inserted:" & TableName)
    End Sub

    Public Overrides Sub CalculateFieldsAfterTableRowDeleted(TableName As String, ByRef ds As TelvaRaDataSet)
        Calls.Add("deleted:" & TableName)
        ' A removed line must leave the total, so deletions in RecLine trigger a new sum.
        If TableName = "RecLine" Then SumLines(ds)
    End Sub

    ''' <summary>
    ''' This hook and the others below do nothing, and CalcManager always returns False.
    ''' </summary>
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
