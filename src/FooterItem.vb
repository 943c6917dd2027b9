' Describes one footer cell: a label, a value, a display format and style flags, and, for items
' read from XML, a rule for filling the value from report data. Items are built either directly
' from a label and value or from a Column element. For items built from XML, ComputeValue later
' sets Value by running the Compute query with the report parameters, or by reading or aggregating
' DataField over a DataTable. FormattedValue turns Value into display text, and ToXml writes the
' settings back as a Column element.
Imports System.Reflection.Emit
Imports System.Windows.Forms
Imports System.Xml.Linq

Imports JalvoLia.XML.XMLExtentions

Public Class FooterItem
    Public Property Label As String
    Private _Value As Object
    Public Property Value As Object
        Get
            Return _Value
        End Get
        Set(ByVal value As Object)
            _Value = value
        End Set
    End Property

    Public Property DataField As String

    Public ReadOnly Property FormattedValue As String
        Get
            If Value Is Nothing Then Return String.Empty
            If Not String.IsNullOrEmpty(Format) Then
                ' The doubled braces escape to literal ones, so a Format of N2 yields the pattern
                ' {0:N2}; a Value of 1234.5 then prints as 1,234.50 under an English culture.
                Return String.Format(String.Format("{{0:{0}}}", Format), Value)
            Else
                Return Value.ToString
            End If
        End Get
    End Property

    Public Property Format As String

    Public Property IsBold As Boolean = True
    Public Property IsItalic As Boolean = False
    Public Property Color As String

    Public Property Type As String

    Public Property Compute As String

    Public Property Aggregate As String

    Public Property IsStatic As Boolean

    Public Sub New(footerItem As XElement)
        ' Only this constructor marks an item static; the label-and-value constructors leave
        ' IsStatic False.
        IsStatic = True
        Label = footerItem.GetString("Label", "")
        Type = footerItem.GetString("Type", "string")
        DataField = footerItem.GetString("DataField", "")
        Aggregate = footerItem.GetString("Aggregate", "")

        Dim style As String = footerItem.GetString("Style", False)
        ' The match is a case-insensitive substring test, so a Style of BoldItalic sets both
        ' flags, which is the form ToXml writes.
        If style.ToLower.Contains("bold") Then
            IsBold = True
        Else
            IsBold = False
        End If

        If style.ToLower.Contains("italic") Then
            IsItalic = True
        Else
            IsItalic = False
        End If

        Format = footerItem.GetString("Format", "")
        Color = footerItem.GetString("Color", "")
        Compute = footerItem.GetString("Compute", "")
    End Sub

    Public Function ToXml() As XElement
        Dim el As New XElement("Column")

        el.AddAttribute("Label", Label)
        If Not String.IsNullOrEmpty(DataField) Then el.AddAttribute("DataField", DataField)
        el.AddAttribute("Aggregate", Aggregate)
        If String.IsNullOrEmpty(Compute) Then el.AddAttribute("Compute", Compute)

        el.AddAttribute("Format", Format)
        el.AddAttribute("Color", Color)

        el.AddAttribute("Type", Type)

        el.AddAttribute("Compute", Compute)

        Dim style As String
        If IsBold Then style = style & "Bold"
        If IsItalic Then style = style & "Italic"
        el.AddAttribute("Style", style)

        Return el
    End Function

    Public Sub New(label As String, value As Object, format As String)
        Me.Label = label
        ' The trimmed label gets a trailing colon unless it is blank or already ends with one, so
        ' " Total " becomes "Total:". The other two constructors do not trim, so there " Total "
        ' becomes " Total :".
        If Not String.IsNullOrEmpty(Me.Label.Trim) AndAlso Not Me.Label.Trim.EndsWith(":") Then
            Me.Label = Me.Label.Trim & ":"
        End If
        Me.Value = value
        Me.Format = format
        Me.IsBold = True
        Me.IsItalic = False
    End Sub

    Public Sub ComputeValue(data As DataTable, reportParameters As List(Of Parameter))
        ' A Compute query takes precedence over DataField; if neither is set, Value keeps whatever
        ' it already held.
        If Not String.IsNullOrEmpty(Me.Compute) Then
            Dim query As String = Compute

            'compute formula with parameters 
            Dim pValues As New List(Of Object)
            ' Parameter values are flattened in order into one argument array, and a Period
            ' parameter contributes two entries, GetValue then GetValue2; a plain parameter
            ' followed by a Period parameter therefore yields three values.
            For Each rp As Parameter In reportParameters

                If rp.PromptType = PromptType.Period Then
                    pValues.Add(rp.GetValue)
                    pValues.Add(rp.GetValue2)
                Else
                    pValues.Add(rp.GetValue)
                End If
            Next

            Me.Value = MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar(query, pValues.ToArray)
        ElseIf Not String.IsNullOrEmpty(DataField) Then
            If data.Rows.Count > 0 Then
                If String.IsNullOrEmpty(Aggregate) Then
                    Me.Value = data.Rows(0).Item(DataField)
                Else
                    Me.Value = CommonRes.CalculateAggregate(DataField, Aggregate, data)
                End If
            Else
                ' An empty table clears Value, which FormattedValue then renders as an empty
                ' string.
                Me.Value = Nothing
            End If
        End If
    End Sub

    Public Sub New(label As String, value As String, format As String, isBold As Boolean)
        Me.Label = label
        If Not String.IsNullOrEmpty(Me.Label) AndAlso Not Me.Label.EndsWith(":") Then
            Me.Label = Me.Label & ":"
        End If
        Me.Value = value
        Me.Format = format
        Me.IsBold = isBold
        Me.IsItalic = False
    End Sub

    Public Sub New(label As String, value As Object, format As String, isBold As Boolean, isItalic As Boolean)
        Me.Label = label
        If Not String.IsNullOrEmpty(Me.Label) AndAlso Not Me.Label.EndsWith(":") Then
            Me.Label = Me.Label & ":"
        End If
        Me.Value = value
        Me.Format = format
        Me.IsBold = isBold
        Me.IsItalic = isItalic
    End Sub
End Class
