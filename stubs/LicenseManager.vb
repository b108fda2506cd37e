' Stand-in for the licence library pRoMiSeLicenseLib (not in the repository). It always refuses: no posted
' register code is ever accepted, so a shop's LicenseStatus stays 0.
Namespace pRoMiSeLicenseLib
    Public Class LicenseManager
        ' A device code derived from the UUID (its SHA-1, in hexadecimal).
        Public Shared Function GenDeviceCodeFromUUID(ByVal uuid As String) As String
            Using sha As Security.Cryptography.SHA1 = Security.Cryptography.SHA1.Create()
                Return BitConverter.ToString(sha.ComputeHash(Text.Encoding.UTF8.GetBytes(uuid))).Replace("-", "")
            End Using
        End Function

        Public Shared Function GetRegisterCode(ByVal licenceCode As String, ByVal deviceCode As String) As String
            Throw New InvalidOperationException("The licence server is not available: no register code can be issued.")
        End Function
    End Class
End Namespace
