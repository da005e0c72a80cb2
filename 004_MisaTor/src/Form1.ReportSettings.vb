' Keeps the report settings (logo path, logo width, highlight colour and an export flag) in a
' per-user registry key named by SOFTWARE_REG_ENTRY, and wires the matter tree's context-menu
' items to the import and export routines. LoadReportSettings fills the controls from the
' registry, using defaults for missing values. SaveReportSettings writes them back, skipping empty
' text fields. The highlight colour box previews its value through HexToColor on every edit. The
' import handlers read the selected node's Tag, Text and SelectedImageKey, and only some node
' kinds reach ImportHere. Option Compare Text makes string comparisons here case-insensitive,
' including Select Case on image keys.
Option Compare Text

Imports System.Data.Common
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.IO
Imports System.Net.Security
Imports System.Security.Cryptography, System.Text
Imports System.Security.Cryptography.X509Certificates
Imports System.Web
Imports System.Web.Script.Serialization
Imports iwhost
Imports IWInterfaces
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports SharpCompress
Imports SharpCompress.Archives
Imports SharpCompress.Common


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer

    Private Function HexToColor(hexCode As String) As Color
        ' Accepts "RRGGBB" or "AARRGGBB", with or without a leading "#". Other lengths, and text
        ' that will not parse as hex, return the default Color (Color.Empty) because the exception
        ' is swallowed. For example, "#FF8000" gives R=255, G=128, B=0, and "80FF0000" gives
        ' A=128, R=255, G=0, B=0.
        Try
            If hexCode.StartsWith("#") Then hexCode = hexCode.Substring(1)
            If hexCode.Length <> 6 AndAlso hexCode.Length <> 8 Then Exit Function
            If hexCode.Length = 6 Then
                Return Color.FromArgb(Integer.Parse(hexCode.Substring(0, 2), NumberStyles.HexNumber),
                                        Integer.Parse(hexCode.Substring(2, 2), NumberStyles.HexNumber),
                                        Integer.Parse(hexCode.Substring(4, 2), NumberStyles.HexNumber))
            Else
                ' With eight digits the first pair is the alpha channel, so it comes first in the
                ' FromArgb call.
                Return Color.FromArgb(Integer.Parse(hexCode.Substring(0, 2), NumberStyles.HexNumber),
                                        Integer.Parse(hexCode.Substring(2, 2), NumberStyles.HexNumber),
                                        Integer.Parse(hexCode.Substring(4, 2), NumberStyles.HexNumber),
                                        Integer.Parse(hexCode.Substring(6, 2), NumberStyles.HexNumber))
            End If
        Catch ex As Exception

        End Try
    End Function

    Private Sub txtHighlightColour_TextChanged(sender As Object, e As EventArgs) Handles txtHighlightColour.TextChanged
        ' Runs on every keystroke, so half-typed values such as "FF8" briefly yield Color.Empty
        ' until six or eight digits are present.
        lblHighlightColour.ForeColor = HexToColor(txtHighlightColour.Text)
    End Sub

    Private Sub LoadReportSettings()

        Try
            Dim regKey As Microsoft.Win32.RegistryKey
            ' When the key does not exist yet, nothing is read and the controls keep their
            ' designer values.
            regKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)
            If Not regKey Is Nothing Then
                'Report Logo path
                txtReportLogo.Text = CStr(regKey.GetValue("ReportLogo", ""))
                ' Defaults when a value is absent: a logo width of 300, a highlight colour of
                ' "000000" and an export flag of "N".
                txtWidth.Text = CStr(regKey.GetValue("LogoWidth", "300"))
                txtHighlightColour.Text = CStr(regKey.GetValue("HighlightColour", "000000"))
                ' Under Option Compare Text a stored "y" also counts as checked; any other value
                ' unchecks the box.
                If regKey.GetValue("ExportReport", "N") = "Y" Then
                    chkExportReport.Checked = True
                Else
                    chkExportReport.Checked = False
                End If
                regKey.Close()
            End If
        Catch ex As Exception
            Dim strMessage As String
            Dim st As New StackTrace(ex, True)
            ' Keeps the text after ":line " in the stack trace, normally the line number. If that
            ' marker is absent, IndexOf returns -1, so the substring starts at index 5 of the
            ' trace.
            strMessage = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            strMessage = strMessage.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in SaveSettings: Line number " & strMessage & " : " & ex.Message)
            WriteExceptionLog("ERROR: in SaveSettings: Line number " & strMessage & " : " & ex.Message)
        End Try
    End Sub

    Private Sub btnSaveReportSettings_Click(sender As Object, e As EventArgs) Handles btnSaveReportSettings.Click
        SaveReportSettings()
    End Sub


    Private Sub SaveReportSettings()

        Try
            Dim regKey As Microsoft.Win32.RegistryKey
            ' CreateSubKey opens the key for writing, creating it first if needed.
            regKey = My.Computer.Registry.CurrentUser.CreateSubKey(SOFTWARE_REG_ENTRY)
            If Not regKey Is Nothing Then
                ' Empty text boxes are skipped, so clearing a field leaves the previously stored
                ' value in place, while ExportReport is written on every save.
                If txtReportLogo.Text <> "" Then regKey.SetValue("ReportLogo", txtReportLogo.Text, RegistryValueKind.String)
                If txtWidth.Text <> "" Then regKey.SetValue("LogoWidth", txtWidth.Text, RegistryValueKind.String)
                If txtHighlightColour.Text <> "" Then regKey.SetValue("HighlightColour", txtHighlightColour.Text, RegistryValueKind.String)
                If chkExportReport.Checked Then
                    regKey.SetValue("ExportReport", "Y", RegistryValueKind.String)
                Else
                    regKey.SetValue("ExportReport", "N", RegistryValueKind.String)
                End If
            End If
            regKey.Close()
            ' The confirmation appears only when every registry step succeeded; failures go to the
            ' logs instead.
            MessageBox.Show("Report settings saved")
        Catch ex As Exception
            Dim strMessage As String
            Dim st As New StackTrace(ex, True)
            strMessage = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            strMessage = strMessage.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in SaveSettings: Line number " & strMessage & " : " & ex.Message)
            WriteExceptionLog("ERROR: in SaveSettings: Line number " & strMessage & " : " & ex.Message)
            Exit Sub
        End Try
    End Sub


    Private Sub ClearAllMappingsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ClearAllMappingsToolStripMenuItem.Click
        If MessageBox.Show("Are you sure you want to clear all the CSV field mappings currently defined here?", "Clear all mappings?", MessageBoxButtons.YesNo) = DialogResult.Yes Then
            ' Blanks mapping columns 1 to 3 and keeps column 0, the field name. The per-item Try
            ' lets the loop continue past an item with fewer subitems.
            For Each li As ListViewItem In lvCSVImportFieldMappings.Items
                Try
                    li.SubItems(1).Text = ""
                    li.SubItems(2).Text = ""
                    li.SubItems(3).Text = ""
                Catch ex As Exception

                End Try
            Next
        End If
    End Sub

    Private Sub ExportFromHereToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExportFromHereToolStripMenuItem.Click
        ' Commands stay disabled while ExportFromHere runs. bolJustSize is set before the call so
        ' that the shared routine does a real export here and only a size calculation in the
        ' handler below.
        EnableCommands(False)
        bolJustSize = False
        ExportFromHere(sender)
        EnableCommands(True)
    End Sub


    Private Sub CalculateSizeToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles CalculateSizeToolStripMenuItem.Click
        EnableCommands(False)
        bolJustSize = True
        ExportFromHere(sender)
        EnableCommands(True)
    End Sub

    Private Sub MarkForExportToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles MarkForExportToolStripMenuItem.Click
        AddtoMarked()
    End Sub

    Private Sub ImportFoldersToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles ImportFoldersToolStripMenuItem.Click
        'Import matters into here
        Dim strType As String
        Dim strFolderName As String
        ' Assumes a node is selected; the Tag holds the identifier passed to ImportHere.
        Dim strTag As String = CType(tvMyMatters.SelectedNode.Tag, String)
        ' This Select Case has only Case Else, so the folder name is always the node text.
        Select Case tvMyMatters.SelectedNode.Text
            Case Else
                strFolderName = tvMyMatters.SelectedNode.Text
        End Select

        strType = tvMyMatters.SelectedNode.SelectedImageKey
        ' Folder imports are allowed on "folder", "tab" and "workspace" nodes. The root, recent
        ' and favourite nodes exit, and subscription nodes do nothing.
        Select Case strType
            Case "mymatters"
                'Can't import here
                Exit Sub
            Case "recentmatters"
                'Can't import here
                Exit Sub
            Case "myfavorites"
                Exit Sub
            Case "folder", "tab", "workspace"
                'Here is a matter - need to go from matter to Containers
                ImportHere(strTag, strFolderName, False, tvMyMatters.SelectedNode.SelectedImageKey, "folders")
            Case "subscriptions"
                'Import old copy of matter into here

            Case "subscription"
                'Import old copy of matter into here
        End Select

    End Sub

    Private Sub ImportFilesToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles ImportFilesToolStripMenuItem.Click
        'Import matter into here
        Dim strType As String
        Dim strFolderName As String
        Dim strTag As String = CType(tvMyMatters.SelectedNode.Tag, String)
        Select Case tvMyMatters.SelectedNode.Text
            Case Else
                strFolderName = tvMyMatters.SelectedNode.Text
        End Select

        strType = tvMyMatters.SelectedNode.SelectedImageKey
        Select Case strType
            Case "mymatters"
                'Can't import here
                Exit Sub
            Case "recentmatters"
                'Can't import here
                Exit Sub
            Case "myfavorites"
                Exit Sub
            ' Unlike folder import, file import runs only on "folder" nodes; "workspace",
            ' "subscriptions" and "subscription" fall through with no action.
            Case "folder"
                'Here is a matter - need to go from matter to Containers
                ImportHere(strTag, strFolderName, False, tvMyMatters.SelectedNode.SelectedImageKey, "files")
            Case "workspace"
                'Import entire matter into here

            Case "subscriptions"
                'Import old copy of matter into here
            Case "subscription"
                'Import old copy of matter into here
        End Select
    End Sub

    Private Sub LaunchBrowser(url As String)
        Try
            ' UseShellExecute hands the URL to the shell, which opens it with the default handler
            ' instead of treating it as an executable path.
            Dim pi As New ProcessStartInfo(url)
            pi.UseShellExecute = True
            Process.Start(pi)
        Catch ex As Exception
            MessageBox.Show("Error opening browser: " & ex.Message)
        End Try
    End Sub

    Private Sub ImportFromCSVToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles ImportFromCSVToolStripMenuItem.Click
        'must use current node when the menu is loaded
        ImportfromCSVSetup(tvMyMatters.SelectedNode, True)
    End Sub

    Private Sub ImportFromZIPToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles ImportFromZIPToolStripMenuItem.Click
        Dim selectednode As TreeNode = tvMyMatters.SelectedNode
        ImportFromZIP(selectednode, True)
    End Sub

    Private Sub ImportFromPSTToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles ImportFromPSTToolStripMenuItem.Click
        Dim selectednode As TreeNode = tvMyMatters.SelectedNode
        ImportFromPST(selectednode, True)
    End Sub

    Private Sub tsmiExportToSyseroCloud_Click(sender As Object, e As EventArgs) Handles tsmiExportToSyseroCloud.Click
        ' Export and import both just open the same cloud URL in the browser; an empty URL makes
        ' the item do nothing.
        If syserocloudurl <> "" Then LaunchBrowser(syserocloudurl)
    End Sub

    Private Sub tsmiImportFromSyseroCloud_Click(sender As Object, e As EventArgs) Handles tsmiImportFromSyseroCloud.Click
        If syserocloudurl <> "" Then LaunchBrowser(syserocloudurl)
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Disposes the designer's component container only on explicit disposal; the base
            ' class is disposed in Finally even if that throws.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
