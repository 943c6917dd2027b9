''' <summary>
''' Abstract base for calculation logic run over a TelvaRaDataSet. Subclasses implement every
''' must-override member; most take the dataset by reference plus a table name, a field name or a
''' row. ParentDS only wraps the protected mDS field, which subclasses can also read directly.
''' CompanyID defaults to 1. Subclasses report filter changes by calling OnTableFilterChanged, which
''' raises TableFilterChanged with the sender and arguments they pass. The constructor is protected,
''' so instances come only from subclasses.
''' </summary>
Public MustInherit Class LocalCalcs
#Region " Private members "
    Protected mDS As TelvaRaDataSet
#End Region

#Region " Public members "

    Public Delegate Sub TableFilterChangedHandler(sender As Object, e As TableFilterChangedEventArgs)
    Public Event TableFilterChanged As TableFilterChangedHandler

    Protected Sub OnTableFilterChanged(ByVal sender As Object, ByVal e As TableFilterChangedEventArgs)
        RaiseEvent TableFilterChanged(sender, e)
    End Sub

#End Region

#Region " Constructors "

    Protected Sub New()
    End Sub

#End Region

#Region " Properties "

    Public Property CompanyID As Integer = 1
    Public Property ParentDS As TelvaRaDataSet
        Get
            Return mDS
        End Get
        Set(Value As TelvaRaDataSet)
            mDS = Value
        End Set
    End Property

#End Region

#Region "Methods"
    Public MustOverride Sub DoLocalCalculation(ByRef ds As TelvaRaDataSet, ByVal FieldName As String, ByVal TableName As String, Optional ByRef dr As DataRow = Nothing)
    Public MustOverride Sub CalculateViewFields(ByRef ds As TelvaRaDataSet)
    Public MustOverride Sub CalculateFieldsAfterTableRowInserted(ByVal TableName As String, ByRef ds As TelvaRaDataSet, ByRef dr As DataRow)
    Public MustOverride Sub CalculateFieldsAfterTableRowDeleted(ByVal TableName As String, ByRef ds As TelvaRaDataSet)
    Public MustOverride Sub CalculateIndependentFields(ByVal TableName As String, ByRef ds As TelvaRaDataSet, ByRef dr As DataRow)
    Public MustOverride Function CalcManager(ByVal strTable As String, ByVal strField As String) As Boolean
    Public MustOverride Sub CallDE(ByRef ds As TelvaRaDataSet, ByVal FieldName As String, ByVal TableName As String, Optional ByRef dr As DataRow = Nothing)
    Public MustOverride Sub ReCalculateAll(ByVal TableName As String, ByRef ds As TelvaRaDataSet, Optional dr As DataRow = Nothing)
#End Region
End Class
