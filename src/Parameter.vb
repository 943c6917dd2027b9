' Defines the abstract contract for a report parameter: its XML-backed settings, the prompt and
' label controls it is shown with, and two value slots. The slots are read and written through
' GetValue/SetValue and GetValue2/SetValue2. Subclasses supply every property and method, and
' report changes through the two protected raisers.
Imports System
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Xml.Linq

Public MustInherit Class Parameter
    Public MustOverride Property Name As XmlAttributeValue(Of String)
    Public MustOverride Property Prompt As XmlAttributeValue(Of String)

    Public MustOverride Property Type As Type

    Public MustOverride Property Command As String

    Public MustOverride Property Mandatory As Boolean

    Public MustOverride Property HasValue As Boolean

    Public MustOverride Property HasValue2 As Boolean

    Public MustOverride Property Filter As String

    Public MustOverride Property [ReadOnly] As XmlAttributeValue(Of Boolean)

    Public MustOverride Property OrderBy As XmlAttributeValue(Of String)

    Public MustOverride Property SortDesc As XmlAttributeValue(Of Boolean)

    Public MustOverride Property DropDownItems As List(Of DropDownItem)

    ''' <summary>
    ''' When this is PromptType.Period, FooterItem.ComputeValue reads both GetValue and GetValue2
    ''' and passes them as two consecutive query arguments.
    ''' </summary>
    Public MustOverride Property PromptType As PromptType

    Public MustOverride Property SelectedPeriod As XmlAttributeValue(Of String)

    Public MustOverride Property DropDownItemsTable As XmlAttributeValue(Of String)

    Public MustOverride Property DropDownItemsQuery As XmlAttributeValue(Of String)

    Public MustOverride Property ParentChildRelation As XmlAttributeValue(Of String)

    Public MustOverride Property ValueCheck As XmlAttributeValue(Of Boolean)

    Public MustOverride ReadOnly Property FormattedValue As String

    Public MustOverride Property LabelControl As Control

    Public MustOverride Property Attribute As XmlAttributeValue(Of String)

    Public MustOverride Property Control As Control

    Public MustOverride Property ReportColumn As String

    Public MustOverride Function ToXml() As XElement

    Public MustOverride Function GetValue() As Object

    Public MustOverride Function GetValue2() As Object

    Public MustOverride Sub SetValue(ByVal value As Object)

    Public MustOverride Sub SetValue2(ByVal value As Object)

    Public MustOverride Property RowMember As XmlAttributeValue(Of String)

    Public MustOverride Property DisplayedFields As XmlAttributeValue(Of String)

    Public MustOverride Property ColumnHeaders As XmlAttributeValue(Of String)

    Public MustOverride Property BoundColumn As XmlAttributeValue(Of String)

    Public MustOverride Property LookupMode As Nullable(Of Integer)

    ''' <summary>
    ''' Receives the parameter itself, the value after the change, and the value before it.
    ''' </summary>
    Public Delegate Sub ParameterValueChangedHandler(sender As Parameter, newValue As Object, oldValue As Object)

    Public Event ParameterValueChanged As ParameterValueChangedHandler

    Protected Overridable Sub OnParameterValueChanged(sender As Parameter, newValue As Object, oldValue As Object)
        ' Only this class can raise the event, so an override that does not call this base method
        ' stops ParameterValueChanged from reaching its handlers.
        RaiseEvent ParameterValueChanged(sender, newValue, oldValue)
    End Sub

    Public Event ValueChanged As EventHandler
    Protected Overridable Sub OnValueChanged(sender As Parameter)
        ' Carries no detail about the value, so handlers that need the old and new values must use
        ' ParameterValueChanged instead; RaiseEvent does nothing when no handler is attached.
        RaiseEvent ValueChanged(sender, EventArgs.Empty)
    End Sub
End Class
