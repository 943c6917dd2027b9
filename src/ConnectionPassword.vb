''' <summary>
''' A connection string's password kept encrypted with the machine's data protection, written as
''' the dash-separated hex bytes that BitConverter.ToString gives.
''' </summary>
Public Class ConnectionPassword
    Public Shared Function Decrypt(s As String) As String
        Dim bytes = s.Split("-"c).Select(Function(b) Convert.ToByte(b, 16)).ToArray()
        Return Text.Encoding.UTF8.GetString(Security.Cryptography.ProtectedData.Unprotect(bytes, Nothing, Security.Cryptography.DataProtectionScope.LocalMachine))
    End Function
End Class
