Imports Microsoft.Win32

''' <summary>
''' Checks for the libraries the standard (OAuth) login needs.
''' </summary>
Public Class LibraryChecks
    Private Const WebView2ClientKey As String = "{F3017226-FE2A-4295-8BDF-00C3A9A7E4C5}"

    ''' <summary>
    ''' True when the WebView2 runtime is registered for the machine or the user with a version.
    ''' </summary>
    Public Shared Function IsWebView2Installed() As Boolean
        For Each path As String In {"SOFTWARE\WOW6432Node\Microsoft\EdgeUpdate\Clients\", "SOFTWARE\Microsoft\EdgeUpdate\Clients\"}
            For Each hive As RegistryKey In {Registry.LocalMachine, Registry.CurrentUser}
                Try
                    Using key As RegistryKey = hive.OpenSubKey(path & WebView2ClientKey)
                        If key IsNot Nothing AndAlso CStr(key.GetValue("pv", "")) <> "" AndAlso CStr(key.GetValue("pv", "")) <> "0.0.0.0" Then Return True
                    End Using
                Catch ex As Exception
                End Try
            Next
        Next
        Return False
    End Function
End Class
