' Represents one typed report parameter, built either from an XML Parameter element or in code,
' and formats its stored value for display. The constructor reads the element's attributes,
' resolves the type, and settles on a prompt style by applying several checks in a fixed order,
' where later checks overwrite earlier ones. The constructor also fills the drop-down list from
' the database or from child elements. Each parameter holds up to two values, each in an
' XmlAttributeValue wrapper; a range such as a period uses both. Value and Value2 write through
' those wrappers and raise change notifications. FormattedValue turns the raw value into display
' text, partly through database lookups, and ToXml writes the definition back out.
Option Compare Text
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports JalvoLia.XML
Public Class Parameter(Of T)
    Inherits Parameter

    ''' <summary>
    ''' Name is read case-insensitively throughout FormattedValue because of Option Compare Text, so
    ''' "PartnerID" and "partnerid" pick the same branch.
    ''' </summary>
    Public Overrides Property Name As XmlAttributeValue(Of String)
    Public Overrides Property Prompt As XmlAttributeValue(Of String)
    ''' <summary>
    ''' The runtime type comes from the XML Type attribute through SetType, or from GetType(T) in
    ''' the code constructors, so it may differ from T itself.
    ''' </summary>
    Public Overrides Property Type As Type
    Public Overrides Property Mandatory As Boolean
    Public Overrides Property LabelControl As Control
    Public Overrides Property ReportColumn As String

    ''' <summary>
    ''' A value counts as present only when the first wrapper exists, holds something non-null, and
    ''' is not a placeholder. A date equal to Date.MinValue, an empty string on a String-typed
    ''' parameter, or a JournalDetailAttributeCollection with no entries all count as absent. The
    ''' setter ignores its argument, so the result is always computed.
    ''' </summary>
    Public Overrides Property HasValue() As Boolean
        Get
            If mComplexValue Is Nothing Then Return False
            If mComplexValue.Value Is Nothing Then Return False
            If TypeOf mComplexValue.Value Is DateTime? AndAlso GetDate(mComplexValue.Value) = Date.MinValue Then Return False
            If Type = GetType(String) AndAlso String.IsNullOrEmpty(GetStr(mComplexValue.Value)) Then Return False
            If TypeOf mComplexValue.Value Is JournalDetailAttributeCollection AndAlso CType(Convert.ChangeType(mComplexValue.Value, GetType(JournalDetailAttributeCollection)), JournalDetailAttributeCollection).Count = 0 Then Return False
            Return True
        End Get
        Set(value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Applies the null and Date.MinValue checks to the second value. Unlike HasValue, an empty
    ''' string still counts as present here.
    ''' </summary>
    Public Overrides Property HasValue2() As Boolean
        Get
            If mComplexValue2 Is Nothing Then Return False
            If mComplexValue2.Value Is Nothing Then Return False
            If TypeOf mComplexValue2.Value Is DateTime? AndAlso GetDate(mComplexValue2.Value) = Date.MinValue Then Return False
            If mComplexValue2.Value Is Nothing Then Return False
            Return True
        End Get
        Set(value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' The getter returns Nothing, meaning default(T) for value types, when the wrapper field has
    ''' been set to Nothing through ComplexValue.
    ''' </summary>
    Public Property Value() As T
        Get
            If mComplexValue Is Nothing Then
                Return Nothing
            End If
            Return mComplexValue.Value
        End Get
        Set(value As T)
            ' The wrapper is recreated lazily because ComplexValue's setter can replace it with
            ' Nothing. The old value is captured before the overwrite so the change notification
            ' can report both values.
            If mComplexValue Is Nothing Then mComplexValue = New XmlAttributeValue(Of T)
            Dim old As T = mComplexValue.Value
            mComplexValue.Value = value
            ' Both notifications fire on every assignment, even when the new value equals the old
            ' one.
            OnParameterValueChanged(Me, value, old)
            OnValueChanged(Me)
        End Set
    End Property

    Public Property Value2() As T
        Get
            If mComplexValue2 Is Nothing Then
                Return Nothing
            End If
            Return mComplexValue2.Value
        End Get
        Set(value As T)
            ' Mirrors the Value setter and raises the same two notifications. A listener therefore
            ' cannot tell from the event alone whether the first or the second value changed.
            If mComplexValue2 Is Nothing Then mComplexValue2 = New XmlAttributeValue(Of T)
            Dim old As T = mComplexValue2.Value
            mComplexValue2.Value = value
            OnParameterValueChanged(Me, value, old)
            OnValueChanged(Me)
        End Set
    End Property

    Protected Overrides Sub OnParameterValueChanged(sender As Parameter, newValue As Object, oldValue As Object)
        MyBase.OnParameterValueChanged(sender, newValue, oldValue)
    End Sub

    Protected Overrides Sub OnValueChanged(sender As Parameter)
        MyBase.OnValueChanged(sender)
    End Sub

    ''' <summary>
    ''' Both wrappers are created at construction, so the code constructors that never assign
    ''' ComplexValue still start with empty, non-null wrappers.
    ''' </summary>
    Dim mComplexValue As New XmlAttributeValue(Of T)
    Dim mComplexValue2 As New XmlAttributeValue(Of T)

    ''' <summary>
    ''' Exposes the whole wrapper, including any formula. ToXml inspects that formula, and assigning
    ''' Nothing here makes Value read back as Nothing.
    ''' </summary>
    Public Property ComplexValue() As XmlAttributeValue(Of T)
        Get
            Return mComplexValue
        End Get
        Set(value As XmlAttributeValue(Of T))
            mComplexValue = value
        End Set
    End Property

    Public Property ComplexValue2() As XmlAttributeValue(Of T)
        Get
            Return mComplexValue2
        End Get
        Set(value As XmlAttributeValue(Of T))
            mComplexValue2 = value
        End Set
    End Property

    ''' <summary>
    ''' Returns an empty string when HasValue is false. Otherwise the first matching case decides
    ''' the text. That order is: prompt-style cases (drop-down, period, dimensions, entity groups,
    ''' text-mode lookup), then cases keyed on the parameter name, then a lookup in the attribute
    ''' value set, and finally Value.ToString.
    ''' </summary>
    Public Overrides ReadOnly Property FormattedValue As String
        Get
            If Not HasValue Then
                Return String.Empty
            End If

            ' Cached list of attribute IDs, sorted on ID so that the Find call near the end can
            ' search by key.
            Dim dv = New DataView(MSSqlHelper.GlobalMSSqlHelper.LoadDataTableFromCache("SELECT ID FROM Attributes",
                                                                                       ""), "", "ID", DataViewRowState.CurrentRows)

            If PromptType = PromptType.DropDown Then
                ' A drop-down value is shown as the caption of the item whose ID equals
                ' Value.ToString. If no item matches, the raw value is shown.
                For Each ddItem In DropDownItems
                    If ddItem.ID = Value.ToString() Then
                        Return ddItem.Name
                    End If
                Next
                Return Value.ToString
            ElseIf PromptType = PromptType.Period Then
                ' The separator is set only when a start value exists. A start date alone gives
                ' "start", both give "start - end", and an end date alone gives just the end date,
                ' with each date in short-date form.
                Dim result As String = String.Empty
                Dim separator As String = String.Empty
                If HasValue AndAlso GetValue() IsNot Nothing Then
                    result = String.Format("{0:d}", GetValue())
                    separator = " - "
                End If
                If HasValue2 AndAlso GetValue2() IsNot Nothing Then
                    result = result & separator & String.Format("{0:d}", GetValue2())
                End If
                Return result
            ElseIf PromptType = PromptType.Dimensions Then
                If HasValue AndAlso GetValue() IsNot Nothing Then
                    Return CType(GetValue(), JournalDetailAttributeCollection).Description
                Else
                    Return String.Empty
                End If
            ElseIf PromptType = PromptType.EntityGroups Then
                If HasValue AndAlso GetValue() IsNot Nothing Then
                    Return CType(GetValue(), JournalDetailAttributeCollection).Description
                Else
                    Return String.Empty
                End If
            ElseIf PromptType = PromptType.Lookup AndAlso Control IsNot Nothing AndAlso CObj(Control).Mode = 4 Then
                Return CStr(CObj(Control).Text)
            End If

            ' Each name branch below follows the same pattern. It turns Value into an integer,
            ' either directly or by TryParse, which leaves 0 on failure. It stops at exit_else for
            ' ids of 0 or less, records a navigation Command, and looks up a name. For example,
            ' PartnerID holding "17" with a matching partner row gives "<PartnerName> (17)".
            If CStr(Name) = "partnersid" OrElse CStr(Name) = "partnerid" OrElse CStr(Name) = "partner" OrElse CStr(Name) = "customerid" OrElse
                CStr(Name) = "supplierid" Then
                Dim partnerID As Integer
                If Value.GetType = GetType(Integer) Then
                    partnerID = GetInt(Value)
                Else
                    Integer.TryParse(Value.ToString(), partnerID)
                End If
                ' The GoTo skips the attribute value-set lookup below and returns the raw value
                ' text.
                If partnerID <= 0 Then GoTo exit_else
                ' Command is assigned before the database lookup, so it stays set even when no row
                ' is found and the raw value is returned.
                Me.Command = "ShowPartner"
                Dim partnerName = CStr(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar("SELECT PartnerName FROM Partners WHERE PartnersID=@PARAM0", partnerID))
                If String.IsNullOrEmpty(partnerName) Then GoTo exit_else
                Return $"{partnerName} ({partnerID})"
            ElseIf CStr(Name) = "warehouseid" OrElse CStr(Name) = "warehousemasterid" OrElse CStr(Name).ToLower.Contains("warehousemasterid") Then
                Dim warehouseID As Integer
                If Value.GetType = GetType(Integer) Then
                    warehouseID = GetInt(Value)
                Else
                    Integer.TryParse(Value.ToString(), warehouseID)
                End If
                If warehouseID <= 0 Then GoTo exit_else
                Me.Command = "ShowWarehouse"
                Dim warehouseName = CStr(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar("SELECT WarehouseName FROM WarehouseMaster WHERE WarehouseMasterID=@PARAM0", warehouseID))
                If String.IsNullOrEmpty(warehouseName) Then GoTo exit_else
                Return $"{warehouseName} ({warehouseID})"
            ElseIf CStr(Name) = "employeeid" OrElse CStr(Name) = "employeeno" Then
                Dim employeeID As Integer
                If Value.GetType = GetType(Integer) Then
                    employeeID = GetInt(Value)
                Else
                    Integer.TryParse(Value.ToString(), employeeID)
                End If
                If employeeID <= 0 Then GoTo exit_else
                Me.Command = "ShowEmployee"
                ' This variant returns only the employee name. The "full" variant below also
                ' appends the number in brackets.
                Dim employeeName = CStr(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar("SELECT EmployeeName FROM EmployeeMaster WHERE EmployeeNo=@PARAM0", employeeID))
                If String.IsNullOrEmpty(employeeName) Then GoTo exit_else
                Return employeeName
            ElseIf CStr(Name) = "employeeidfull" OrElse CStr(Name) = "employeenofull" Then
                Dim employeeID As Integer
                If Value.GetType = GetType(Integer) Then
                    employeeID = GetInt(Value)
                Else
                    Integer.TryParse(Value.ToString(), employeeID)
                End If
                If employeeID <= 0 Then GoTo exit_else
                Me.Command = "ShowEmployee"
                Dim employeeName = CStr(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar("SELECT EmployeeFullName FROM EmployeeMaster WHERE EmployeeNo=@PARAM0", employeeID))
                If String.IsNullOrEmpty(employeeName) Then GoTo exit_else
                Return $"{employeeName} ({employeeID})"
            ElseIf CStr(Name) = "department" OrElse CStr(Name) = "departmentid" Then
                Dim departmentID As Integer
                If Value.GetType = GetType(Integer) Then
                    departmentID = GetInt(Value)
                Else
                    Integer.TryParse(Value.ToString(), departmentID)
                End If
                If departmentID <= 0 Then GoTo exit_else
                Me.Command = "ShowDepartment"
                Dim departmentName = CStr(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar("SELECT DepartmentName FROM Departments WHERE DepartmentID=@PARAM0", departmentID))
                If String.IsNullOrEmpty(departmentName) Then GoTo exit_else
                Return $"{departmentName} ({departmentID})"
            ElseIf CStr(Name) = "compfolderid" OrElse CStr(Name) = "componentfolderid" Then
                Dim componentFolderID As Integer
                If Value.GetType = GetType(Integer) Then
                    componentFolderID = GetInt(Value)
                Else
                    Integer.TryParse(Value.ToString(), componentFolderID)
                End If
                If componentFolderID <= 0 Then GoTo exit_else
                ' Uses a database function to build the folder name. This branch and the category
                ' branch do not set Command.
                Dim componentFolderName = CStr(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar("SELECT exact.ComponentFolderFullName(@PARAM0)", componentFolderID))
                If String.IsNullOrEmpty(componentFolderName) Then GoTo exit_else
                Return componentFolderName
            ElseIf CStr(Name) = "categroyid" OrElse CStr(Name) = "productcategoryid" OrElse CStr(Name) = "productcategory" Then
                Dim categoryID As Integer
                If Value.GetType = GetType(Integer) Then
                    categoryID = GetInt(Value)
                Else
                    Integer.TryParse(Value.ToString(), categoryID)
                End If
                If categoryID <= 0 Then GoTo exit_else
                Dim categoryName = CStr(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar("SELECT NameBG FROM ProductCategory WHERE ID=@PARAM0", categoryID))
                If String.IsNullOrEmpty(categoryName) Then GoTo exit_else
                Return categoryName
            ElseIf CStr(Name) = "acckey" OrElse CStr(Name) = "accountkey" Then
                ' The account key is passed as-is rather than parsed as an integer. When the key
                ' occurs in several years, the description from the latest year wins, and the text
                ' reads "<key> - <description>".
                Dim accName = CStr(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar("SELECT TOP 1 AccountDescription FROM AccountMaster " & vbCrLf & "WHERE AccountKey=@PARAM0 ORDER BY [Year] DESC", Value))
                If String.IsNullOrEmpty(accName) Then GoTo exit_else
                Return $"{Value} - {accName}"
            ElseIf CStr(Name) = "company" OrElse CStr(Name) = "companyid" Then
                Dim companyID As Integer
                If Value.GetType = GetType(Integer) Then
                    companyID = GetInt(Value)
                Else
                    Integer.TryParse(Value.ToString(), companyID)
                End If
                If companyID <= 0 Then GoTo exit_else
                Me.Command = "ShowCompany"
                Dim companyName = CStr(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar("SELECT CompanyName FROM Company WHERE CompanyID=@PARAM0", companyID))
                If String.IsNullOrEmpty(companyName) Then GoTo exit_else
                Return $"{companyName} ({companyID})"
            ElseIf CStr(Name) = "pricelist" OrElse CStr(Name) = "pricelistheaderid" OrElse CStr(Name) = "pricelistid" Then
                Dim priceListID As Integer
                If Value.GetType = GetType(Integer) Then
                    priceListID = GetInt(Value)
                Else
                    Integer.TryParse(Value.ToString(), priceListID)
                End If
                If priceListID <= 0 Then GoTo exit_else
                Me.Command = "ShowPriceList"
                Dim priceListName = CStr(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar("SELECT Name FROM PriceListHeader WHERE ID=@PARAM0", priceListID))
                If String.IsNullOrEmpty(priceListName) Then GoTo exit_else
                Return $"{priceListName} ({priceListID})"
            ElseIf CStr(Name) = "bankaccountid" Then
                Dim bankaccountID As Integer
                If Value.GetType = GetType(Integer) Then
                    bankaccountID = GetInt(Value)
                Else
                    Integer.TryParse(Value.ToString(), bankaccountID)
                End If
                If bankaccountID <= 0 Then GoTo exit_else
                Me.Command = "ShowBankAccount"
                Dim dt = MSSqlHelper.GlobalMSSqlHelper.LoadDataTable("SELECT BankName, IBAN, Currency FROM BankAccounts WHERE BankAccountID=@PARAM0",
                                                                     False, bankaccountID)
                ' Takes the first returned row. The basic form shows "id. bank (currency)", and
                ' the "full" form below also appends the IBAN.
                If dt.Rows.Count <= 0 Then GoTo exit_else
                Return $"{bankaccountID}. {dt.Rows(0)("BankName")} ({dt.Rows(0)("Currency")})"
            ElseIf CStr(Name) = "bankaccountidfull" Then
                Dim bankaccountID As Integer
                If Value.GetType = GetType(Integer) Then
                    bankaccountID = GetInt(Value)
                Else
                    Integer.TryParse(Value.ToString(), bankaccountID)
                End If
                If bankaccountID <= 0 Then GoTo exit_else
                Me.Command = "ShowBankAccount"
                Dim dt = MSSqlHelper.GlobalMSSqlHelper.LoadDataTable("SELECT BankName, IBAN, Currency FROM BankAccounts WHERE BankAccountID=@PARAM0",
                                                                     False, bankaccountID)
                If dt.Rows.Count <= 0 Then GoTo exit_else
                Return $"{bankaccountID}. {dt.Rows(0)("BankName")} ({dt.Rows(0)("Currency")}), IBAN: {dt.Rows(0)("IBAN")}"
            ElseIf CStr(Name) = "salesorder" OrElse CStr(Name) = "salesorderheader" OrElse CStr(Name) = "salesorderheaderid" Then
                Dim salesOrderID As Integer
                If Value.GetType = GetType(Integer) Then
                    salesOrderID = GetInt(Value)
                Else
                    Integer.TryParse(Value.ToString(), salesOrderID)
                End If
                If salesOrderID <= 0 Then GoTo exit_else
                Me.Command = "ShowSalesOrder"
                Dim dt = MSSqlHelper.GlobalMSSqlHelper.LoadDataTable(
                    "SELECT p.PartnerName, soh.OrderDate FROM SalesOrderHeader soh" & vbCrLf &
                    "JOIN Partners p ON p.PartnersID=soh.PartnersID" & vbCrLf &
                    "WHERE soh.SalesOrderHeaderID=@PARAM0", False, salesOrderID)
                If dt.Rows.Count <= 0 Then GoTo exit_else
                ' The :d format gives plain integer digits for the order id and a short date for
                ' OrderDate.
                Return $"{salesOrderID:d} - {dt.Rows(0)("PartnerName")} - {dt.Rows(0)("OrderDate"):d}"
            ElseIf CStr(Name) = "entitygroup" OrElse CStr(Name) = "entitygroupid" Then
                Dim entitygroupid As Integer
                If Value.GetType = GetType(Integer) Then
                    entitygroupid = GetInt(Value)
                Else
                    Integer.TryParse(Value.ToString(), entitygroupid)
                End If
                If entitygroupid <= 0 Then GoTo exit_else
                Me.Command = "ShowEntityGroup"
                Dim dt = MSSqlHelper.GlobalMSSqlHelper.LoadDataTable("SELECT Name, TypeName FROM vEntityGroups WHERE ID=@PARAM0", False, entitygroupid)
                If dt.Rows.Count <= 0 Then GoTo exit_else
                Return $"{dt.Rows(0)("TypeName")} - {dt.Rows(0)("Name")}"
            ElseIf CStr(Name) = "entitygrouptype" OrElse CStr(Name) = "entitygrouptypeid" Then
                ' The entity group type id is kept as a string, and only an empty value stops
                ' early.
                Dim entitygrouptypeid As String = GetStr(Value)
                If String.IsNullOrEmpty(entitygrouptypeid) Then GoTo exit_else
                Me.Command = "ShowEntityGroupType"
                Dim dt = MSSqlHelper.GlobalMSSqlHelper.LoadDataTable("SELECT Name FROM EntityGroupType WHERE ID=@PARAM0", False, entitygrouptypeid)
                If dt.Rows.Count <= 0 Then GoTo exit_else
                Return $"{dt.Rows(0)("Name")}"
            ElseIf CStr(Name) = "priceprofile" OrElse CStr(Name) = "priceprofileid" Then
                Dim priceprofileid = GetInt(Value)
                If String.IsNullOrEmpty(priceprofileid) Then GoTo exit_else
                Me.Command = "ShowPriceProfile"
                Dim dt = MSSqlHelper.GlobalMSSqlHelper.LoadDataTable("SELECT Name FROM PriceProfile WHERE ID=@PARAM0", False, priceprofileid)
                If dt.Rows.Count <= 0 Then GoTo exit_else
                Return $"{dt.Rows(0)("Name")}"
            ElseIf CStr(Name) = "componentid" OrElse CStr(Name) = "entityid" Then
                ' This branch never reaches the value-set lookup or exit_else. It returns an empty
                ' string for a blank id, the id alone when the database function gives no
                ' description, and otherwise "<ID IN UPPER CASE> - description".
                Dim entityID As String = GetStr(Value)
                If Not String.IsNullOrWhiteSpace(entityID) Then
                    Me.Command = "ShowEntity"
                    Dim entityDesc = GetStr(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar("SELECT exact.GetEntityDescription(null, @PARAM0)", entityID))
                    If String.IsNullOrWhiteSpace(entityDesc) Then
                        Return entityID
                    Else
                        Return $"{entityID.ToUpper} - {entityDesc}"
                    End If
                Else
                    Return String.Empty
                End If
            End If

            ' Reached when no earlier case returned. If the parameter name is itself a known
            ' attribute ID, the stored value is translated through that attribute's value set. A
            ' missing or empty description falls through to the raw text.
            If dv.Find(CStr(Me.Name)) <> -1 Then
                Dim dispVal = GetStr(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar("SELECT TOP 1 Description FROM AttrValueSetValues " & vbCrLf & "WHERE AttrID=@PARAM0 AND Value=@PARAM1", CStr(Me.Name), Value.ToString()))
                If Not String.IsNullOrEmpty(dispVal) Then Return dispVal
            End If
exit_else:
            ' Shared exit for every branch that could not resolve a friendlier label.
            Return Value.ToString
        End Get
    End Property

    ''' <summary>
    ''' Set as a side effect of FormattedValue to name the action for the entity shown, such as
    ''' ShowPartner.
    ''' </summary>
    Public Overrides Property Command As String

    Public Overrides Property RowMember As XmlAttributeValue(Of String)
    Public Overrides Property DisplayedFields As XmlAttributeValue(Of String)
    Public Overrides Property ColumnHeaders As XmlAttributeValue(Of String)

    Public Overrides Property BoundColumn As XmlAttributeValue(Of String)

    ''' <summary>
    ''' Nullable so that code-built parameters can leave it unset. The XML constructor always
    ''' assigns 0 to 5, so ToXml always writes it for those parameters.
    ''' </summary>
    Public Overrides Property LookupMode() As Integer?


    Public Overrides Property ValueCheck As XmlAttributeValue(Of Boolean)

    Dim mFilter As String
    ''' <summary>
    ''' Setting the filter also pushes it straight to the lookup control through SetFilter, when one
    ''' is attached.
    ''' </summary>
    Public Overrides Property Filter As String
        Get
            Return mFilter
        End Get
        Set(value As String)
            mFilter = value
            SetFilter(mFilter)
        End Set
    End Property

    Public Overrides Property [ReadOnly] As XmlAttributeValue(Of Boolean)
    Public Overrides Property OrderBy As XmlAttributeValue(Of String)
    Public Overrides Property SortDesc As XmlAttributeValue(Of Boolean)
    Public Overrides Property DropDownItems As List(Of DropDownItem)
    Public Overrides Property PromptType As PromptType

    Public Overrides Property SelectedPeriod As XmlAttributeValue(Of String)
    Public Overrides Property DropDownItemsTable As XmlAttributeValue(Of String)
    Public Overrides Property DropDownItemsQuery As XmlAttributeValue(Of String)
    Public Overrides Property ParentChildRelation As XmlAttributeValue(Of String)
    Public Overrides Property Attribute As XmlAttributeValue(Of String)
    Public Overrides Property Control As Control

    ''' <summary>
    ''' The prompt style is decided by overwriting in this order. It starts as TextBox, becomes
    ''' DatePicker, CheckBox or Dimensions by type, then Lookup when RowMember is set, then
    ''' AccountLookup for lookup mode 5, then DropDown for any item source, and finally Period when
    ''' the Type attribute is "period", which therefore wins over all the others.
    ''' </summary>
    Public Sub New(ByVal parameter As XElement)
        MyBase.New()
        PromptType = PromptType.TextBox
        Name = parameter.GetString("Name")
        Prompt = parameter.GetString("Prompt")
        Mandatory = parameter.GetBool("Mandatory")

        Dim typeName As String = parameter.GetString("Type")
        ' SetType sets the Type property from the attribute text. That property, not T, drives the
        ' type checks that follow.
        SetType(typeName)
        If Type Is GetType(Date) Then
            PromptType = PromptType.DatePicker
        End If
        If Type Is GetType(Boolean) Then
            PromptType = PromptType.CheckBox
        End If
        If Type Is GetType(JournalDetailAttributeCollection) Then
            PromptType = PromptType.Dimensions
            ' A dimensions parameter starts with an empty collection. HasValue still reports false
            ' until the collection has entries.
            Value = CType(Convert.ChangeType(New JournalDetailAttributeCollection(), GetType(T)), T)
        End If
        If parameter.Attribute("Value") IsNot Nothing AndAlso Not String.IsNullOrEmpty(parameter.Attribute("Value").Value) Then
            ' Option Compare Text makes these cases case-insensitive. Type spellings such as
            ' "integer" or "dbl" fall to Case Else and are read as strings before
            ' GetValueFromNullable converts them.
            Select Case typeName
                Case "int"
                    Value = GetValueFromNullable(parameter.GetInt("Value"))
                Case "double"
                    Value = GetValueFromNullable(parameter.GetDouble("Value"))
                Case "date"
                    Value = GetValueFromNullable(parameter.GetDate("Value"))
                Case Else
                    Value = GetValueFromNullable(parameter.GetString("Value"))
            End Select
        End If
        If parameter.Attribute("SelectedPeriod") IsNot Nothing Then
            SelectedPeriod = New XmlAttributeValue(Of String)(parameter.GetString("SelectedPeriod"))
        End If
        RowMember = parameter.GetRawString("RowMember")
        DisplayedFields = parameter.GetString("DisplayedFields")
        ColumnHeaders = parameter.GetString("ColumnHeaders")
        BoundColumn = parameter.GetString("BoundColumn")
        ParentChildRelation = parameter.GetString("ParentChildRelation")
        ' LookupMode accepts either a word or its digit. Anything unrecognised, including an empty
        ' attribute, becomes 0 (table).
        Select Case parameter.GetString("LookupMode").ToLower
            Case "table", "0"
                LookupMode = 0
            Case "treeview", "1"
                LookupMode = 1
            Case "custom", "2"
                LookupMode = 2
            Case "datasettable", "3"
                LookupMode = 3
            Case "treeviewtext", "4"
                LookupMode = 4
            Case "accountkey", "5"
                LookupMode = 5
            Case Else
                LookupMode = 0
        End Select
        ' Any RowMember turns the prompt into a lookup. A drop-down source found further on still
        ' overrides this.
        If Not String.IsNullOrEmpty(RowMember) Then PromptType = PromptType.Lookup

        Select Case LookupMode
            Case 5
                PromptType = PromptType.AccountLookup
        End Select

        DropDownItems = New List(Of DropDownItem)
        Attribute = parameter.GetString("Attribute")
        If Not String.IsNullOrEmpty(Attribute.Value) Then
            PromptType = PromptType.DropDown

            Dim sql = "SELECT [Value] AS ID, [Description] AS Name FROM AttrValueSetValues WHERE AttrID=@PARAM0"
            Dim dtItems As DataTable = MSSqlHelper.GlobalMSSqlHelper.LoadDataTable(sql, False, Attribute.Value)
            Dim idColName As String = "ID"
            Dim nameColName As String = "Name"

            ' When the expected columns are missing, the first and second result columns are
            ' renamed. This requires at least two columns, or Columns(1) throws.
            If Not dtItems.Columns.Contains(idColName) Then
                dtItems.Columns(0).ColumnName = idColName
            End If
            If Not dtItems.Columns.Contains(nameColName) Then
                dtItems.Columns(1).ColumnName = nameColName
            End If

            For Each r As DataRow In dtItems.Rows
                DropDownItems.Add(New DropDownItem() With {.ID = r(idColName).ToString(), .Name = r(nameColName).ToString(), .IsAutoGenerated = True})
            Next
        End If

        DropDownItemsTable = parameter.GetString("DropDownItemsTable")
        If parameter.Attribute("DropDownItemsTable") IsNot Nothing Then
            PromptType = PromptType.DropDown

            ' The table name is put in square brackets with any closing bracket doubled. For
            ' example, Units]x becomes [Units]]x].
            Dim sql = $"SELECT * FROM [{parameter.Attribute("DropDownItemsTable").Value.Replace("]", "]]")}]"
            Dim dtItems As DataTable = MSSqlHelper.GlobalMSSqlHelper.LoadDataTable(sql, False)
            Dim idColName As String = "ID"
            Dim nameColName As String = "Name"

            If Not dtItems.Columns.Contains(idColName) Then
                dtItems.Columns(0).ColumnName = idColName
            End If
            If Not dtItems.Columns.Contains(nameColName) Then
                dtItems.Columns(1).ColumnName = nameColName
            End If

            For Each r As DataRow In dtItems.Rows
                DropDownItems.Add(New DropDownItem() With {.ID = r(idColName).ToString(), .Name = r(nameColName).ToString(), .IsAutoGenerated = True})
            Next
        End If

        DropDownItemsQuery = parameter.GetString("DropDownItemsQuery")
        If parameter.Attribute("DropDownItemsQuery") IsNot Nothing Then
            PromptType = PromptType.DropDown

            ' The query text from the XML is run as written. Its first two columns serve as ID and
            ' caption when they are not already named that way.
            Dim sql = parameter.Attribute("DropDownItemsQuery").Value
            Dim dtItems As DataTable = MSSqlHelper.GlobalMSSqlHelper.LoadDataTable(sql, False)
            Dim idColName As String = "ID"
            Dim nameColName As String = "Name"

            If Not dtItems.Columns.Contains(idColName) Then
                dtItems.Columns(0).ColumnName = idColName
            End If
            If Not dtItems.Columns.Contains(nameColName) Then
                dtItems.Columns(1).ColumnName = nameColName
            End If

            For Each r As DataRow In dtItems.Rows
                DropDownItems.Add(New DropDownItem(r(idColName), r(nameColName), True, Type))
            Next
        End If

        ' Explicit DropDownItem child elements are appended after any generated items. These are
        ' the only items ToXml writes out again.
        For Each el As XElement In parameter.Elements("DropDownItem")
            PromptType = PromptType.DropDown
            DropDownItems.Add(New DropDownItem(el, Type))
        Next
        ' Ensures a blank first entry, with a Nothing ID and an empty caption, so that the user
        ' can clear a drop-down selection. It is skipped when any item already has an empty ID.
        If PromptType = PromptType.DropDown Then
            Dim containsEmpty = False
            For Each drop As DropDownItem In DropDownItems
                If String.IsNullOrEmpty(drop.ID) Then
                    containsEmpty = True
                    Exit For
                End If
            Next
            If Not containsEmpty Then
                Dim empty = New DropDownItem()
                empty.ID = Nothing
                empty.Name = String.Empty
                empty.IsAutoGenerated = True
                DropDownItems.Insert(0, empty)
            End If
        End If


        ' Compared case-insensitively under Option Compare Text. This runs last, so a period
        ' parameter ends up with the Period prompt even if it also has drop-down sources.
        If parameter.GetString("Type") = "period" Then
            PromptType = PromptType.Period
        End If

        ' ReadOnly and Filter are handled last, through the element helpers, with False and an
        ' empty string as defaults.
        parameter.SetBool("ReadOnly", [ReadOnly], False)
        parameter.SetString("Filter", Filter, String.Empty)
    End Sub

    ''' <summary>
    ''' Converts text to T, using the underlying type when T is nullable. For an Integer target, a
    ''' numeric zero becomes Nothing, so "0" reads back as no value, while "12" becomes 12. Text
    ''' that is not numeric makes CDbl throw for Integer targets.
    ''' </summary>
    Public Shared Function GetValueFromNullable(value As String) As T
        Dim typ As Type = GetType(T)
        typ = If(Nullable.GetUnderlyingType(typ), typ)
        If typ = GetType(Integer) AndAlso CDbl(value) = 0 Then Return Nothing
        Return If(value IsNot Nothing AndAlso Not DBNull.Value.Equals(value),
                   CType(Convert.ChangeType(value, typ), T),
                   Nothing)
    End Function

    ''' <summary>
    ''' Only this constructor replaces both wrappers with new ones holding Nothing. All code
    ''' constructors set Type from T and turn ValueCheck on.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        DropDownItems = New List(Of DropDownItem)
        ComplexValue = New XmlAttributeValue(Of T)(Nothing)
        ComplexValue2 = New XmlAttributeValue(Of T)(Nothing)
        ValueCheck = True
        Type = GetType(T)
    End Sub

    ''' <summary>
    ''' Leaves Name unset. Use the three-argument overload when FormattedValue's name-based lookups
    ''' or ToString need a name.
    ''' </summary>
    Public Sub New(ByVal promptText As String, ByVal promptType As PromptType)
        MyBase.New()
        Prompt = promptText
        Me.PromptType = promptType
        DropDownItems = New List(Of DropDownItem)
        ValueCheck = True
        Type = GetType(T)
    End Sub

    Public Sub New(ByVal promptText As String, ByVal promptType As PromptType, ByVal name As String)
        MyBase.New()
        Prompt = promptText
        Me.PromptType = promptType
        DropDownItems = New List(Of DropDownItem)
        ValueCheck = True
        Me.Name = name
        Type = GetType(T)
    End Sub

    ''' <summary>
    ''' Maps short type names, in any case, to full type names. Anything unrecognised becomes
    ''' System.Object. Type.GetType returns Nothing for a name it cannot resolve from a plain
    ''' namespace-qualified string, and the Nothing checks in SetValue and SetValue2 handle that
    ''' case.
    ''' </summary>
    Private Sub SetType(ByVal paramType As String)
        Select Case paramType.ToLower()
            Case "double", "dbl"
                paramType = "System.Double"
            Case "int", "integer"
                paramType = "System.Int32"
            Case "str", "string"
                paramType = "System.String"
            Case "datetime"
                paramType = "System.DateTime"
            Case "date"
                paramType = "System.DateTime"
            Case "period"
                paramType = "JalvoLia.Period"
            Case "dimensions", "entitygroups"
                paramType = "JalvoLia.JournalDetailAttributeCollection"
            Case Else
                paramType = "System.Object"
        End Select
        Type = Type.GetType(paramType)
    End Sub

    ''' <summary>
    ''' A Period-typed parameter stores each end as a Date, so incoming values are first converted
    ''' to Date. When Type is Nothing, the value is converted to T with Convert.ChangeType. All
    ''' other values are cast straight to T.
    ''' </summary>
    Public Overrides Sub SetValue(value As Object)
        If value Is Nothing Then
            Me.Value = Nothing
        Else
            If Me.Type IsNot Nothing AndAlso Me.Type IsNot GetType(Period) Then
                Me.Value = CType(value, T)
            ElseIf Me.Type IsNot Nothing AndAlso Me.Type Is GetType(Period) Then
                Me.Value = CType(Convert.ChangeType(value, GetType(Date)), T)
            Else
                Me.Value = CType(Convert.ChangeType(value, GetType(T)), T)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirrors SetValue but with the conversions reversed. Non-period values go through
    ''' Convert.ChangeType to Type, and a direct cast is used only when Type is Nothing.
    ''' </summary>
    Public Overrides Sub SetValue2(value As Object)
        If value Is Nothing Then
            Value2 = Nothing
        Else
            If Type IsNot Nothing AndAlso Type IsNot GetType(Period) Then
                Value2 = CType(Convert.ChangeType(value, Type), T)
            ElseIf Type IsNot Nothing AndAlso Type Is GetType(Period) Then
                Value2 = CType(Convert.ChangeType(value, GetType(Date)), T)
            Else
                Value2 = CType(value, T)
            End If
        End If
    End Sub

    ''' <summary>
    ''' An empty string on a String-typed parameter is reported as Nothing, matching HasValue. This
    ''' lets callers test for Nothing alone.
    ''' </summary>
    Public Overrides Function GetValue() As Object
        If Type Is GetType(String) AndAlso String.IsNullOrEmpty(GetStr(Value)) Then
            Return Nothing
        Else
            Return Value
        End If
    End Function

    Public Overrides Function GetValue2() As Object
        Return Value2
    End Function

    Public Sub SetFilter(filter As String)
        ' The control is only known as Control, so Filter is set late-bound. The Lookup check
        ' keeps the call away from other prompt controls.
        If CType(Me, Parameter).PromptType = PromptType.Lookup AndAlso CType(Me, Parameter).Control IsNot Nothing Then
            CObj(CType(Me, Parameter).Control).Filter = filter
        End If
    End Sub


    Public Overrides Function ToString() As String
        Return CStr(Me.Name)
    End Function

    ''' <summary>
    ''' Writes the definition back in the same attribute names the XML constructor reads. Optional
    ''' attributes are omitted when empty, and Mandatory appears only when true.
    ''' </summary>
    Public Overrides Function ToXml() As XElement
        Dim el As New XElement("Parameter")

        el.AddAttribute("Name", Name.XmlValue)
        ' Types that PrimitiveTypeName does not list, such as Boolean or
        ' JournalDetailAttributeCollection, are written as an empty string. That reloads as
        ' System.Object through SetType.
        el.AddAttribute("Type", PrimitiveTypeName(Type))
        el.AddAttribute("Prompt", Prompt.XmlValue)
        el.AddAttribute("DropDownItemsQuery", DropDownItemsQuery.XmlValue)
        el.AddAttribute("DropDownItemsTable", DropDownItemsTable.XmlValue)
        el.AddAttribute("Attribute", Attribute.XmlValue)
        If Mandatory Then el.AddAttribute("Mandatory", Mandatory)

        If Not String.IsNullOrEmpty(RowMember.XmlValue) Then
            el.AddAttribute("RowMember", RowMember.XmlValue)
        End If
        If Not String.IsNullOrEmpty(BoundColumn.XmlValue) Then
            el.AddAttribute("BoundColumn", BoundColumn.XmlValue)
        End If
        If Not String.IsNullOrEmpty(DisplayedFields.XmlValue) Then
            el.AddAttribute("DisplayedFields", DisplayedFields.XmlValue)
        End If
        If Not String.IsNullOrEmpty(ColumnHeaders.XmlValue) Then
            el.AddAttribute("ColumnHeaders", ColumnHeaders.XmlValue)
        End If
        If Not String.IsNullOrEmpty(ParentChildRelation.XmlValue) Then
            el.AddAttribute("ParentChildRelation", ParentChildRelation.XmlValue)
        End If
        If LookupMode IsNot Nothing Then el.AddAttribute("LookupMode", LookupMode.Value)

        ' ReadOnly is written when it is true or is defined by a formula.
        If [ReadOnly] IsNot Nothing AndAlso (CBool([ReadOnly]) Or Not String.IsNullOrEmpty([ReadOnly].Formula)) Then el.AddAttribute("ReadOnly", [ReadOnly].XmlValue)
        If Value IsNot Nothing Then el.AddAttribute("Value", Value)


        ' When either value carries a formula, the wrapper's XML form is written under Value or
        ' Value2 after the plain value.
        If ComplexValue IsNot Nothing AndAlso Not String.IsNullOrEmpty(ComplexValue.Formula) Then el.AddAttribute("Value", ComplexValue.XmlValue)
        If ComplexValue2 IsNot Nothing AndAlso Not String.IsNullOrEmpty(ComplexValue2.Formula) Then el.AddAttribute("Value2", ComplexValue2.XmlValue)
        For Each ddItem In DropDownItems
            If Not ddItem.IsAutoGenerated Then el.Add(ddItem.ToXml())
        Next
        Return el
    End Function

    ''' <summary>
    ''' Reduces a type to the short names SetType understands. Single, Decimal and Double all become
    ''' "double", and Short, Long and Byte all become "int", so they reload as Double and Int32
    ''' respectively.
    ''' </summary>
    Public Function PrimitiveTypeName(input As Type) As String
        If input = GetType(Single) OrElse input = GetType(Decimal) OrElse input = GetType(Double) Then
            Return "double"
        ElseIf input = GetType(Integer) OrElse input = GetType(Short) OrElse input = GetType(Long) OrElse input = GetType(Byte) Then
            Return "int"
        ElseIf input = GetType(String) Then
            Return "string"
        ElseIf input = GetType(Date) Then
            Return "date"
        ElseIf input = GetType(Period) Then
            Return "period"
        Else
            Return ""
        End If
    End Function

End Class
