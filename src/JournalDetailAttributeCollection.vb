' Holds the dimension attributes of one journal detail, each an attribute ID with a value and a
' weight, and keeps the whole batch's Amount beside them. The shared From* functions build a
' collection from XML, JSON, an account group's database rows, an attribute key or a DataTable.
' Instance methods then edit it, merge it, compare it and render it as XML, a dictionary or
' display text. SummarizeDimensions combines several collections into amount-weighted shares. Text
' comparison makes every = between IDs or values here case-insensitive, but Dictionary keys and
' String.Contains stay case-sensitive.
Option Compare Text
Imports Newtonsoft.Json
Imports JalvoLia.CommonRes
Imports JalvoLia.DimensionHelper
Imports System.Xml.Serialization

<Serializable>
<XmlRoot("Dimensions")>
Public Class JournalDetailAttributeCollection
    Inherits List(Of JournalDetailAttribute)
    ''' <summary>
    ''' SummarizeDimensions uses this as the base that weights each entry. XmlSerializer writes only
    ''' the items of a collection class, so ToXML does not carry it.
    ''' </summary>
    Public Property Amount As Double
    Public Sub New()
    End Sub
    Shared Function FromXML(xml As String) As JournalDetailAttributeCollection
        ' A null or empty string gives an empty collection rather than a deserialization error.
        If String.IsNullOrEmpty(xml) Then Return New JournalDetailAttributeCollection
        Return DirectCast(XmlDeSerialize(xml, GetType(JournalDetailAttributeCollection)), JournalDetailAttributeCollection)
    End Function
    ''' <summary>
    ''' The JSON holds a plain list of attributes, so Amount stays at its default.
    ''' </summary>
    Shared Function FromJSON(json As String) As JournalDetailAttributeCollection
        Dim ret As New JournalDetailAttributeCollection
        ret.AddRange(DirectCast(JSONDeSerialize(json, GetType(List(Of JournalDetailAttribute))), IEnumerable(Of JournalDetailAttribute)))
        For Each att As JournalDetailAttribute In ret
            ' A weight of zero is taken to mean the full amount, so it becomes 1.
            If att.Weight = 0.0 Then
                att.Weight = 1
            End If
        Next
        Return ret
    End Function
    Shared Function FromDimensionGroup(dimGroupID As Integer) As JournalDetailAttributeCollection
        Dim dimensions As New JournalDetailAttributeCollection

        ' Where the value has no entry in the value set, the raw value serves as both
        ' descriptions. Rows come sorted by attribute and then by value.
        Dim sSQL = "select d.AttrID,d.Value,d.Weight,a.Name,a.IsSystem,isnull(av.Description,d.Value) as Description," & vbCrLf &
                "isnull(av.DescriptionEng,d.Value) as DescriptionEN from AccGroupDetail d " & vbCrLf &
                "join Attributes a on a.ID=d.AttrID left join AttrValueSetValues av " & vbCrLf &
        "on d.AttrID=av.AttrID and d.Value=av.Value where d.AccGroupID=@PARAM0 order by d.AttrID,d.Value"

        With MSSqlHelper.GlobalMSSqlHelper.LoadDataTable(sSQL, False, dimGroupID)
            For Each row As DataRow In .Rows
                dimensions.AddNew(GetStr(row("AttrID")), GetStr(row("Name")), GetStr(row("Value")), GetStr(row("Description")), GetStr(row("DescriptionEN")), GetBool(row("IsSystem")), GetDbl(row("Weight")))
            Next
        End With

        Return dimensions
    End Function
    ''' <summary>
    ''' Built entries get weight 0; the descriptions come from GetAttrDescriptions for each ID and
    ''' value pair.
    ''' </summary>
    Shared Function FromAttrKey(AttrKey As String) As JournalDetailAttributeCollection
        Dim attributes As New JournalDetailAttributeCollection
        Dim dimDic = DimensionHelper.GetDimensionsDictionary(AttrKey)
        Dim row As DataRow
        For Each dimID In dimDic.Keys
            Dim descr As String = Nothing, vDescr As String = Nothing
            ' The first row of the attribute lookup supplies the name and the system flag.
            row = DimensionHelper.GetAttribute(dimID).Rows(0)
            GetAttrDescriptions(dimID, dimDic(dimID), descr, vDescr)
            attributes.AddNew(dimID, GetStr(row("Name")), dimDic(dimID), descr, vDescr, GetBool(row("IsSystem")), 0)
        Next

        Return attributes
    End Function
    Shared Function FromDataTable(dtAttributes As DataTable)
        Dim ret As New JournalDetailAttributeCollection
        Dim att As JournalDetailAttribute
        For Each row As DataRow In dtAttributes.Rows
            att = New JournalDetailAttribute
            With att
                .AttributeName = GetStr(row("AttributeName"))
                .AttrID = GetStr(row("AttrID"))
                ' AttrValueSetID is only assigned for positive IDs, so zero or a missing value
                ' leaves the property at its default.
                If GetInt(row("AttrValueSetID")) > 0 Then
                    .AttrValueSetID = GetInt(row("AttrValueSetID"))
                End If
                .GlJournalDetailID = GetInt(row("GlJournalDetailID"))
                .IsSystem = GetBool(row("IsSystem"))
                .Value = GetStr(row("Value"))
                .ValueDescription = GetStr(row("ValueDescription"))
                .ValueDescriptionEng = GetStr(row("ValueDescriptionEng"))
                .Weight = GetDbl(row("Weight"))
            End With
            ret.Add(att)
        Next
        Return ret
    End Function
    Sub AddDimension(attrID As String, value As String)
        Dim dimension As New JournalDetailAttribute
        dimension.AttrID = attrID
        dimension.Value = value
        Me.Add(dimension)
    End Sub
    ''' <summary>
    ''' With Explicite False, an incoming entry is skipped only if the same ID and value pair
    ''' already exists. With True, any existing entry with that ID blocks it.
    ''' </summary>
    Sub MergeDimensions(mrg As JournalDetailAttributeCollection, Optional Explicite As Boolean = False)
        ' The new entries are gathered first, so mrg may be this same collection without changing
        ' it mid-loop. Duplicates inside mrg are all added, because only the existing entries are
        ' checked.
        Dim toAdd As New List(Of JournalDetailAttribute)
        For Each att In mrg
            If Not Me.Exists(Function(x) (x.AttrID = att.AttrID And (x.Value = att.Value Or Explicite))) Then
                toAdd.Add(att)
            End If
        Next
        For Each att In toAdd
            ' AddNew creates a new object, so this collection does not share attribute instances
            ' with mrg.
            AddNew(att.AttrID, att.AttributeName, att.Value, att.ValueDescription, att.ValueDescriptionEng, att.IsSystem, att.Weight)
        Next
    End Sub
    ''' <summary>
    ''' Each ID and value pair gets the sum of Amount × Weight divided by the total Amount. Example:
    ''' A (100) has Dept=D1 at weight 1, and B (300) has D2 and D3 at 0.5 each. That gives D1 =
    ''' 100/400 = 0.25, and D2 and D3 = 150/400 = 0.375 each.
    ''' </summary>
    Shared Function SummarizeDimensions(dimensions As List(Of JournalDetailAttributeCollection)) As JournalDetailAttributeCollection
        Dim tuple As Tuple(Of String, String)
        Dim amount As Double
        Dim dic As New Dictionary(Of Tuple(Of String, String), Double)
        Dim ret As New JournalDetailAttributeCollection
        For Each dimension In dimensions
            amount += dimension.Amount
            For Each att In dimension
                ' Tuple keys use ordinary case-sensitive string equality, so values that differ
                ' only in case stay as separate entries.
                tuple = New Tuple(Of String, String)(att.AttrID, att.Value)
                If dic.ContainsKey(tuple) Then
                    dic(tuple) += dimension.Amount * att.Weight
                Else
                    dic.Add(tuple, dimension.Amount * att.Weight)
                End If
            Next
        Next
        ' If the total amount is under 0.01 in magnitude, an empty collection comes back, which
        ' avoids dividing by a near-zero total.
        If Math.Abs(amount) >= 0.01 Then
            For Each tpl In dic.Keys
                ' Summary entries carry no names or descriptions and are marked non-system.
                ret.AddNew(tpl.Item1, "", tpl.Item2, "", "", False, dic(tpl) / amount)
            Next
        End If
        Return ret
    End Function
    Public Function AddNew(attrID As String, attrName As String, value As String, valueDescription As String, valueDescriptionEng As String, isSystem As Boolean, weight As Double) As JournalDetailAttribute
        Dim dimension As New JournalDetailAttribute
        dimension.AttrID = attrID
        dimension.AttributeName = attrName
        dimension.Value = value
        dimension.ValueDescription = valueDescription
        dimension.ValueDescriptionEng = valueDescriptionEng
        dimension.IsSystem = isSystem
        dimension.Weight = weight
        Me.Add(dimension)
        Return dimension
    End Function
    ''' <summary>
    ''' Shadows only hides the base member, so a call made through an Object or List reference still
    ''' runs the inherited ToString.
    ''' </summary>
    Shadows Function ToString() As String
        Return XmlSerialize(Me, Me.GetType())
    End Function
    Shadows Function ToXML() As String
        Return XmlSerialize(Me, Me.GetType())
    End Function
    Function ToDictionary() As Dictionary(Of String, String)
        Dim dimDic As New Dictionary(Of String, String)
        ' If two entries share an AttrID, for example a split across two values, Add throws an
        ' ArgumentException.
        For Each dimension As JournalDetailAttribute In Me.OrderBy(Function(x) x.AttrID).ThenBy(Function(x) x.Value).ToList
            dimDic.Add(dimension.AttrID, dimension.Value)
        Next
        Return dimDic
    End Function
    ReadOnly Property Description As String
        Get
            Dim ret As String = String.Empty
            Dim prefix As String = String.Empty
            For Each dimension As JournalDetailAttribute In Me.OrderBy(Function(x) x.AttrID).ThenBy(Function(x) x.Value).ToList
                If (Not dimension.IsSystem) Then
                    ' Only a weight strictly between 0 and 1 gets a suffix. The "%" format
                    ' multiplies by 100, so a weight of 0.25 shows as "[%25.0]".
                    ret &= prefix & String.Format("{0}={1}", dimension.AttributeName, dimension.ValueDescription) & IIf(dimension.Weight > 0.000001 And dimension.Weight < 0.999999, "[" & dimension.Weight.ToString("%0.0") & "]", "")
                Else
                    ret &= prefix & String.Format("{0}={1}", dimension.AttributeName, dimension.ValueDescription) & IIf(dimension.Weight > 0.000001 And dimension.Weight < 0.999999, "[" & dimension.Weight.ToString("%0.0") & "]", "")
                End If
                prefix = "; "
            Next

            Return ret
        End Get
    End Property
    ReadOnly Property ShortDescription As String
        Get
            Dim ret As String = String.Empty
            Dim prefix As String = String.Empty
            For Each dimension As JournalDetailAttribute In Me.OrderBy(Function(x) x.AttrID).ThenBy(Function(x) x.Value).ToList
                If (Not dimension.IsSystem) Then
                    ' Values of non-system entries are shortened to 20 characters, while system
                    ' values are shown in full and joined with "/".
                    ret &= prefix & String.Format("{0}", TrimToLength(GetStr(dimension.Value), 20)) & IIf(dimension.Weight > 0.000001 And dimension.Weight < 0.999999, "[" & dimension.Weight.ToString("%0.0") & "]", "")
                Else
                    ret &= prefix & String.Format("{0}", dimension.Value) & IIf(dimension.Weight > 0.000001 And dimension.Weight < 0.999999, "[" & dimension.Weight.ToString("%0.0") & "]", "")
                End If
                prefix = "/"
            Next

            Return ret
        End Get
    End Property
    Function TrimToLength(value As String, maxLen As String) As String
        If String.IsNullOrEmpty(value) Then
            Return value
        End If
        If value.Length <= maxLen Then
            Return value
        End If
        ' Keeps maxLen − 3 characters and adds one ellipsis character. A 25-character value with
        ' maxLen 20 becomes 17 characters plus "…".
        Return value.Substring(0, Math.Min(maxLen - 3, value.Length)) & "…"
    End Function
    Sub SetValue(attrID As String, attrName As String, value As String, valueDescription As String, valueDescriptionEng As String, isSystem As Boolean, weight As Double)
        Dim attribute As JournalDetailAttribute
        ' A fractional weight means a split dimension, so the match needs both ID and value to
        ' pick the right part. Otherwise the first entry with the ID is overwritten with the new
        ' value.
        If (weight > 0.000001 And weight < 0.999999) Then
            attribute = Me.Where(Function(j) (j.AttrID = attrID) And (j.Value = value)).FirstOrDefault
        Else
            'attrID , not attrValue (!!!)
            attribute = Me.Where(Function(j) (j.AttrID = attrID)).FirstOrDefault
        End If

        If attribute IsNot Nothing Then
            If Not String.IsNullOrEmpty(value) Then
                attribute.AttributeName = attrName
                attribute.Value = value
                attribute.ValueDescription = valueDescription
                attribute.IsSystem = isSystem
                attribute.ValueDescriptionEng = valueDescriptionEng
                ' Weight changes only for fractional inputs, so passing 0 or 1 keeps the existing
                ' weight of a matched entry.
                If (weight > 0.000001 And weight < 0.999999) Then
                    attribute.Weight = weight
                End If
            Else
                ' An empty value deletes the matched entry, and with no match it does nothing.
                Me.Remove(attribute)
            End If
        Else
            If Not String.IsNullOrEmpty(value) Then
                Me.AddNew(attrID, attrName, value, valueDescription, valueDescriptionEng, isSystem, weight)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Each entry must appear in arrayStr as the literal text "{AttrID,Value}". This check uses
    ''' ordinal, case-sensitive Contains, and an empty collection returns False.
    ''' </summary>
    Shadows Function CheckValues(arrayStr As String) As Boolean
        Dim ret As Boolean
        For Each dimValue As JournalDetailAttribute In Me
            Dim dimDicStr As String = ("{" & dimValue.AttrID & "," & dimValue.Value & "}")
            If arrayStr.Contains(dimDicStr) Then
                ret = True
            Else
                Return False
            End If
        Next
        Return ret
    End Function
    ''' <summary>
    ''' The sets of ID and value pairs must match both ways along with the counts, while Weight and
    ''' Amount are ignored. Duplicate pairs are not counted one for one.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing Then Return False
        If Not TypeOf obj Is JournalDetailAttributeCollection Then Return False
        If Me.Count <> DirectCast(obj, JournalDetailAttributeCollection).Count Then Return False

        For Each att In Me
            If (DirectCast(obj, JournalDetailAttributeCollection).Where(Function(j) (j.AttrID = att.AttrID) AndAlso (j.Value = att.Value)).Count = 0) Then
                Return False
            End If
        Next
        For Each att In DirectCast(obj, JournalDetailAttributeCollection)
            If (Me.Where(Function(j) (j.AttrID = att.AttrID) AndAlso (j.Value = att.Value)).Count = 0) Then
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Each attribute loads its own descriptions in turn.
    ''' </summary>
    Sub LoadDescriptionsFromDB()
        For Each att In Me
            att.LoadDescriptionsFromDB()
        Next
    End Sub
End Class
