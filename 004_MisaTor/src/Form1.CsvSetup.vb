' Sets up the CSV-import tab, from either the workspace tree or the search tree, by working out a
' workspace id, name and folder path from the selected tree node. Folder mappings (source|target
' pairs) are saved to and loaded from named subkeys of a current-user registry key. The per-field
' CSV mappings are stored as one delimited registry string. Each time the folder-mappings context
' menu opens, it rebuilds its load and save submenus, which hand control to the load and save
' handlers. The file also checks metadata fields against the server, and runs and summarises an
' export of every search result. Because of Option Compare Text, all string comparisons here
' ignore case, including the image-key Select Cases and the menu-text checks.
Option Compare Text

Imports System.ComponentModel

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Walks up from the given node, joining each non-workspace ancestor's text with backslashes
    ''' into a folder path, and stops at the first node whose ImageKey is "workspace". That node
    ''' supplies the id (Tag) and name (Text). For example, with workspace W &gt; A &gt; B and B
    ''' selected, the result is folder "A\B" with W's id and name. The node must not be Nothing,
    ''' because its Parent is read straight away.
    ''' </summary>
    Private Sub ImportfromCSVSetup(selectedNode As TreeNode, bolShowSelectedTab As Boolean)
        'when right-clicking, use that node, otherwise current node
        Dim workspaceid As String = ""
        Dim workspacename As String = ""
        Dim workspacefolder As String = ""
        Dim currentNode As TreeNode = selectedNode

        ' A parent-less node is treated as the workspace itself; the loop below does not run, so
        ' the folder stays empty.
        If IsNothing(currentNode.Parent) Then
            'dealing with an orphaned folder, probably imported subfolder, so use workspace tag for workspace id and workspace text for foldername - treat root folder like subfolder
            workspacename = currentNode.Text
            workspaceid = currentNode.Tag
        End If
        Do Until currentNode.Parent Is Nothing
            ' If the starting node is itself a workspace that has a parent, its values are taken
            ' here on the first pass, and the folder path stays empty.
            If currentNode.ImageKey = "workspace" Then
                'we've reached the workspace root, stop and grab the values
                workspaceid = currentNode.Tag
                workspacename = currentNode.Text
                Exit Do
            Else
                If workspacefolder = "" Then
                    workspacefolder = currentNode.Text
                Else
                    workspacefolder = currentNode.Text & "\" & workspacefolder
                End If
                currentNode = currentNode.Parent
                ' Checking the new current node right after moving up catches a workspace that is
                ' a tree root, because the loop condition ends the walk before another pass could
                ' test it.
                If currentNode.ImageKey = "workspace" Then
                    workspacename = currentNode.Text
                    workspaceid = currentNode.Tag
                End If
            End If
        Loop

        'update the import from csv screen and display it
        Select Case selectedNode.SelectedImageKey
            ' Only folder, workspace and tab nodes fill the workspace fields. Every other key,
            ' including the container keys listed here, just selects the metadata-workspaces
            ' option and leaves any earlier labels untouched. The match uses SelectedImageKey,
            ' while the walk above uses ImageKey.
            Case "mymatters"
                rbCSVImportIntoMetadataWorkspaces.Checked = True
            Case "recentmatters"
                rbCSVImportIntoMetadataWorkspaces.Checked = True
            Case "myfavorites"
                rbCSVImportIntoMetadataWorkspaces.Checked = True
            Case "folder"
                lblWorkspaceID.Text = workspaceid
                lblWorkspaceName.Text = workspacename
                txtWorkspaceFolder.Text = workspacefolder
                rbCSVImportIntoWorkspace.Checked = True
                ' The flag lets callers fill in the fields without switching the visible tab.
                If bolShowSelectedTab Then TabControl1.SelectedTab = tabImportCSV
            Case "workspace"
                lblWorkspaceID.Text = workspaceid
                lblWorkspaceName.Text = workspacename
                txtWorkspaceFolder.Text = workspacefolder
                rbCSVImportIntoWorkspace.Checked = True
                If bolShowSelectedTab Then TabControl1.SelectedTab = tabImportCSV
            Case "tab"
                lblWorkspaceID.Text = workspaceid
                lblWorkspaceName.Text = workspacename
                txtWorkspaceFolder.Text = workspacefolder
                rbCSVImportIntoWorkspace.Checked = True
                If bolShowSelectedTab Then TabControl1.SelectedTab = tabImportCSV
            Case "subscriptions"
                rbCSVImportIntoMetadataWorkspaces.Checked = True
            Case "subscription"
                rbCSVImportIntoMetadataWorkspaces.Checked = True
            Case Else
                rbCSVImportIntoMetadataWorkspaces.Checked = True
        End Select

    End Sub

    ''' <summary>
    ''' Has no Handles clause in this file. It passes the workspace tree's current selection and
    ''' asks for the import tab to be shown.
    ''' </summary>
    Private Sub ImportFromCSVToolStripMenuItem_Click(sender As Object, e As EventArgs)
        'send the currently selected node
        ImportfromCSVSetup(Me.tvMyMatters.SelectedNode, True)
    End Sub

    ''' <summary>
    ''' Search-tree version of the setup. Unlike ImportfromCSVSetup, it climbs all the way to the
    ''' root without checking image keys, so the root node always supplies the workspace id and
    ''' name. It also always switches to the import tab.
    ''' </summary>
    Private Sub ImportFromCSVToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ImportFromCSVToolStripMenuItem1.Click
        'workspace setup in search
        Dim workspaceid As String = ""
        Dim workspacename As String = ""
        Dim workspacefolder As String = ""
        Dim selectedNode As TreeNode
        selectedNode = Me.tvSearch.SelectedNode
        If selectedNode Is Nothing Then Exit Sub

        SaveSettings()

        'get workspacefolder
        Do Until selectedNode.Parent Is Nothing
            ' Builds the path from the selected node upward. For example, root R > X > Y with Y
            ' selected gives "X\Y"; selecting R itself leaves the folder empty.
            If workspacefolder = "" Then
                workspacefolder = selectedNode.Text
            Else
                workspacefolder = selectedNode.Text & "\" & workspacefolder
            End If
            selectedNode = selectedNode.Parent
        Loop
        workspaceid = selectedNode.Tag
        workspacename = selectedNode.Text

        ' The tree's SelectedNode is read again here because the selectedNode variable now points
        ' at the root.
        Select Case Me.tvSearch.SelectedNode.SelectedImageKey

            Case "folder"
                lblWorkspaceID.Text = workspaceid
                lblWorkspaceName.Text = workspacename
                txtWorkspaceFolder.Text = workspacefolder
                rbCSVImportIntoWorkspace.Checked = True
                TabControl1.SelectedTab = tabImportCSV
            Case "workspace"
                lblWorkspaceID.Text = workspaceid
                lblWorkspaceName.Text = workspacename
                txtWorkspaceFolder.Text = workspacefolder
                rbCSVImportIntoWorkspace.Checked = True
                TabControl1.SelectedTab = tabImportCSV
            Case "tab"
                lblWorkspaceID.Text = workspaceid
                lblWorkspaceName.Text = workspacename
                txtWorkspaceFolder.Text = workspacefolder
                rbCSVImportIntoWorkspace.Checked = True
                TabControl1.SelectedTab = tabImportCSV
            Case Else
                rbCSVImportIntoMetadataWorkspaces.Checked = True
        End Select

    End Sub

    ''' <summary>
    ''' Rebuilds both submenus each time the menu opens, so names saved since the last opening
    ''' appear. Load entries call OpenFolderMappingsList_Click and save entries call
    ''' SaveFolderMappings_Click; both read the saved list name from the clicked item's text. Any
    ''' exception is swallowed, which can leave a submenu partly built.
    ''' </summary>
    Private Sub ctmFolderMappings_Opening(sender As Object, e As CancelEventArgs) Handles ctmFolderMappings.Opening
        Dim rkey As Microsoft.Win32.RegistryKey
        Dim skey As String
        Dim mappinglist As ToolStripItem
        Dim hndlerLoadList As EventHandler = AddressOf OpenFolderMappingsList_Click
        Dim hndlerSaveList As EventHandler = AddressOf SaveFolderMappings_Click

        Try
            ' Clearing first stops the names from piling up again on every opening.
            LoadFolderMappingsToolStripMenuItem.DropDownItems.Clear()
                rkey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Folder Mappings")
                ' When no mapping has been saved yet the key is absent, and the load submenu stays
                ' empty.
                If rkey IsNot Nothing Then
                    For Each skey In rkey.GetSubKeyNames
                        mappinglist = LoadFolderMappingsToolStripMenuItem.DropDown.Items.Add(skey, Nothing, hndlerLoadList)
                    Next
                    rkey.Close()
                End If

                SaveFolderMappingsToolStripMenuItem.DropDownItems.Clear()
            ' This exact caption is what SaveFolderMappings_Click compares against to tell "new"
            ' apart from overwriting an existing list.
            SaveFolderMappingsToolStripMenuItem.DropDownItems.Add("Save as new folder mapping", Nothing, hndlerSaveList)
                rkey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Folder Mappings")
                If rkey IsNot Nothing Then
                    For Each skey In rkey.GetSubKeyNames
                        mappinglist = SaveFolderMappingsToolStripMenuItem.DropDown.Items.Add(skey, Nothing, hndlerSaveList)
                    Next
                    rkey.Close()
                End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Loads the mapping list named by the clicked menu item's text, reached through late binding
    ''' on sender. Each registry value holds "source|target" and becomes one row of
    ''' lvCSVFolderMappings. The list is cleared only when the named key exists.
    ''' </summary>
    Private Sub OpenFolderMappingsList_Click(sender As Object, e As EventArgs)
        Dim rkey As Microsoft.Win32.RegistryKey
        Dim mappings As String
        Dim key As String
        Dim sourcefolder As String
        Dim targetfolder As String
        Dim folderitem As ListViewItem
        Try
            rkey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Folder Mappings\" & sender.text)
            If rkey IsNot Nothing Then
                'first, clear existing mappings
                lvCSVFolderMappings.Items.Clear()
                For Each key In rkey.GetValueNames
                    mappings = rkey.GetValue(key)
                    ' Empty values are skipped. A value with no "|" makes the (1) index throw; the
                    ' catch then ends the loading, keeping the rows added so far.
                    If mappings <> "" Then
                        ' For example, "C:\in|Docs\out" gives source "C:\in" and target
                        ' "Docs\out"; any third segment is ignored.
                        sourcefolder = mappings.Split("|")(0)
                        targetfolder = mappings.Split("|")(1)
                        folderitem = lvCSVFolderMappings.Items.Add(sourcefolder)
                        folderitem.SubItems.Add(targetfolder)
                    End If
                Next
                rkey.Close()
            End If
        Catch ex As Exception
            'fail silently
        End Try
    End Sub

    ''' <summary>
    ''' Routes the fixed caption to SaveNewFolderMapping; any other caption is treated as the name
    ''' of an existing list to overwrite after a Yes/No prompt.
    ''' </summary>
    Private Sub SaveFolderMappings_Click(sender As Object, e As EventArgs)
        Dim rkey As Microsoft.Win32.RegistryKey
        Dim li As ListViewItem
        Dim counter As Integer = 0

        Try
            If sender.text = "Save as new folder mapping" Then
                SaveNewFolderMapping()
            Else
                If MessageBox.Show("Overwrite existing saved list " & sender.text & "?", "Save export list", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                    rkey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Folder Mappings\" & sender.text)
                    ' Deleting the key before recreating it removes stale numbered values. If a
                    ' 5-row list is overwritten with 3 rows, values "4" and "5" would otherwise
                    ' remain and reload as extra rows.
                    If rkey IsNot Nothing Then My.Computer.Registry.CurrentUser.DeleteSubKey("Software\TorneFen\MisaTor\Folder Mappings\" & sender.text)
                    rkey = My.Computer.Registry.CurrentUser.CreateSubKey("Software\TorneFen\MisaTor\Folder Mappings\" & sender.text)
                    For Each li In lvCSVFolderMappings.Items
                        ' Value names run "1", "2", ... in list order, one per row.
                        counter += 1
                        ' Each row needs a second column, because SubItems(1) is read directly.
                        rkey.SetValue(counter.ToString, li.Text & "|" & li.SubItems(1).Text)
                    Next
                    rkey.Close()
                End If
            End If
        Catch ex As Exception
            'fail
        End Try
    End Sub

    ''' <summary>
    ''' Asks for a list name and writes the current folder mappings under it. An empty entry or a
    ''' cancelled InputBox returns "", and nothing is saved. An existing list with the same name is
    ''' replaced without confirmation, using the same delete-and-recreate steps as the overwrite
    ''' path.
    ''' </summary>
    Private Sub SaveNewFolderMapping()
        Dim rkey As Microsoft.Win32.RegistryKey
        Dim li As ListViewItem
        Dim strListName As String = InputBox("Save Folder Mapping as : ")
        Dim counter As Integer = 0

        Try
            If strListName <> "" Then
                ' Makes sure the parent mappings key exists before the named subkey is handled.
                rkey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Folder Mappings")
                If rkey Is Nothing Then
                    rkey = My.Computer.Registry.CurrentUser.CreateSubKey("Software\TorneFen\MisaTor\Folder Mappings")
                End If
                rkey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Folder Mappings\" & strListName)
                If rkey IsNot Nothing Then My.Computer.Registry.CurrentUser.DeleteSubKey("Software\TorneFen\MisaTor\Folder Mappings\" & strListName)
                rkey = My.Computer.Registry.CurrentUser.CreateSubKey("Software\TorneFen\MisaTor\Folder Mappings\" & strListName)
                For Each li In lvCSVFolderMappings.Items
                    counter += 1
                    rkey.SetValue(counter.ToString, li.Text & "|" & li.SubItems(1).Text)
                Next
                rkey.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Clears the whole box as soon as its text is not numeric; for example, typing "12a" empties
    ''' it. IsNumeric still accepts values like "1.5" or "-3". The value is later read with CInt
    ''' when exporting.
    ''' </summary>
    Private Sub txtBatchSize_TextChanged(sender As Object, e As EventArgs) Handles txtBatchSize.TextChanged
        'check if only numbers are entered
        If Not (IsNumeric(txtBatchSize.Text)) Then
            txtBatchSize.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Same whole-box clearing rule as the batch-size field.
    ''' </summary>
    Private Sub txtTimeout_TextChanged(sender As Object, e As EventArgs) Handles txtTimeout.TextChanged
        'check if only numbers are entered
        If Not (IsNumeric(txtTimeout.Text)) Then
            txtTimeout.Clear()
        End If
    End Sub


    Private Sub SaveToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveToolStripMenuItem.Click
        SaveCSVFieldMappings()
    End Sub

    ''' <summary>
    ''' Serialises lvCSVImportFieldMappings into one comma-separated string, one entry per row in
    ''' list order. Each mapped row is written as "column1|Tag|column2|column3". A row with an empty
    ''' column 1 is written as "&lt;SKIP&gt;|||". For example, two rows, the second unmapped, give
    ''' "A|t|B|C,&lt;SKIP&gt;|||". Loading matches entries to rows by position only.
    ''' </summary>
    Private Sub SaveCSVFieldMappings()
        Dim rkey As Microsoft.Win32.RegistryKey
        Dim strMetadataSetting As String = ""

        If MessageBox.Show("This will overwrite existing saved setting, OK to continue?", "Save CSV field settings", MessageBoxButtons.YesNo) = DialogResult.Yes Then
            rkey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, writable:=True)
        ' If the settings key does not exist, nothing is written even after the user confirms.
        If (rkey IsNot Nothing) Then
                For Each li As ListViewItem In lvCSVImportFieldMappings.Items
                    If li.SubItems(1).Text <> "" Then
                        If strMetadataSetting = "" Then
                            strMetadataSetting = li.SubItems(1).Text + "|" + li.Tag + "|" + li.SubItems(2).Text + "|" + li.SubItems(3).Text
                        Else
                            ' Cell text containing "," or "|" adds separators, so on load the
                            ' fields of that row and every later row shift.
                            strMetadataSetting = strMetadataSetting + "," + li.SubItems(1).Text + "|" + li.Tag + "|" + li.SubItems(2).Text + "|" + li.SubItems(3).Text
                        End If
                    Else
                        If strMetadataSetting = "" Then
                            strMetadataSetting = li.SubItems(1).Text & "<SKIP>|||"
                        Else
                            strMetadataSetting = strMetadataSetting & "," & li.SubItems(1).Text & "<SKIP>|||"
                        End If
                    End If
                Next
            rkey.SetValue("CSVFieldMappings", strMetadataSetting)
            rkey.Close()
        End If
        End If
    End Sub

    Private Sub LoadToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LoadToolStripMenuItem.Click
        LoadCSVFieldMappings()
    End Sub

    ''' <summary>
    ''' Restores the string written by SaveCSVFieldMappings, giving entry i to row i. Splitting a
    ''' skipped entry "&lt;SKIP&gt;|||" gives "&lt;SKIP&gt;" and three empty fields, so column 1
    ''' then shows "&lt;SKIP&gt;". On the next save that row counts as mapped.
    ''' </summary>
    Private Sub LoadCSVFieldMappings()
        Dim rkey As Microsoft.Win32.RegistryKey
        Dim strMetadataSetting As String = ""
        Dim arrMetadataFields() As String
        Dim arrFieldDetail() As String
        Dim i As Integer = 0
        rkey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, writable:=False)
        If (rkey IsNot Nothing) Then
            strMetadataSetting = rkey.GetValue("CSVFieldMappings", "")
            If strMetadataSetting <> "" Then
                arrMetadataFields = strMetadataSetting.Split(",") 'Each document class / field setting
                For Each li As ListViewItem In lvCSVImportFieldMappings.Items
                    Try
                        ' With fewer stored entries than rows, the index throws. The catch leaves
                        ' that row and every later row unchanged, and i does not advance. Stored
                        ' entries beyond the row count are ignored.
                        arrFieldDetail = arrMetadataFields(i).Split("|") 'Each field setting
                        li.SubItems(1).Text = arrFieldDetail(0)
                        li.Tag = arrFieldDetail(1)
                        ' The count checks let entries with only two fields load without touching
                        ' columns 2 and 3.
                        If arrFieldDetail.Count > 2 Then li.SubItems(2).Text = arrFieldDetail(2)
                        If arrFieldDetail.Count > 3 Then li.SubItems(3).Text = arrFieldDetail(3)
                        i = i + 1
                    Catch ex As Exception

                    End Try
                Next
            End If
            rkey.Close()
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the subclass list only when a class is entered and a library is known, and clears
    ''' the subclass text so that a subclass of the previous class does not remain.
    ''' </summary>
    Private Sub cbDocClass_TextChanged(sender As Object, e As EventArgs) Handles cbDocClass.TextChanged
        If cbDocClass.Text <> "" And libraryid <> "" Then
            GetDocSubClasses(cbDocClass.Text)
            cbDocSubClass.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Fetches /libraries/{libraryid}/classes/{docclass}/subclasses from customerendpoint through
    ''' RestCall and lists each result's "id" in the subclass combo. The response is read through
    ''' late binding as a JSON object with a "data" array. Failures are swallowed, leaving the combo
    ''' as it is at that point.
    ''' </summary>
    Private Sub GetDocSubClasses(docclass As String)
        Dim response As Object 'Newtonsoft.Json.Linq.JObject
        Dim directcall As String

        Try
            'retrieve document subclasses
            If cbDocClass.Text <> "" And libraryid <> "" Then
                directcall = customerendpoint & "/libraries/" & libraryid & "/classes/" & docclass & "/subclasses"
                response = RestCall(directcall, "GET", "")
                ' The items are cleared before the response is checked, so a Nothing response or
                ' one without "data" leaves an empty list.
                cbDocSubClass.Items.Clear()
                If response IsNot Nothing Then
                    If response.containskey("data") Then
                        response = response("data")
                        If response.length > 0 Then
                            For Each result In response
                                cbDocSubClass.Items.Add(result("id"))
                            Next
                        Else
                            cbDocSubClass.Items.Clear()
                            cbDocSubClass.Text = ""
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            'can't find document subclass
        End Try
    End Sub

    ''' <summary>
    ''' Opens the license request form with the client domain already filled in.
    ''' </summary>
    Private Sub EmailRequestForLicenseToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EmailRequestForLicenseToolStripMenuItem.Click
        Dim frmRequest As LicenseRequest = New LicenseRequest
        frmRequest.lblDomain.Text = clientdomain
        frmRequest.ShowDialog()
    End Sub

    ''' <summary>
    ''' Has no Handles clause in this file; otherwise it is identical to the handler below.
    ''' bolJustSize makes ExportFromHere size the export instead of writing it. The flag is left
    ''' True afterwards, which is why btnExportSearch resets it.
    ''' </summary>
    Private Sub CalculateSizeToolStripMenuItem_Click(sender As Object, e As EventArgs)
        EnableCommands(False)
        bolJustSize = True
        ExportFromHere(sender)
        EnableCommands(True)
    End Sub

    Private Sub CalculateExportSizeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CalculateExportSizeToolStripMenuItem.Click
        EnableCommands(False)
        bolJustSize = True
        ExportFromHere(sender)
        EnableCommands(True)
    End Sub

    ''' <summary>
    ''' Only workspace nodes in the search tree can be added. The workspace tree is reloaded only
    ''' when the dialog was not cancelled.
    ''' </summary>
    Private Sub AddToMyMattersToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AddToMyMattersToolStripMenuItem.Click
        Dim frmMM As frmMyMatters = New frmMyMatters
        If tvSearch.SelectedNode IsNot Nothing Then
            If tvSearch.SelectedNode.ImageKey = "workspace" Then
                frmMM.libraryid = libraryid
                frmMM.userid = userid
                frmMM.wsid = CStr(tvSearch.SelectedNode.Tag)
                frmMM.wsname = tvSearch.SelectedNode.Text
                frmMM.ShowDialog()
                If frmMM.cancelled = False Then
                    'refresh the mymatters tv to show the latest favorites
                    ShowWorkspaceTree()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the download page through the shell, which for a web address launches the default
    ''' browser.
    ''' </summary>
    Private Sub tsmiNewerVersion_Click(sender As Object, e As EventArgs) Handles tsmiNewerVersion.Click
        Dim urlpage As String
        urlpage = "https://www.vendor.example/downloads"
        Process.Start(urlpage)
    End Sub



    ''' <summary>
    ''' When the typed author fails ValidateMetadata against the "users" list, the field is cleared
    ''' when focus leaves it.
    ''' </summary>
    Private Sub cbAuthor_Leave(sender As Object, e As EventArgs) Handles cbAuthor.Leave
        'tests to see if selected author exists
        If Not ValidateMetadata(False, "users", Me.cbAuthor.Text, libraryid) Then
            cbAuthor.Text = ""
        End If
    End Sub

    Private Sub cbDocClass_Leave(sender As Object, e As EventArgs) Handles cbDocClass.Leave
        'tests to see if selected cdoc class exists
        If Not ValidateMetadata(False, "classes", Me.cbDocClass.Text, libraryid) Then
            cbDocClass.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' The lookup path is built from the current class text, so a subclass is checked only against
    ''' the class entered at that moment.
    ''' </summary>
    Private Sub cbDocSubClass_Leave(sender As Object, e As EventArgs) Handles cbDocSubClass.Leave
        'tests to see if selected sub class exists
        If Not ValidateMetadata(False, "classes/" & Me.cbDocClass.Text & "/subclasses", Me.cbDocSubClass.Text, libraryid) Then
            cbDocSubClass.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Exports every top-level node of the search tree as a workspace into txtExportTo, then writes
    ''' the same summary to the log and to the progress list. A red server status label is taken to
    ''' mean there is no connection.
    ''' </summary>
    Private Sub btnExportSearch_Click(sender As Object, e As EventArgs) Handles btnExportSearch.Click
        ' The size-calculation handlers leave this flag True, so it is reset here before a real
        ' export.
        bolJustSize = False 'make sure calculating true size
        ResetExceptions()
        If Me.tsslServer.ForeColor = Color.Red Then
            MessageBox.Show("Please connect to an weldaVo system first")
        Else
            ' Exiting here happens before the commands are disabled, so nothing needs restoring.
            If txtExportTo.Text = "" Then
                MessageBox.Show("Please select an export location first")
                Exit Sub
            End If
            reportfilename = txtExportTo.Text & "\index.html"

            EnableCommands(False)
            bolProcessing = True
            btnStopExport.Visible = True

            exportedfolders.Clear()
            WriteLog(bolLog, "Timeout set to " & txtTimeout.Text)

            ' Without either license, doclimitexport keeps whatever value it already had. CInt
            ' rounds half to even, so "2.5" becomes 2.
            If bolLicensedExport Or bolLicensedExportPro Then
                'set the export limit on basic
                doclimitexport = CInt(Me.txtBatchSize.Text)
            End If
            lvProgress.Items.Clear()
            TabControl1.SelectedTab = tabProgress
            SetProgressView("Messages")

            SaveMetadataSettings()
            If chkMetadata.Checked And chkHeader.Checked Then
                WriteMetadataHeader()
            End If

            ' These totals feed the summary below, so they are zeroed before the loop.
            totalsize = 0
            totalexporteddocs = 0
            totalduplicatedocs = 0

            WriteReportStart(reportfilename, "Export from Workspace Search")
            'export each node in selected list
            Dim oProcessWatch As New Stopwatch
            oProcessWatch.Start()

            Dim li As ListViewItem
            ' bolProcessing is checked before each top-level node, so once it turns False the
            ' remaining workspaces are skipped.
            For Each n As TreeNode In tvSearch.Nodes
                If bolProcessing Then
                    ExportFolder(n.Tag, n.Text, txtExportTo.Text, txtExportTo.Text, True, False, "workspace")
                Else
                    Exit For
                End If
            Next

            ' bolProcessing still being True means the loop ran to the end; it is cleared here so
            ' that both outcomes end with it False.
            If bolProcessing = False Then
                li = lvProgress.Items.Add("Export manually stopped")
                li.EnsureVisible()
                li.ForeColor = Color.LightCoral
                WriteLog(bolLog, "Export manually stopped")
            Else
                bolProcessing = False
                WriteLog(bolLog, "Export Finished")

                li = lvProgress.Items.Add("Export Finished")
                li.EnsureVisible()
                li.ForeColor = Color.LightCoral
            End If

            oProcessWatch.Stop()
            WriteReportEnd(reportfilename)

            'write out export results
            WriteLog(bolLog, "***************** Export Summary *****************")
            If bolJustSize = False Then
                WriteLog(bolLog, "Number of docs exported: " & totalexporteddocs.ToString)
                WriteLog(bolLog, "Number of duplicate docs: " & totalduplicatedocs.ToString)
            Else
                WriteLog(bolLog, "Number of docs: " & totalexporteddocs.ToString)
            End If
            ' Uses MB below 1000 MB and GB from there up. For example, 5,242,880 bytes shows as 5
            ' MB, and 1,572,864,000 bytes (1500 MB) shows as 1.46 GB.
            If totalsize / 1024 / 1024 < 1000 Then
                WriteLog(bolLog, "Size of export: " & (Math.Round((totalsize / 1024 / 1024), 2)).ToString & " MB")
            Else
                'show gb if more the 999MB
                WriteLog(bolLog, "Size of export: " & (Math.Round((totalsize / 1024 / 1024 / 1024), 2)).ToString & " GB")
            End If
            ' Timing lines appear only for real exports. For example, 12,000 ms for 48 docs gives
            ' 12 s and an average of 0.25 s per doc; with zero docs the average is left out, so
            ' there is no division by zero.
            If bolJustSize = False Then WriteLog(bolLog, "Time for export (s): " & (Math.Round((oProcessWatch.ElapsedMilliseconds / 1000), 3)).ToString)
            If bolJustSize = False Then
                If totalexporteddocs > 0 Then
                    WriteLog(bolLog, "Average export time per doc (s): " & (Math.Round(((oProcessWatch.ElapsedMilliseconds / 1000) / totalexporteddocs), 3)).ToString)
                End If
            End If
            WriteLog(bolLog, "**************************************************")

            'update progress window
            li = lvProgress.Items.Add("***************** Export Summary *****************")
            ' Repeats the log summary in the progress list so the user sees it on screen.
            If bolJustSize = False Then
                li = lvProgress.Items.Add("Number of docs exported: " & totalexporteddocs.ToString)
                li = lvProgress.Items.Add("Number of duplicate docs: " & totalduplicatedocs.ToString)
            Else
                li = lvProgress.Items.Add("Number of docs: " & totalexporteddocs.ToString)
            End If
            If totalsize / 1024 / 1024 < 1000 Then
                li = lvProgress.Items.Add("Size of export: " & (Math.Round((totalsize / 1024 / 1024), 2)).ToString & " MB")
            Else
                'show gb if more the 999MB
                li = lvProgress.Items.Add("Size of export: " & (Math.Round((totalsize / 1024 / 1024 / 1024), 2)).ToString & " GB")
            End If
            If bolJustSize = False Then li = lvProgress.Items.Add("Time for export (s): " & (Math.Round((oProcessWatch.ElapsedMilliseconds / 1000), 3)).ToString)
            If bolJustSize = False Then
                If totalexporteddocs > 0 Then
                    li = lvProgress.Items.Add("Average export time per doc (s): " & (Math.Round(((oProcessWatch.ElapsedMilliseconds / 1000) / totalexporteddocs), 3)).ToString)
                End If
            End If
            ' li holds the last row added, so the progress list scrolls to the end of the summary.
            li.EnsureVisible()
        End If

        ' Runs on the not-connected path as well, so the commands end up enabled and the stop
        ' button hidden in every case.
        EnableCommands(True)
        bolProcessing = False
        btnStopExport.Visible = False
    End Sub
End Class
