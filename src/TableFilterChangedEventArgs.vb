''' <summary>
''' Event data for TableFilterChanged, carrying a table name and a filter string. Both are plain
''' read-write properties over protected fields. The parameterless constructor sets neither, so both
''' start as Nothing until assigned.
''' </summary>
Public Class TableFilterChangedEventArgs
    Inherits System.EventArgs

#Region " Private members "
    Protected mstrTableName As String
    Protected mstrFilter As String
#End Region

#Region " Constructors "

    Public Sub New()
    End Sub

#End Region

#Region " Properties "

    Public Property TableName() As String
        Get
            Return Me.mstrTableName
        End Get
        Set(ByVal Value As String)
            Me.mstrTableName = Value
        End Set
    End Property

    Public Property Filter() As String
        Get
            Return Me.mstrFilter
        End Get
        Set(ByVal Value As String)
            Me.mstrFilter = Value
        End Set
    End Property

#End Region

End Class
