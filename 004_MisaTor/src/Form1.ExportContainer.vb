' Exports the items of a container listing into the local export folder, and builds
' backslash-joined folder paths from the REST service. ExportContainer fetches the listing with
' RestCall and picks the item array by container type. It checks each item's target path against
' the export folder, then passes the item to ExportFolder. Option Compare Text makes the Select
' Case string matches case-insensitive.
Option Compare Text


Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.IO
Imports System.Text.Encoding
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Security.Permissions
Imports System.Web.UI.WebControls

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Export Functions Changes"
    Private Sub ExportContainer(url As String, type As String)
        Try

            Dim results As Object

            results = RestCall(url, "GET", "")

            ' An unrecognised type leaves results as the whole response, and the loop then
            ' iterates that response as it is.
            Select Case type

                Case "mymatters", "myfavorites"

                    results = results("data")


                Case "recentmatters"

                    results = results("data")("results")

                Case "subscription"

                    results = results("data")

            End Select
            For Each entry As Object In results
                Dim targetPath As String = txtExportTo.Text + "\" & entry("name")
                ' Names that resolve outside the export folder, for example through "..", are
                ' logged and skipped.
                If Not IsInsideFolder(txtExportTo.Text, targetPath) Then
                    WriteLog(bolLog, "ERROR: in ExportContainer: skipped item outside export folder: " & entry("name"))
                    Continue For
                End If
                ' An entry whose wstype matches no case is skipped without logging.
                Select Case entry("wstype")
                    Case "folder"
                        ExportFolder(entry("id"), entry("name"), txtExportTo.Text, targetPath, False, False, "category")
                    Case "Folder_shortcut"
                        ' A shortcut exports the object in target.id under the shortcut's own
                        ' name.
                        ExportFolder(entry("target")("id"), entry("name"), txtExportTo.Text, targetPath, False, True, entry("wstype"))
                    Case "workspace_shortcut"
                        ExportFolder(entry("target")("id"), entry("name"), txtExportTo.Text, targetPath, True, False, entry("wstype"))
                    Case "workspace"
                        ExportFolder(entry("id"), entry("name"), txtExportTo.Text, targetPath, True, False, entry("wstype"))
                End Select

            Next

        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            ' The line number is the text after ":line " in the trace, which appears only when
            ' debug symbols are available.
            Dim linenum = st.ToString.Substring((st.ToString.IndexOf(":line ") + 6))
            linenum = linenum.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in ExportContainer: Line number " & linenum & " : " & ex.Message)
            WriteExceptionLog("ERROR: in ExportContainer: Line number " & linenum & " : " & ex.Message)
        End Try
    End Sub

    Private Function IsInsideFolder(baseFolder As String, target As String) As Boolean
        Try
            ' The appended backslash stops sibling folders from matching: C:\Export2\a does not
            ' start with C:\Export\. An empty base becomes the current drive's root.
            Dim basePath As String = Path.GetFullPath(If(String.IsNullOrEmpty(baseFolder), "\", baseFolder)).TrimEnd("\"c, "/"c) & "\"
            Dim fullTarget As String = Path.GetFullPath(target)
            Return fullTarget.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' A path that cannot be resolved counts as outside the folder.
            Return False
        End Try
    End Function

    Private Function GetFolderPath(folderid As String) As String
        ' The library is the text before the first "!", so "LIB!123" queries library LIB.
        Return GetFolderPath(folderid.Split("!")(0), folderid)
    End Function

    Private Function GetFolderPath(db As String, folderid As String) As String

        Dim folders As String = ""
        Dim folderurl As String = "/libraries/" & db & "/folders/" & folderid & "/path"
        Dim data = RestCall(folderurl, "GET", "")
        If data IsNot Nothing Then

            If data.containskey("data") Then

                ' Names are joined in the order the service returns them. A response without data
                ' yields "".
                For Each entry In data("data")


                    If folders = "" Then
                        folders = entry("name")
                    Else
                        folders += "\" + entry("name")
                    End If

                Next

            End If
        End If

        Return folders
    End Function
#End Region

End Class
