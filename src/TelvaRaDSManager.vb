' Turns an XML data model into SQL Server data adapters, then uses them to load one master record
' and its related detail tables into a TelvaRaDataSet and to write changes back. Init reads
' "<VN>DataModel.xml", drops tables and fields meant for other companies, and builds SELECT,
' UPDATE, INSERT and DELETE commands for each table, keyed by table name in mDataAdapters; the
' first master's key lookup goes into msqlCmdGetRec. LoadRecord fills the master by key and each
' detail table from the master row, KeysManager reloads detail tables when a master key field
' changes, AddNew prepares blank rows and Save pushes changes table by table. Init must run before
' LoadRecord, KeysManager, AddNew, Save and LoadEmptyRecord, because they read the XML list, the
' adapters or FilePath that Init sets. Option Compare Text makes the plain string tests below,
' including Select Case and table and field name matches, case-insensitive.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Xml

Public Class TelvaRaDSManager
    ''' <summary>
    ''' The dataset every load and save works on; Clone and the DS setter replace it, and Init
    ''' points its ParentPageMgt back at this manager.
    ''' </summary>
    Protected mDS As New TelvaRaDataSet(True)
    ''' <summary>
    ''' Connection given to every command Init builds; GetTableCounters opens it only when it is not
    ''' already open.
    ''' </summary>
    Protected WithEvents mConn As SqlConnection
    ''' <summary>
    ''' VB Collection of SqlDataAdapter keyed by table name, added in model order; LoadRecord reads
    ''' item 1 as the first master's adapter, so the first table that gets an adapter must be that
    ''' master.
    ''' </summary>
    Protected mDataAdapters As New Collection
    ''' <summary>
    ''' Live XmlNodeList of DataTable elements; removing a node from the document in Init shrinks it
    ''' at once, and Init also adds ViewName attributes to its fields.
    ''' </summary>
    Protected mxmlDataTables As XmlNodeList
    ''' <summary>
    ''' Name of the table whose FirstMaster attribute is true; GetTableSQL3 stops its walk up the
    ''' relations here.
    ''' </summary>
    Protected mstrMasterTable As String
    Protected mstrMasterPKey As String
    ''' <summary>
    ''' Comma list of bracketed columns selected for the master, as built in Init.
    ''' </summary>
    Protected mstrFieldsMaster As String
    ''' <summary>
    ''' Keyed master lookup; LoadRecord installs it as the select command of the master's adapter.
    ''' </summary>
    Protected WithEvents msqlCmdGetRec As New SqlCommand
    ''' <summary>
    ''' Runs the MaintainTableCounters stored procedure for GetTableCounters; its parameters are
    ''' added at the end of Init.
    ''' </summary>
    Protected WithEvents msqlCmdGetNextCounter As New SqlCommand
    Protected WithEvents msqlCmdReturnCounter As New SqlCommand
    ''' <summary>
    ''' Transaction shared by all commands; set through the constructor or the Trans property.
    ''' </summary>
    Protected mTrans As SqlTransaction
    ''' <summary>
    ''' Maps table name to its single auto-increment field; Dictionary.Add throws if a table has two
    ''' such fields or Init runs twice on the same instance.
    ''' </summary>
    Protected mAutoIncFields As New Dictionary(Of String, String)

    Public Delegate Sub CountersEventHandler(sender As Object, e As CountersEventArgs)
    Public Delegate Sub TableLoadingEventHandler(sender As Object, e As TableLoadingEventArgs)

    ''' <summary>
    ''' Raised before counters are read from the database; a handler may fill args.Counters itself
    ''' and set Handled to skip the stored procedure.
    ''' </summary>
    Public Event CountersGetting As CountersEventHandler

    Public Event CountersReturning As CountersEventHandler

    ''' <summary>
    ''' Raised once per detail table just before its Fill in LoadRecord; setting Cancel leaves that
    ''' table unfilled.
    ''' </summary>
    Public Event TableLoading As TableLoadingEventHandler

    ''' <summary>
    ''' Values of a Relation element's RelType attribute. Code compares them by order: up to
    ''' pmgtOneToMany the detail is filtered by one field, pmgtManyToMany is loaded through a join.
    ''' pmgtOneToOneNIns tables get no insert or delete command, while pmgtOneToOneIns tables get a
    ''' fresh row in AddNew.
    ''' </summary>
    Public Const pmgtOneToOneNIns As Integer = 0
    Public Const pmgtOneToOneIns As Integer = 1
    Public Const pmgtOneToMany As Integer = 2
    Public Const pmgtManyToMany As Integer = 3

    ''' <summary>
    ''' For each many-to-many table, the Relation of the top table its join starts from; KeysManager
    ''' reads MasterTable and MasterFld from it to refill the join's parameter.
    ''' </summary>
    Protected mRootRelations As New Dictionary(Of String, XmlElement)

    ''' <summary>
    ''' Field-level and table-level LogChanges flags gathered by Init and copied onto the dataset by
    ''' SetLogChanges.
    ''' </summary>
    Protected mLogChangesFields As New List(Of CommonRes.LogChangesField)
    Protected mLogChangesTables As New List(Of String)

    ''' <summary>
    ''' Full path of the model file Init loaded; LoadEmptyRecord reads the file again from here.
    ''' </summary>
    Public Property FilePath As String

    ''' <summary>
    ''' Leaves connection and transaction empty; Conn and Trans must be set before Init, because
    ''' Init copies mConn into each command as it builds it.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Shares the caller's connection and transaction and also publishes the transaction to
    ''' ExternalFunc.CurrentTransaction, which the Trans setter keeps in step.
    ''' </summary>
    Public Sub New(Connection As SqlConnection, Transaction As SqlTransaction)
        Me.mConn = Connection
        mTrans = Transaction
        ExternalFunc.CurrentTransaction = mTrans


    End Sub

    Public ReadOnly Property MasterTable() As String
        Get
            Return mstrMasterTable
        End Get
    End Property

    ''' <summary>
    ''' Returns the list after Init's company filtering, so removed tables are absent and fields
    ''' carry ViewName attributes.
    ''' </summary>
    Public ReadOnly Property xmlDataTables() As XmlNodeList
        Get
            Return mxmlDataTables
        End Get
    End Property

    Public Property DS() As TelvaRaDataSet
        Get
            Return mDS
        End Get
        Set(value As TelvaRaDataSet)
            mDS = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning a transaction after Init reaches the three fixed commands and, through
    ''' SetTransaction, every adapter's commands, so a new transaction can be started without
    ''' rebuilding anything.
    ''' </summary>
    Public Property Trans() As SqlTransaction
        Get
            Return mTrans
        End Get
        Set(ByVal Value As SqlTransaction)
            mTrans = Value
            ExternalFunc.CurrentTransaction = Value
            msqlCmdGetNextCounter.Transaction = mTrans
            msqlCmdGetRec.Transaction = mTrans
            msqlCmdReturnCounter.Transaction = mTrans
            For Each da As SqlDataAdapter In mDataAdapters
                SetTransaction(da)
            Next

        End Set
    End Property

    ''' <summary>
    ''' Only stores the field; commands that Init already built keep the connection they were given
    ''' then.
    ''' </summary>
    Public Property Conn() As SqlConnection
        Get
            Return mConn
        End Get
        Set(ByVal Value As SqlConnection)
            mConn = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns counters for one dataset table as a Collection of CommonRes.DBCounter keyed by
    ''' counter name; the VIEW table never has counters and gets an empty collection.
    ''' </summary>
    Public Function GetTableCounters(Table As DataTable) As Microsoft.VisualBasic.Collection
        Dim colCounters As New Microsoft.VisualBasic.Collection
        If Table.TableName = "VIEW" Then Return colCounters
        Dim DBC As CommonRes.DBCounter
        Dim strTableName As String
        ' Records whether this call opened the connection, so it closes only what it opened.
        Dim bWasOpen As Boolean = True
        Dim args As New CountersEventArgs


        If mConn.State <> ConnectionState.Open Then
            mConn.Open()
            bWasOpen = False
        End If

        ' Aliased tables read the counters of the real table named in the AliasOf extended
        ' property, which LoadRecord sets on the first call; the name is passed through
        ' CommonRes.GetTableNameNoOwner in both cases.
        If Table.ExtendedProperties("AliasOf") = Nothing Then
            strTableName = CommonRes.GetTableNameNoOwner(Table.TableName)
        Else
            strTableName = CommonRes.GetTableNameNoOwner(CType(Table.ExtendedProperties("AliasOf"), String))
        End If
        args.TableName = strTableName
        args.Counters = colCounters
        RaiseEvent CountersGetting(Me, args)
        If Not args.Handled Then
            ' The @ownertable parameter exists only after Init, so calling this earlier fails on
            ' the parameter lookup.
            msqlCmdGetNextCounter.Parameters("@ownertable").Value = strTableName
            Dim dtrCounters As SqlDataReader = msqlCmdGetNextCounter.ExecuteReader

            With dtrCounters
                Do While .Read
                    DBC = New CommonRes.DBCounter
                    DBC.CounterVal = CType(!intCurrentValue, Long)
                    ' Counter names are trimmed before use as keys; Collection.Add throws if two
                    ' rows carry the same trimmed name.
                    DBC.CounterName = Trim(CType(!txtCounterName, String))
                    colCounters.Add(DBC, DBC.CounterName)
                Loop
                .Close()
            End With
        End If
        If Not bWasOpen Then
            mConn.Close()
        End If

        Return colCounters
    End Function
    ''' <summary>
    ''' Builds a second manager on the same connection and transaction. The adapters collection, XML
    ''' list and mRootRelations are the same objects as in this instance, so parameter or
    ''' transaction changes made through one show in the other; only the three fixed commands and
    ''' the dataset are cloned. The clone starts with its own empty mAutoIncFields and log-change
    ''' lists, since only the fields listed here are copied.
    ''' </summary>
    Public Function Clone() As TelvaRaDSManager
        Dim NewPM As New TelvaRaDSManager(mConn, mTrans)

        NewPM.mDataAdapters = Me.mDataAdapters
        NewPM.mxmlDataTables = Me.mxmlDataTables
        NewPM.mstrMasterTable = Me.mstrMasterTable
        NewPM.mstrMasterPKey = Me.mstrMasterPKey
        NewPM.mstrFieldsMaster = Me.mstrFieldsMaster
        NewPM.mRootRelations = mRootRelations
        NewPM.msqlCmdGetRec = Me.msqlCmdGetRec.Clone()
        NewPM.msqlCmdGetNextCounter = Me.msqlCmdGetNextCounter.Clone()
        NewPM.msqlCmdReturnCounter = Me.msqlCmdReturnCounter.Clone()
        NewPM.mDS = mDS.Clone()
        ' The cloned dataset gets the same calculation objects and points back to the new manager
        ' rather than this one.
        NewPM.mDS.ThisViewCalcs = mDS.ThisViewCalcs
        NewPM.mDS.CommonCalcs = mDS.CommonCalcs
        NewPM.mDS.ParentPageMgt = NewPM
        Return NewPM
    End Function

    ''' <summary>
    ''' Loads the model for view strVN of module strModule and builds all commands. Steps: check the
    ''' lock setting, find and load the model file, drop tables for other companies, build one
    ''' adapter per table, set up the counter procedures, create the view's calculation object and
    ''' apply the transaction.
    ''' </summary>
    Public Sub Init(strModule As String, strVN As String, CommonCalcs As CommonRes.ICalculations)
        Dim xmlDoc As New XmlDocument
        Dim xmlTable As XmlElement
        Dim xmlMasterTable As XmlElement
        Dim xmlField As XmlElement
        Dim xmlPK As XmlElement
        Dim xmlRelation As XmlElement
        Dim iSize As Integer
        Dim sqlDA As SqlDataAdapter
        Dim sqlParam As SqlParameter
        Dim strFieldsToSelect As String
        Dim strFieldsToInsert As String
        Dim iNumOfInsertFields As Integer

        Dim j As Integer
        Dim strPath As String
        Dim strJoins As String
        Dim strOrder As String

        Dim strSQL As String

        Dim xmlRootRelation As XmlElement

        ' The two named views refuse to start while the WrhTempLocked setting is on.
        If InList(strVN, "LotMaster", "InventoryOperations") AndAlso SettingBool("WrhTempLocked") Then
            Throw New Exception("Warehouse and inventory operations are temporary locked!")
        End If

        ' The model file is looked for in the folder held in strPath after LoadAssembly, then one
        ' folder up.
        Dim thisAsm As Reflection.Assembly = LoadAssembly(strModule, strVN, False, strPath)
        Dim strUiDataModelPath As String = IO.Path.Combine(strPath, strVN & "DataModel.xml")

        If Not (IO.File.Exists(strUiDataModelPath)) Then
            strPath = IO.Directory.GetParent(strPath).FullName
            strUiDataModelPath = IO.Path.Combine(strPath, strVN & "DataModel.xml")
        End If

        xmlDoc.Load(strUiDataModelPath)

        FilePath = strUiDataModelPath

        ' Company from settings, lowercased to match the lowercased ForCompany lists below.
        Dim CompanyVal As String = SettingStr("Company").ToLower
        mxmlDataTables = xmlDoc.DocumentElement.GetElementsByTagName("DataTable")

        Dim i As Integer
        ' The index moves only when a node is kept, because removing a node from the live list
        ' shifts the next one into the same position. Example: tables A, B, C with B removed at i
        ' = 1; C becomes item 1 and is tested next without advancing i.
        Do While i < mxmlDataTables.Count
            xmlTable = CType(mxmlDataTables(i), XmlElement)
            ' ForCompany is a comma list split without trimming, so "x, y" yields " y", which does
            ' not match a company of "y"; a table with no ForCompany is kept for every company.
            If xmlTable.GetAttribute("ForCompany") <> Nothing AndAlso _
                 Not (GetStr(xmlTable.GetAttribute("ForCompany")).ToLower.Split(CChar(",")).Contains(CompanyVal)) Then
                xmlTable.ParentNode.RemoveChild(xmlTable)
            Else
                i += 1
            End If
        Loop


        For Each xmlTable In mxmlDataTables

            ' Tables marked SkipInDSManager="1" get no adapter, no dependencies and no log flags.
            If xmlTable.GetAttribute("SkipInDSManager") <> "1" Then

                xmlPK = Nothing
                ' The VIEW table gets no adapter; only its Compute fields are registered in the
                ' Else branch below.
                If xmlTable.GetAttribute("Name") <> "VIEW" Then
                    sqlDA = New SqlDataAdapter


                    strFieldsToSelect = ""
                    strFieldsToInsert = ""
                    iNumOfInsertFields = 0


                    For Each xmlField In xmlTable.GetElementsByTagName("Field")

                        If xmlField.GetAttribute("ForCompany") = Nothing OrElse _
                            GetStr(xmlField.GetAttribute("ForCompany")).ToLower.Split(CChar(",")).Contains(CompanyVal) Then

                            ' Fields with no ViewName get "Table.Field", written into the
                            ' in-memory XML that xmlDataTables returns.
                            If xmlField.GetAttributeNode("ViewName") Is Nothing Then
                                Dim xViewNameAttr As XmlAttribute = xmlDoc.CreateAttribute("ViewName")

                                xViewNameAttr.Value = xmlTable.GetAttribute("Name") & "." & xmlField.GetAttribute("Name")

                                xmlField.Attributes.Append(xViewNameAttr)
                            End If

                            iNumOfInsertFields += 1
                            ' Ordinary fields are selected by name; attached view fields are
                            ' selected only when they have a Compute expression, and then as that
                            ' expression under the field's name.
                            If xmlField.GetAttribute("AttachedViewField") = Nothing OrElse _
                                Not GetBool(xmlField.GetAttribute("AttachedViewField")) Then

                                strFieldsToSelect &= "[" & xmlField.GetAttribute("Name") & "],"
                                ' Auto-increment fields are left out of the insert list, since the
                                ' database supplies them, and remembered for SetAutoIncFields.
                                If xmlField.GetAttribute("AutoIncrement") = Nothing OrElse _
                                    Not GetBool(xmlField.GetAttribute("AutoIncrement")) Then

                                    strFieldsToInsert &= "[" & xmlField.GetAttribute("Name") & "],"
                                ElseIf GetBool(xmlField.GetAttribute("AutoIncrement")) Then
                                    mAutoIncFields.Add(xmlTable.GetAttribute("Name"), xmlField.GetAttribute("Name"))
                                End If

                                ' Stored fields with a Compute expression are registered with
                                ' attached = False; the attached case below passes True.
                                If xmlField.GetAttribute("Compute") <> Nothing Then
                                    mDS.AddDependancy(xmlTable.GetAttribute("Name"), xmlField.GetAttribute("Name"), xmlField.GetAttribute("Compute"), False)
                                End If
                            Else

                                If xmlField.GetAttribute("AttachedViewField") <> Nothing AndAlso _
                                     GetBool(xmlField.GetAttribute("AttachedViewField")) Then

                                    If xmlField.GetAttribute("Compute") <> Nothing Then
                                        ' Example: Name "Total" with Compute "Qty*Price" adds
                                        ' "(Qty*Price) AS [Total]," to the select list.
                                        strFieldsToSelect &= "(" & xmlField.GetAttribute("Compute") & ") AS [" & xmlField.GetAttribute("Name") & "],"
                                        mDS.AddDependancy(xmlTable.GetAttribute("Name"), xmlField.GetAttribute("Name"), xmlField.GetAttribute("Compute"), True)
                                    End If

                                End If
                            End If

                            If xmlField.GetAttribute("LogChanges") <> Nothing AndAlso
                               GetBool(xmlField.GetAttribute("LogChanges")) Then
                                mLogChangesFields.Add(New CommonRes.LogChangesField(xmlTable.GetAttribute("Name"), xmlField.GetAttribute("Name")))
                            End If

                            ' DataTablePK must name a field that passes the company filter
                            ' whenever the table is the first master or updatable, because both of
                            ' those branches read xmlPK.
                            If xmlField.GetAttribute("Name") = xmlTable.GetAttribute("DataTablePK") Then
                                xmlPK = xmlField
                            End If
                        End If

                    Next

                    ' Drops the last separator, e.g. "[Id],[Name]," becomes "[Id],[Name]".
                    strFieldsToSelect = strFieldsToSelect.TrimEnd(CChar(","))
                    strFieldsToInsert = strFieldsToInsert.TrimEnd(CChar(","))

                    ' FirstMaster must be present on every processed non-VIEW table; CBool accepts
                    ' True, False or a number.
                    If CBool(xmlTable.GetAttributeNode("FirstMaster").Value) Then
                        ' The master's own adapter gets no SelectCommand here; LoadRecord installs
                        ' msqlCmdGetRec on it instead.
                        mstrFieldsMaster = strFieldsToSelect
                        mstrMasterTable = xmlTable.GetAttribute("Name")
                        mstrMasterPKey = xmlPK.GetAttribute("Name")

                        msqlCmdGetRec.Connection = mConn
                        msqlCmdGetRec.Transaction = mTrans
                        sqlParam = New SqlParameter
                        sqlParam.ParameterName = "@PARAM1"
                        sqlParam.SqlDbType = GetTypeByName(xmlPK.GetAttribute("DataType"))
                        iSize = CInt(Val(xmlPK.GetAttribute("Size")))
                        If iSize > 0 Then sqlParam.Size = iSize

                        msqlCmdGetRec.Parameters.Add(sqlParam)
                        ' Example: master Orders with key Id gives "SELECT TOP 1 [Id],[Date] FROM
                        ' Orders WHERE [Id]=@PARAM1", the parameter typed and sized from the key
                        ' field.
                        msqlCmdGetRec.CommandText = "SELECT TOP 1 " & strFieldsToSelect & _
                            " FROM " & xmlTable.GetAttribute("Name") & _
                            " WHERE [" & xmlPK.GetAttribute("Name") & "]=@PARAM1"
                    Else
                        ' Only the first Relation element of a detail table is used.
                        xmlRelation = CType(xmlTable.GetElementsByTagName("Relation")(0), XmlElement)

                        ' One-to-one and one-to-many details are filtered directly on their
                        ' DetailFld; many-to-many details go through a join built by GetTableSQL3.
                        If CDbl(xmlRelation.GetAttribute("RelType")) <= pmgtOneToMany Then
                            sqlDA.SelectCommand = New SqlCommand
                            sqlDA.SelectCommand.Connection = mConn

                            sqlParam = New SqlParameter
                            sqlParam.ParameterName = "@PARAM1"

                            ' DetailFld must be one of this table's Field elements, because its
                            ' DataType and Size type the parameter.
                            xmlField = GetXmlFieldByName(xmlTable, xmlRelation.GetAttribute("DetailFld"))
                            sqlParam.SqlDbType = GetTypeByName(xmlField.GetAttribute("DataType"))
                            iSize = CInt(Val(xmlField.GetAttribute("Size")))
                            If iSize > 0 Then sqlParam.Size = iSize

                            sqlDA.SelectCommand.Parameters.Add(sqlParam)

                            ' A plain column name is bracketed; text holding a comma or brackets
                            ' is used as written. Example: "Pos" gives " ORDER BY [Pos]", while
                            ' "[Pos] DESC" is appended unchanged.
                            strOrder = String.Empty
                            If xmlTable.GetAttribute("Order") <> Nothing Then
                                strOrder = " ORDER BY "
                                If GetStr(xmlTable.GetAttribute("Order")).Contains(",") OrElse
                                    GetStr(xmlTable.GetAttribute("Order")).Contains("[") OrElse
                                        GetStr(xmlTable.GetAttribute("Order")).Contains("]") Then
                                    strOrder &= GetStr(xmlTable.GetAttribute("Order"))
                                Else
                                    strOrder &= "[" & GetStr(xmlTable.GetAttribute("Order")) & "]"
                                End If

                            End If
                            ' An aliased table reads from its real table under its own name.
                            ' Example: AliasOf "Items" and Name "ItemsB" give "SELECT ... FROM
                            ' Items AS ItemsB WHERE [DetailFld]=@PARAM1".
                            sqlDA.SelectCommand.CommandText =
                                "SELECT " & strFieldsToSelect & " FROM " &
                                    IIf(xmlTable.GetAttribute("AliasOf") <> Nothing,
                                        xmlTable.GetAttribute("AliasOf") & " AS ", "") &
                                        xmlTable.GetAttribute("Name") & " WHERE [" & xmlRelation.GetAttribute("DetailFld") &
                                        "]=@PARAM1" & strOrder
                        Else
                            sqlDA.SelectCommand = New SqlCommand
                            sqlDA.SelectCommand.Connection = mConn

                            ' GetTableSQL3 returns the JOIN chain up the relations and sets
                            ' xmlMasterTable to the table the chain starts from. Example: C is
                            ' many-to-many under B and B is one-to-many under the master; the
                            ' result is "SELECT C-fields FROM B JOIN C ON B.[k]=C.[k] WHERE B.[B's
                            ' DetailFld]=@PARAM1", with names passed through GetTrueName.
                            strJoins = GetTableSQL3(xmlTable.GetAttribute("Name"), xmlMasterTable)

                            strSQL = "SELECT " & GetTrueName(xmlTable) & "." & GetTrueFieldNames(strFieldsToSelect, GetTrueName(xmlTable)) &
                                 " FROM " & GetTrueName(xmlMasterTable)
                            strSQL &= " " & strJoins

                            xmlRootRelation = CType(xmlMasterTable.GetElementsByTagName("Relation")(0), XmlElement)
                            sqlParam = New SqlParameter
                            sqlParam.ParameterName = "@PARAM1"


                            ' The join's parameter is typed from the start table's own MasterTable
                            ' and MasterFld, the value that filters that table.
                            xmlField = GetXmlFieldByDBName(xmlRootRelation.GetAttribute("MasterTable"), xmlRootRelation.GetAttribute("MasterFld"))
                            sqlParam.SqlDbType = GetTypeByName(xmlField.GetAttribute("DataType"))
                            iSize = CInt(Val(xmlField.GetAttribute("Size")))
                            If iSize > 0 Then sqlParam.Size = iSize

                            sqlDA.SelectCommand.Parameters.Add(sqlParam)

                            strSQL &= " WHERE " & GetTrueName(xmlMasterTable) & ".[" & xmlRootRelation.GetAttribute("DetailFld") & "]=@PARAM1"

                            ' Unlike the branch above, the Order text is appended as written,
                            ' without brackets.
                            strOrder = IIf(xmlTable.GetAttribute("Order") <> Nothing, " ORDER BY " & xmlTable.GetAttribute("Order"), "")

                            sqlDA.SelectCommand.CommandText = strSQL & strOrder
                            ' Dictionary.Add throws if two many-to-many tables share a name.
                            Me.mRootRelations.Add(xmlTable.GetAttribute("Name"), xmlRootRelation)
                        End If

                    End If

                    ' Updatable must be present on every processed non-VIEW table. The UPDATE sets
                    ' each stored, non-auto-increment field by position. Example: fields Id
                    ' (auto-increment), Name, Qty give "UPDATE T SET [Name]=@PARAM0, [Qty]=@PARAM1
                    ' WHERE [Id]=@ORIGINAL_KEY".
                    If CBool(xmlTable.GetAttributeNode("Updatable").Value) Then

                        sqlDA.UpdateCommand = New SqlCommand
                        sqlDA.UpdateCommand.Connection = mConn


                        j = -1
                        strSQL = "UPDATE " &
                            IIf(xmlTable.GetAttribute("AliasOf") <> Nothing,
                                    xmlTable.GetAttribute("AliasOf"), xmlTable.GetAttribute("Name")) & " SET "

                        For Each xmlField In xmlTable.GetElementsByTagName("Field")

                            If xmlField.GetAttribute("ForCompany") = Nothing OrElse _
                                GetStr(xmlField.GetAttribute("ForCompany")).ToLower.Split(CChar(",")).Contains(CompanyVal) Then

                                If xmlField.GetAttributeNode("AttachedViewField") Is Nothing OrElse _
                                    Not CBool(xmlField.GetAttributeNode("AttachedViewField").Value) Then

                                    If xmlField.GetAttributeNode("AutoIncrement") Is Nothing OrElse _
                                        Not CBool(xmlField.GetAttributeNode("AutoIncrement").Value) Then

                                        j += 1
                                        If j = 0 Then
                                            strSQL &= "[" & xmlField.GetAttribute("Name") & "]=@PARAM" & CStr(j)
                                        Else
                                            strSQL &= ", [" & xmlField.GetAttribute("Name") & "]=@PARAM" & CStr(j)
                                        End If

                                        sqlParam = New SqlParameter
                                        sqlParam.ParameterName = "@PARAM" & CStr(j)
                                        sqlParam.SqlDbType = GetTypeByName(xmlField.GetAttribute("DataType"))

                                        iSize = CInt(Val(xmlField.GetAttribute("Size")))
                                        If iSize > 0 Then sqlParam.Size = iSize
                                        sqlParam.SourceColumn = xmlField.GetAttribute("Name")

                                        sqlDA.UpdateCommand.Parameters.Add(sqlParam)
                                    End If
                                End If

                            End If

                        Next

                        strSQL &= " WHERE [" & xmlPK.GetAttribute("Name") & "]=@ORIGINAL_KEY"
                        sqlDA.UpdateCommand.CommandText = strSQL

                        sqlParam = New SqlParameter
                        sqlParam.ParameterName = "@ORIGINAL_KEY"
                        sqlParam.SqlDbType = GetTypeByName(xmlPK.GetAttribute("DataType"))
                        iSize = CInt(Val(xmlPK.GetAttribute("Size")))
                        If iSize > 0 Then sqlParam.Size = iSize
                        sqlParam.Direction = ParameterDirection.Input
                        sqlParam.SourceColumn = xmlPK.GetAttribute("Name")
                        ' The key is matched on its Original version, so a row whose key was
                        ' edited still updates the database row it was loaded from.
                        sqlParam.SourceVersion = DataRowVersion.Original

                        sqlDA.UpdateCommand.Parameters.Add(sqlParam)

                        ' xmlRelation still holds the last detail's Relation and is Nothing only
                        ' before any detail was read, as for a master listed first;
                        ' pmgtOneToOneNIns tables get update only, with no insert or delete.
                        If xmlRelation Is Nothing OrElse Val(xmlRelation.GetAttribute("RelType")) <> pmgtOneToOneNIns Then
                            sqlDA.InsertCommand = New SqlCommand
                            sqlDA.InsertCommand.Connection = mConn
                            ' With OUTPUT INSERTED.* and UpdatedRowSource.Both, the row the server
                            ' returns is copied back into the DataRow, so a temporary negative key
                            ' from SetAutoIncFields is replaced by the database value.
                            sqlDA.InsertCommand.UpdatedRowSource = UpdateRowSource.Both
                            strSQL = "INSERT INTO " &
                                IIf(xmlTable.GetAttribute("AliasOf") <> Nothing,
                                    xmlTable.GetAttribute("AliasOf"), xmlTable.GetAttribute("Name")) &
                                "(" & strFieldsToInsert & ") "

                            strSQL &= "OUTPUT INSERTED.* VALUES("

                            j = -1
                            ' The VALUES list applies the same filters in the same field order as
                            ' strFieldsToInsert, so @PARAMn lines up with the n-th inserted
                            ' column.
                            For Each xmlField In xmlTable.GetElementsByTagName("Field")

                                If xmlField.GetAttribute("ForCompany") = Nothing OrElse _
                                    GetStr(xmlField.GetAttribute("ForCompany")).ToLower.Split(CChar(",")).Contains(CompanyVal) Then

                                    If xmlField.GetAttributeNode("AttachedViewField") Is Nothing OrElse _
                                        Not CBool(xmlField.GetAttributeNode("AttachedViewField").Value) Then

                                        If xmlField.GetAttributeNode("AutoIncrement") Is Nothing OrElse _
                                            Not CBool(xmlField.GetAttributeNode("AutoIncrement").Value) Then

                                            j += 1
                                            If j = 0 Then
                                                strSQL &= "@PARAM" & CStr(j)
                                            Else
                                                strSQL &= ", @PARAM" & CStr(j)
                                            End If

                                            sqlParam = New SqlParameter
                                            sqlParam.ParameterName = "@PARAM" & CStr(j)
                                            sqlParam.SqlDbType = GetTypeByName(xmlField.GetAttribute("DataType"))
                                            iSize = CInt(Val(xmlField.GetAttribute("Size")))
                                            If iSize > 0 Then sqlParam.Size = iSize
                                            sqlParam.SourceColumn = xmlField.GetAttribute("Name")

                                            sqlDA.InsertCommand.Parameters.Add(sqlParam)
                                        End If
                                    End If

                                End If

                            Next

                            strSQL &= ")"

                            sqlDA.InsertCommand.CommandText = strSQL

                            sqlDA.DeleteCommand = New SqlCommand
                            sqlDA.DeleteCommand.Connection = mConn

                            sqlParam = New SqlParameter
                            sqlParam.ParameterName = "@ORIGINAL_KEY"
                            sqlParam.SqlDbType = GetTypeByName(xmlPK.GetAttribute("DataType"))
                            iSize = CInt(Val(xmlPK.GetAttribute("Size")))
                            If iSize > 0 Then sqlParam.Size = iSize
                            sqlParam.Direction = ParameterDirection.Input
                            sqlParam.SourceColumn = xmlPK.GetAttribute("Name")
                            sqlParam.SourceVersion = DataRowVersion.Original

                            sqlDA.DeleteCommand.Parameters.Add(sqlParam)
                            strSQL = "DELETE FROM " &
                                IIf(xmlTable.GetAttribute("AliasOf") <> Nothing,
                                    xmlTable.GetAttribute("AliasOf"), xmlTable.GetAttribute("Name")) &
                                " WHERE [" & xmlPK.GetAttribute("Name") & "]=@ORIGINAL_KEY"
                            ' Example: "DELETE FROM T WHERE [Id]=@ORIGINAL_KEY", with the key
                            ' taken from the row's Original version.
                            sqlDA.DeleteCommand.CommandText = strSQL
                        End If

                    End If

                    If xmlTable.HasAttribute("LogChanges") AndAlso
                       CBool(xmlTable.GetAttributeNode("LogChanges").Value) Then
                        mLogChangesTables.Add(xmlTable.GetAttribute("Name"))
                    End If

                    ' Every non-VIEW table is added, updatable or not; Collection.Add throws on a
                    ' repeated table name.
                    mDataAdapters.Add(sqlDA, xmlTable.GetAttribute("Name"))
                Else

                    ' VIEW fields register their Compute dependencies; a field counts as attached
                    ' only when AttachedViewField is present and true.
                    For Each xmlField In xmlTable.GetElementsByTagName("Field")
                        Dim blnAttached As Boolean
                        If xmlField.GetAttribute("Compute") <> Nothing Then
                            blnAttached = xmlField.GetAttribute("AttachedViewField") <> Nothing AndAlso GetBool(xmlField.GetAttribute("AttachedViewField"))
                            mDS.AddDependancy(xmlTable.GetAttribute("Name"), xmlField.GetAttribute("Name"), xmlField.GetAttribute("Compute"), blnAttached)
                        End If
                    Next
                End If
            End If

        Next
        Me.msqlCmdGetNextCounter.CommandText = "MaintainTableCounters"
        Me.msqlCmdGetNextCounter.CommandType = CommandType.StoredProcedure
        Me.msqlCmdGetNextCounter.Connection = mConn
        Me.msqlCmdGetNextCounter.Transaction = mTrans
        ' Both stored procedures get a return-value parameter plus fixed-length Char(32) name
        ' parameters.
        Me.msqlCmdGetNextCounter.Parameters.Add(New SqlParameter("RetVal", SqlDbType.Int, 4, _
            ParameterDirection.ReturnValue, False, CType(0, Byte), CType(0, Byte), "", _
            DataRowVersion.Current, Nothing))
        Me.msqlCmdGetNextCounter.Parameters.Add(New SqlParameter("@ownertable", SqlDbType.Char, 32))
        Me.msqlCmdReturnCounter.CommandText = "ReturnTableCounters"
        Me.msqlCmdReturnCounter.CommandType = CommandType.StoredProcedure
        Me.msqlCmdReturnCounter.Connection = mConn
        Me.msqlCmdReturnCounter.Transaction = mTrans
        Me.msqlCmdReturnCounter.Parameters.Add(New SqlParameter("RetVal", SqlDbType.Int, 4, _
            ParameterDirection.ReturnValue, False, CType(0, Byte), CType(0, Byte), "", _
            DataRowVersion.Current, Nothing))
        Me.msqlCmdReturnCounter.Parameters.Add(New SqlParameter("@counterowner", SqlDbType.Char, 32))
        Me.msqlCmdReturnCounter.Parameters.Add(New SqlParameter("@countername", SqlDbType.Char, 32))
        Me.msqlCmdReturnCounter.Parameters.Add(New SqlParameter("@returnedvalue", SqlDbType.Int))
        ' Assembly.CreateInstance returns Nothing when no type "<VN>.<VN>Calcs" exists, which is
        ' why later code checks ThisViewCalcs for Nothing.
        mDS.ThisViewCalcs = CType(thisAsm.CreateInstance(strVN & "." & strVN & "Calcs"), LocalCalcs)
        mDS.CommonCalcs = CommonCalcs


        ' The commands built above were given only a connection, so the transaction is applied
        ' once all adapters exist.
        For Each da As SqlDataAdapter In mDataAdapters
            SetTransaction(da)
        Next
        mDS.ParentPageMgt = Me

    End Sub

    ''' <summary>
    ''' Reacts to a change of FieldName in TableName by syncing keys or reloading the detail tables
    ''' that depend on it. Tables are scanned from last to first; reloaded tables then get every
    ''' column recalculated, and the method calls itself for the children of each active reloaded
    ''' table, so changes cascade down the relation tree.
    ''' </summary>
    Public Sub KeysManager(ByVal FieldName As String, ByVal TableName As String)
        Dim da As SqlDataAdapter
        Dim i As Integer
        Dim xmlTable As XmlElement
        Dim xmlRelation As XmlElement
        Dim xmlMasterRelation As XmlElement
        Dim strDetailTable As String
        Dim colTablesToRecalc As New Collection
        Dim colPkeyTables As New Collection
        Dim xmlReloadedTable As XmlElement
        Dim dc As DataColumn
        Dim oParams As SqlParameterCollection
        Dim prm As SqlParameter

        For i = mxmlDataTables.Count - 1 To 0 Step -1
            xmlTable = CType(mxmlDataTables(i), XmlElement)
            If xmlTable.GetAttribute("SkipInDSManager") <> "1" Then
                xmlRelation = CType(xmlTable.GetElementsByTagName("Relation")(0), XmlElement)
                If xmlRelation IsNot Nothing Then

                    ' In insert mode, one-to-one-with-insert pairs copy keys between master and
                    ' detail instead of reloading anything.
                    If CDbl(xmlRelation.GetAttribute("RelType")) = pmgtOneToOneIns And _
                        mDS.DataSetMode = TelvaRaDataSet.TelvaRaDataSetModes.DataSetModeInsert Then

                        If TableName = xmlRelation.GetAttribute("MasterTable") And FieldName = xmlRelation.GetAttribute("MasterFld") Then
                            If (mDS.Tables(xmlTable.GetAttribute("Name")).Rows.Count > 0) Then
                                ' The detail's DetailFld is filled only when the changed master
                                ' field is the master's key. Example: Orders key Id and relation
                                ' Id to OrderId; setting Orders row 0 Id to 5 sets OrderId of the
                                ' detail's row 0 to 5.
                                If GetXmlTable(TableName).GetAttribute("DataTablePK") = FieldName Then
                                    mDS.Tables(xmlTable.GetAttribute("Name")).Rows(0).Item(xmlRelation.GetAttribute("DetailFld")) = mDS.Tables(TableName).Rows(0).Item(FieldName)
                                End If
                                colTablesToRecalc.Add(xmlTable.GetAttribute("Name"))
                            End If
                        ElseIf TableName = xmlTable.GetAttribute("Name") And FieldName = xmlRelation.GetAttribute("DetailFld") Then
                            If mDS.Tables(TableName).Rows.Count > 0 And mDS.Tables(xmlRelation.GetAttribute("MasterTable")).Rows.Count > 0 Then
                                ' In the other direction the detail value is copied into the
                                ' master only when MasterFld is not the master's key, so keys are
                                ' never overwritten from a detail.
                                If GetXmlTable(xmlRelation.GetAttribute("MasterTable")).GetAttribute("DataTablePK") <> xmlRelation.GetAttribute("MasterFld") Then
                                    mDS.Tables(xmlRelation.GetAttribute("MasterTable")).Rows(0).Item(xmlRelation.GetAttribute("MasterFld")) = mDS.Tables(TableName).Rows(0).Item(FieldName)
                                End If
                                colTablesToRecalc.Add(xmlTable.GetAttribute("Name"))
                            End If
                        End If

                    ElseIf TableName = xmlRelation.GetAttribute("MasterTable") And FieldName = xmlRelation.GetAttribute("MasterFld") And _
                            CDbl(xmlRelation.GetAttribute("RelType")) <> pmgtManyToMany Then
                        strDetailTable = xmlTable.GetAttribute("Name")
                        colTablesToRecalc.Add(strDetailTable)

                        ' Descendant tables are emptied through the dataset's relations before
                        ' this table is cleared and refilled for the new key.
                        ClearAllRelated(strDetailTable)
                        mDS.Tables(strDetailTable).Clear()

                        da = CType(mDataAdapters(strDetailTable), SqlDataAdapter)
                        If CDbl(xmlRelation.GetAttribute("RelType")) = pmgtManyToMany Then
                            oParams = da.SelectCommand.Parameters
                            prm = oParams("@PARAM1")
                            Me.SafeSetParam(prm, mDataAdapters.Item(xmlRelation.GetAttribute("MasterTable")).SelectCommand.Parameters.Item("@PARAM1").Value)
                            oParams("@PARAM1") = prm
                        ElseIf mDS.Tables(TableName).Rows.Count > 0 Then
                            da.SelectCommand.Parameters("@PARAM1").Value = mDS.Tables(TableName).Rows(0).Item(FieldName)
                        End If

                        mDS.IsLoading = True
                        da.Fill(mDS, strDetailTable)

                        ' An empty result leaves one-to-one tables with one placeholder row and
                        ' marks the table inactive, which keeps Save and the recalculation below
                        ' away from it.
                        If mDS.Tables(strDetailTable).Rows.Count = 0 Then
                            If CDbl(xmlRelation.GetAttribute("RelType")) < pmgtOneToMany Then
                                mDS.Tables(strDetailTable).Rows.Add(mDS.SafeGetNewRow2(strDetailTable))
                            End If
                            mDS.Tables(strDetailTable).ExtendedProperties("Active") = False
                        Else
                            mDS.Tables(strDetailTable).ExtendedProperties("Active") = True
                        End If

                        mDS.IsLoading = False
                        ' Reloaded tables are kept so their own children can be reloaded after
                        ' this pass.
                        colPkeyTables.Add(xmlTable)

                    ElseIf CDbl(xmlRelation.GetAttribute("RelType")) = pmgtManyToMany Then
                        ' A many-to-many table reloads when the changed field is the one its
                        ' parent table is filtered by. Example: C under B under A; changing A's
                        ' field named in B's relation reloads C.
                        xmlMasterRelation = CType(GetXmlTable(xmlRelation.GetAttribute("MasterTable")).GetElementsByTagName("Relation")(0), XmlElement)

                        If TableName = xmlMasterRelation.GetAttribute("MasterTable") _
                        And FieldName = xmlMasterRelation.GetAttribute("MasterFld") Then

                            strDetailTable = xmlTable.GetAttribute("Name")
                            colTablesToRecalc.Add(strDetailTable)
                            ClearAllRelated(strDetailTable)
                            mDS.Tables(strDetailTable).Clear()

                            da = CType(mDataAdapters(strDetailTable), SqlDataAdapter)
                            oParams = da.SelectCommand.Parameters
                            prm = oParams("@PARAM1")
                            ' The value comes from row 0 of the start table recorded in
                            ' mRootRelations, read with mDS.SafeGet.
                            SafeSetParam(prm, mDS.SafeGet(mRootRelations(strDetailTable).GetAttribute("MasterTable"), mRootRelations(strDetailTable).GetAttribute("MasterFld"), 0))
                            oParams("@PARAM1") = prm
                            mDS.IsLoading = True
                            da.Fill(mDS, strDetailTable)

                            If mDS.Tables(strDetailTable).Rows.Count = 0 Then
                                If CDbl(xmlRelation.GetAttribute("RelType")) < pmgtOneToMany Then
                                    mDS.Tables(strDetailTable).Rows.Add(mDS.SafeGetNewRow2(strDetailTable))
                                End If
                                mDS.Tables(strDetailTable).ExtendedProperties("Active") = False
                            Else
                                mDS.Tables(strDetailTable).ExtendedProperties("Active") = True
                            End If

                            mDS.IsLoading = False
                            colPkeyTables.Add(xmlTable)

                        End If

                    End If

                End If
            End If
        Next

        For Each strDetailTable In colTablesToRecalc
            ' A table with no Active property compares as not True and is skipped.
            If mDS.Tables(strDetailTable).ExtendedProperties("Active") = True Then
                For Each dc In mDS.Tables(strDetailTable).Columns

                    ' Each column passes through the common calculations first, then the view's
                    ' own.
                    If mDS.CommonCalcs IsNot Nothing Then mDS.CommonCalcs.DoCalculation(mDS, dc.ColumnName, strDetailTable, Nothing)
                    If (mDS.ThisViewCalcs IsNot Nothing) Then
                        mDS.ThisViewCalcs.DoLocalCalculation(mDS, dc.ColumnName, strDetailTable, Nothing)
                    End If
                Next

            End If
        Next

        For Each xmlReloadedTable In colPkeyTables
            If xmlReloadedTable.GetAttribute("SkipInDSManager") <> "1" Then
                If mDS.Tables(xmlReloadedTable.GetAttribute("Name")).ExtendedProperties("Active") = True Then
                    For Each xmlTable In mxmlDataTables
                        If xmlTable.GetAttribute("SkipInDSManager") <> "1" Then
                            xmlRelation = CType(xmlTable.GetElementsByTagName("Relation")(0), XmlElement)
                            If Not (xmlRelation Is Nothing) Then
                                If xmlRelation.GetAttribute("MasterTable") = xmlReloadedTable.GetAttribute("Name") Then
                                    ' Recursion ends at tables that have no children; a cycle of
                                    ' relations in the model would never end.
                                    KeysManager(xmlRelation.GetAttribute("MasterFld"), xmlRelation.GetAttribute("MasterTable"))
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Loads the record whose master key is KeyVal, then every detail table in model order. On the
    ''' first call it also adds attached columns, data relations, defaults and extended properties,
    ''' so the first load must pass IsFirstCall = True.
    ''' </summary>
    Public Sub LoadRecord(ByVal KeyVal As Object, Optional IsFirstCall As Boolean = False)
        Dim i As Integer
        Dim strTable As String
        Dim iMax As Integer
        Dim xmlTable As XmlElement
        Dim xmlDetTable As XmlElement
        Dim sqlDA As SqlDataAdapter
        Dim xmlField As XmlElement
        Dim xmlRelation As XmlElement
        Dim strLParentKey() As String
        Dim strLChildKey() As String
        Dim lParent(), lChild() As DataColumn

        Dim blnEmptyRecord As Boolean

        Dim oParams As SqlParameterCollection
        Dim prm As SqlParameter

        mDS.ResetTables()
        mDS.IsLoading = True

        ' The same msqlCmdGetRec object serves every load; only its @PARAM1 value changes.
        sqlDA = CType(mDataAdapters(1), SqlDataAdapter)
        sqlDA.SelectCommand = Me.msqlCmdGetRec
        oParams = sqlDA.SelectCommand.Parameters
        prm = oParams("@PARAM1")
        SafeSetParam(prm, KeyVal)
        oParams("@PARAM1") = prm


        ' The first element of the model list is taken as the master table, matching adapter 1.
        strTable = mxmlDataTables(0).Attributes.GetNamedItem("Name").Value.ToString
        sqlDA.Fill(mDS, strTable)

        If Not mDS.Tables(strTable).ExtendedProperties.Contains("Active") Then mDS.Tables(strTable).ExtendedProperties.Add("Active", True)

        ' With no master row, details are queried with NULL, which under SQL Server's default
        ' ANSI_NULLS matches no row, so every detail loads empty.
        If mDS.Tables(strTable).Rows.Count = 0 Then blnEmptyRecord = True

        iMax = mxmlDataTables.Count
        ' Starts at the second model table; i - 1 converts the 1-based counter to the list index.
        For i = 2 To iMax

            xmlDetTable = CType(mxmlDataTables(i - 1), XmlElement)
            If xmlDetTable.GetAttribute("SkipInDSManager") <> "1" Then
                strTable = xmlDetTable.GetAttribute("Name")
                If strTable <> "VIEW" Then
                    sqlDA = CType(mDataAdapters(strTable), SqlDataAdapter)

                    xmlRelation = CType(xmlDetTable.GetElementsByTagName("Relation").Item(0), XmlElement)


                    If CDbl(xmlRelation.GetAttribute("RelType")) <= pmgtOneToMany Then
                        If Not blnEmptyRecord Then

                            oParams = sqlDA.SelectCommand.Parameters
                            prm = oParams("@PARAM1")
                            ' The value is read from row 0 of the parent table already filled in
                            ' this loop, so parents must appear before their children in the
                            ' model.
                            Me.SafeSetParam(prm, mDS.Tables(xmlRelation.GetAttribute("MasterTable")).Rows(0).Item(xmlRelation.GetAttribute("MasterFld")))
                            oParams("@PARAM1") = prm

                        Else
                            sqlDA.SelectCommand.Parameters("@PARAM1").Value = DBNull.Value
                        End If
                        ' Replaces [Parent].[Field] references in the select text with parameters
                        ' filled from the parent's row 0.
                        AddMasterFieldParams(sqlDA.SelectCommand, xmlRelation.GetAttribute("MasterTable"))
                    ElseIf CDbl(xmlRelation.GetAttribute("RelType")) > pmgtOneToMany And Not blnEmptyRecord Then
                        oParams = sqlDA.SelectCommand.Parameters
                        prm = oParams("@PARAM1")
                        ' Many-to-many tables reuse the @PARAM1 value of their parent's adapter,
                        ' which the join's WHERE filters on. Example: C joined through B; B's
                        ' @PARAM1 holds the master key, so C gets all rows under every B row of
                        ' that master.
                        Me.SafeSetParam(prm, mDataAdapters.Item(xmlRelation.GetAttribute("MasterTable")).SelectCommand.Parameters.Item("@PARAM1").Value)
                        oParams("@PARAM1") = prm

                    ElseIf blnEmptyRecord Then
                        oParams = sqlDA.SelectCommand.Parameters
                        prm = oParams("@PARAM1")
                        Me.SafeSetParam(prm, DBNull.Value)
                        oParams("@PARAM1") = prm
                    End If

                    Dim args As New TableLoadingEventArgs(strTable, sqlDA)
                    RaiseEvent TableLoading(Me, args)
                    ' A cancelled table is left unfilled, and the empty-table handling below then
                    ' applies to it.
                    If Not args.Cancel Then sqlDA.Fill(mDS, strTable)

                    ' A constrained DataRelation is added only when the parent key is
                    ' auto-increment; its foreign key constraint cascades key updates, so when
                    ' Save replaces a parent's temporary key -1 with, say, 57, child rows holding
                    ' -1 change to 57 before their own insert.
                    If IsTableKeyAutoIncrement(Me.xmlDataTables, GetTableNameNoOwner(xmlRelation.GetAttribute("MasterTable"))) Then
                        ' Updatable is compared as the text "true" here, so a numeric value does
                        ' not count on this path, unlike the CBool checks in Init.
                        If IsFirstCall AndAlso
                         CDbl(xmlRelation.GetAttribute("RelType")) <= pmgtOneToMany AndAlso
                         xmlDetTable.GetAttribute("Updatable") <> Nothing AndAlso
                         xmlDetTable.GetAttribute("Updatable").ToLower = "true" Then
                            Dim relationName As String = $"{GetTableNameNoOwner(xmlRelation.GetAttribute("MasterTable"))}To{GetTableNameNoOwner(strTable)}"
                            If Not mDS.Relations.Contains(relationName) Then
                                mDS.Relations.Add(relationName,
                                        mDS.Tables(xmlRelation.GetAttribute("MasterTable")).Columns(xmlRelation.GetAttribute("MasterFld")),
                                        mDS.Tables(strTable).Columns(xmlRelation.GetAttribute("DetailFld")), True)
                            End If

                        End If
                    End If

                    If Not mDS.Tables(strTable).ExtendedProperties.Contains("Active") Then mDS.Tables(strTable).ExtendedProperties.Add("Active", True)
                    ' Counters is added empty here and cleared again after each Save.
                    If Not mDS.Tables(strTable).ExtendedProperties.Contains("Counters") Then mDS.Tables(strTable).ExtendedProperties.Add("Counters", Nothing)

                    If mDS.Tables(strTable).Rows.Count = 0 Then
                        If CDbl(xmlRelation.GetAttribute("RelType")) < pmgtOneToMany Then
                            mDS.Tables(strTable).Rows.Add(mDS.SafeGetNewRow2(strTable))
                        End If
                        mDS.Tables(strTable).ExtendedProperties("Active") = False
                    Else
                        mDS.Tables(strTable).ExtendedProperties("Active") = True
                    End If

                    ' Attached view fields without a Compute were never selected, so on the first
                    ' call they are added as empty columns on the many-side tables.
                    If CDbl(xmlRelation.GetAttribute("RelType")) >= pmgtOneToMany And IsFirstCall Then

                        For Each xmlField In xmlDetTable.GetElementsByTagName("Field")
                            If Not (xmlField.GetAttributeNode("AttachedViewField") Is Nothing) AndAlso CBool(xmlField.GetAttributeNode("AttachedViewField").Value) Then
                                If Not mDS.Tables(strTable).Columns.Contains(xmlField.GetAttribute("Name")) Then
                                    mDS.Tables(strTable).Columns.Add(xmlField.GetAttribute("Name"), SqlToSystemType(xmlField.GetAttribute("DataType")))
                                End If
                            End If
                        Next

                        ' Composite keys are comma lists in MasterFld and DetailFld; both lists
                        ' must hold the same number of names, because the column arrays are sized
                        ' from the parent list.
                        If CDbl(xmlRelation.GetAttribute("RelType")) = pmgtManyToMany Then
                            strLParentKey = xmlRelation.GetAttribute("MasterFld").Split(CChar(","))
                            strLChildKey = xmlRelation.GetAttribute("DetailFld").Split(CChar(","))
                            ReDim lParent(strLParentKey.Length - 1)
                            ReDim lChild(strLParentKey.Length - 1)

                            Dim iCols As Integer
                            For iCols = 0 To strLParentKey.Length - 1
                                lParent(iCols) = mDS.Tables(xmlRelation.GetAttribute("MasterTable")).Columns(strLParentKey(iCols))
                                lChild(iCols) = mDS.Tables(strTable).Columns(strLChildKey(iCols))
                            Next


                            mDS.Relations.Add(GetTableNameNoOwner(xmlRelation.GetAttribute("MasterTable")) & "To" & GetTableNameNoOwner(strTable), lParent, lChild, True)
                            ' Relations.Add appends at the end, so the last relation is the one
                            ' just created.
                            mDS.Relations(mDS.Relations.Count - 1).Nested = True
                        End If

                    End If
                Else
                    ' The VIEW table is created once with every XML field as a column; each load
                    ' adds a fresh empty row and marks it active.
                    If mDS.Tables("VIEW") Is Nothing Then
                        mDS.Tables.Add(strTable)
                        For Each xmlField In xmlDetTable.GetElementsByTagName("Field")
                            mDS.Tables(strTable).Columns.Add(xmlField.GetAttribute("Name"), SqlToSystemType(xmlField.GetAttribute("DataType")))
                        Next
                    End If
                    mDS.Tables(strTable).Rows.Add(mDS.Tables(strTable).NewRow)

                    mDS.Tables(strTable).ExtendedProperties("Active") = True

                End If
            End If
        Next

        If (Not mDS.ThisViewCalcs Is Nothing) And Not blnEmptyRecord Then mDS.ThisViewCalcs.CalculateViewFields(mDS)

        ' Loaded rows and placeholder rows become unchanged, so Save writes only what is edited
        ' afterwards.
        mDS.AcceptChanges()
        mDS.IsLoading = False
        mDS.DataSetMode = TelvaRaDataSet.TelvaRaDataSetModes.DataSetModeNone

        If IsFirstCall Then
            For Each xmlTable In mxmlDataTables
                If xmlTable.GetAttribute("SkipInDSManager") <> "1" Then
                    SetDefaultValues(xmlTable)
                    If xmlTable.GetAttribute("AliasOf") <> Nothing Then
                        mDS.Tables(xmlTable.GetAttribute("Name")).ExtendedProperties("AliasOf") = xmlTable.GetAttribute("AliasOf")
                    End If
                    ' Read by CommonRes.UpdateLocalLog after Save.
                    mDS.Tables(xmlTable.GetAttribute("Name")).ExtendedProperties("FirstMaster") = xmlTable.GetAttribute("FirstMaster")
                    ' LoadRecord writes DataTablePK on every non-skipped table for readers of the
                    ' dataset.
                    mDS.Tables(xmlTable.GetAttribute("Name")).ExtendedProperties("DataTablePK") = xmlTable.GetAttribute("DataTablePK")
                End If
            Next
        End If

        ' Auto-increment and log flags are set again on each load, after the tables were reset and
        ' refilled.
        SetAutoIncFields()
        SetLogChanges()

    End Sub
    ''' <summary>
    ''' Finds the model table named tableName and returns True when one of its direct child elements
    ''' is the key field with AutoIncrement "true" in any letter case. Only direct children are
    ''' searched, and every DataTable node before the match must carry a Name attribute.
    ''' </summary>
    Private Function IsTableKeyAutoIncrement(tables As XmlNodeList, tableName As String) As Boolean
        For Each node As XmlNode In tables
            If node.Attributes("Name").Value = tableName Then
                Dim pk As String = node.Attributes("DataTablePK").Value
                For Each field As XmlNode In node.ChildNodes
                    If field.Attributes IsNot Nothing AndAlso field.Attributes("Name") IsNot Nothing AndAlso
                       field.Attributes("Name").Value.ToLower = pk.ToLower AndAlso
                       field.Attributes("AutoIncrement") IsNot Nothing AndAlso
                       (field.Attributes("AutoIncrement").Value.ToLower = "true") Then
                        Return True
                    End If
                Next
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Builds the tables from the model file as plain DataTables without touching the database,
    ''' then applies defaults, aliases and flags. The tables are added to DS, so the dataset must
    ''' not already hold tables with these names or Tables.Add throws.
    ''' </summary>
    Public Sub LoadEmptyRecord()
        Dim xmlLoad As XDocument = XDocument.Load(FilePath)
        Dim dm = xmlLoad.Element("DataModel")
        Dim dt As DataTable
        Dim fieldType As String
        Dim CompanyVal As String = SettingStr("Company").ToLower

        For Each xTable As XElement In dm.Elements("DataTable")
            dt = New DataTable(CStr(xTable.Attribute("Name")))

            For Each xField As XElement In xTable.Elements("Field")
                ' Here ForCompany is matched as a substring of the whole attribute, so
                ' "north,south" keeps a field for company "south" and also for any company whose
                ' name occurs inside the text.
                If xField.Attribute("ForCompany") Is Nothing OrElse xField.Attribute("ForCompany").Value.ToLower.Contains(CompanyVal) Then
                    fieldType = xField.Attribute("DataType").Value
                    ' Only the five listed DataType values produce a column; a field typed "char"
                    ' or "decimal" gets none, and a DefaultVal on such a field then has no column
                    ' to land on.
                    Select Case fieldType
                        Case "int"
                            dt.Columns.Add(xField.Attribute("Name").Value, GetType(Integer))
                        Case "bigint"
                            dt.Columns.Add(xField.Attribute("Name").Value, GetType(Long))
                        Case "varchar"
                            dt.Columns.Add(xField.Attribute("Name").Value, GetType(String))
                        Case "float", "double"
                            dt.Columns.Add(xField.Attribute("Name").Value, GetType(Double))
                        Case "datetime"
                            dt.Columns.Add(xField.Attribute("Name").Value, GetType(DateTime))
                    End Select
                End If
            Next

            DS.Tables.Add(dt)

        Next

        For Each xDT In dm.Elements("DataTable")
            ' Skipped tables still get a DataTable above, but no defaults or alias.
            If xDT.Attribute("SkipInDSManager") Is Nothing OrElse xDT.Attribute("SkipInDSManager").Value <> "1" Then
                SetDefaultValues(xDT)
                If Not xDT.Attribute("AliasOf") Is Nothing Then
                    Me.mDS.Tables(xDT.Attribute("Name").Value).ExtendedProperties("AliasOf") = xDT.Attribute("AliasOf").Value
                End If
            End If
        Next

        SetAutoIncFields()
        SetLogChanges()
    End Sub

    ''' <summary>
    ''' Copies Init's log lists onto the dataset as a LogChanges extended property, True on each
    ''' listed table and each listed column of it; nothing is ever set to False here.
    ''' </summary>
    Private Sub SetLogChanges()
        Dim dt As DataTable
        For Each dt In mDS.Tables
            If mLogChangesTables.Contains(dt.TableName) Then
                If dt.ExtendedProperties.ContainsKey("LogChanges") Then
                    dt.ExtendedProperties("LogChanges") = True
                Else
                    dt.ExtendedProperties.Add("LogChanges", True)
                End If
            End If
            For Each col As DataColumn In dt.Columns
                If (From lc In mLogChangesFields Where lc.TableName = dt.TableName AndAlso lc.FieldName = col.ColumnName).Count > 0 Then
                    If col.ExtendedProperties.ContainsKey("LogChanges") Then
                        col.ExtendedProperties("LogChanges") = True
                    Else
                        col.ExtendedProperties.Add("LogChanges", True)
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' New rows get keys -1, -2, -3 and so on, which cannot clash with positive database keys; the
    ''' insert's OUTPUT row later replaces them. Every table in mAutoIncFields must already exist in
    ''' mDS.
    ''' </summary>
    Private Sub SetAutoIncFields()
        For Each strTable As String In mAutoIncFields.Keys
            mDS.Tables(strTable).Columns(mAutoIncFields(strTable)).AutoIncrement = True
            mDS.Tables(strTable).Columns(mAutoIncFields(strTable)).AutoIncrementStep = -1
            mDS.Tables(strTable).Columns(mAutoIncFields(strTable)).AutoIncrementSeed = -1
        Next
    End Sub

    Private Sub AddMasterFieldParams(ByVal cmd As SqlCommand, ByVal masterTable As String)
        ' \w+ matches only letters, digits and underscores, so bracketed names with spaces or dots
        ' are left as written.
        Dim exp As New System.Text.RegularExpressions.Regex("\[(?<Table>\w+)\]\.\[(?<Field>\w+)\]")
        Dim field As String
        For Each param As SqlParameter In cmd.Parameters
            If param.ParameterName.StartsWith(String.Format("@{0}_", masterTable)) Then
                field = param.ParameterName.Substring(String.Format("@{0}_", masterTable).Length)
                If Me.DS.Tables(masterTable).Rows.Count > 0 Then
                    param.Value = Me.DS.Tables(masterTable).Rows(0).Item(field)
                Else
                    param.Value = DBNull.Value
                End If
            End If
        Next
        For Each match As System.Text.RegularExpressions.Match In exp.Matches(cmd.CommandText)
            If (match.Groups("Table").Value = masterTable) Then
                field = match.Groups("Field").Value
                ' Replace rewrites every occurrence of the match, and the Contains check stops a
                ' repeated reference from adding a second parameter.
                cmd.CommandText = cmd.CommandText.Replace(match.Value, String.Format("@{0}_{1}", masterTable, field))
                If Not cmd.Parameters.Contains(String.Format("@{0}_{1}", masterTable, field)) Then
                    If Me.DS.Tables(masterTable).Rows.Count > 0 Then
                        cmd.Parameters.Add(New SqlParameter(String.Format("@{0}_{1}", masterTable, field), Me.DS.Tables(masterTable).Rows(0).Item(match.Groups("Field").Value)))
                    Else
                        cmd.Parameters.Add(New SqlParameter(String.Format("@{0}_{1}", masterTable, field), DBNull.Value))
                    End If
                End If
            End If
        Next
        For Each param As SqlParameter In cmd.Parameters
            ' ADO.NET does not send a parameter whose Value is Nothing, so empty values are sent
            ' as DBNull instead.
            If param.Value Is Nothing Then param.Value = CObj(DBNull.Value)
        Next
    End Sub

    ''' <summary>
    ''' Copies each field's DefaultVal text onto the matching DataColumn; the field must exist as a
    ''' column in the dataset table.
    ''' </summary>
    Private Sub SetDefaultValues(ByVal xmlTable As XmlElement)
        Dim xmlField As XmlElement
        Dim strTableName As String = xmlTable.GetAttribute("Name")
        Dim dt As DataTable = mDS.Tables(strTableName)

        For Each xmlField In xmlTable.GetElementsByTagName("Field")
            If xmlField.GetAttribute("DefaultVal") <> Nothing Then
                dt.Columns(xmlField.GetAttribute("Name")).DefaultValue = xmlField.GetAttribute("DefaultVal")
            End If
        Next

    End Sub

    ''' <summary>
    ''' Same as the XmlElement overload, for the LINQ to XML model read by LoadEmptyRecord.
    ''' </summary>
    Private Sub SetDefaultValues(ByVal xTable As XElement)
        Dim dt As DataTable = mDS.Tables(xTable.Attribute("Name").Value)

        For Each xField In xTable.Elements("Field")
            If Not xField.Attribute("DefaultVal") Is Nothing Then
                dt.Columns(xField.Attribute("Name").Value).DefaultValue = xField.Attribute("DefaultVal").Value
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes every active, updatable table to the database in model order, so parent rows are
    ''' saved before their children and cascaded keys are in place. Pending edits are ended first,
    ''' log entries are written before each update, and the local log is refreshed last with any
    ''' error ignored.
    ''' </summary>
    Public Sub Save()
        Dim xmlTable As XmlElement
        Dim strTable As String
        Dim da As SqlDataAdapter

        For Each tb As DataTable In mDS.Tables
            ' Rows of the KEYS table are left in whatever edit state they have.
            If tb.TableName <> "KEYS" Then
                For Each rw As DataRow In tb.Rows
                    rw.EndEdit()
                Next
            End If
        Next

        mDS.IsLoading = True
        mDS.IsAdding = True

        For Each xmlTable In mxmlDataTables
            If xmlTable.GetAttribute("SkipInDSManager") <> "1" Then
                If CBool(xmlTable.GetAttributeNode("Updatable").Value) And xmlTable.GetAttribute("Name") <> "VIEW" Then
                    strTable = xmlTable.GetAttribute("Name")
                    For Each lcf As CommonRes.LogChangesField In mLogChangesFields
                        If lcf.TableName = strTable Then
                            For Each dc As DataColumn In mDS.Tables(strTable).Columns
                                If dc.ColumnName = lcf.FieldName Then
                                    For Each dr As DataRow In mDS.Tables(strTable).Rows
                                        If dr.HasVersion(DataRowVersion.Original) AndAlso
                                           dr.HasVersion(DataRowVersion.Current) AndAlso
                                           GetStr(dr.Item(dc.ColumnName, DataRowVersion.Original)) <> GetStr(dr.Item(dc.ColumnName, DataRowVersion.Current)) Then
                                            Dim currVal As Object = dr.Item(dc.ColumnName, DataRowVersion.Current)
                                            Dim origVal As Object = dr.Item(dc.ColumnName, DataRowVersion.Original)

                                        End If
                                    Next
                                End If
                            Next
                        End If
                    Next

                    If mDS.Tables(strTable).ExtendedProperties("Active") = True Then
                        da = CType(mDataAdapters(strTable), SqlDataAdapter)
                        ' Logging runs before Update because the adapter accepts each saved row,
                        ' after which the Original version no longer holds the old value.
                        CommonRes.LogChanges(mDS, strTable, mDS.ThisViewCalcs.ToString, "TelvaRaDSManager")
                        ' Update runs the insert, update or delete command for each row by its
                        ' state; inserted rows receive the server's values through OUTPUT
                        ' INSERTED.*.
                        da.Update(mDS, strTable)
                        mDS.Tables(strTable).ExtendedProperties("Counters") = Nothing
                        ' A table left with no rows is marked inactive, so later saves and
                        ' recalculations skip it.
                        If mDS.Tables(strTable).Rows.Count = 0 Then mDS.Tables(strTable).ExtendedProperties("Active") = False
                    End If
                End If
            End If
        Next
        mDS.IsLoading = False
        mDS.IsAdding = False
        ' Rows still pending after the updates, such as those in inactive or non-updatable tables,
        ' are accepted too.
        mDS.AcceptChanges()
        Try
            CommonRes.UpdateLocalLog(mDS)
        Catch ex As Exception
            'fail gracefully
        End Try
    End Sub

    ''' <summary>
    ''' Starts a new record with an empty master row.
    ''' </summary>
    Public Sub AddNew(ByVal ClearDS As Boolean)
        Me.AddNew(ClearDS, New Dictionary(Of String, Object))
    End Sub

    ''' <summary>
    ''' Starts a new record: the master gets one row filled from data, one-to-one details get rows,
    ''' and insert mode is set, which KeysManager checks before syncing keys. Each key in data must
    ''' be a column of the master table.
    ''' </summary>
    Public Sub AddNew(ByVal ClearDS As Boolean, ByVal data As Dictionary(Of String, Object))
        If ClearDS Then mDS.ResetTables()

        mDS.DataSetMode = TelvaRaDataSet.TelvaRaDataSetModes.DataSetModeInsert
        Dim dr As DataRow
        Dim xmlTable, xmlRelation As XmlElement

        For Each xmlTable In mxmlDataTables
            If xmlTable.GetAttribute("SkipInDSManager") <> "1" Then
                If CBool(xmlTable.GetAttributeNode("FirstMaster").Value) Then
                    dr = mDS.Tables(xmlTable.GetAttribute("Name")).NewRow
                    For Each entry As KeyValuePair(Of String, Object) In data
                        dr(entry.Key) = entry.Value
                    Next
                    mDS.Tables(xmlTable.GetAttribute("Name")).Rows.Add(dr)

                Else
                    xmlRelation = CType(xmlTable.GetElementsByTagName("Relation")(0), XmlElement)

                    If xmlTable.GetAttribute("Name") = "VIEW" Then
                        dr = mDS.Tables(xmlTable.GetAttribute("Name")).NewRow
                        mDS.Tables(xmlTable.GetAttribute("Name")).Rows.Add(dr)
                    ElseIf Val(xmlRelation.GetAttribute("RelType")) < pmgtOneToMany Then
                        If Val(xmlRelation.GetAttribute("RelType")) = pmgtOneToOneIns Then
                            If mDS.Tables(xmlTable.GetAttribute("Name")).Rows.Count > 0 Then
                                mDS.Tables(xmlTable.GetAttribute("Name")).Rows.Clear()
                            End If

                            dr = mDS.Tables(xmlTable.GetAttribute("Name")).NewRow
                            mDS.Tables(xmlTable.GetAttribute("Name")).Rows.Add(dr)

                        Else

                            If mDS.Tables(xmlTable.GetAttribute("Name")).Rows.Count = 0 Then
                                mDS.Tables(xmlTable.GetAttribute("Name")).Rows.Add(mDS.SafeGetNewRow2(xmlTable.GetAttribute("Name")))
                            End If

                            mDS.Tables(xmlTable.GetAttribute("Name")).ExtendedProperties("Active") = False
                        End If

                    End If

                End If
            End If
        Next

        For Each xmlTable In mxmlDataTables
            If xmlTable.GetAttribute("SkipInDSManager") <> "1" Then
                ' A table with no Active property compares as not True, so it gets no after-insert
                ' calculation.
                If CBool(Me.mDS.Tables(xmlTable.GetAttribute("Name")).ExtendedProperties("Active") = True And _
                    Me.mDS.Tables(xmlTable.GetAttribute("Name")).Rows.Count > 0 And Not Me.mDS.ThisViewCalcs Is Nothing) Then
                    Me.mDS.ThisViewCalcs.CalculateFieldsAfterTableRowInserted(xmlTable.GetAttribute("Name"), mDS, Nothing)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Maps a model DataType name to SqlDbType; names not listed, such as "bit" or "money", become
    ''' Variant.
    ''' </summary>
    Protected Function GetTypeByName(ByVal strType As String) As SqlDbType
        Dim sqlType As SqlDbType
        Select Case LCase(strType)
            Case "bigint" : sqlType = SqlDbType.BigInt
            Case "char" : sqlType = SqlDbType.Char
            Case "datetime" : sqlType = SqlDbType.DateTime
            Case "decimal" : sqlType = SqlDbType.Decimal
            Case "float" : sqlType = SqlDbType.Float
            Case "int" : sqlType = SqlDbType.Int
            Case "nchar" : sqlType = SqlDbType.NChar
            Case "nvarChar" : sqlType = SqlDbType.NVarChar
            Case "real" : sqlType = SqlDbType.Real
            Case "smalldatetime" : sqlType = SqlDbType.SmallDateTime
            Case "smallint" : sqlType = SqlDbType.SmallInt
            Case "tinyint" : sqlType = SqlDbType.TinyInt
            Case "varchar" : sqlType = SqlDbType.VarChar
            Case Else : sqlType = SqlDbType.Variant
        End Select
        Return sqlType
    End Function

    ''' <summary>
    ''' Returns the first Field of xmlTable with that name, or Nothing.
    ''' </summary>
    Private Function GetXmlFieldByName(ByVal xmlTable As XmlElement, ByVal strName As String) As XmlElement
        Dim xmlFields As XmlNodeList
        Dim xmlField As XmlElement

        xmlFields = xmlTable.GetElementsByTagName("Field")
        For Each xmlField In xmlFields
            If xmlField.GetAttribute("Name") = strName Then
                Return xmlField
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds a field by table name and field name, both compared without regard to case; Nothing
    ''' when either is absent.
    ''' </summary>
    Public Function GetXmlFieldByDBName(ByVal strTable As String, ByVal strField As String) As XmlElement
        Dim xmlFields As XmlNodeList
        Dim xmlTable As XmlElement
        Dim xmlField As XmlElement

        Dim i, j As Integer

        For i = 0 To mxmlDataTables.Count - 1
            xmlTable = CType(mxmlDataTables(i), XmlElement)
            If xmlTable.GetAttribute("Name") = strTable Then

                xmlFields = xmlTable.GetElementsByTagName("Field")
                For j = 0 To xmlFields.Count - 1
                    xmlField = CType(xmlFields(j), XmlElement)
                    If LCase(xmlField.GetAttribute("Name")) = LCase(strField) Then
                        Return xmlField
                    End If
                Next
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the JOIN clauses linking TableName up through its relations, and sets xmlFirstParent
    ''' to the table the FROM clause should start from. The walk stops at the first one-to-many
    ''' ancestor, which becomes xmlFirstParent and adds no join, or at the master table.
    ''' </summary>
    Public Function GetTableSQL3(ByVal TableName As String, ByRef xmlFirstParent As XmlElement) As String
        Dim SQL As String
        Dim xmlDetTable As XmlElement

        Dim xmlRel As XmlElement

        Dim strMasterTable As String
        Dim strDetailTable As String

        Dim strLParentKey() As String
        Dim strLChildKey() As String

        Dim i As Integer

        If TableName <> mstrMasterTable Then

            xmlDetTable = GetXmlTable(TableName)
            xmlRel = CType(xmlDetTable.GetElementsByTagName("Relation")(0), XmlElement)

            strMasterTable = xmlRel.GetAttribute("MasterTable")
            strDetailTable = GetTrueName(xmlDetTable)

            xmlFirstParent = GetXmlTable(strMasterTable)

            If CDbl(xmlRel.GetAttribute("RelType")) = pmgtOneToMany Then
                xmlFirstParent = xmlDetTable
                Return Nothing
            Else
                ' Example: MasterFld "a,b" and DetailFld "x,y" give " JOIN C ON B.[a]=C.[x] AND
                ' B.[b]=C.[y] AND "; the loop runs over the child list, so the parent list must be
                ' at least as long.
                SQL = " JOIN " & strDetailTable & " ON "
                strLParentKey = xmlRel.GetAttribute("MasterFld").Split(CChar(","))
                strLChildKey = xmlRel.GetAttribute("DetailFld").Split(CChar(","))

                For i = 0 To strLChildKey.Length - 1
                    SQL &= strMasterTable & ".[" & strLParentKey(i) &
                             "]=" & strDetailTable & ".[" & strLChildKey(i) & "] AND "
                Next

                ' Removes the last "AND ", leaving the clause ending in a space.
                SQL = SQL.Remove(SQL.Length - 4, 4)

                Return GetTableSQL3(xmlRel.GetAttribute("MasterTable"), xmlFirstParent) & SQL
            End If
        Else

            Return " " & mstrMasterTable & " "

        End If

    End Function

    ''' <summary>
    ''' Linear search of the model list; Nothing when no table has that name.
    ''' </summary>
    Public Function GetXmlTable(ByVal TableName As String) As XmlElement
        Dim xmlTb As XmlElement

        For Each xmlTb In mxmlDataTables
            If xmlTb.GetAttribute("Name") = TableName Then
                Return xmlTb
            End If
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Empties every table below strTable in the dataset's relation tree, depth first, so
    ''' grandchildren are cleared before their parents; a cycle of relations would never end.
    ''' </summary>
    Private Sub ClearAllRelated(ByVal strTable As String)
        Dim dRel As DataRelation

        For Each dRel In Me.mDS.Relations
            If dRel.ParentTable.TableName = strTable Then
                ClearAllRelated(dRel.ChildTable.TableName)
                dRel.ChildTable.Clear()
            End If
        Next
    End Sub

    ''' <summary>
    ''' converts the given parameters into the sqlParameter's type and sets it's value.
    ''' </summary>
    ''' <param name="p">sqlparameter</param>
    ''' <param name="v">value</param>
    Public Sub SafeSetParam(ByRef p As SqlParameter, ByVal v As Object)
        ' Converts v to the .NET type matching the parameter before assigning it. Example: "12" on
        ' an Int parameter is stored as 12; a value that cannot convert throws
        ' InvalidCastException, and Nothing becomes 0 for numeric types. Types not listed, such as
        ' Decimal, get v unchanged.
        If IsDBNull(v) Then
            p.Value = CObj(DBNull.Value)
        Else
            Select Case p.SqlDbType
                Case SqlDbType.BigInt
                    p.Value = CType(v, Long)

                Case SqlDbType.Int, SqlDbType.SmallInt
                    p.Value = CType(v, Integer)

                Case SqlDbType.Float, SqlDbType.Real, SqlDbType.Money, SqlDbType.SmallMoney
                    p.Value = CType(v, Double)

                Case SqlDbType.DateTime, SqlDbType.SmallDateTime
                    p.Value = CType(v, Date)

                Case SqlDbType.Char, SqlDbType.NChar, SqlDbType.NVarChar, SqlDbType.VarChar
                    p.Value = CType(v, String)

                Case Else
                    p.Value = v

            End Select
        End If
    End Sub

    ''' <summary>
    ''' Maps a model DataType name to the .NET type used for added columns; anything not listed,
    ''' such as "decimal", becomes String.
    ''' </summary>
    Private Function SqlToSystemType(ByVal strType As String) As Type
        Select Case LCase(strType)
            Case "bigint"
                Return Type.GetType("System.Int64")
            Case "int", "smallint"
                Return Type.GetType("System.Int32")
            Case "float", "money", "real"
                Return Type.GetType("System.Double")
            Case "datetime", "smalldatetime"
                Return Type.GetType("System.DateTime")
            Case "char", "nchar", "nvarchar", "varchar"
                Return Type.GetType("System.String")
            Case "bit"
                Return Type.GetType("System.Boolean")
            Case Else
                Return Type.GetType("System.String")
        End Select
    End Function

    ''' <summary>
    ''' Applies mTrans to each command the adapter has; the master adapter has no SelectCommand
    ''' until LoadRecord installs msqlCmdGetRec, whose transaction is set separately.
    ''' </summary>
    Private Sub SetTransaction(ByVal da As SqlDataAdapter)
        If Not da.SelectCommand Is Nothing Then da.SelectCommand.Transaction = mTrans
        If Not da.UpdateCommand Is Nothing Then da.UpdateCommand.Transaction = mTrans
        If Not da.InsertCommand Is Nothing Then da.InsertCommand.Transaction = mTrans
        If Not da.DeleteCommand Is Nothing Then da.DeleteCommand.Transaction = mTrans
    End Sub

End Class
