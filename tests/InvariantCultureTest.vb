''' <summary>Runs a test class under the invariant culture and puts the old culture back afterwards.</summary>
Public MustInherit Class InvariantCultureTest
    Implements IDisposable
    Private ReadOnly oldCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture

    Public Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Threading.Thread.CurrentThread.CurrentCulture = oldCulture
    End Sub
End Class
