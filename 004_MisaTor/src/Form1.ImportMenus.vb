' Handles the import, lookup and export-list actions of the main form. Tree context-menu handlers
' read the selected node's Tag, Text and image key and pass folder-like nodes to ImportHere.
' Double-clicking a node in the search tree turns those menu items on or off using
' FolderAccessAllowed checks. Combo box key and drop-down events query the library's REST
' endpoints through RestCall and refill the boxes with the returned ids, and ValidateMetadata and
' ValidateCustom use the same call to confirm a single value. Settings and named export lists are
' kept in the current user's registry hive, and closing the form saves autocomplete history, logs
' out and stops the calculation thread.
Option Compare Text

Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Threading
Imports System.Threading.Thread
Imports System.Web
Imports System.Web.UI
Imports System.Security
Imports Newtonsoft.Json
Imports iwTo
Imports iwHost
Imports SharpCompress
Imports Microsoft.WindowsAPICodePack.Shell

Imports IWInterfaces
Imports IWInterfaces.Classes

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Assumes a node is selected in tvMyMatters; its Tag is read as the item id. Option Compare
    ''' Text makes this Select Case ignore case. Only folder nodes accept a file import; every other
    ''' listed key exits, and an unlisted key also falls through with no action.
    ''' </summary>
    Private Sub ImportFilesToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim nodeid As String = tvMyMatters.SelectedNode.Tag
        Dim nodename As String = tvMyMatters.SelectedNode.Text
        Dim nodeimagekey As String = tvMyMatters.SelectedNode.SelectedImageKey
        Select Case nodeimagekey

            Case "mymatters"
                Exit Sub
            Case "recentmatters"
                Exit Sub
            Case "myfavorites"
                Exit Sub
            Case "folder"
                ImportHere(nodeid, nodename, False, tvMyMatters.SelectedNode.SelectedImageKey, "files")

            Case "workspace"
                Exit Sub
            Case "subscriptions"
                Exit Sub
            Case "subscription"
                Exit Sub
        End Select
    End Sub

    ''' <summary>
    ''' Same rules as the My Matters file import, but driven by the node selected in tvSearch.
    ''' </summary>
    Private Sub tsmiSearchImportFiles_Click(sender As Object, e As EventArgs) Handles tsmiSearchImportFiles.Click
        Dim nodeid As String = tvSearch.SelectedNode.Tag
        Dim nodename As String = tvSearch.SelectedNode.Text
        Dim nodeimagekey As String = tvSearch.SelectedNode.SelectedImageKey
        Select Case nodeimagekey

            Case "mymatters"
                Exit Sub
            Case "recentmatters"
                Exit Sub
            Case "myfavorites"
                Exit Sub
            Case "folder"
                ImportHere(nodeid, nodename, False, tvSearch.SelectedNode.SelectedImageKey, "files")

            Case "workspace"
                Exit Sub
            Case "subscriptions"
                Exit Sub
            Case "subscription"
                Exit Sub
        End Select
    End Sub

    ''' <summary>
    ''' Folder imports accept more node kinds than file imports: folder, tab and workspace nodes all
    ''' reach ImportHere with the "folders" mode, while root and subscription nodes exit.
    ''' </summary>
    Private Sub ImportFoldersToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim nodeid As String = tvMyMatters.SelectedNode.Tag
        Dim nodename As String = tvMyMatters.SelectedNode.Text
        Dim nodeimagekey As String = tvMyMatters.SelectedNode.SelectedImageKey
        Select Case nodeimagekey

            Case "mymatters"
                Exit Sub
            Case "recentmatters"
                Exit Sub
            Case "myfavorites"
                Exit Sub
            Case "folder", "tab", "workspace"
                ImportHere(nodeid, nodename, False, tvMyMatters.SelectedNode.SelectedImageKey, "folders")
            Case "subscriptions"
                Exit Sub
            Case "subscription"
                Exit Sub
        End Select

    End Sub

    ''' <summary>
    ''' Same as the My Matters folder import, but for the search tree.
    ''' </summary>
    Private Sub tsmiSearchImportFolders_Click(sender As Object, e As EventArgs) Handles tsmiSearchImportFolders.Click
        Dim nodeid As String = tvSearch.SelectedNode.Tag
        Dim nodename As String = tvSearch.SelectedNode.Text
        Dim nodeimagekey As String = tvSearch.SelectedNode.SelectedImageKey
        Select Case nodeimagekey

            Case "mymatters"
                Exit Sub
            Case "recentmatters"
                Exit Sub
            Case "myfavorites"
                Exit Sub
            Case "folder", "tab", "workspace"
                ImportHere(nodeid, nodename, False, tvSearch.SelectedNode.SelectedImageKey, "folders")
            Case "subscriptions"
                Exit Sub
            Case "subscription"
                Exit Sub
        End Select

    End Sub

    ''' <summary>
    ''' Each key release reruns the class search with the current text, so the list follows what the
    ''' user has typed so far.
    ''' </summary>
    Private Sub cbDocClass_KeyUp(sender As Object, e As KeyEventArgs) Handles cbDocClass.KeyUp
        SearchDocClasses(cbDocClass.Text, cbDocClass)

        ' Placing the caret at the end with no selection lets the next keystroke add to the text
        ' after the items are refilled. This is skipped when the box is empty, because there is
        ' nothing to move past.
        If Not cbDocClass.Text = "" Then
            cbDocClass.Select(cbDocClass.Text.Length, 0)
        End If

    End Sub

    ''' <summary>
    ''' Same as the class box, but for the e-mail document class list; SearchDocClasses is told
    ''' which combo box to fill.
    ''' </summary>
    Private Sub cbEmailDocClass_KeyUp(sender As Object, e As KeyEventArgs) Handles cbEmailDocClass.KeyUp
        SearchDocClasses(cbEmailDocClass.Text, cbEmailDocClass)

        If Not cbEmailDocClass.Text = "" Then
            cbEmailDocClass.Select(cbEmailDocClass.Text.Length, 0)
        End If

    End Sub
    ''' <summary>
    ''' Author lookups go to SearchUsers, which always fills cbAuthor itself rather than taking a
    ''' target box.
    ''' </summary>
    Private Sub cbAuthor_KeyUp(sender As Object, e As KeyEventArgs) Handles cbAuthor.KeyUp
        SearchUsers(cbAuthor.Text)

        If Not cbAuthor.Text = "" Then
            cbAuthor.Select(cbAuthor.Text.Length, 0)
        End If

    End Sub

    ''' <summary>
    ''' Queries the current library's document classes that match s, up to 250 results, and replaces
    ''' cb's items with the id of each result.
    ''' </summary>
    Private Sub SearchDocClasses(s As String, cb As ComboBox)
        Dim endpoint As String = ""
        Dim restresult As Object
        Try
            ' The search text is URL-encoded so spaces and symbols survive in the query string;
            ' for s = "a b" the query becomes query=a+b.
            endpoint = customerendpoint & "/libraries/" & libraryid & "/classes?query=" & HttpUtility.UrlEncode(s) & "&limit=250"
            restresult = RestCall(endpoint, "GET", "")
            ' Clearing happens only after RestCall returns, so if the call throws, the catch is
            ' reached first and the previous items stay. A Nothing result, or one without a data
            ' key, leaves the box empty.
            cb.Items.Clear()
            If Not restresult Is Nothing Then
                If restresult.containskey("data") Then
                    restresult = restresult("data")
                    ' The data value is enumerated late-bound, and each entry must expose an id
                    ' member.
                    For Each r In restresult
                        cb.Items.Add(r("id"))
                    Next
                End If
            End If

        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim linenumber As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            linenumber = linenumber.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in SearchDocClasses: Line number " & linenumber & " : " & ex.Message)
            WriteExceptionLog("ERROR: in SearchDocClasses: Line number " & linenumber & " : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Same pattern as SearchDocClasses but against the users endpoint, and it always fills
    ''' cbAuthor.
    ''' </summary>
    Private Sub SearchUsers(s As String)
        Dim endpoint As String = ""
        Dim restresult As Object
        Try
            endpoint = customerendpoint & "/libraries/" & libraryid & "/users?query=" & HttpUtility.UrlEncode(s) & "&limit=250"
            restresult = RestCall(endpoint, "GET", "")
            cbAuthor.Items.Clear()
            If Not restresult Is Nothing Then
                If restresult.containskey("data") Then
                    restresult = restresult("data")
                    For Each r In restresult
                        cbAuthor.Items.Add(r("id"))
                    Next
                End If
            End If

        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim linenumber As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            linenumber = linenumber.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in SearchUsers: Line number " & linenumber & " : " & ex.Message)
            WriteExceptionLog("ERROR: in SearchUsers: Line number " & linenumber & " : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Checks that id is a known value of the field collection in library db. It asks the server
    ''' for entries with that alias and scans them for a matching id. With bolTest set, a miss is
    ''' also shown in red in lvProgress and logged as a warning. Returns False on no match, on empty
    ''' data or on any exception.
    ''' </summary>
    Private Function ValidateMetadata(bolTest As Boolean, field As String, id As String, db As String) As Boolean
        Dim endpoint As String = ""
        Dim bolResult As Boolean = False
        Dim restresult As Object
        Dim lvc As ListViewItem
        Try
            ' field is used as a path segment and id as the alias query value, both exactly as
            ' given; for example, field "classes" and id "DOC" give
            ' /libraries/db/classes?alias=DOC.
            endpoint = customerendpoint & "/libraries/" & db & "/" & field & "?alias=" & id
            restresult = RestCall(endpoint, "GET", "")
            If Not restresult Is Nothing Then
                If restresult.containskey("data") Then
                    restresult = restresult("data")
                    For Each r In restresult
                        ' Under Option Compare Text this match ignores case, so "doc" equals
                        ' "DOC"; the loop stops at the first hit.
                        If (r("id") = id) Then
                            bolResult = True
                            Exit For
                        End If
                    Next
                End If
            End If
            ' An exception jumps to the catch and skips this block, so the warning appears only
            ' for a lookup that completed and found no match.
            If bolResult = False And bolTest = True Then
                lvc = lvProgress.Items.Add(field & " value " & id & " is invalid in database " & db)
                lvc.ForeColor = Color.Red
                WriteLog(bolLog, "METADATA WARNING: " & field & " value " & id & " is invalid in database " & db)
            End If

        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim linenumber As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            linenumber = linenumber.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in ValidateMetadata: Line number " & linenumber & " : " & ex.Message)
            WriteExceptionLog("ERROR: in ValidateMetadata: Line number " & linenumber & " : " & ex.Message)
        End Try
        Return bolResult
    End Function

    ''' <summary>
    ''' Confirms a single custom field value by fetching it directly by id, optionally limited to a
    ''' parent alias. Returns True only when the response's data object carries the same id.
    ''' </summary>
    Private Function ValidateCustom(customfield As String, customid As String, db As String, Optional parent As String = "") As Boolean
        Dim endpoint As String = ""
        Dim bolResult As Boolean = False
        Dim restresult As Object
        Try
            endpoint = customerendpoint & "/libraries/" & db & "/customs/" & customfield & "/" & customid
            ' An empty parent adds no query string. Otherwise, customfield "custom2", customid "X"
            ' and parent "P" give /customs/custom2/X?parent_alias=P.
            If Not parent = "" Then endpoint = endpoint & "?parent_alias=" & parent
            restresult = RestCall(endpoint, "GET", "")
            If Not restresult Is Nothing Then
                If restresult.containskey("data") Then
                    restresult = restresult("data")
                    ' Here data is a single object, not a list, so its id is compared directly,
                    ' again ignoring case.
                    If (restresult("id") = customid) Then bolResult = True
                End If
            End If
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim linenumber As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            linenumber = linenumber.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in ValidateCustom: Line number " & linenumber & " : " & ex.Message)
            WriteExceptionLog("ERROR: in ValidateCustom: Line number " & linenumber & " : " & ex.Message)
        End Try
        Return bolResult
    End Function

    ''' <summary>
    ''' Opening the author list refreshes it from the current text, so it shows a fresh search even
    ''' without a key press.
    ''' </summary>
    Private Sub cbAuthor_DropDown(sender As Object, e As EventArgs) Handles cbAuthor.DropDown
        SearchUsers(cbAuthor.Text)
    End Sub

    ''' <summary>
    ''' Keeps the single visible column of each list as wide as the control; the count check avoids
    ''' indexing a list view that has no columns yet.
    ''' </summary>
    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        If lvProgress.Columns.Count > 0 Then
            lvProgress.Columns(0).Width = lvProgress.Width
        End If
        If lvMarkedForExport.Columns.Count > 0 Then
            lvMarkedForExport.Columns(0).Width = lvMarkedForExport.Width
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick the export folder, starting from the current one if set, and stores the
    ''' choice in the registry.
    ''' </summary>
    Private Sub btnExportLocation_Click_1(sender As Object, e As EventArgs) Handles btnExportLocation.Click

        Try

            If Not txtExportTo.Text = "" Then
                FolderBrowserDialog1.SelectedPath = txtExportTo.Text
            End If
            If FolderBrowserDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then

                txtExportTo.Text = FolderBrowserDialog1.SelectedPath
                Dim regKey As Microsoft.Win32.RegistryKey
                ' The key is opened for writing under the current user. If the key does not exist,
                ' the path still shows in txtExportTo but is not stored.
                regKey = My.Computer.Registry.CurrentUser.OpenSubKey(Form1.SOFTWARE_REG_ENTRY, True)
                If Not regKey Is Nothing Then
                    regKey.SetValue("LastExportLocation", txtExportTo.Text, Microsoft.Win32.RegistryValueKind.String)
                    regKey.Close()
                End If
            End If
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim linenumber As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            linenumber = linenumber.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in btnExportLocation_Click: Line number " & linenumber & " : " & ex.Message)
            WriteExceptionLog("ERROR: in btnExportLocation_Click: Line number " & linenumber & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sets whether the import menu items are enabled, according to what the server allows on the
    ''' double-clicked search node.
    ''' </summary>
    Private Sub tvSearch_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles tvSearch.NodeMouseDoubleClick

        Dim dbid As String = ""
        Dim endpoint As String = ""
        Try
            ' A right-button event also makes the clicked node the selected one, so later menu
            ' handlers that read SelectedNode act on it.
            If e.Button = System.Windows.Forms.MouseButtons.Right Then
                ' Select the clicked node
                tvSearch.SelectedNode = e.Node
            End If
            ' The library id is the Tag text before the first "!". A Tag of "LIB!123" gives "LIB",
            ' and a Tag without "!" is used whole.
            dbid = e.Node.Tag.Split("!")(0)
            ' Workspaces and tabs can only receive folders, so file import is turned off and
            ' folder import depends on add_folders. Folders check add_content and add_folders
            ' separately. Any other node disables both items.
            Select Case e.Node.ImageKey
                Case "workspace"
                    endpoint = "/libraries/" + dbid + "/workspaces/" + e.Node.Tag + "/operations"
                    ImportFilesToolStripMenuItem.Enabled = False
                    If FolderAccessAllowed(endpoint, e.Node.Tag, "add_folders") Then
                        ImportFoldersToolStripMenuItem.Enabled = True
                    Else
                        ImportFoldersToolStripMenuItem.Enabled = False
                    End If
                Case "tab"
                    endpoint = "/libraries/" + dbid + "/folders/" + e.Node.Tag + "/operations"
                    ImportFilesToolStripMenuItem.Enabled = False
                    If FolderAccessAllowed(endpoint, e.Node.Tag, "add_folders") Then
                        ImportFoldersToolStripMenuItem.Enabled = True
                    Else
                        ImportFoldersToolStripMenuItem.Enabled = False
                    End If
                Case "folder"
                    endpoint = "/libraries/" + dbid + "/folders/" + e.Node.Tag + "/operations"
                    If FolderAccessAllowed(endpoint, e.Node.Tag, "add_content") Then
                        ImportFilesToolStripMenuItem.Enabled = True
                    Else
                        ImportFilesToolStripMenuItem.Enabled = False
                    End If
                    If FolderAccessAllowed(endpoint, e.Node.Tag, "add_folders") Then
                        ImportFoldersToolStripMenuItem.Enabled = True
                    Else
                        ImportFoldersToolStripMenuItem.Enabled = False
                    End If
                Case Else
                    ImportFilesToolStripMenuItem.Enabled = False
                    ImportFoldersToolStripMenuItem.Enabled = False
            End Select

        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim linenumber As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            linenumber = linenumber.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in tvSearch_NodeMouseClick: Line number " & linenumber & " : " & ex.Message)
            WriteExceptionLog("ERROR: in tvSearch_NodeMouseClick: Line number " & linenumber & " : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Double-clicking the search tree hands the selected node to TreeDoubleClick; any exception is
    ''' logged rather than raised.
    ''' </summary>
    Private Sub tvSearch_DoubleClick(sender As Object, e As EventArgs) Handles tvSearch.DoubleClick
        Try
            Dim node As TreeNode = tvSearch.SelectedNode
            TreeDoubleClick(node)
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim linenumber As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            linenumber = linenumber.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in tvSearch_DoubleClick: Line number " & linenumber & " : " & ex.Message)
            WriteExceptionLog("ERROR: in tvSearch_DoubleClick: Line number " & linenumber & " : " & ex.Message)
        End Try
    End Sub

    Private Sub LogoutToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Logout()
    End Sub

    ''' <summary>
    ''' When the form closes, this saves autocomplete history, ends the session and stops background
    ''' work.
    ''' </summary>
    Private Sub Form1_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Dim serverurlhistory As String = ""
        Dim useridhistory As String = ""

        ' Joins the entries with "|". Sources "a" and "b" give "a|b", a single entry is stored
        ' alone, and an empty source stores an empty string.
        Dim s() As String = txtServerURL.AutoCompleteCustomSource.Cast(Of String).ToArray
        For Each d In s
            If serverurlhistory = "" Then serverurlhistory = d Else serverurlhistory = serverurlhistory & "|" & d
        Next

        Dim t() As String = txtweldaVoUserID.AutoCompleteCustomSource.Cast(Of String).ToArray
        For Each u In t
            If useridhistory = "" Then useridhistory = u Else useridhistory = useridhistory & "|" & u
        Next

        ' Registry failures are ignored so that the logout and thread shutdown below still run.
        Try
            Dim regKey As Microsoft.Win32.RegistryKey
            regKey = My.Computer.Registry.CurrentUser.OpenSubKey(Form1.SOFTWARE_REG_ENTRY, True)
            If Not regKey Is Nothing Then
                regKey.SetValue("ServerURLHistory", serverurlhistory, Microsoft.Win32.RegistryValueKind.String)
                regKey.SetValue("UserIDHistory", useridhistory, Microsoft.Win32.RegistryValueKind.String)
            End If

        Catch

        End Try
        Logout()

        ' Signals cancellation, then waits at most one second for calculationThread; if the thread
        ' is still running after that, closing goes on anyway.
        cancelCalculation = True
        If Not calculationThread Is Nothing AndAlso calculationThread.IsAlive Then calculationThread.Join(1000)


    End Sub

    ''' <summary>
    ''' Lets the user choose the CSV file used for search data; the chosen path only goes into
    ''' txtCSVFile, and any exception is discarded.
    ''' </summary>
    Private Sub btnCSVFile_Click(sender As Object, e As EventArgs) Handles btnCSVFile.Click
        Dim ofd As OpenFileDialog = New OpenFileDialog
        Try

            ofd.Title = "Select csv file with search data"
            ofd.Filter = "All files (*.*)|*.*|All files (*.*)|*.*"
            ' FilterIndex is one-based, so 2 selects the second of the two filter entries.
            ofd.FilterIndex = 2
            ofd.RestoreDirectory = True
            If ofd.ShowDialog() = DialogResult.OK Then
                txtCSVFile.Text = ofd.FileName
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Saves the current marked-for-export items as a named list in the user's registry, one value
    ''' per item.
    ''' </summary>
    Private Sub SaveNewList()
        Dim key As Microsoft.Win32.RegistryKey
        Dim itemsubkey As Microsoft.Win32.RegistryKey
        Dim items As ListViewItem
        Dim itemname As String = ""
        Dim i As Integer = 0

        ' InputBox returns an empty string on Cancel, so cancelling or entering nothing saves
        ' nothing.
        itemname = InputBox("Save Export List as : ", "")
        Try
            If Not itemname = "" Then
                ' Creates the parent key on first use so that the named list key can be created
                ' under it.
                key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Marked for Export")
                If key Is Nothing Then
                    key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\TorneFen\MisaTor\Marked for Export")
                End If
                key.Close()

                itemsubkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Marked for Export\" & itemname)
                ' An existing list with the same name is deleted before it is rewritten. Without
                ' this, saving 3 items over a 5-item list would leave stale values "4" and "5".
                If Not itemsubkey Is Nothing Then
                    itemsubkey.Close()
                    Microsoft.Win32.Registry.CurrentUser.DeleteSubKey("Software\TorneFen\MisaTor\Marked for Export\" & itemname)
                End If
                itemsubkey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\TorneFen\MisaTor\Marked for Export\" & itemname)
                For Each items In lvMarkedForExport.Items
                    ' Values are named by position starting at "1", and each holds
                    ' "ImageKey|Text|Tag", for example "folder|Contracts|LIB!123".
                    i = i + 1
                    itemsubkey.SetValue(i.ToString, items.ImageKey & "|" & items.Text & "|" & items.Tag)
                Next
                itemsubkey.Close()
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the Open, Delete and Save submenus each time the context menu opens, so they list
    ''' the saved lists currently in the registry.
    ''' </summary>
    Private Sub ctmMarkedforExport_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ctmMarkedforExport.Opening
        Dim key As Microsoft.Win32.RegistryKey
        Dim Str As String
        Dim itm As System.Windows.Forms.ToolStripItem
        Dim objOpenEvent As System.EventHandler = New System.EventHandler(AddressOf OpenMarkedList_Click)
        Dim objSaveEvent As System.EventHandler = New System.EventHandler(AddressOf SaveMarkedList_Click)
        Dim objDeleteEvent As System.EventHandler = New System.EventHandler(AddressOf DeleteMarkedList_Click)
        Try

            ' Clearing first stops entries from piling up when the menu is opened repeatedly.
            OpenSavedListToolStripMenuItem.DropDownItems.Clear()

            'If a key doesn't exist as a sub-key and you want to open it,it will return the value Nothing to the variable.
            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Marked for Export")
            If Not key Is Nothing Then
                For Each Str In key.GetSubKeyNames()
                    ' Each saved list name becomes a menu item wired to the one shared open
                    ' handler; deletion uses its own shared handler the same way.
                    itm = OpenSavedListToolStripMenuItem.DropDown.Items.Add(Str, Nothing, objOpenEvent)
                Next Str
                key.Close()
            End If

            DeleteSavedListToolStripMenuItem.DropDownItems.Clear()

            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Marked for Export")
            If Not key Is Nothing Then
                For Each Str In key.GetSubKeyNames()
                    itm = DeleteSavedListToolStripMenuItem.DropDown.Items.Add(Str, Nothing, objDeleteEvent)
                Next Str
                key.Close()
            End If
            SaveListToolStripMenuItem.DropDownItems.Clear()

            ' The fixed "Save as new list" entry comes first, followed by one entry per existing
            ' list, and all of them use the save handler.
            SaveListToolStripMenuItem.DropDownItems.Add("Save as new list", Nothing, objSaveEvent)

            key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Marked for Export")
            If Not key Is Nothing Then
                For Each Str In key.GetSubKeyNames()
                    itm = SaveListToolStripMenuItem.DropDown.Items.Add(Str, Nothing, objSaveEvent)
                Next Str
            End If
            key.Close()
        Catch ex As Exception
        End Try

    End Sub

End Class
