' Stand-in for the licence file's cipher, which can't be had here. It always refuses: the
' licence file is never read or written, so the program stays unlicensed and its trial limits apply.
Public Class Encrypt

    Public Sub New(ByVal key As String)
    End Sub

    Public Function EncryptData(ByVal plaintext As String) As String
        Throw New NotSupportedException("The licence file's cipher is not to be had here.")
    End Function

    Public Function DecryptData(ByVal encryptedtext As String) As String
        Throw New NotSupportedException("The licence file's cipher is not to be had here.")
    End Function
End Class
