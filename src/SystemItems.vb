' Wraps rows of a data table as items and builds a module tree from them. Constructing a
' SystemModule runs Load, which queries APPMGR for child modules and for the reports, programs,
' views and postings of the same MODULE. Each child module does the same, so one construction
' builds the whole subtree. PrepareUpdate renumbers Serial from list order, and ToString marks
' modules that have children.
Option Compare Text

Imports System.Reflection
Imports System.Xml.Serialization

''' <summary>
''' Leaf item whose Load does nothing, so a view holds only the row passed to the base constructor;
''' the program, report and posting classes below behave the same way.
''' </summary>
Public Class SystemView
    Inherits JalvoLia.Item

    Public Sub New(dt As DataTable, dr As DataRow)
        MyBase.New(dt, dr)
    End Sub


    Public Overrides Sub Load()

    End Sub

End Class
Public Class SystemProgram
    Inherits JalvoLia.Item

    Public Sub New(dt As DataTable, dr As DataRow)
        MyBase.New(dt, dr)
    End Sub


    Public Overrides Sub Load()

    End Sub

End Class
Public Class SystemReport
    Inherits JalvoLia.Item

    Public Sub New(dt As DataTable, dr As DataRow)
        MyBase.New(dt, dr)
    End Sub


    Public Overrides Sub Load()

    End Sub

End Class

Public Class SystemPosting
    Inherits JalvoLia.Item

    Public Sub New(dt As DataTable, dr As DataRow)
        MyBase.New(dt, dr)
    End Sub


    Public Overrides Sub Load()

    End Sub

End Class
Public Class SystemModule
    Inherits JalvoLia.Item
    Private _Modules As List(Of SystemModule)
    Public Property Modules As List(Of SystemModule)
        Get
            Return _Modules
        End Get
        Set(ByVal Val As List(Of SystemModule))
            _Modules = Val
        End Set
    End Property
    Private _Views As List(Of SystemView)
    Public Property Views As List(Of SystemView)
        Get
            Return _Views
        End Get
        Set(ByVal Val As List(Of SystemView))
            _Views = Val
        End Set
    End Property
    Private _Programs As List(Of SystemProgram)
    Public Property Programs As List(Of SystemProgram)
        Get
            Return _Programs
        End Get
        Set(ByVal Val As List(Of SystemProgram))
            _Programs = Val
        End Set
    End Property
    Private _Reports As List(Of SystemReport)
    Public Property Reports As List(Of SystemReport)
        Get
            Return _Reports
        End Get
        Set(ByVal Val As List(Of SystemReport))
            _Reports = Val
        End Set
    End Property
    Private _Postings As List(Of SystemPosting)
    Public Property Postings As List(Of SystemPosting)
        Get
            Return _Postings
        End Get
        Set(ByVal Val As List(Of SystemPosting))
            _Postings = Val
        End Set
    End Property
    Public Sub New(ByVal dt As DataTable, ByVal dr As DataRow)
        MyBase.New(dt, dr)
        ' The lists must exist before Load runs, since Load adds to them.
        Modules = New List(Of SystemModule)
        Programs = New List(Of SystemProgram)
        Views = New List(Of SystemView)
        Reports = New List(Of SystemReport)
        Postings = New List(Of SystemPosting)
        Load()
    End Sub

    Public Overrides Sub Load()
        Dim HDR As String = [MODULE].Substring(0, 1)

        Dim childLevel As String = Nothing
        ' Only levels "0" and "1" have a child level mapped, "0" to "1" and "1" to "2". Any other
        ' value leaves childLevel as Nothing.
        Select Case [FUNCTION]
            Case "0"
                childLevel = "1"
            Case "1"
                childLevel = "2"
        End Select

        ' Siblings are ordered by Serial when that column is present, which PrepareUpdate fills
        ' from list order; otherwise they are ordered by SEQ_Num.
        Dim sortColumn As String = Nothing
        If HasSerial Then
            sortColumn = "Serial"
        Else
            sortColumn = "SEQ_Num"
        End If

        ' Child modules are rows one level down whose GRP_SEQ equals this row's SEQ_Num; for
        ' example, FUNCTION 0 with SEQ_Num 5 collects rows with FUNCTION 1 and GRP_SEQ 5. When
        ' childLevel is Nothing, String.Format inserts an empty string, so only rows with an empty
        ' FUNCTION match.
        For Each resultRow As DataRow In APPMGR.Select(String.Format("[FUNCTION]='{0}' AND GRP_SEQ='{1}'", childLevel, SEQ_Num), sortColumn)
            Modules.Add(New SystemModule(APPMGR, resultRow))
        Next
        ' Function codes R, C, E and P pick the reports, programs, views and postings that belong
        ' to this MODULE.
        For Each resultRow As DataRow In APPMGR.Select(String.Format("[FUNCTION]='R' AND MODULE='{0}'", [MODULE]), sortColumn)
            Reports.Add(New SystemReport(APPMGR, resultRow))
        Next
        For Each resultRow As DataRow In APPMGR.Select(String.Format("[FUNCTION]='C' AND MODULE='{0}'", [MODULE]), sortColumn)
            Programs.Add(New SystemProgram(APPMGR, resultRow))
        Next
        For Each resultRow As DataRow In APPMGR.Select(String.Format("[FUNCTION]='E' AND MODULE='{0}'", [MODULE]), sortColumn)
            Views.Add(New SystemView(APPMGR, resultRow))
        Next
        For Each resultRow As DataRow In APPMGR.Select(String.Format("[FUNCTION]='P' AND MODULE='{0}'", [MODULE]), sortColumn)
            Postings.Add(New SystemPosting(APPMGR, resultRow))
        Next
    End Sub

    ''' <summary>
    ''' Numbers each of the five lists from 0 in its current order, so reordering a list and calling
    ''' this sets the sort that Load uses; for example, three reports get 0, 1 and 2. Child modules
    ''' are then renumbered recursively.
    ''' </summary>
    Public Sub PrepareUpdate()
        Dim serialNo = 0
        For Each itm In Modules
            itm.Serial = serialNo
            serialNo += 1
        Next

        serialNo = 0
        For Each itm In Reports
            itm.Serial = serialNo
            serialNo += 1
        Next

        serialNo = 0
        For Each itm In Programs
            itm.Serial = serialNo
            serialNo += 1
        Next

        serialNo = 0
        For Each itm In Views
            itm.Serial = serialNo
            serialNo += 1
        Next

        serialNo = 0
        For Each itm In Postings
            itm.Serial = serialNo
            serialNo += 1
        Next

        For Each itm In Modules
            itm.PrepareUpdate()
        Next
    End Sub

    ''' <summary>
    ''' The + prefix marks only modules with child modules; reports, programs, views or postings
    ''' alone do not add it.
    ''' </summary>
    Public Overrides Function ToString() As String
        If Modules IsNot Nothing AndAlso Modules.Count > 0 Then
            Return "+" + MyBase.ToString()
        End If

        Return MyBase.ToString()
    End Function
End Class
