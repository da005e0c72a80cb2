' Handles clicks on the search tree and the export run started from a tree context menu. A click
' on a workspace, tab or folder node asks FolderAccessAllowed whether folders or content may be
' added there. It then either enables the matching import menu items and primes the ZIP and CSV
' import panels from that node, or disables them and blanks those fields. An export saves
' settings, checks the target directory and resets the shared counters and the exportedfolders
' list. It then hands the selected node to ExportContainer or ExportFolder by its image key, and
' finally writes a summary to the log and the progress list, while the shared flag bolProcessing
' marks the run as active.
Option Compare Text

Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports System.Web.Script.Serialization
Imports iw = Interwoven.WorksiteControls
Imports System.Net.Mail
Imports System.Math
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports System.Web.Extensions

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub tvSearch_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles tvSearch.NodeMouseClick
        Try
            ' Selecting e.Node first makes a right-click act on the node under the mouse, so
            ' oldSelectednode below holds the clicked node rather than the earlier selection.
            tvSearch.SelectedNode = e.Node

            Dim strTreePathAPI As String
            Dim strLibraryID As String

            Dim oldSelectednode As TreeNode
            oldSelectednode = tvSearch.SelectedNode


            ' The library ID is the part of the tag before the first "!"; for a tag "LIB!123" it
            ' is "LIB", while the whole tag is still used as the workspace or folder ID in the
            ' operations path. A node with no tag raises here and ends in the catch below.
            strLibraryID = e.Node.Tag.Split("!")(0)


            ' Workspaces are checked under /workspaces/ and both tabs and folders under /folders/;
            ' any other node kind disables every import item and clears the import fields.
            Select Case e.Node.ImageKey
                Case "workspace"
                    strTreePathAPI = "/libraries/" + strLibraryID + "/workspaces/" + e.Node.Tag + "/operations"
                    'check if we can import folders into the workspace
                    tsmiSearchImportFiles.Enabled = False
                    ' When adding folders is permitted, the ZIP and CSV import panels are primed
                    ' from the clicked node, so they already show its details when the import
                    ' items are opened.
                    If FolderAccessAllowed(strTreePathAPI, e.Node.Tag, "add_folders") = True Then
                        tsmiSearchImportFolders.Enabled = True
                        ImportFromZIPToolStripMenuItem1.Enabled = True
                        ImportFromCSVToolStripMenuItem1.Enabled = True
                        ImportFromZIP(oldSelectednode, False)
                        ImportfromCSVSetup(oldSelectednode, False)
                    Else
                        tsmiSearchImportFolders.Enabled = False
                        ImportFromZIPToolStripMenuItem1.Enabled = False
                        ImportFromCSVToolStripMenuItem1.Enabled = False
                        txtZipRootFolderType.Text = ""
                        txtZipRootImportID.Text = ""
                        lblImportZIPLocation.Text = ""
                        lblWorkspaceID.Text = ""
                        lblWorkspaceName.Text = ""
                        txtWorkspaceFolder.Text = ""
                    End If

                Case "tab"
                    strTreePathAPI = "/libraries/" + strLibraryID + "/folders/" + e.Node.Tag + "/operations"
                    'check if we can import folders into the tab
                    tsmiSearchImportFiles.Enabled = False
                    If FolderAccessAllowed(strTreePathAPI, e.Node.Tag, "add_folders") = True Then
                        tsmiSearchImportFolders.Enabled = True
                        ImportFromZIPToolStripMenuItem1.Enabled = True
                        ImportFromCSVToolStripMenuItem1.Enabled = True
                        ImportFromZIP(oldSelectednode, False)
                        ImportfromCSVSetup(oldSelectednode, False)
                    Else
                        tsmiSearchImportFolders.Enabled = False
                        ImportFromZIPToolStripMenuItem1.Enabled = False
                        ImportFromCSVToolStripMenuItem1.Enabled = False
                        txtZipRootFolderType.Text = ""
                        txtZipRootImportID.Text = ""
                        lblImportZIPLocation.Text = ""
                        lblWorkspaceID.Text = ""
                        lblWorkspaceName.Text = ""
                        txtWorkspaceFolder.Text = ""
                    End If

                ' Folders get two checks in turn, and the add_folders check runs last, so it
                ' decides the final state of the ZIP and CSV items and the cleared fields: with
                ' add_content allowed but add_folders refused, file import stays enabled while ZIP
                ' and CSV end up disabled and blank.
                Case "folder"
                    strTreePathAPI = "/libraries/" + strLibraryID + "/folders/" + e.Node.Tag + "/operations"
                    'check if we can import files into the folder
                    If FolderAccessAllowed(strTreePathAPI, e.Node.Tag, "add_content") = True Then
                        tsmiSearchImportFiles.Enabled = True
                        ImportFromZIPToolStripMenuItem1.Enabled = True
                        ImportFromCSVToolStripMenuItem1.Enabled = True
                        ImportFromZIP(oldSelectednode, False)
                        ImportfromCSVSetup(oldSelectednode, False)
                    Else
                        ImportFromZIPToolStripMenuItem1.Enabled = False
                        tsmiSearchImportFiles.Enabled = False
                        ImportFromCSVToolStripMenuItem1.Enabled = False
                        txtZipRootFolderType.Text = ""
                        txtZipRootImportID.Text = ""
                        lblImportZIPLocation.Text = ""
                        lblWorkspaceID.Text = ""
                        lblWorkspaceName.Text = ""
                        txtWorkspaceFolder.Text = ""
                    End If
                    If FolderAccessAllowed(strTreePathAPI, e.Node.Tag, "add_folders") = True Then
                        tsmiSearchImportFolders.Enabled = True
                        ImportFromCSVToolStripMenuItem1.Enabled = True
                        ImportFromZIPToolStripMenuItem1.Enabled = True
                        ImportFromZIP(oldSelectednode, False)
                        ImportfromCSVSetup(oldSelectednode, False)
                    Else
                        tsmiSearchImportFolders.Enabled = False
                        ImportFromZIPToolStripMenuItem1.Enabled = False
                        ImportFromCSVToolStripMenuItem1.Enabled = False
                        txtZipRootFolderType.Text = ""
                        txtZipRootImportID.Text = ""
                        lblImportZIPLocation.Text = ""
                        lblWorkspaceID.Text = ""
                        lblWorkspaceName.Text = ""
                        txtWorkspaceFolder.Text = ""
                    End If

                Case Else

                    tsmiSearchImportFiles.Enabled = False
                    tsmiSearchImportFolders.Enabled = False
                    ImportFromCSVToolStripMenuItem1.Enabled = False
                    ImportFromZIPToolStripMenuItem1.Enabled = False
                    txtZipRootFolderType.Text = ""
                    txtZipRootImportID.Text = ""
                    lblImportZIPLocation.Text = ""
                    lblWorkspaceID.Text = ""
                    lblWorkspaceName.Text = ""
                    txtWorkspaceFolder.Text = ""
            End Select

        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim strLineNumber As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            strLineNumber = strLineNumber.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in tvSearch_NodeMouseClick: Line number " & strLineNumber & " : " & ex.Message)
            WriteExceptionLog("ERROR: in tvSearch_NodeMouseClick: Line number " & strLineNumber & " : " & ex.Message)
        End Try
    End Sub

    Private Sub btnExportLocation_Click(sender As Object, e As EventArgs)
        Try
            If txtExportTo.Text <> "" Then
                ' Starts the folder dialog at the current export path when one is already set.
                FolderBrowserDialog1.SelectedPath = txtExportTo.Text
            End If

            If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then
                Me.txtExportTo.Text = FolderBrowserDialog1.SelectedPath
                Dim regKey As Microsoft.Win32.RegistryKey
                ' Opened writable so the chosen path can be stored; OpenSubKey returns Nothing
                ' when the key does not exist, and then the path is just not remembered for the
                ' next session.
                regKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True) ' Open the key

                If regKey IsNot Nothing Then
                    regKey.SetValue("LastExportLocation", txtExportTo.Text, Microsoft.Win32.RegistryValueKind.String)
                    regKey.Close()
                End If
            End If
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim strLineNumber As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            strLineNumber = strLineNumber.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in btnExportLocation_Click: Line number " & strLineNumber & " : " & ex.Message)
            WriteExceptionLog("ERROR: in btnExportLocation_Click: Line number " & strLineNumber & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' sender must be the clicked menu item: the node to export is reached late-bound through
    ''' sender.owner.sourcecontrol.SelectedNode, so the item's owner has to expose the control that
    ''' opened it.
    ''' </summary>
    Private Sub ExportFromHere(sender As Object)
        Dim APIPath As String = ""
        Dim title As String = ""
        Dim API As String = ""
        Dim objitem As ListViewItem

        Dim stwDuration As New Stopwatch
        Try
            'reset the global counters
            ResetExceptions()

            'save all the settings
            SaveSettings()

            ' Settings are saved before these checks, so they persist even when the export is
            ' refused; these exits come before bolProcessing is set and the stop button shown, so
            ' nothing has to be undone.
            If txtExportTo.Text = "" Then
                MessageBox.Show("Please select an export location first")
                Exit Sub
            End If

            If Directory.Exists(txtExportTo.Text) = False Then
                MessageBox.Show("Export directory does not exist")
                Exit Sub
            End If
            ' bolProcessing stays True for the whole run and is read again after the export to
            ' tell a finished run from one that was stopped.
            bolProcessing = True
            btnStopExport.Visible = True
            'delete all keys in arraylist
            exportedfolders.Clear()

            ' Metadata settings are stored before the header is written, and the header is written
            ' only when both the metadata and header boxes are ticked.
            SaveMetadataSettings()
            If chkMetadata.Checked = True And chkHeader.Checked = True Then
                WriteMetadataHeader()
            End If
            WriteLog(bolLog, "Timeout set to " & txtTimeout.Text)
            ' Only licensed modes take the batch size from txtBatchSize; otherwise doclimitexport
            ' keeps whatever value it already held.
            If bolLicensedExport = True Or bolLicensedExportPro = True Then
                doclimitexport = txtBatchSize.Text
            End If
            If sender.owner.sourcecontrol.SelectedNode IsNot Nothing Then

                'change tab to progress 
                lvProgress.Items.Clear()

                TabControl1.SelectedTab = tabProgress

                ' Removes one trailing backslash so later joins add exactly one: "C:\Exports\"
                ' becomes "C:\Exports" and the report goes to "C:\Exports\index.html".
                If txtExportTo.Text.EndsWith("\") = True Then txtExportTo.Text = txtExportTo.Text.Substring(0, txtExportTo.Text.Length - 1)


                reportfilename = txtExportTo.Text & "\index.html"

                'set variables to track export totals
                totalexporteddocs = 0
                ' Totals are zeroed only when a node is selected, so the summary below reflects
                ' this run alone.
                totalduplicatedocs = 0
                totalsize = 0

                stwDuration.Start()

                APIPath = sender.owner.sourcecontrol.SelectedNode.Tag
                title = sender.owner.sourcecontrol.SelectedNode.Text
                ' The selected image key picks the export route. Container views (my matters,
                ' recent matters, favourites, subscriptions) are listed through an API query
                ' capped by txtNonDocItemLimit, while folder-like nodes go to ExportFolder with
                ' the node tag as their path.
                Select Case sender.owner.sourcecontrol.SelectedNode.SelectedImageKey
                    Case "mymatters"
                        API = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/children?limit=" & txtNonDocItemLimit.Text.ToString
                        WriteReportStart(reportfilename, "Export from My Matters for user: " & userid)
                        ExportContainer(API, APIPath)
                    Case "recentmatters"
                        API = "/libraries/" & libraryid & "/recent-workspaces?limit=" & txtNonDocItemLimit.Text.ToString
                        WriteReportStart(reportfilename, "Export from Recent Matters for user: " & userid)
                        ExportContainer(API, APIPath)
                    Case "myfavorites"
                        API = "/libraries/" & libraryid & "/my-favorites/children?limit=" & txtNonDocItemLimit.Text.ToString
                        WriteReportStart(reportfilename, "Export from My Favourites for user: " & userid)
                        ExportContainer(API, APIPath)
                    Case "folder"
                        WriteReportStart(reportfilename, "Export from Folder: " + sender.owner.sourcecontrol.SelectedNode.Text)
                        ' Folders and search folders pass False, True for the two flags,
                        ' workspaces True, False, and any other kind False, False; the export
                        ' directory is given as both root arguments.
                        ExportFolder(APIPath, title, txtExportTo.Text, txtExportTo.Text, False, True, sender.owner.sourcecontrol.SelectedNode.SelectedImageKey)

                    Case "searchfolder"
                        WriteReportStart(reportfilename, "Export from Search Folder: " + sender.owner.sourcecontrol.SelectedNode.Text)
                        ExportFolder(APIPath, title, txtExportTo.Text, txtExportTo.Text, False, True, sender.owner.sourcecontrol.SelectedNode.SelectedImageKey)
                    Case "workspace"
                        WriteReportStart(reportfilename, "Export from Workspace: " + sender.owner.sourcecontrol.SelectedNode.Text)
                        ExportFolder(APIPath, title, txtExportTo.Text, txtExportTo.Text, True, False, sender.owner.sourcecontrol.SelectedNode.SelectedImageKey)
                    Case "subscriptions"
                        WriteReportStart(reportfilename, "Export from Subscriptions for user: " & userid)
                        ' Each child node's Tag is used as a user ID, so one container export runs
                        ' per subscribed user, all written into the same report.
                        For Each objNode As TreeNode In sender.owner.sourcecontrol.SelectedNode.Nodes
                            API = "/libraries/" + libraryid + "/users/" + objNode.Tag + "/my-matters/children?limit=" + txtNonDocItemLimit.Text.ToString
                            ExportContainer(API, "subscription")
                        Next
                    Case "subscription"

                        WriteReportStart(reportfilename, "Export from Subscriptions for user: " & userid)
                        ' A single subscription node carries its user ID in its own Tag.
                        API = "/libraries/" + libraryid + "/users/" + sender.owner.sourcecontrol.SelectedNode.Tag + "/my-matters/children?limit=" + txtNonDocItemLimit.Text.ToString
                        ExportContainer(API, "subscription")

                    Case Else
                        WriteReportStart(reportfilename, "Export from: " + sender.owner.sourcecontrol.SelectedNode.Text)
                        ExportFolder(
                            APIPath, title,
                            txtExportTo.Text, txtExportTo.Text,
                            False, False, sender.owner.sourcecontrol.SelectedNode.SelectedImageKey
                        )

                End Select

                ' bolProcessing being False here means it was cleared while the export ran, which
                ' is reported as a manual stop.
                If bolProcessing = False Then
                    objitem = lvProgress.Items.Add("Export manually stopped")
                    objitem.EnsureVisible()
                    objitem.ForeColor = Color.LightCoral
                    WriteLog(bolLog, "Export manually stopped")

                Else
                    objitem = lvProgress.Items.Add("Export Finished")
                    objitem.EnsureVisible()
                    objitem.ForeColor = Color.LightCoral

                    WriteLog(bolLog, "Export finished")
                End If
            End If

            ' The summary runs whether or not a node was selected; with no selection the stopwatch
            ' never started, so the elapsed time reads 0.
            stwDuration.Stop()

            ' The report is closed in every case, including a stopped run.
            WriteReportEnd(reportfilename)

            WriteLog(bolLog, "***************** Export Summary *****************")

            If bolJustSize = False Then
                WriteLog(bolLog, "Number of docs exported: " & totalexporteddocs.ToString)
                WriteLog(bolLog, "Number of duplicate docs: " & totalduplicatedocs.ToString)
            Else
                WriteLog(bolLog, "Number of docs: " & totalexporteddocs.ToString)
            End If

            'convert to MB from B
            'then convert to GB
            If totalsize / 1024 / 1024 < 1000 Then
                ' The test above switches to GB at 1000 MB, not 1024: 524288000 bytes shows as 500
                ' MB, while 1048576000 bytes (1000 MB) takes the GB branch and shows 0.98 GB.
                WriteLog(bolLog, "Size of export: " & Math.Round(totalsize / 1024 / 1024, 2).ToString & " MB")
            Else
                WriteLog(bolLog, "Size of export: " & Math.Round(totalsize / 1024 / 1024 / 1024, 2).ToString & " GB")
            End If

            ' Timing lines are left out for size-only runs, where only the count and size matter.
            If bolJustSize = False Then WriteLog(bolLog, "Time for export (s): " & Math.Round(((stwDuration.ElapsedMilliseconds / 1000)), 3).ToString)

            If bolJustSize = False Then
                ' The count check avoids dividing by zero; for example 120000 ms over 60 docs logs
                ' 2 s per doc.
                If totalexporteddocs > 0 Then WriteLog(bolLog, "Average export time per doc (s): " & Math.Round(((stwDuration.ElapsedMilliseconds / 1000) / totalexporteddocs), 3).ToString)
            End If

            WriteLog(bolLog, "**************************************************")

            ' The same summary is repeated in the progress list so the user sees it without
            ' opening the log.
            objitem = lvProgress.Items.Add("***************** Export Summary *****************")
            If bolJustSize = False Then
                objitem = lvProgress.Items.Add("Number of docs exported: " & totalexporteddocs.ToString)
                objitem = lvProgress.Items.Add("Number of duplicate docs: " & totalduplicatedocs.ToString)
            Else
                objitem = lvProgress.Items.Add("Number of docs: " & totalexporteddocs.ToString)
            End If

            'convert to MB from B
            'then convert to GB
            If totalsize / 1024 / 1024 < 1000 Then
                objitem = lvProgress.Items.Add("Size of export: " & Math.Round(totalsize / 1024 / 1024, 2).ToString & " MB")
            Else
                objitem = lvProgress.Items.Add("Size of export: " & Math.Round(totalsize / 1024 / 1024 / 1024, 2).ToString & " GB")
            End If

            If bolJustSize = False Then objitem = lvProgress.Items.Add("Time for export (s): " & Math.Round(((stwDuration.ElapsedMilliseconds / 1000)), 3).ToString)
            If bolJustSize = False Then
                If totalexporteddocs > 0 Then objitem = lvProgress.Items.Add("Average export time per doc (s): " & Math.Round(((stwDuration.ElapsedMilliseconds / 1000) / totalexporteddocs), 3).ToString)
            End If
            ' objitem holds the last row added above, either the size row or the average row, so
            ' the list scrolls to the end of the summary.
            objitem.EnsureVisible()

        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim strLineNumber As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            strLineNumber = strLineNumber.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in ExportFromHere: Line number " & strLineNumber & " : " & ex.Message)
            WriteExceptionLog("ERROR: in ExportFromHere: Line number " & strLineNumber & " : " & ex.Message)
        End Try
        ' Reached after normal completion and after a caught exception, so the flag is cleared and
        ' the stop button hidden in both cases.
        bolProcessing = False
        btnStopExport.Visible = False
    End Sub

    ''' <summary>
    ''' bolJustSize False selects a full export rather than a size-only pass. Commands are locked
    ''' for the run and reopened once ExportFromHere returns, which traps its own exceptions.
    ''' </summary>
    Private Sub ExportFromHereToolStripMenuItem_Click_1(sender As Object, e As EventArgs)

        EnableCommands(False)
        bolJustSize = False
        ExportFromHere(sender)
        EnableCommands(True)

    End Sub

    ''' <summary>
    ''' Toggles the ctmMyMatters, ctmMarkedforExport and ctmSearch menus and three buttons together,
    ''' so no other export or search can start while one is running.
    ''' </summary>
    Private Sub EnableCommands(bolEnable As Boolean)

        ctmMyMatters.Enabled = bolEnable
        ctmMarkedforExport.Enabled = bolEnable
        ctmSearch.Enabled = bolEnable
        btnExportNow.Enabled = bolEnable
        btnAddSearchToMarked.Enabled = bolEnable
        btnWorkspaceSearch.Enabled = bolEnable

    End Sub


End Class
