' Carries event data about a table that is about to load. The constructor sets the table name and
' its SqlDataAdapter, and Cancel starts as False until a handler sets it.
Imports System.Data.SqlClient

Public Class TableLoadingEventArgs
    Inherits EventArgs
    Protected mstrTableName As String

    Public Property Cancel() As Boolean
    Public DataAdapter As SqlDataAdapter

    Public Sub New(TableName As String, Adapter As SqlDataAdapter)
        mstrTableName = TableName
        DataAdapter = Adapter
    End Sub

    Public Property TableName() As String
        Get
            TableName = mstrTableName
        End Get
        Set(value As String)
            mstrTableName = value
        End Set
    End Property

End Class
