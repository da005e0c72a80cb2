' Lets the user pick a zip, 7z or tar archive, opens it with SharpCompress, checks whether its
' first file needs a password, and builds a folder-only tree of its entries in tvZIPFolders, then
' lists the files of the clicked folder in lvZipFiles. ImportFromZIP separately records the import
' target (ID, node type and a display label) from the selected matter-tree node. The methods share
' the Archive field, szArchivePath and the _ImgListFileType extension list, and szArchivePath must
' be set by SelectZipFile before FillTreeView or ShowZipFiles run. Both FillTreeView and
' ShowZipFiles call CloseArchive and then reopen the archive with the password from
' txtZIPPassword. Option Compare Text makes the = and <> string comparisons in this file
' case-insensitive, including the path match in ShowZipFiles.
Option Compare Text

Imports System.IO
Imports SharpCompress.Archives
Imports SharpCompress.Readers
Imports SharpCompress.Common

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Global Variables

    'Zip File


    'Unzip to folder
    Private Sub ImportFromZIPToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' The True argument makes ImportFromZIP also switch to the ZIP import tab.
        Dim objtvNode As TreeNode = tvMyMatters.SelectedNode
        ImportFromZIP(objtvNode, True)
    End Sub

    ''' <summary>
    ''' Errors are swallowed by the empty Catch, so a Nothing node leaves the import fields
    ''' unchanged.
    ''' </summary>
    Private Sub ImportFromZIP(selectedNode As TreeNode, selecttab As Boolean)
        'This is adding files from select ZIP import for single selected file
        Dim szID As String = ""
        ' Gets the text of the nearest ancestor whose ImageKey is "workspace", or the text of the
        ' root node.
        Dim szWKSName As String = ""
        ' Holds the node texts between the workspace and the selected node, joined with "\" and
        ' excluding the workspace.
        Dim szFolderTree As String = ""

        Try
            Dim objNodes As TreeNode = selectedNode
            szID = selectedNode.Tag

            ' A root node is its own workspace, so the loop below does not run and the label ends
            ' with a bare "\".
            If IsNothing(objNodes.Parent) Then
                szWKSName = objNodes.Text
            End If

            ' Walks up one level per pass, e.g. node "B" under "A" under workspace "W" builds "B",
            ' then "A\B", then stops at W, giving "Importing into W\A\B".
            Do While objNodes.Parent IsNot Nothing
                If objNodes.ImageKey = "workspace" Then
                    szWKSName = objNodes.Text
                    Exit Do
                End If
                If szFolderTree = "" Then
                    szFolderTree = objNodes.Text
                Else
                    szFolderTree = objNodes.Text & "\" & szFolderTree
                End If
                objNodes = objNodes.Parent
                If objNodes.ImageKey = "workspace" Then
                    szWKSName = objNodes.Text
                End If
            Loop

            ' Only folder, workspace and tab nodes become an import target; every other node type
            ' just checks rbCSVImportIntoMetadataWorkspaces.
            Select Case selectedNode.SelectedImageKey
                Case "mymatters"
                    rbCSVImportIntoMetadataWorkspaces.Checked = True

                Case "recentmatters"
                    rbCSVImportIntoMetadataWorkspaces.Checked = True

                Case "myfavorites"
                    rbCSVImportIntoMetadataWorkspaces.Checked = True

                Case "folder"
                    txtZipRootImportID.Text = szID
                    txtZipRootFolderType.Text = "folder"
                    lblImportZIPLocation.Text = "Importing into " & szWKSName & "\" & szFolderTree
                    If selecttab = True Then TabControl1.SelectedTab = TabImportFromZIP

                Case "workspace"
                    txtZipRootImportID.Text = szID
                    txtZipRootFolderType.Text = "workspace"
                    lblImportZIPLocation.Text = "Importing into " & szWKSName & "\" & szFolderTree
                    If selecttab = True Then TabControl1.SelectedTab = TabImportFromZIP

                Case "tab"
                    txtZipRootImportID.Text = szID
                    txtZipRootFolderType.Text = "tab"
                    lblImportZIPLocation.Text = "Importing into " & szWKSName & "\" & szFolderTree
                    If selecttab = True Then TabControl1.SelectedTab = TabImportFromZIP

                Case "subscriptions"
                    rbCSVImportIntoMetadataWorkspaces.Checked = True

                Case "subscription"
                    rbCSVImportIntoMetadataWorkspaces.Checked = True

                Case Else
                    rbCSVImportIntoMetadataWorkspaces.Checked = True

            End Select
        Catch ex As Exception
        End Try

    End Sub


    'Unzip entire ZIP
    Private Sub btnSelectZIPFile_Click(sender As Object, e As EventArgs) Handles btnSelectZIPFile.Click

        'Select the file
        SelectZipFile()

    End Sub

    Private Sub SelectZipFile()

        Dim dlg As New OpenFileDialog()

        ' The file list is cleared even if the dialog is cancelled.
        lvZipFiles.Items.Clear()
        Try
            dlg.Title = "Select zip file"
            dlg.DefaultExt = ".zip"
            dlg.Filter = "Supported Files (*.zip,*.7z,*.tar)|*.zip;*.7z;*.tar"
            dlg.FilterIndex = 2
            dlg.RestoreDirectory = True

            If dlg.ShowDialog() = DialogResult.OK Then
                txtZipFile.Text = dlg.FileName
                ' szArchivePath is the shared path that FillTreeView and ShowZipFiles reopen, so
                ' it must be set before the tree is filled.
                szArchivePath = dlg.FileName
                FillTreeView(tvZIPFolders)

            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Adds an extension only once, keeping _ImgListFileType unique so ListIcons fetches each icon
    ''' once.
    ''' </summary>
    Private Sub GetFileType(GetFrom As String, SearchIn As List(Of String))
        If Not SearchIn.Contains(GetFrom) Then
            SearchIn.Add(GetFrom)
            ' Files without an extension give an empty string, which is dropped again here so it
            ' never gets an icon entry.
            SearchIn.Remove(String.Empty)
        End If
    End Sub

    Private Sub ListIcons()
        For Each i As String In _ImgListFileType
            ' Under Option Compare Text an empty string also equals Nothing, so empty extensions
            ' are skipped.
            If i = Nothing Then Continue For
            With ImgLargeListView.Images
                ' Only the large list is checked, because both lists always receive the same key
                ' together below.
                If .ContainsKey(i) = False Then
                    ' When called off the UI thread, the image list updates are marshalled to the
                    ' form's thread through Invoke.
                    If Me.InvokeRequired Then
                        Me.Invoke(Sub() ImgListView.Images.Add(i, GetIcon.GetFileIcon(i, GetIcon.IconSize.SHGFI_SMALLICON)))
                        Me.Invoke(Sub() ImgLargeListView.Images.Add(i, GetIcon.GetFileIcon(i, GetIcon.IconSize.SHGFI_LARGEICON)))
                    Else
                        ImgListView.Images.Add(i, GetIcon.GetFileIcon(i, GetIcon.IconSize.SHGFI_SMALLICON))
                        ImgLargeListView.Images.Add(i, GetIcon.GetFileIcon(i, GetIcon.IconSize.SHGFI_LARGEICON))
                    End If
                End If
            End With
        Next

    End Sub

    ''' <summary>
    ''' Called before every ArchiveFactory.Open so the previous archive's file handle is released.
    ''' </summary>
    Private Sub CloseArchive()
        If Archive IsNot Nothing Then
            Archive.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Only the first non-directory entry is tested, and an archive with no files returns 0 because
    ''' ValidZIPStatus starts at 0.
    ''' </summary>
    Private Function IsZIPEncrypted(zipfile As String, password As String, ziparchive As IArchive) As Integer
        'Returns 0 if not encrypted
        '1 if password needed
        '2 if decoding works
        Dim ValidZIPStatus As Integer
        ' GetTempFileName creates an empty file that serves as the extraction target and is
        ' deleted afterwards on both paths.
        Dim sTempFilename As String = Path.GetTempFileName()
        Try
            Dim entries = ziparchive.Entries.Where(Function(e) Not e.IsDirectory)
            Using reader = entries.GetEnumerator()
                While (reader.MoveNext())
                    Dim entry = reader.Current
                    ' For 7z archives the IsEncrypted flag is not consulted; a trial extraction
                    ' decides, so success gives 2 and any failure gives 1.
                    If ziparchive.Type = ArchiveType.SevenZip Then
                        Try
                            entry.WriteToFile(sTempFilename)
                            ValidZIPStatus = 2
                        Catch ex As Exception
                            ValidZIPStatus = 1
                        End Try
                    Else
                        If entry.IsEncrypted = True Then
                            ' The password itself comes from the ReaderOptions the archive was
                            ' opened with; this value only decides whether a trial extraction is
                            ' attempted.
                            If password <> "" Then
                                Try
                                    entry.WriteToFile(sTempFilename)
                                    ValidZIPStatus = 2
                                Catch ex As Exception
                                    ValidZIPStatus = 1
                                End Try
                            Else
                                ValidZIPStatus = 1
                            End If
                        Else
                            ValidZIPStatus = 0
                        End If
                    End If
                    Exit While 'EXIT on first non directory FILE
                End While
            End Using

            If IO.File.Exists(sTempFilename) = True Then IO.File.Delete(sTempFilename)
        Catch ex As Exception
            If IO.File.Exists(sTempFilename) = True Then IO.File.Delete(sTempFilename)
            Dim st As StackTrace = New StackTrace(ex, True)
            ' Takes the text after the first ":line " in the trace and strips line breaks so the
            ' location fits on one log line.
            Dim s As String = st.ToString().Substring(st.ToString().IndexOf(":line ") + 6)
            s = s.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in IsZipEncrypted: Line number " & s & " : " & ex.Message)
            WriteException("ERROR: in IsZipEncrypted: Line number " & s & " : " & ex.Message, Nothing, Nothing)
        End Try

        Return ValidZIPStatus
    End Function

    Private Sub FillTreeView(TreeViewEntryes As TreeView)
        'https://learn.microsoft.com/en-us/dotnet/standard/io/how-to-compress-and-extract-files

        CloseArchive()

        ' Clearing drops every node from the previous archive before the new one is loaded.
        TreeViewEntryes.Sort()
        TreeViewEntryes.Nodes.Clear()
        Dim objIcons As List(Of Image)

        Try
            objIcons = New List(Of Image)

            ' The password is fixed at open time, so a changed password needs the file reloaded,
            ' as the messages below say.
            Archive = ArchiveFactory.Open(szArchivePath, New ReaderOptions() With {.Password = txtZIPPassword.Text})

            ' Status 0 or 2 falls through and builds the tree; status 1 leaves it empty and shows
            ' a message.
            Select Case IsZIPEncrypted(szArchivePath, txtZIPPassword.Text, Archive)
                Case 0
                    'Archive encryption not set and zipfile does not need it
                Case 1
                    'Archive needs password and the password given could not open it
                    If txtZIPPassword.Text = "" Then
                        MessageBox.Show("The zip file is password protected, please enter a password and reload the zip file")
                        Return
                    Else
                        MessageBox.Show("The zip file is password protected and the pasword supplied is incorrect")
                        Return
                    End If
            End Select

            Dim workingFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.Windows)

            ' The Windows folder's icon is used as the generic folder image for tree nodes.
            objIcons.Add(GetIcon.GetFolderIcon(workingFolder, False))
            ImgListTree.Images.AddRange(objIcons.ToArray)

            ' Adds the archive type's own icon to ImgListTree after the folder icon; both are
            ' appended again on every load.
            ImgListTree.Images.Add(GetIcon.GetFileIcon(Path.GetExtension(szArchivePath), GetIcon.IconSize.SHGFI_SMALLICON))

            'Add Only File Types
            For Each entry In Archive.Entries.Where(Function(e) Not e.IsDirectory)
                If Archive IsNot Nothing Then
                    ' Collects each distinct file extension first so ListIcons can build both list
                    ' icon sets before any file is shown.
                    GetFileType(Path.GetExtension(entry.Key), _ImgListFileType)
                End If
            Next
            ListIcons()
            For Each entry In Archive.Entries
                If Not entry.IsDirectory Then
                    ' Prefixing the archive file name gives every entry one shared root node, e.g.
                    ' "data.zip/docs/a.txt".
                    AddToTreeView(Path.GetFileName(szArchivePath) & "/" & entry.Key)
                End If
            Next
            TreeViewEntryes.Focus()
            ' Throws when the archive has no files, because no root node exists; the Catch below
            ' logs it.
            TreeViewEntryes.Nodes(0).Expand()
        Catch ex As Exception

            Dim st As StackTrace = New StackTrace(ex, True)
            Dim s As String = st.ToString().Substring(st.ToString().IndexOf(":line ") + 6)
            s = s.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in FillTreeView (Zip): Line number " & s & " : " & ex.Message)
            WriteException("ERROR: in FillTreeView (Zip): Line number " & s & " : " & ex.Message, Nothing, Nothing)

        End Try

    End Sub


    ''' <summary>
    ''' Always builds into tvZIPFolders, so only folders become nodes and file names are left for
    ''' ShowZipFiles to list.
    ''' </summary>
    Private Sub AddToTreeView(filePath As String)

        Dim splitPath As String()
        ' Entry keys use "/" between folders, and the archive name was joined on with "/" as well.
        splitPath = filePath.Split("/"c)

        '' Walk the split path, and create TreeNodes for each
        '' item in the path, as required.
        Dim parentNode As TreeNode = Nothing
        Dim lastPartUsed As String = ""
        Dim folder As String = ""
        ' Nodes are keyed by segment text, so repeated folder names under one parent reuse the
        ' same node.
        For i As Integer = 0 To splitPath.GetUpperBound(0)
            '' Get the current item in the path.
            folder = splitPath(i)
            '' Check whether this is the first child node dealt with,
            '' or if we have to check in the parent node.
            If (parentNode Is Nothing) Then
                '' We are working with top-level node here.
                If (tvZIPFolders.Nodes.ContainsKey(folder)) Then
                    '' Our TreeViewFiles contains the (first-level)
                    '' node we are after.
                    parentNode = tvZIPFolders.Nodes(folder)
                Else
                    '' We need to create the (first-level) node.
                    parentNode = tvZIPFolders.Nodes.Add(folder, folder)
                End If
            Else
                ' The last segment is the file name and is skipped, e.g. "data.zip/docs/sub/a.txt"
                ' creates data.zip, docs and sub only.
                If (i <> splitPath.GetUpperBound(0)) Then
                    '' Get the child node, if it exists (but don't
                    '' do this if this is the last bit in the filePath,
                    '' because this will be a fully qualified filename
                    '' that could be in the same folder as another file
                    '' caught earlier in the list.
                    If (parentNode.Nodes.ContainsKey(folder)) Then
                        '' We already have this particular child node.
                        parentNode = parentNode.Nodes(folder)
                    Else
                        '' We have to create this child node.
                        parentNode = parentNode.Nodes.Add(folder, folder)
                    End If
                End If

            End If
        Next

    End Sub

    Private Sub tvZIPFolders_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles tvZIPFolders.NodeMouseClick
        ' Any click selects the clicked node, but only a non-right click with chkViewZipFiles
        ' checked refreshes the file list.
        If e.Button = MouseButtons.Right Then
            tvZIPFolders.SelectedNode = e.Node

        Else
            tvZIPFolders.SelectedNode = e.Node
            If chkViewZipFiles.Checked = True Then
                ShowZipFiles()
            End If

        End If

    End Sub

    Private Sub ShowZipFiles()

        Dim rootFolder As String = tvZIPFolders.SelectedNode.FullPath
        Dim folderType As String = txtZipRootFolderType.Text
        Dim szZIPFilePath As String = "\"

        CloseArchive()
        ' Reopens the archive on every click so that entries are read from a fresh handle.
        Archive = ArchiveFactory.Open(szArchivePath, New ReaderOptions() With {.Password = txtZIPPassword.Text})
        Select Case Archive.Type
            Case ArchiveType.Zip, ArchiveType.Tar, ArchiveType.SevenZip
                ' Every archive type uses "/" as the entry separator.
                szZIPFilePath = "/"
            Case Else
                szZIPFilePath = "/"
        End Select
        Dim fullfilename As String
        Dim ZipEntryname As String
        Dim itmX As ListViewItem

        lvZipFiles.Items.Clear()
        lvZipFiles.View = View.Details

        lvZipFiles.Columns.Clear()
        ' The very wide column keeps long file names from being cut off.
        lvZipFiles.Columns.Add("Files", lvZipFiles.Width * 10)

        For Each entry In Archive.Entries.Where(Function(e) Not e.IsDirectory)
            Try
                Debug.Print(entry.Key)

                rootFolder = tvZIPFolders.Nodes(0).Text & szZIPFilePath & entry.Key
                ZipEntryname = Path.GetFileName(entry.Key)
                If Path.GetExtension(entry.Key) = Nothing Then
                    ' Files without an extension use the "Empty" image key; IndexOfKey gives -1
                    ' when a key is missing, which shows no image.
                    itmX = New ListViewItem(ZipEntryname, ImgLargeListView.Images.IndexOfKey("Empty"))
                Else
                    itmX = New ListViewItem(ZipEntryname, ImgLargeListView.Images.IndexOfKey(Path.GetExtension(entry.Key)))
                End If

                fullfilename = txtZipRootImportID.Text
                folderType = txtZipRootFolderType.Text

                ' With the root selected, only entries at archive top level are listed: "a.txt"
                ' starts with its own name, while "docs/a.txt" does not.
                If tvZIPFolders.Nodes(0).IsSelected = True Then

                    If entry.Key.StartsWith(Path.GetFileName(entry.Key)) Then

                        lvZipFiles.Items.Add(itmX)
                    End If

                Else
                    ' FullPath joins node texts with "\", so "data.zip\docs" plus "a.txt" becomes
                    ' "data.zip/docs/a.txt" and matches key "docs/a.txt", but not
                    ' "docs/sub/b.txt".
                    If (tvZIPFolders.SelectedNode.FullPath & "\" & Path.GetFileName(entry.Key)).Replace("\", "/") = tvZIPFolders.Nodes(0).Text & "/" & entry.Key Then
                        lvZipFiles.Items.Add(itmX)
                    End If
                End If
            Catch ex As Exception

                ' A failing entry is logged and the loop moves on to the next one.
                Dim st As StackTrace = New StackTrace(ex, True)
                Dim s As String = st.ToString().Substring(st.ToString().IndexOf(":line ") + 6)
                s = s.Replace(vbCrLf, "")
                WriteLog(bolLog, "ERROR: in ImportFromHereToolsStripMenuItem - Doc loop (Zip Import): Line number " & s & " : " & ex.Message)
                WriteException("ERROR: in ImportFromHereToolsStripMenuItem - Doc loop (Zip Import): Line number " & s & " : " & ex.Message, Nothing, Nothing)

            End Try

        Next

    End Sub

End Class
