' Imports files from an archive into a tree of folders on the document server, starting from the
' folder selected in tvZIPFolders and the target held in txtZipRootImportID and
' txtZipRootFolderType. For each file entry, CreateOrFindFolder builds the folder chain from the
' entry's path and the file is extracted to a temporary file. The file is then either passed to
' ImportNestedZip, which recurses through inner archives, or to ImportFile with retries. Both
' routines share form state: the Archive field, the total counters, the license limits,
' pbarImport, lvProgress and bolProcessing, which is checked after each file so a stop request
' ends the loop. ImportFromPST copies the id, type and path of a selected tree node into the PST
' import fields. Option Compare Text makes the = operator and Select Case ignore case for strings
' in this file, so an ImageKey of "Workspace" matches "workspace".
Option Compare Text

Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading
Imports System.Web.Script.Serialization
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports iwfmadd
Imports iwgroupadm
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports Newtonsoft.Json
Imports SharpCompress.Archives
Imports SharpCompress.Common

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs the whole ZIP import. It checks the required settings, opens the archive at
    ''' szArchivePath and sizes the progress bar. It starts the progress thread and walks every file
    ''' entry under the selected tree node, then writes a summary to the log and to lvProgress. Each
    ''' entry has its own Try, so one failing file is logged and the loop moves on to the next
    ''' entry.
    ''' </summary>
    Private Sub ImportFromHereToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ImportFromHereToolStripMenuItem.Click

        ''''ZIP Import
        Dim tempfilename As String
        ' Read once here. It is read again inside the loop only if it is still empty.
        Dim rootimportid As String = txtZipRootImportID.Text
        ' Reset for each entry inside the loop, because building a folder chain changes it to
        ' "folder" after the first level.
        Dim rootfoldertype As String = txtZipRootFolderType.Text
        Dim parentfolderid As String
        Dim createfolderresult As Object
        Dim foldersuffix As String = ""
        Dim foldername As String = ""
        Dim filenameonly As String
        Dim filetype As String = ""
        ' Starts as a backslash but is replaced once the archive is open. Entry keys and the tree
        ' path are compared with this separator.
        Dim zipseparator As String = "\"
        Dim statuscode As String = ""
        Dim lvi As ListViewItem
        Dim newdoc As Object = Nothing
        Dim errorstring As String = ""
        Dim zipfilename As String

        'save current settings
        SaveSettings()

        'check user has completed all required fields
        If cbAuthor.Text = "" Then
            MessageBox.Show("Please select an author for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If

        If cbDocClass.Text = "" Then
            MessageBox.Show("Please select a doc class for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If


        ' The email doc class is only checked for being non-empty; only the author and doc class
        ' are looked up through ValidateMetadata.
        If cbEmailDocClass.Text = "" Then
            MessageBox.Show("Please select an email doc class for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If

        'check that metadata is contained within the weldaVo database
        If ValidateMetadata(False, "users", cbAuthor.Text, libraryid) = False Then
            MessageBox.Show("Please select a valid author for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If

        'check that metadata is contained within the weldaVo database
        If ValidateMetadata(False, "classes", cbDocClass.Text, libraryid) = False Then
            MessageBox.Show("Please select a valid doc class for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If

        'save currentsettings
        SaveSettings()

        'enable timing of the import
        Dim sw As New Stopwatch

        ' Timed across the whole entry loop, so the average per document in the summary includes
        ' folder creation, extraction and retry pauses.
        sw.Start()

        Try

            ' Archive is a form-level field, and it is disposed after the outer Try. The password
            ' from txtZIPPassword is given to the reader for encrypted entries.
            Archive = ArchiveFactory.Open(szArchivePath, New SharpCompress.Readers.ReaderOptions With {.Password = txtZIPPassword.Text})

            ' Every branch sets "/", so keys are split on forward slashes for any archive type.
            Select Case Archive.Type
                Case SharpCompress.Common.ArchiveType.Tar, SharpCompress.Common.ArchiveType.Zip, SharpCompress.Common.ArchiveType.SevenZip
                    zipseparator = "/"
                Case Else
                    zipseparator = "/"
            End Select

            ' TreeView.FullPath joins node texts with the tree's path separator, so a root
            ' "docs.zip" with children "a" and "b" gives "docs.zip/a/b". The first segment is
            ' always the root node's text, which is not part of any entry key.
            Dim zipname As String = tvZIPFolders.SelectedNode.FullPath.Replace("\", zipseparator)

            ' Code elsewhere can set bolProcessing to False to stop the import. The loop reads it
            ' after each file.
            bolProcessing = True

            WriteLog(bolLog, "Supervised Import Mode (ZIP file) " & chkSupervisedImport.Checked.ToString)

            ' Controls are disabled until EnableCommands(True) runs at the end. That call sits
            ' outside both Try blocks, so it runs even when the archive cannot be opened.
            EnableCommands(False)

            lvProgress.Items.Clear()

            TabControl1.SelectedTab = tabProgress

            WriteLog(bolLog, lblImportZIPLocation.Text)

            lvi = lvProgress.Items.Add(lblImportZIPLocation.Text)
            lvi.ForeColor = Color.DarkBlue
            lvi.EnsureVisible()

            bolProcessing = True

            'reset total counters
            totalfailedimportededdocs = 0
            ' These counters are only reset here. The loop reads totalimporteddocs for the license
            ' limits, and the summary reports all four.
            totalimporteddocs = 0
            totalskippedimportededdocs = 0
            totalduplicatedocs = 0
            Dim numberfiles As Integer = 0

            If zipname.Contains(zipseparator) Then

                ' The root node's text is dropped from the path before counting, so "docs.zip/a/b"
                ' counts entries under "a/b". When the root node itself is selected there is no
                ' separator, and "" counts the whole archive.
                numberfiles = CountFilesInZipFolder(Archive, zipname.Substring(zipname.IndexOf(zipseparator) + 1))

            Else

                numberfiles = CountFilesInZipFolder(Archive, "")

            End If

            If numberfiles = 0 Then
                pbarImport.Value = -1
            Else
                pbarImport.Value = 0
            End If

            ' The maximum equals the number of selected files. ImportNestedZip raises it as inner
            ' archives are opened.
            pbarImport.Maximum = numberfiles

            cancelCalculation = False

            ' CalculateProgress runs on a background thread until cancelCalculation is set to True
            ' after the loop. As a background thread it does not keep the process alive if the
            ' form closes.
            calculationThread = New Thread(AddressOf CalculateProgress)
            calculationThread.IsBackground = True
            calculationThread.Start()

            ' Directory entries are skipped, because folders are derived from each file's key.
            For Each f In Archive.Entries.Where(Function(entry) entry.IsDirectory = False)
                Try
                    'only import selected files from the Zip (anything in the selected folder or subdirectories)
                    If (tvZIPFolders.Nodes(0).Text & zipseparator & f.Key).StartsWith(zipname & zipseparator) Then
                        ' Only matching entries advance the bar, which keeps it in step with
                        ' numberfiles.
                        pbarImport.Value += 1
                        ' For example, the 3rd of 12 files gives CInt(3 / 12 * 100) = 25.
                        Dim percent As Integer = CInt(pbarImport.Value / pbarImport.Maximum * 100)
                        UpdateProgress(percent, pbarImport.Value, pbarImport.Maximum)

                        Debug.Print(f.Key)

                        If rootimportid = "" Then rootimportid = txtZipRootImportID.Text
                        rootfoldertype = txtZipRootFolderType.Text

                        ' The extension keeps its dot and comes from the last dot:
                        ' "report.final.pdf" gives ".pdf" and "report.final". A name without a
                        ' dot has no extension.
                        filenameonly = Path.GetFileName(f.Key)
                        filetype = ""
                        If filenameonly.Contains(".") = True Then
                            filetype = filenameonly.Substring(filenameonly.LastIndexOf("."))
                            filenameonly = filenameonly.Substring(0, filenameonly.LastIndexOf("."))
                        End If

                        'get temporary filename for the unzipped loose file
                        tempfilename = Path.GetTempFileName()
                        zipfilename = tempfilename & filetype


                        Dim foldertocreate As String

                        'allocate foldertocreate for the zip folder itself
                        If tvZIPFolders.SelectedNode.FullPath = tvZIPFolders.Nodes(0).FullPath Then
                            ' this should only be triggered if the ZIP folder itself is selected
                            If f.Key.Contains(zipseparator) Then

                                ' When the root is selected, the root node's text becomes the top
                                ' folder. The key "a/b/x.pdf" in "docs.zip" gives "docs.zip/a/b".
                                foldertocreate = tvZIPFolders.Nodes(0).Text & zipseparator & f.Key.Substring(0, f.Key.LastIndexOf(zipseparator))

                            Else
                                ' A file at the top of the archive goes into a folder named after
                                ' the root node.
                                foldertocreate = tvZIPFolders.Nodes(0).Text
                            End If
                        Else
                            'if a subfolder is selected
                            If f.Key.Contains(zipseparator) Then

                                ' When a subfolder is selected, only the key's own directories are
                                ' used. The key "a/b/x.pdf" gives "a/b", so the chain starts at
                                ' the key's first directory.
                                foldertocreate = f.Key.Substring(0, f.Key.LastIndexOf(zipseparator))

                            Else
                                foldertocreate = tvZIPFolders.Nodes(0).Text
                            End If
                        End If

                        If foldertocreate <> "" Then

                            'remove any trailing separators
                            While foldertocreate.Last = zipseparator
                                ' Each pass removes one trailing "/", so "a/b//" becomes "a/b".
                                foldertocreate = foldertocreate.Substring(0, foldertocreate.Length - 1)
                            End While

                            ''' reset parentfolderid back to rootid to create the folder structure
                            parentfolderid = rootimportid

                            ' Empty segments, such as those from "a//b", are skipped by the check
                            ' below. After the loop, foldername holds the last non-empty segment,
                            ' which ImportFile receives as the folder name.
                            For Each subfolder In foldertocreate.Split(zipseparator)

                                'create folder
                                foldername = subfolder

                                If foldername <> "" Then

                                    ' The first level is created with the root type from the text
                                    ' box, such as "workspace" or "tab". The line after this one
                                    ' sets the type to "folder" for deeper levels. Each returned
                                    ' "id" becomes the parent of the next segment, so "a/b" puts b
                                    ' inside a, and the whole chain is requested again for every
                                    ' file.
                                    createfolderresult = CreateOrFindFolder(parentfolderid, foldername, rootfoldertype, False, False)
                                    parentfolderid = createfolderresult("id")
                                    rootfoldertype = "folder"

                                End If

                            Next

                        Else
                            parentfolderid = rootimportid
                        End If

                        'extract file from zip to temporary file
                        f.WriteToFile(zipfilename)

                        'see if the extracted file is a zip file
                        If validZipExtensions.Contains(filetype) And chkNestedZip.Checked = True Then

                            'this is a nested zip file
                            Debug.Print("this is a nested zip file")

                            lvi = lvProgress.Items.Add("Importing files from nested ZIP " & f.Key)
                            lvi.EnsureVisible()

                            WriteLog(bolLog, "Importing files from nested ZIP " & f.Key)

                            ' The nested archive is given the deepest folder as its parent, so
                            ' only its own name is added below it. bolDelete True makes
                            ' ImportNestedZip delete the extracted archive itself.
                            ImportNestedZip(parentfolderid, zipfilename, Path.GetFileName(f.Key), True)

                        Else
                            ' The file goes to the deepest folder of its chain, and that folder's
                            ' name is passed along with its id.
                            If parentfolderid IsNot Nothing And foldername <> "" Then
                                ' !!!NORMAL IMPORT STARTS HERE!!! normal file - so import it
                                statuscode = ""

                                If bolProcessing = True Then

                                    'Do until import retried x number of times then give up

                                    Dim importattempts As Integer = 0

                                    ' The loop ends once statuscode holds 200 or 201, or
                                    ' after importretrycount attempts. With a count of 3 there are
                                    ' at most 3 calls, with a 1 second pause before the second and
                                    ' third.
                                    While statuscode <> "201" And statuscode <> "200" And importattempts < importretrycount

                                        ' The first pass runs without waiting. A later pass
                                        ' pauses, then logs the status code left by the previous
                                        ' attempt.
                                        Select Case statuscode
                                            Case "" 'first time through loop
                                            Case Else 'number of failed attempts to import
                                                Thread.Sleep(1000)
                                                lvi = lvProgress.Items.Add("Retrying import from ZIP " & filenameonly)
                                                lvi.EnsureVisible()
                                                lvi.ForeColor = Color.Red
                                                WriteLog(bolLog, "Status Code: " & statuscode & "...Retrying import from ZIP " & filenameonly)
                                        End Select

                                        importattempts += 1

                                        ' The loop relies on ImportFile writing the server status
                                        ' back into statuscode. The name without its extension is
                                        ' passed as the last argument.
                                        If ImportFile(zipfilename, parentfolderid, "folder", foldername, statuscode, "zip", newdoc, 0, 0, 0, Nothing, filenameonly) = True Then

                                            'check if there is no import pro license and the document limit has been reached
                                            If totalimporteddocs >= doclimitimportpro And bolLicensedImportPro = False And bolLicensedImport = True Then
                                                lvi = lvProgress.Items.Add("No import pro license: Only 10 documents can be imported")
                                                lvi.EnsureVisible()
                                                lvi.ForeColor = Color.DarkOrange
                                                WriteLog(bolLog, "No import prop license: Only 10 documents can be imported")
                                                Exit For
                                            End If

                                            'check if there is no import license and the document limit has been reached
                                            If totalimporteddocs >= doclimitimport And bolLicensedImport = False And bolLicensedImportPro = False Then
                                                lvi = lvProgress.Items.Add("No import license: Only 10 documents can be imported")
                                                lvi.EnsureVisible()
                                                lvi.ForeColor = Color.DarkOrange
                                                WriteLog(bolLog, "No import license: Only 10 documents can be imported")
                                                Exit For
                                            End If

                                        End If


                                    End While

                                End If

                                ' Checked after each file's import, so a stop request takes effect
                                ' between files, not during one.
                                If bolProcessing = False Then
                                    lvi = lvProgress.Items.Add("Importing files from ZIP manually stopped")
                                    lvi.EnsureVisible()
                                    lvi.ForeColor = Color.LightCoral
                                    WriteLog(bolLog, "Importing files from ZIP manually stopped")
                                    Exit For
                                End If

                            End If

                        End If

                    End If

                    'delete temporary files
                    If File.Exists(zipfilename) Then File.Delete(zipfilename)
                    If File.Exists(tempfilename) Then File.Delete(tempfilename)

                Catch ex As Exception
                    Dim st As New StackTrace(ex, True)
                    ' Takes the text after the first ":line " in the trace, which begins with the
                    ' line number, and removes line breaks so the log entry stays on one line.
                    Dim localst As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
                    localst = localst.Replace(vbCrLf, "")
                    WriteLog(bolLog, "ERROR: in ImportFromHereToolsStripMenuItem - Doc loop (Zip Import): Line number " & localst & " : " & ex.Message)
                    WriteException("ERROR: in ImportFromHereToolsStripMenuItem - Doc loop (Zip Import): Line number " & localst & " : " & ex.Message)

                End Try

            Next 'end of the zip file doc loop !!!ZIP IMPORT ENDS HERE!!!

        Catch ex As Exception

            ' Reached when opening the archive or reading the selected node fails. The summary is
            ' still written, with whatever counts were reached.
            Dim st As New StackTrace(ex, True)
            Dim localst As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            localst = localst.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in ImportFromHereToolsStripMenuItem - Main loop (Zip Import): Line number " & localst & " : " & ex.Message)
            WriteException("ERROR: in ImportFromHereToolsStripMenuItem - Main loop (Zip Import) Line number " & localst & " : " & ex.Message)

        End Try

        sw.Stop()

        ' Stops the CalculateProgress thread started before the loop.
        cancelCalculation = True

        Archive.Dispose()

        WriteLog(bolLog, "***************** Import Summary *****************")


        WriteLog(bolLog, "Number of docs imported from ZIP: " & totalimporteddocs.ToString)
        WriteLog(bolLog, "Number of duplicate docs not imported from ZIP: " & totalduplicatedocs.ToString)
        WriteLog(bolLog, "Number of skipped docs not imported from ZIP: " & totalskippedimportededdocs.ToString)
        WriteLog(bolLog, "Number of failed imports from ZIP: " & totalfailedimportededdocs.ToString)
        ' Elapsed milliseconds are converted to seconds and rounded to 3 decimals.
        WriteLog(bolLog, "Time to import from (s): " & Math.Round(sw.ElapsedMilliseconds / 1000, 3).ToString)

        If totalimporteddocs > 0 Then
            ' For example, 12,500 ms for 5 imported documents gives 2.5. The guard skips the
            ' average when nothing was imported.
            WriteLog(bolLog, "Average import time per doc (s): " & Math.Round(sw.ElapsedMilliseconds / 1000 / totalimporteddocs, 3).ToString)
        End If

        WriteLog(bolLog, "**************************************************")

        'send results to imports UI screen

        lvi = lvProgress.Items.Add("***************** Import Summary *****************")
        lvi = lvProgress.Items.Add("Number of docs imported from ZIP: " & totalimporteddocs.ToString)
        lvi = lvProgress.Items.Add("Number of duplicate docs not imported from ZIP: " & totalduplicatedocs.ToString)

        lvi = lvProgress.Items.Add("Number of skipped docs not imported from ZIP: " & totalskippedimportededdocs.ToString)
        lvi = lvProgress.Items.Add("Number of failed imports from ZIP: " & totalfailedimportededdocs.ToString)

        If totalimporteddocs > 0 Then
            lvi = lvProgress.Items.Add("Average import time per doc (s): " & Math.Round(sw.ElapsedMilliseconds / 1000 / totalimporteddocs, 3).ToString)
        End If

        ' Scrolls to the last summary line added.
        lvi.EnsureVisible()

        WriteLog(bolLog, "ZIP Import Finished")

        lvi = lvProgress.Items.Add("ZIP Import Finished")
        lvi.EnsureVisible()
        lvi.ForeColor = Color.LightCoral

        bolProcessing = True

        ' Re-enables the controls that were disabled when the import started.
        EnableCommands(True)

    End Sub

    ''' <summary>
    ''' Imports every file of an archive extracted to a temporary file, building folders under
    ''' startfolderid from the archive's name plus each entry's directory. Archives found inside are
    ''' handled by recursion.
    ''' </summary>
    Private Sub ImportNestedZip(startfolderid As String, zipfile As String, nestedzipname As String, bolDelete As Boolean)

        ' Reset to startfolderid for each entry, so every entry's chain begins at the folder that
        ' holds this archive.
        Dim currentfolderid As String = startfolderid
        Dim nestedarchive As IArchive
        Dim zipseparator As String = "\"
        Dim foldername As String
        Dim filetype As String = ""
        Dim filenameonly As String = ""
        Dim createfolderresult As Object
        ' Holds the id of the deepest folder created for the current entry. It is the target for
        ' ImportFile and the parent given to a deeper archive.
        Dim createdfolderid As String = ""
        Dim documentidnumber As String = ""
        Dim documentextractname As String
        Dim extractname As String = ""
        Dim lvi As ListViewItem
        Dim bolimportfilefromzip As Boolean
        Dim newdoc As Object = Nothing
        Dim foldertype As String = "folder"
        Dim statuscode As String = ""
        Dim zipfileencrypted As Integer
        Dim extractnameonly As String = ""

        Try

            ' Opened with an empty password, because a password for an inner archive is never
            ' asked for.
            nestedarchive = ArchiveFactory.Open(zipfile, New SharpCompress.Readers.ReaderOptions With {.Password = ""})

            'Does the ZIP file have encrypted files?
            zipfileencrypted = IsZIPEncrypted(zipfile, "", nestedarchive)
            ' IsZIPEncrypted returns 0 when no entry is encrypted. Any other value logs a message
            ' and returns before any folder is created or any file is extracted.
            Select Case zipfileencrypted
                Case 0
                    'no encrypted files in the nested zip can be imported as is
                Case Else
                    'this is a password protected zip file, so just add a message to the import log and don't process any file in the zip file
                    lvi = lvProgress.Items.Add("Password protected nested zip files are not supported: " & nestedzipname)
                    lvi.ForeColor = Color.DarkRed
                    lvi.EnsureVisible()
                    WriteLog(bolLog, "The nested zip file is password protected, password protected nested zip files are not supported: " & nestedzipname)
                    nestedarchive.Dispose()
                    Exit Sub
            End Select

            ' As in the outer import, every branch uses "/".
            Select Case nestedarchive.Type
                Case SharpCompress.Common.ArchiveType.Tar, SharpCompress.Common.ArchiveType.Zip, SharpCompress.Common.ArchiveType.SevenZip
                    zipseparator = "/"
                Case Else
                    zipseparator = "/"
            End Select

            ' The inner file count is added to the bar's maximum, so the percentage stays at or
            ' below 100 while inner files advance the value.
            pbarImport.Maximum += CountFilesInZipFolder(nestedarchive, "")

            ' Every file entry is imported here. Unlike the outer loop, no selection filter
            ' applies.
            For Each nf In nestedarchive.Entries.Where(Function(f) f.IsDirectory = False)

                Debug.Print(nestedzipname & zipseparator & nf.Key)
                pbarImport.Value += 1
                Dim percent As Integer = CInt(pbarImport.Value / pbarImport.Maximum * 100)
                UpdateProgress(percent, pbarImport.Value, pbarImport.Maximum)

                currentfolderid = startfolderid

                filenameonly = Path.GetFileName(nf.Key)
                filetype = ""
                If filenameonly.Contains(".") = True Then
                    filetype = filenameonly.Substring(filenameonly.LastIndexOf("."))
                    filenameonly = filenameonly.Substring(0, filenameonly.LastIndexOf("."))
                End If

                'get temporary filename for the unzipped loose file
                extractname = Path.GetTempFileName()
                documentextractname = extractname & filetype

                Dim foldertocreate As String = ""

                'set foldertocreate to all the folders above the file in the zip folder
                If nf.Key.Contains(zipseparator) Then

                ' The nested archive's name becomes the leading folder. For example,
                ' "inner.zip" with entry "a/b.pdf" yields folders "inner.zip" and "a" under
                ' startfolderid.
                foldertocreate = nestedzipname & zipseparator & nf.Key.Substring(0, nf.Key.LastIndexOf(zipseparator))
                While foldertocreate.Last = zipseparator
                    foldertocreate = foldertocreate.Substring(0, foldertocreate.Length - 1)
                End While


                Else
                    ' A file at the top of the inner archive goes into a folder named after the
                    ' archive.
                    foldertocreate = nestedzipname
                End If

                For Each subfolder In foldertocreate.Split(zipseparator)

                    'create folder
                    foldername = subfolder

                    If foldername <> "" Then

                        ' Every level, including the first, is created with the type "folder".
                        createfolderresult = CreateOrFindFolder(currentfolderid, foldername, foldertype, False, False)

                        createdfolderid = createfolderresult("id")
                        currentfolderid = createdfolderid

                    End If

                Next

                'extract file from zip to temporary file
                nf.WriteToFile(documentextractname)

                'see if the extracted file is a zip file
                If validZipExtensions.Contains(filetype) Then

                    'this is a nested zip file
                    Debug.Print("this is a nested zip file")

                    lvi = lvProgress.Items.Add("Importing files from nested ZIP " & nf.Key)
                    lvi.EnsureVisible()

                    WriteLog(bolLog, "Importing files from nested ZIP " & nf.Key)

                    ' The deeper archive is placed under this entry's deepest folder. Passing True
                    ' makes the recursive call delete documentextractname itself.
                    ImportNestedZip(createdfolderid, documentextractname, Path.GetFileName(nf.Key), True)

                Else

                    If createdfolderid IsNot Nothing And foldername <> "" Then
                        ' normal file - so import it
                        statuscode = ""

                        If bolProcessing = True Then

                            'Do until import retried x number of times then give up

                            Dim importattempts As Integer = 0

                            While statuscode <> "201" And statuscode <> "200" And importattempts < importretrycount

                                Select Case statuscode
                                    Case "" 'first time through loop
                                    Case Else 'number of failed attempts to import
                                        Thread.Sleep(1000)
                                        lvi = lvProgress.Items.Add("Retrying import from ZIP " & filenameonly)
                                        lvi.EnsureVisible()
                                        lvi.ForeColor = Color.Red
                                        WriteLog(bolLog, "Status Code: " & statuscode & "...Retrying import from ZIP " & filenameonly)
                                End Select

                                importattempts += 1

                                ' Same retry pattern as the outer import: up to importretrycount
                                ' calls, with a 1 second pause before each retry.
                                bolimportfilefromzip = ImportFile(documentextractname, createdfolderid, "folder", foldername, statuscode, "zip", newdoc, 0, 0, 0, Nothing, filenameonly)

                                If bolimportfilefromzip = True Then

                                    'check if there is no import pro license and the document limit has been reached
                                    If totalimporteddocs >= doclimitimportpro And bolLicensedImportPro = False And bolLicensedImport = True Then
                                        lvi = lvProgress.Items.Add("No import pro license: Only 10 documents can be imported")
                                        lvi.EnsureVisible()
                                        lvi.ForeColor = Color.DarkOrange
                                        WriteLog(bolLog, "No import prop license: Only 10 documents can be imported")
                                        ' Exit For ends only this archive's entry loop. The
                                        ' calling loop carries on with its next entry.
                                        Exit For
                                    End If

                                    'check if there is no import license and the document limit has been reached
                                    If totalimporteddocs >= doclimitimport And bolLicensedImport = False And bolLicensedImportPro = False Then
                                        lvi = lvProgress.Items.Add("No import license: Only 10 documents can be imported")
                                        lvi.EnsureVisible()
                                        lvi.ForeColor = Color.DarkOrange
                                        WriteLog(bolLog, "No import license: Only 10 documents can be imported")
                                        Exit For
                                    End If

                                End If

                            End While

                        End If

                        If bolProcessing = False Then
                            lvi = lvProgress.Items.Add("Importing files from ZIP manually stopped")
                            lvi.EnsureVisible()
                            lvi.ForeColor = Color.LightCoral
                            WriteLog(bolLog, "Importing files from ZIP manually stopped")
                            ' This also ends only this archive's loop. The caller sees
                            ' bolProcessing False after it returns and stops there as well.
                            Exit For
                        End If

                    End If

                End If

                'delete temporary files
                If File.Exists(documentextractname) Then File.Delete(documentextractname)

                If File.Exists(extractname) Then File.Delete(extractname)

            Next

            ' Disposed before the delete below, so the archive no longer has the file open.
            nestedarchive.Dispose()

            ' The outer import passes True, which removes the extracted inner archive once its
            ' entries are done.
            If bolDelete = True Then
                ' clear down temp files and individual zip file
                If File.Exists(zipfile) Then File.Delete(zipfile)
            End If


        Catch ex As Exception
            ' A failure here ends this archive only. The exception is caught, so the caller's loop
            ' continues with its next entry.
            Dim st As New StackTrace(ex, True)
            Dim localst As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            localst = localst.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in ImportNestedZip: Line number " & localst & " : " & ex.Message)
            WriteException("ERROR: in ImportNestedZip: Line number " & localst & " : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Reloads the archive tree only when the path box names an existing file. It also sets
    ''' szArchivePath, which the ZIP import opens. Otherwise nothing changes.
    ''' </summary>
    Private Sub btnReload_Click(sender As Object, e As EventArgs) Handles btnReload.Click

        If txtZipFile.Text <> "" Then
            If File.Exists(txtZipFile.Text) Then
                szArchivePath = txtZipFile.Text
                FillTreeView(tvZIPFolders)
            End If
        End If

    End Sub

    Private Sub ImportFromZIPToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ImportFromZIPToolStripMenuItem1.Click

        Dim selectednode As TreeNode

        selectednode = tvSearch.SelectedNode

        ' The True argument is passed on to ImportFromZIP along with the node selected in
        ' tvSearch.
        ImportFromZIP(selectednode, True)

    End Sub

    Private Sub ImportFromPSTToolStripMenuItem_Click(sender As Object, e As EventArgs)

        Dim selectednode As TreeNode

        ' Uses the node selected in tvMyMatters and lets ImportFromPST switch to the PST tab.
        selectednode = tvMyMatters.SelectedNode

        ImportFromPST(selectednode, True)

    End Sub

    ''' <summary>
    ''' Sets the PST import target from a tree node. The target is an id from the node's Tag, a type
    ''' from its image key, and a display path built by walking up to the workspace. Any exception
    ''' is swallowed by the empty Catch. For example, a Nothing node throws when its Tag is read,
    ''' and no field is changed.
    ''' </summary>
    Private Sub ImportFromPST(selectedNode As TreeNode, selecttab As Boolean)


        Dim selectednodeid As String = ""
        Dim workspacename As String = ""
        Dim foldernodepath As String = ""
        Dim myTreeNode As TreeNode

        Try


            myTreeNode = selectedNode

            ' Tag is converted to a String here. The ZIP import later uses it as the root id of a
            ' folder chain.
            selectednodeid = selectedNode.Tag

            ' For a root node, its own text is used as the workspace name.
            If IsNothing(myTreeNode.Parent) Then
                workspacename = myTreeNode.Text
            End If

            ' For workspace W containing A containing B, with B selected, this gives
            ' foldernodepath "A\B" and workspacename "W". A selected workspace exits at once with
            ' an empty path.
            Do While myTreeNode.Parent IsNot Nothing

                If myTreeNode.ImageKey = "workspace" Then
                    workspacename = myTreeNode.Text
                    Exit Do
                Else

                    If foldernodepath = "" Then
                        foldernodepath = myTreeNode.Text
                    Else
                        foldernodepath = myTreeNode.Text & "\" & foldernodepath
                    End If

                    myTreeNode = myTreeNode.Parent

                    ' This also catches a workspace parent that is itself a root node. The loop
                    ' condition ends at that node before the check at the top of the loop can see
                    ' it.
                    If myTreeNode.ImageKey = "workspace" Then
                        workspacename = myTreeNode.Text
                    End If
                End If

            Loop

            ' SelectedImageKey decides the target. "folder", "workspace" and "tab" fill the PST
            ' fields with the node's id and that type. Every other key only checks
            ' rbCSVImportIntoMetadataWorkspaces and leaves the PST fields unchanged.
            Dim selectedimage As String = selectedNode.SelectedImageKey

            Select Case selectedimage

                Case "mymatters"
                    rbCSVImportIntoMetadataWorkspaces.Checked = True

                Case "recentmatters"
                    rbCSVImportIntoMetadataWorkspaces.Checked = True

                Case "myfavorites"
                    rbCSVImportIntoMetadataWorkspaces.Checked = True

                Case "folder"
                    txtPSTRootImportID.Text = selectednodeid
                    txtPSTRootFolderType.Text = "folder"

                    ' With W, A and B as in the example above, the label reads "Importing into
                    ' W\A\B". For a selected workspace it reads "Importing into W\".
                    lblImportPSTLocation.Text = "Importing into " & workspacename & "\" & foldernodepath

                    If selecttab Then
                        TabControl1.SelectedTab = TabPST
                    End If

                Case "workspace"
                    txtPSTRootImportID.Text = selectednodeid
                    txtPSTRootFolderType.Text = "workspace"
                    lblImportPSTLocation.Text = "Importing into " & workspacename & "\" & foldernodepath

                    If selecttab Then
                        TabControl1.SelectedTab = TabPST
                    End If

                Case "tab"
                    txtPSTRootImportID.Text = selectednodeid
                    txtPSTRootFolderType.Text = "tab"
                    lblImportPSTLocation.Text = "Importing into " & workspacename & "\" & foldernodepath

                    If selecttab Then
                        TabControl1.SelectedTab = TabPST
                    End If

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

    ''' <summary>
    ''' The file choice itself is made in SelectPSTFile.
    ''' </summary>
    Private Sub btnSelectPSTFile_Click(sender As Object, e As EventArgs) Handles btnSelectPSTFile.Click

        SelectPSTFile()

    End Sub

End Class
