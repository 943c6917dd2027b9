' Turns a dimension dictionary into a "key,value|key,value" string and back, and reads attribute
' metadata, value-set rows and journal-detail attributes from SQL Server through MSSqlHelper. Each
' query has an overload that takes a helper and one that forwards to
' MSSqlHelper.GlobalMSSqlHelper. The Mode, RowMember, BoundColumn and DescField columns of the
' Attributes row decide where descriptions come from and which lookup settings are copied.
Option Compare Text

Imports System.ServiceModel
Imports System.Data.SqlClient
Imports System.Xml.Serialization

Public Class DimensionHelper

    ''' <summary>
    ''' Joins "key,value" pairs with "|" in the dictionary's enumeration order, so {A:1, B:2}
    ''' becomes "A,1|B,2" and an empty dictionary gives an empty string. The delimiter starts empty,
    ''' so no leading "|" appears.
    ''' </summary>
    Public Shared Function GetDimensionsAttrKey(ByVal d As Dictionary(Of String, String)) As String
        Dim res As String = ""
        Dim delim As String = ""
        For Each k As String In d.Keys
            res &= delim & k & "," & d(k)
            delim = "|"
        Next
        Return res
    End Function

    ''' <summary>
    ''' Reverses GetDimensionsAttrKey. A Nothing attrKey compares equal to Nothing, and so does an
    ''' empty one, so both return an empty dictionary.
    ''' </summary>
    Public Shared Function GetDimensionsDictionary(ByVal attrKey As String) As Dictionary(Of String, String)
        Dim res As New Dictionary(Of String, String)
        If attrKey <> Nothing Then
            For Each pair As String In attrKey.Split("|"c)
                ' A piece without a comma is skipped and text after a second comma is dropped, so
                ' "A,1|B|C,2,3" gives {A:1, C:2}. A repeated key makes Dictionary.Add throw.
                Dim parts() As String = pair.Split(","c)
                If parts.Length > 1 Then
                    res.Add(parts(0), parts(1))
                End If
            Next
        End If
        Return res
    End Function

    Public Shared Function GetAttributeSetValues(ByVal sqlHelper As MSSqlHelper, ByVal attrSetID As Integer, ByVal value As String) As DataTable
        Dim sql As String = "SELECT * FROM AttrValueSetValues WHERE AttrValueSetID=@PARAM0 and Value=@PARAM1"
        Return sqlHelper.LoadDataTable(sql, True, attrSetID, value)
    End Function

    Public Shared Function GetAttributeSetValues(ByVal attrSetID As Integer, ByVal value As String) As DataTable
        Return GetAttributeSetValues(MSSqlHelper.GlobalMSSqlHelper, attrSetID, value)
    End Function

    ''' <summary>
    ''' The attrSetID argument is matched against AttrID here, while GetAttributeSetValues filters
    ''' on AttrValueSetID.
    ''' </summary>
    Public Shared Function GetAttributeValues(ByVal sqlHelper As MSSqlHelper, ByVal attrSetID As String, ByVal value As String) As DataTable
        Dim sql As String = "SELECT * FROM AttrValueSetValues WHERE AttrID=@PARAM0 and Value=@PARAM1"
        Return sqlHelper.LoadDataTable(sql, True, attrSetID, value)
    End Function

    Public Shared Function GetAttributeValues(ByVal attrSetID As String, ByVal value As String) As DataTable
        Return GetAttributeValues(MSSqlHelper.GlobalMSSqlHelper, attrSetID, value)
    End Function

    Public Shared Function CheckSystemAttribute(ByVal sqlHelper As MSSqlHelper, AttrID As String) As Boolean
        Return CommonRes.GetBool(sqlHelper.ExecuteScalar("select IsSystem from Attributes where [ID]=@PARAM0", AttrID))
    End Function

    Public Shared Function CheckSystemAttribute(ByVal AttrID As String) As Boolean
        Return CheckSystemAttribute(MSSqlHelper.GlobalMSSqlHelper, AttrID)
    End Function

    ''' <summary>
    ''' Fills the two descriptions of one attribute value. When the attribute row or the lookup row
    ''' is missing, the ByRef arguments keep what the caller passed in.
    ''' </summary>
    Public Shared Sub GetAttrDescriptions(ByVal sqlHelper As MSSqlHelper, ByVal AttrID As String, ByVal Value As String, ByRef Description As Object, ByRef Description2 As Object)
        Dim sql As String = "select * from Attributes where [ID]=@PARAM0"
        Dim DT As DataTable = sqlHelper.LoadDataTable(sql, False, AttrID)
        If DT.Rows.Count > 0 Then
            Dim row As DataRow = DT.Rows(0)
            Dim mode As Integer = CommonRes.GetInt(row("Mode"))
            Dim rowMember As String = CommonRes.GetStr(row("RowMember"))
            Dim boundColumn As String = CommonRes.GetStr(row("BoundColumn"))
            Dim descField As String = CommonRes.GetStr(row("DescField"))
            Dim descField2 As String = CommonRes.GetStr(row("DescField2"))
            ' In mode 2, DescField and DescField2 hold SQL text, and each one runs as a scalar
            ' query with Value as its parameter.
            If mode = 2 Then
                Description = CommonRes.GetStr(sqlHelper.ExecuteScalar(descField, Value))
                Description2 = CommonRes.GetStr(sqlHelper.ExecuteScalar(descField2, Value))
            Else
                ' In other modes the descriptions come from the table named in RowMember, matching
                ' Value against BoundColumn. DescField and DescField2 then name columns of that
                ' row.
                If rowMember <> Nothing Then
                    ' Names cannot be parameters, so they are bracket-quoted with every "]"
                    ' doubled, which keeps each one a single identifier.
                    sql = "select * from [" & rowMember.Replace("]", "]]") & "] where [" & boundColumn.Replace("]", "]]") & "]=@PARAM0"
                    DT = sqlHelper.LoadDataTable(sql, False, Value)
                    If DT.Rows.Count > 0 Then
                        row = DT.Rows(0)
                        If descField <> Nothing Then
                            Description = CommonRes.GetStr(row(descField))
                        End If
                        If descField2 <> Nothing Then
                            Description2 = CommonRes.GetStr(row(descField2))
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Public Shared Sub GetAttrDescriptions(ByVal AttrID As String, ByVal Value As String, ByRef Description As Object, ByRef Description2 As Object)
        GetAttrDescriptions(MSSqlHelper.GlobalMSSqlHelper, AttrID, Value, Description, Description2)
    End Sub

    Public Shared Function GetAttribute(ByVal sqlHelper As MSSqlHelper, ByVal id As String) As DataTable
        Dim sql As String = "SELECT * FROM Attributes WHERE ID=@PARAM0"
        Return sqlHelper.LoadDataTable(sql, False, id)
    End Function

    Public Shared Function GetAttribute(ByVal id As String) As DataTable
        Return GetAttribute(MSSqlHelper.GlobalMSSqlHelper, id)
    End Function


    ''' <summary>
    ''' Copies an attribute's lookup settings onto lc through late binding, so lc must expose these
    ''' members at run time or a MissingMemberException follows. Nothing changes when the attribute
    ''' is missing or its RowMember is empty.
    ''' </summary>
    Public Shared Sub UpdateSystemAttrLookup(ByVal sqlHelper As MSSqlHelper, ByVal AttrID As String, ByVal lc As Object)
        Dim sql As String = "select * from Attributes where [ID]=@PARAM0"
        Dim DT As DataTable = sqlHelper.LoadDataTable(sql, False, AttrID)
        If DT.Rows.Count > 0 Then
            Dim row As DataRow = DT.Rows(0)
            Dim rowMember As String = CommonRes.GetStr(row("RowMember"))
            If rowMember <> Nothing Then
                lc.RowMember = CommonRes.GetStr(row("RowMember"))
                lc.DisplayedFields = CommonRes.GetStr(row("DisplayedFields"))
                lc.BoundColumn = CommonRes.GetStr(row("BoundColumn"))
                lc.ColumnHeaders = CommonRes.GetStr(row("ColumnHeaders"))
                lc.ParentChildRelation = CommonRes.GetStr(row("ParentChildRelation"))
                lc.Mode = CommonRes.GetInt(row("Mode"))
                ' Clearing Filter means no filter set earlier on lc stays in effect for the new
                ' lookup.
                lc.Filter = ""
            End If
        End If
    End Sub

    Public Shared Sub UpdateSystemAttrLookup(ByVal AttrID As String, ByVal lc As Object)
        UpdateSystemAttrLookup(MSSqlHelper.GlobalMSSqlHelper, AttrID, lc)
    End Sub

    ''' <summary>
    ''' Returns one detail's attributes ordered by AttrID, with attribute metadata joined in. The
    ''' LEFT JOIN keeps values that have no value-set entry, and isnull then falls back to the raw
    ''' Value for both description columns.
    ''' </summary>
    Public Shared Function GetOrderDetailAttributes(ByVal sqlHelper As MSSqlHelper, ByVal detailID As Integer) As DataTable
        Dim sql As String = "SELECT da.ID, da.AttrID, da.AttrValueSetID, da.GLJournalDetailID, da.Value," & vbCrLf & _
                            "a.Name as AttributeName, a.IsSystem, a.RowMember, a.BoundColumn, a.DisplayedFields, a.ColumnHeaders, a.Mode, " & vbCrLf & _
                            "isnull(avsv.Description, da.Value) AS ValueDescription, isnull(avsv.DescriptionEng, da.Value) AS ValueDescriptionEng,Weight" & vbCrLf & _
                            "FROM GLJournalDetailAttr da" & vbCrLf & _
                            "JOIN Attributes a on a.ID=da.AttrID" & vbCrLf & _
                            "LEFT JOIN AttrValueSetValues avsv on avsv.AttrID=da.AttrID AND avsv.Value=da.Value" & vbCrLf & _
                            "WHERE da.GLJournalDetailID=@PARAM0 order by da.AttrID"
        Dim result As DataTable = sqlHelper.LoadDataTable(sql, True, detailID)

        ' The table name and the Hidden mappings shape XML written from this table, which leaves
        ' the metadata and description columns out of it.
        result.TableName = "GLJournalDetailAttr"
        result.Columns("RowMember").ColumnMapping = MappingType.Hidden
        result.Columns("BoundColumn").ColumnMapping = MappingType.Hidden
        result.Columns("DisplayedFields").ColumnMapping = MappingType.Hidden
        result.Columns("ColumnHeaders").ColumnMapping = MappingType.Hidden
        result.Columns("Mode").ColumnMapping = MappingType.Hidden
        result.Columns("AttributeName").ColumnMapping = MappingType.Hidden
        ' Relaxing AllowDBNull and ReadOnly lets callers add rows without a name or system flag
        ' and overwrite the computed description columns.
        result.Columns("AttributeName").AllowDBNull = True
        result.Columns("ValueDescription").ReadOnly = False
        result.Columns("ValueDescription").ColumnMapping = MappingType.Hidden
        result.Columns("ValueDescriptionEng").ReadOnly = False
        result.Columns("ValueDescriptionEng").ColumnMapping = MappingType.Hidden
        result.Columns("IsSystem").ColumnMapping = MappingType.Hidden
        result.Columns("IsSystem").AllowDBNull = True
        Return result
    End Function

    Public Shared Function GetOrderDetailAttributes(ByVal detailID As Integer) As DataTable
        Return GetOrderDetailAttributes(MSSqlHelper.GlobalMSSqlHelper, detailID)
    End Function
End Class
