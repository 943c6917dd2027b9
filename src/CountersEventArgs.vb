''' <summary>
''' Carries event data about a table: its name, a Collection of counters and a Handled flag. All
''' three can be read and written, so a handler can replace the collection or set Handled.
''' </summary>
Public Class CountersEventArgs
    Inherits EventArgs
    Protected mcolCounters As Collection
    Protected mstrTableName As String
    Protected mHandled As Boolean

    Public Property TableName() As String
        Get
            TableName = mstrTableName
        End Get
        Set(value As String)
            mstrTableName = value
        End Set
    End Property

    Public Property Counters() As Collection
        Get
            Counters = mcolCounters
        End Get
        Set(value As Collection)
            ' Stores the caller's Collection reference itself, not a copy.
            mcolCounters = value
        End Set
    End Property

    Public Property Handled() As Boolean
        Get
            Handled = mHandled
        End Get
        Set(value As Boolean)
            mHandled = value
        End Set
    End Property

End Class
