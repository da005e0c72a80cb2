' Lets the user open a PST file, shows its mail folders in a tree, and imports a chosen folder and
' its subfolders by saving each message as a temporary .msg file and uploading it with retries.
' SelectPSTFile feeds ViewPSTFile, which attaches the store to objPSTStore and fills trvPSTFolders
' through RecurseLoadFolders, keying each node by the folder EntryID. ImportPSTFolders later
' resolves folders from that same store by those node keys, so the tree must be loaded first. The
' import shares its running totals and the bolProcessing flag with the summary and the stop
' button, and the file also holds progress-estimate, directory, zip-count and report helpers.
' Option Compare Text makes = and <> on strings case-insensitive here, so "ipm.note" equals
' "IPM.Note".
Option Compare Text

Imports System.IO

Imports System.Data.SqlClient
Imports System.Data.Sql
Imports System.Threading
Imports System.ComponentModel
Imports System.Drawing.Text
Imports System.Deployment
Imports System.Deployment.Application
Imports System.Web
Imports System.Web.HttpUtility
Imports System.Net.Http
Imports System.Security.Policy
Imports System.Runtime.InteropServices

Imports Microsoft.Office.Interop
Imports Microsoft.WindowsAPICodePack
Imports SharpCompress
Imports Newtonsoft.Json

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Picks a .pst path with a dialog, puts it in txtPSTFile and rebuilds the folder tree from it;
    ''' a cancelled dialog leaves the current tree and store as they were.
    ''' </summary>
    Private Sub SelectPSTFile()

        Dim objDialog As New OpenFileDialog
        Try
            objDialog.Title = "Select PST file"
            objDialog.DefaultExt = ".pst"
            objDialog.Filter = "Supported Files (*.pst)|*.pst"
            objDialog.FilterIndex = 2
            objDialog.RestoreDirectory = True

            If objDialog.ShowDialog() = DialogResult.OK Then
                txtPSTFile.Text = objDialog.FileName
                ViewPSTFile(txtPSTFile.Text)
            Else
                Exit Sub
            End If


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the tree from scratch on each call, with a new session, so nodes from an earlier
    ''' file never mix with the new one.
    ''' </summary>
    Private Sub ViewPSTFile(Optional ByRef strPSTFile As String = "")

        Dim root As Redemption.RDOFolder
        Dim rootnode As TreeNode
        Dim bolCheckMark As Boolean

        Try

            Me.trvPSTFolders.Nodes.Clear()

            RDOSession = New Redemption.RDOSession
            RDOSession.Logon()

            ' Only an existing file is attached; an empty or missing path leaves objPSTStore as
            ' before, so the tree shows the previously attached store or, if there was none, ends
            ' in the Catch below.
            If strPSTFile <> "" Then
                If File.Exists(strPSTFile) Then
                    objPSTStore = RDOSession.Stores.AddPSTStore(strPSTFile)
                End If
            End If

            'open MAPI
            objOutlook = New Microsoft.Office.Interop.Outlook.Application
            ' The session takes Outlook's MAPI object while Outlook's session is still open; only
            ' after that are Outlook logged off and closed.
            RDOSession.MAPIOBJECT = objOutlook.Session.MAPIOBJECT
            objOutlook.Session.Logoff()
            objOutlook.Quit()

            bolCheckMark = True

            root = objPSTStore.IPMRootFolder

            ' Backslashes are dropped from the folder path for the root label, so a path
            ' "\\Archive" is shown as "Archive".
            Dim rootnodestring = root.folderpath.ToString().Replace("\", "")
            ' The node key is the EntryID, which ImportPSTFolders and ImportPSTFolder later pass
            ' to GetFolderFromID; the third argument is the image key.
            rootnode = Me.trvPSTFolders.Nodes.Add(root.EntryID, rootnodestring, "Personal Folders")
            RecurseLoadFolders(root, rootnode)
            rootnode.Expand()

            Exit Sub

        Catch ex As Exception
            ' The same failure text goes to the log, the exception log and a message box, followed
            ' in each by the raw exception message.
            WriteLog(bolLog, "PST error: Unable to open the PST file, please make sure you have x64 bit Outlook installed on this PC and have a valid MAPI profile created")
            WriteLog(bolLog, ex.Message)
            WriteExceptionLog("PST error: Unable to open the PST file, please make sure you have x64 bit Outlook installed on this PC and have a valid MAPI profile created")
            WriteExceptionLog(ex.Message)
            MessageBox.Show("Unable to open the PST file, please make sure you have x64 bit Outlook installed on this PC and have a valid MAPI profile created")
            MessageBox.Show(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Depth-first walk that adds only subfolders whose default message class is IPM.Note; a folder
    ''' that fails the test is skipped together with all its children, so they can never be imported
    ''' either. DoEvents keeps the form responsive while large trees load.
    ''' </summary>
    Public Sub RecurseLoadFolders(ByVal objFolder As Redemption.RDOFolder, ByVal parentnode As TreeNode)
        Dim tNode As TreeNode

        For Each f As Redemption.RDOFolder In objFolder.Folders
            If f.DefaultMessageClass = "IPM.Note" Then
                tNode = parentnode.Nodes.Add(f.EntryID, f.Name, "Folder")
                Me.RecurseLoadFolders(f, tNode)
                tNode.Expand()
                Application.DoEvents()
            End If
        Next f
    End Sub

    Private Sub tsmiImportPSTFolders_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmiImportPSTFolders.Click
        ImportPSTFolders()
    End Sub

    ''' <summary>
    ''' A right-click selects the clicked node, so the context-menu import acts on that node instead
    ''' of the one selected earlier.
    ''' </summary>
    Private Sub trvPSTFolders_NodeMouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles trvPSTFolders.NodeMouseClick
        If e.Button = System.Windows.Forms.MouseButtons.Right Then
            Me.trvPSTFolders.SelectedNode = e.Node
        End If
    End Sub
    ''' <summary>
    ''' Refuses to start unless an author and an email doc class are both filled in and pass
    ''' ValidateMetadata, switching to the options tab on each refusal. It then saves settings,
    ''' resets the run totals, imports the selected node recursively and writes a summary; the
    ''' summary is written even when the import ends in the Catch.
    ''' </summary>
    Private Sub ImportPSTFolders()

        Dim strParentId As String
        Dim foldertype As String
        Dim listviewitem As ListViewItem
        ' Without a selected node there is nothing to import.
        If trvPSTFolders.SelectedNode Is Nothing Then Exit Sub
        Dim selectednodetext As String = trvPSTFolders.SelectedNode.Tag
        Dim pstfolder As Redemption.RDOFolder

        If cbAuthor.Text = "" Then
            MessageBox.Show("Please select an author for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If

        If cbEmailDocClass.Text = "" Then
            MessageBox.Show("Please select an email doc class for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If

        If ValidateMetadata(False, "users", cbAuthor.Text, libraryid) = False Then
            MessageBox.Show("Please select a valid author for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If

        If ValidateMetadata(False, "classes", cbEmailDocClass.Text, libraryid) = False Then
            MessageBox.Show("Please select a valid email doc class for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If

        ' Settings are saved before the timer starts, so the timing below covers only the import
        ' itself.
        SaveSettings()

        Dim thisnode As TreeNode = trvPSTFolders.SelectedNode
        Dim s As New Stopwatch
        s.Start()

        'Do work for process-bar
        Try
            ' ImportPSTFolder checks bolProcessing after every item and every subfolder, so
            ' clearing it while the import runs ends the whole walk.
            bolProcessing = True
            btnStopExport.Visible = True

            WriteLog(bolLog, "Supervised Import Mode (PST file) " & chkSupervisedImport.Checked.ToString)
            'Disable commands
            EnableCommands(False)

            lvProgress.Items.Clear()

            'Show progress tab
            TabControl1.SelectedTab = tabProgress

            'Log info
            WriteLog(bolLog, lblImportPSTLocation.Text)
            listviewitem = lvProgress.Items.Add(lblImportPSTLocation.Text)
            listviewitem.ForeColor = Color.DarkBlue
            listviewitem.EnsureVisible()

            bolProcessing = True
            ' These totals span the whole run, across every folder and subfolder, and feed both
            ' the summary and UpdateProgress.
            totalfailedimportededdocs = 0
            totalimporteddocs = 0
            totalduplicatedocs = 0
            totalskippedimportededdocs = 0
            ' The target id and type from the text boxes are used only for the top folder; deeper
            ' folders go under the folder created for their parent, with type "folder".
            strParentId = txtPSTRootImportID.Text
            foldertype = txtPSTRootFolderType.Text

            ' thisnode.Name holds the EntryID set when the tree was built.
            pstfolder = objPSTStore.GetFolderFromID(thisnode.Name)
            'Traverses the tree and loops through each folder and file
            ImportPSTFolder(pstfolder, thisnode, strParentId, foldertype, True)
            bolProcessing = False

            'Log info
            listviewitem = lvProgress.Items.Add("Finished")
            listviewitem.ForeColor = Color.Green
            listviewitem.EnsureVisible()

            btnStopExport.Visible = False

            'Enable commands
            EnableCommands(True)

        Catch ex As Exception
            Dim trace = New StackTrace(ex, True)
            Dim linenumber = trace.ToString.Substring(trace.ToString.IndexOf(":line ") + ":line ".Length)
            linenumber = linenumber.Replace(vbCrLf, "")

            WriteLog(bolLog, "ERROR: in ImportPSTFolders - Main loop (PST Import): Line number " & linenumber & " : " & ex.Message)
            WriteException("ERROR: in ImportPSTFolders - Main loop (PST Import) Line number " & linenumber & " : " & ex.Message, Nothing, Nothing)
            bolProcessing = False
            btnStopExport.Visible = False
            EnableCommands(True)

        End Try

        s.Stop()

        ' Print results.

        WriteLog(bolLog, "***************** Import Summary *****************")
        WriteLog(bolLog, "Number of emails imported from PST: " & totalimporteddocs.ToString)
        WriteLog(bolLog, "Number of duplicate emails not imported from PST: " & totalduplicatedocs.ToString)
        WriteLog(bolLog, "Total number of emails not imported from PST: " & totalfailedimportededdocs.ToString)

        ' Elapsed time is in seconds to three places; with 12,000 ms and 40 imported emails the
        ' average below is 12 / 40 = 0.3 s.
        WriteLog(bolLog, "Time to import from (s): " & Math.Round((s.ElapsedMilliseconds / 1000), 3).ToString)
        ' The guard avoids dividing by zero when nothing was imported.
        If totalimporteddocs > 0 Then
            WriteLog(bolLog, "Average import time per email (s): " & Math.Round((s.ElapsedMilliseconds / 1000) / totalimporteddocs, 3).ToString)
        End If
        WriteLog(bolLog, "**************************************************")

        listviewitem = lvProgress.Items.Add("***************** Import Summary *****************")

        listviewitem = lvProgress.Items.Add("Number of emails imported from PST: " & totalimporteddocs.ToString)
        listviewitem = lvProgress.Items.Add("Number of duplicate emails not imported from PST: " & totalduplicatedocs.ToString)
        listviewitem = lvProgress.Items.Add("Total number of emails not imported from PST: " & totalfailedimportededdocs.ToString)

        If totalimporteddocs > 0 Then
            listviewitem = lvProgress.Items.Add("Average import time per email (s): " & Math.Round((s.ElapsedMilliseconds / 1000) / totalimporteddocs, 3).ToString)
        End If
        ' Scrolls the progress list to its last added line.
        listviewitem.EnsureVisible()

    End Sub

    ''' <summary>
    ''' Creates or finds the destination folder under parentfolderid, uploads every item in the PST
    ''' folder, then recurses through the child tree nodes rather than the PST's own subfolders, so
    ''' only folders that appear in the tree are imported. Each child is created under the folder
    ''' made here.
    ''' </summary>
    Private Sub ImportPSTFolder(ByVal pstFolder As Redemption.RDOFolder, ByVal thisnode As TreeNode, ByVal parentfolderid As String, ByVal foldertype As String, ByVal pstroot As Boolean)

        Dim bolfileuploaded As Boolean
        Dim listviewitem As ListViewItem

        Dim objPstItem As Object
        Dim objEmail As Object
        Dim strnewfolderid As String = ""
        Dim strnewfoldername As String = ""
        Dim objNewFolder As Object
        Dim strStatusCode As String

        Dim doc_metadata As New Dictionary(Of String, String)
        Dim newdoc As Object = Nothing
        Dim strEmailPath As String

        Dim pstfile As String
        Dim objSubFolder As Redemption.RDOFolder
        Dim subnode As Object

        Dim s As New Stopwatch

        Try
            Debug.Print(pstFolder.Name)

            ' The top folder is named after its tree node text (the cleaned root path or folder
            ' name); deeper folders use their PST folder name.
            If pstroot = True Then
                objNewFolder = CreateOrFindFolder(parentfolderid, thisnode.Text, foldertype, False, True)
            Else
                objNewFolder = CreateOrFindFolder(parentfolderid, pstFolder.Name, foldertype, False, True)
            End If
            strnewfolderid = objNewFolder("id")
            strnewfoldername = objNewFolder("name")

            ' From here on, uploads and every child folder use the type "folder", whatever type
            ' the root was given.
            foldertype = "folder"

            If pstFolder.Items.count > 0 Then

                For Each objPstItem In pstFolder.Items

                    'Do messy processing of items
                    Try

                        pstfile = pstFolder.StoreID
                        ' Each item is fetched again from the store by its entryid, giving a
                        ' message object that supports SaveAs.
                        objEmail = objPSTStore.GetMessageFromID(objPstItem.entryid)

                        Debug.Print(objEmail.Subject)
                        Debug.Print(objEmail.conversationindex)

                        ' The temp file name comes from the message field at this property tag,
                        ' with characters invalid in Windows file names removed; "Re: Q3 / plan?"
                        ' becomes "Re Q3  plan".
                        strEmailPath = objEmail.Fields(271908894)
                        strEmailPath = strEmailPath.Replace(":", "")
                        strEmailPath = strEmailPath.Replace("/", "")
                        strEmailPath = strEmailPath.Replace("\", "")
                        strEmailPath = strEmailPath.Replace("?", "")
                        strEmailPath = strEmailPath.Replace("*", "")
                        strEmailPath = strEmailPath.Replace("""", "")
                        strEmailPath = strEmailPath.Replace("'", "")
                        strEmailPath = strEmailPath.Replace(">", "")
                        strEmailPath = strEmailPath.Replace("<", "")
                        strEmailPath = strEmailPath.Replace("|", "")

                        ' GetTempPath ends with a separator, so the cleaned name is appended
                        ' directly; each temp file is deleted before the next item is saved.
                        strEmailPath = Path.GetTempPath() & strEmailPath & ".msg"

                        objEmail.SaveAs(strEmailPath)

                        ' Upload happens only when the destination folder came back with an id and
                        ' a name; otherwise the item is saved and deleted without being counted.
                        If strnewfolderid IsNot Nothing And strnewfoldername <> "" Then
                            strStatusCode = ""

                            If bolProcessing = True Then
                                Dim k As Integer = 0
                                ' Retries until a 200 or 201 status or until importretrycount
                                ' attempts. With a limit of 3 and a server answering 500 each
                                ' time, there are three uploads and two one-second waits, because
                                ' the first pass starts with an empty status and does not wait.
                                Do Until (strStatusCode = "201") Or (strStatusCode = "200") Or (k >= importretrycount)
                                    Select Case strStatusCode
                                        Case ""
                                        Case Else
                                            'show warning and pause for 1 second
                                            Thread.Sleep(1000)
                                            listviewitem = lvProgress.Items.Add("Retrying email import from PST: " & objEmail.subject)
                                            listviewitem.EnsureVisible()
                                            listviewitem.ForeColor = Color.Red
                                            WriteLog(bolLog, "Status Code: " & strStatusCode & "...Retrying email import from PST: " & objEmail.subject)
                                    End Select
                                    k = k + 1

                                    ' A fresh dictionary on each attempt keeps Add from throwing
                                    ' on keys added by the previous attempt.
                                    doc_metadata = New Dictionary(Of String, String)

                                    ' Names longer than 254 characters are cut to the first 254.
                                    If objEmail.subject.length > 254 Then
                                        doc_metadata.Add("name", objEmail.subject.ToString.Substring(0, 254))
                                    Else
                                        doc_metadata.Add("name", objEmail.subject)
                                    End If
                                    doc_metadata.Add("type", "MIME")
                                    doc_metadata.Add("class", Me.cbEmailDocClass.Text)

                                    ' strStatusCode is passed in and the loop condition reads it
                                    ' after the call.
                                    bolfileuploaded = ImportFile(strEmailPath, strnewfolderid, "folder", strnewfoldername, strStatusCode, "pst", newdoc, 0, 0, 0, doc_metadata, "")

                                    ' Both limit checks compare the run-wide total, not a
                                    ' per-folder count. Exit For leaves this folder's item loop;
                                    ' subfolders are still visited, and because the check follows
                                    ' ImportFile, each further folder uploads one email before
                                    ' stopping again.
                                    If totalimporteddocs >= doclimitimportpro And bolLicensedImportPro = False And bolLicensedImport = True Then 'ten documents limit for all imports
                                        listviewitem = lvProgress.Items.Add("No import pro license: Only 10 emails per folder can be imported")
                                        listviewitem.EnsureVisible()
                                        listviewitem.ForeColor = Color.DarkOrange
                                        WriteLog(bolLog, "No import pro license: Only 10 emails per folder can be imported")
                                        Exit For
                                    End If

                                    If totalimporteddocs >= doclimitimport And bolLicensedImport = False And bolLicensedImportPro = False Then 'ten documents limit for all imports
                                        listviewitem = lvProgress.Items.Add("No import license: Only 10 emails per folder can be imported")
                                        listviewitem.EnsureVisible()
                                        listviewitem.ForeColor = Color.DarkOrange
                                        WriteLog(bolLog, "No import license: Only 10 emails per folder can be imported")
                                        Exit For
                                    End If

                                Loop

                                ' A failure is counted once per item, after all attempts, not once
                                ' per attempt.
                                If bolfileuploaded = False Then
                                    Me.totalfailedimportededdocs += 1
                                End If
                            End If


                            If bolProcessing = False Then
                                listviewitem = lvProgress.Items.Add("Importing files from PST manually stopped")
                                listviewitem.EnsureVisible()
                                listviewitem.ForeColor = Color.LightCoral
                                WriteLog(bolLog, "Importing files from PST manually stopped")
                                Exit For
                            End If

                        Else

                        End If

                        ' The temp .msg is removed once the item has been handled.
                        If File.Exists(strEmailPath) Then
                            File.Delete(strEmailPath)
                        End If

                    Catch ex As Exception
                        ' Any error on one item counts it as failed, removes its temp file and
                        ' moves on to the next item.
                        Me.totalfailedimportededdocs += 1
                        WriteLog(bolLog, "ERROR: in ImportPSTFolder - Item loop (PST Import): " & ex.Message)
                        WriteException("ERROR: in ImportPSTFolder - Item loop (PST Import): " & ex.Message, Nothing, Nothing)
                        If File.Exists(strEmailPath) Then File.Delete(strEmailPath)
                    End Try

                    If Not bolProcessing Then
                        Exit For
                    End If

                Next objPstItem
            End If

            If bolProcessing = True Then

                For Each subnode In thisnode.Nodes
                    'Recursive calling to import all sub folders.
                    objSubFolder = objPSTStore.GetFolderFromID(subnode.Name)
                    ' Recurses with the new folder's id as parent and pstroot False, so the child
                    ' is named after its PST folder.
                    Me.ImportPSTFolder(objSubFolder, subnode, strnewfolderid, foldertype, False)

                    If Not bolProcessing Then
                        Exit For
                    End If

                Next subnode
            End If

        Catch ex As Exception
            Dim trace = New StackTrace(ex, True)
            Dim linenumber = trace.ToString.Substring(trace.ToString.IndexOf(":line ") + ":line ".Length)
            linenumber = linenumber.Replace(vbCrLf, "")

            WriteLog(bolLog, "ERROR: in ImportPSTFolder - Main loop (PST Import): Line number " & linenumber & " : " & ex.Message)
            WriteException("ERROR: in ImportPSTFolder - Main loop (PST Import) Line number " & linenumber & " : " & ex.Message, Nothing, Nothing)

        End Try

    End Sub

    ''' <summary>
    ''' Shows the zip file list beside the tree at 362 px wide, or hides it and widens the tree to
    ''' 668 px; the list is cleared either way.
    ''' </summary>
    Private Sub chkViewZipFiles_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkViewZipFiles.CheckedChanged
        lvZipFiles.Items.Clear()
        If chkViewZipFiles.Checked = True Then
            tvZIPFolders.Width = 362
            lvZipFiles.Visible = True
        Else
            tvZIPFolders.Width = 668
            lvZipFiles.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Returns (total bytes, file count) for a directory and every directory under it, using an
    ''' explicit stack instead of recursion. Files or directories that cannot be read are skipped,
    ''' so the totals cover only what was readable; a.txt of 100 bytes plus sub\b.txt of 50 bytes
    ''' gives (150, 2).
    ''' </summary>
    Public Overloads Function GetDirectoryStats(ByVal directoryPath As String) As Tuple(Of Long, Integer)
        Dim totalSize As Long = 0
        Dim fileCount As Integer = 0

        Try
            Dim directories As New Stack(Of String)()
            directories.Push(directoryPath)

            While directories.Count > 0
                Dim currentDirectory As String = directories.Pop()

                Try
                    ' Get all files in current directory
                    For Each filePath As String In Directory.GetFiles(currentDirectory)
                        Try
                            Dim fileInfo As New FileInfo(filePath)
                            totalSize += fileInfo.Length
                            fileCount += 1
                        Catch ex As Exception
                            ' Skip files that can't be accessed
                        End Try
                    Next

                    ' Get all subdirectories
                    For Each subDirectory As String In Directory.GetDirectories(currentDirectory)
                        directories.Push(subDirectory)
                    Next
                Catch ex As UnauthorizedAccessException
                    ' Skip directories we don't have access to
                Catch ex As Exception
                End Try
            End While
        Catch ex As Exception
            Throw New Exception($"Error calculating directory size: {ex.Message}", ex)
        End Try

        Return New Tuple(Of Long, Integer)(totalSize, fileCount)
    End Function

    ''' <summary>
    ''' Recomputes the percentage from pbarImport until cancelCalculation is True, then clears the
    ''' labels. CInt rounds half to even, so Value 37 of Maximum 200 gives 18.5 and then 18; a
    ''' Maximum of 0 makes CInt throw, which ends the loop without clearing the labels.
    ''' </summary>
    Private Sub CalculateProgress()
        Try
            Do
                Dim progressPercentage As Integer = CInt((pbarImport.Value / pbarImport.Maximum) * 100)
                UpdateProgress(progressPercentage, pbarImport.Value, pbarImport.Maximum)
            Loop Until cancelCalculation = True

            'reset the progress labels.
            UpdateUI("", "")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Estimates remaining time linearly from elapsed time since startTime. At 25% after 60 s, that
    ''' is 2.4 s per percent times 75 = 180 s, shown as "Time remaining: 03:00"; from one hour up
    ''' the format is hh:mm:ss. Nothing is shown until the percentage is above 0.
    ''' </summary>
    Private Sub UpdateProgress(ByVal progressPercentage As Integer, ByVal imported As Integer, ByVal totalfiles As Integer)
        Dim doccounts As String
        ' Update your UI with the progress and remaining time
        doccounts = String.Format("Imported:{0} Duplicates:{1} Skipped:{2} Failed:{3}", totalimporteddocs, totalduplicatedocs, totalskippedimportededdocs, totalfailedimportededdocs)
        ' For a DateTime, Nothing is DateTime.MinValue, so the first call records the start time.
        If startTime = Nothing Then
            startTime = DateTime.Now
        End If
        Dim elapsedTime As TimeSpan = DateTime.Now - startTime
        ' Estimate total time based on elapsed time and progress
        If progressPercentage > 0 Then

            Dim percentleft As Double = 100 - progressPercentage
            Dim secondsperpercent As Double
            secondsperpercent = elapsedTime.TotalSeconds / progressPercentage
            Dim totalSecondsLeft As Double
            totalSecondsLeft = secondsperpercent * (percentleft)

            Dim timeSpan As TimeSpan = System.TimeSpan.FromSeconds(totalSecondsLeft)
            Dim result As String
            If timeSpan.TotalHours >= 1 Then
                result = $"Time remaining: {timeSpan.Hours:D2}:{timeSpan.Minutes:D2}:{timeSpan.Seconds:D2}"
            Else
                result = $"Time remaining: {timeSpan.Minutes:D2}:{timeSpan.Seconds:D2}"
            End If
            UpdateUI(result, doccounts)
        End If


    End Sub

    ''' <summary>
    ''' Invoke runs this same method on the UI thread and waits for it, so the labels are only
    ''' touched from that thread.
    ''' </summary>
    Private Sub UpdateUI(ByVal result As String, ByVal doccounts As String)
        ' Ensure the UI update is performed on the UI thread
        If Me.InvokeRequired Then
            Me.Invoke(New Action(Of String, String)(AddressOf UpdateUI), result, doccounts)
        Else
            ' Update the progress label directly on the UI thread
            lblTimeRemaining.Text = result
            lblDocCounts.Text = doccounts
        End If
    End Sub

    ''' <summary>
    ''' Counts file entries whose key starts with the folder path plus "/", including files in
    ''' nested folders; "docs" counts "docs/a.txt" and "docs/sub/b.txt" but not the "docs/" entry
    ''' itself, and an empty path counts every file. StartsWith stays case-sensitive, while the
    ''' &lt;&gt; test follows Option Compare Text.
    ''' </summary>
    Function CountFilesInZipFolder(ByVal zip As SharpCompress.Archives.IArchive, ByVal folderPath As String) As Integer
        Dim fileCount As Integer = 0

        If Not folderPath.EndsWith("/") AndAlso Not String.IsNullOrEmpty(folderPath) Then
            folderPath &= "/"
        End If

        For Each entry As SharpCompress.Archives.IArchiveEntry In zip.Entries
            If entry.Key.StartsWith(folderPath) AndAlso Not entry.IsDirectory AndAlso entry.Key <> folderPath Then
                fileCount += 1
            End If
        Next

        Return fileCount
    End Function

    ''' <summary>
    ''' Stores the chosen image path in txtReportLogo; the dialog offers SVG, JPG, PNG and GIF
    ''' filters.
    ''' </summary>
    Private Sub btnSelectLogo_Click(sender As Object, e As EventArgs) Handles btnSelectLogo.Click
        Dim imagedialog As New OpenFileDialog
        imagedialog.Filter = "SVG Files (*.svg)|*.svg|JPG Files (*.jpg)|*.jpg|PNG Files (*.png)|*.png|GIF Files (*.gif)|*.gif"
        imagedialog.Title = "Select an image File"

        If imagedialog.ShowDialog() = DialogResult.OK Then
            Me.txtReportLogo.Text = imagedialog.FileName
        End If

    End Sub

    ''' <summary>
    ''' Writes a sample nested-list report to a fixed path, using the OpenList, CloseList and
    ''' Sibling levels.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim logfilepath As String = "c:\test.html"

        ' The indent count is reset first so that the closing loop below sees only the lists
        ' opened by this report.
        reportindentcount = 0
        WriteReportStart(logfilepath, "Test Client/Matter Workspace Name (9999999.9999)")
        WriteReportRow(logfilepath, AllowedLevelValues.OpenList, "Matter Number 1", "")
        WriteReportRow(logfilepath, AllowedLevelValues.OpenList, "Sub Folder 1", "")
        WriteReportRow(logfilepath, AllowedLevelValues.OpenList, "Sub Folder 1.1", "")
        WriteReportRow(logfilepath, AllowedLevelValues.CloseList, "Sub Folder 2", "")
        WriteReportRow(logfilepath, AllowedLevelValues.Sibling, "Sub Folder 3", "")
        WriteReportRow(logfilepath, AllowedLevelValues.Sibling, "Sub Folder 4", "")
        WriteReportRow(logfilepath, AllowedLevelValues.Sibling, "Sub Folder 5", "")
        ' Writes one "</OL>" for each unit of reportindentcount left after the rows, so every list
        ' still open is closed before the report end.
        Do While reportindentcount > 0
            WriteReportRow(logfilepath, AllowedLevelValues.RawHtml, "</OL>", "")
            reportindentcount -= 1
        Loop
        WriteReportEnd(logfilepath)

    End Sub

End Class
