Option Compare Text

Imports System.IO
Imports System.Threading
Imports System.Web
Imports Newtonsoft.Json

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Import files (several) or one folder tree, chosen by the user, into the node's folder with
    ''' the options of the import tab. The choice is made here; ImportChosen does the rest.
    ''' </summary>
    Private Sub ImportHere(folderid As String, foldername As String, bolTest As Boolean, imagekey As String, importtype As String)

        'check user has completed all required fields
        If cbAuthor.Text = "" Then
            ' Each required-field check below shows its message, switches to the import options
            ' tab and returns. Nothing is saved and no dialog opens until every check passes.
            MessageBox.Show("Please select an author for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If

        If cbDocClass.Text = "" Then
            MessageBox.Show("Please select a doc class for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If

        If cbEmailDocClass.Text = "" Then
            MessageBox.Show("Please select an email doc class for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If

        'check that metadata is contained within the weldaVo database
        If ValidateMetadata(False, "users", cbAuthor.Text, folderid.Split("!")(0)) = False Then
            ' The library is the part of folderid before the first "!". For example, "LIB!4567"
            ' validates the author against "LIB".
            MessageBox.Show("Please select a valid author for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If

        If ValidateMetadata(False, "classes", cbDocClass.Text, folderid.Split("!")(0)) = False Then
            MessageBox.Show("Please select a valid doc class for the import")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If

        ' Settings are saved only after validation passes and before the dialog opens, so they are
        ' kept even if the user then cancels the dialog.
        SaveSettings()

        ' Option Compare Text makes this comparison case-insensitive. The single chosen directory
        ' is wrapped in a one-element array, so ImportChosen handles both modes with the same
        ' loops.
        If importtype = "folders" Then
            If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then
                ImportChosen(folderid, foldername, bolTest, imagekey, importtype, {FolderBrowserDialog1.SelectedPath})
            End If
        Else
            ' With Multiselect on, FileNames holds the full path of every selected file. All of
            ' them go to ImportChosen as one batch.
            Dim dlg As New OpenFileDialog()
            dlg.Title = "Select files to import into " & foldername
            dlg.Multiselect = True
            dlg.RestoreDirectory = True
            If dlg.ShowDialog() = DialogResult.OK Then
                ImportChosen(folderid, foldername, bolTest, imagekey, importtype, dlg.FileNames)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Imports the chosen files into folderid, or for "folders" recreates each chosen directory as
    ''' a folder below folderid with its files and subdirectories.
    ''' </summary>
    Private Sub ImportChosen(folderid As String, foldername As String, bolTest As Boolean, imagekey As String, importtype As String, paths As String())
        Dim lvi As ListViewItem
        Dim sw As New Stopwatch

        sw.Start()
        ' bolProcessing is the shared run flag. The loops here and in ImportFolder check it, and
        ' ImportOneFile clears it when a document limit is reached, which ends the whole run.
        bolProcessing = True
        btnStopExport.Visible = True
        EnableCommands(False)
        ResetExceptions()
        TabControl1.SelectedTab = tabProgress
        SetProgressView("Messages")

        ' These are form-level counters that ImportFile increments. Resetting them here makes the
        ' summary below cover only this run.
        totalfailedimportededdocs = 0
        totalimporteddocs = 0
        totalskippedimportededdocs = 0
        totalduplicatedocs = 0

        WriteLog(bolLog, "Importing " & importtype & " into " & foldername & " (" & folderid & ")")
        lvi = lvProgress.Items.Add("Importing into " & foldername)
        lvi.ForeColor = Color.DarkBlue

        ' The bar's Maximum is summed before any upload: one per file path, or the second value
        ' returned by GetDirectoryStats for each directory. ImportOneFile then advances Value once
        ' per file. For example, three chosen files give a Maximum of 3.
        pbarImport.Value = 0
        pbarImport.Maximum = 0
        Try
            For Each p In paths
                If importtype = "folders" Then
                    pbarImport.Maximum += GetDirectoryStats(p).Item2
                Else
                    pbarImport.Maximum += 1
                End If
            Next

            For Each p In paths
                If bolProcessing = False Then Exit For
                If importtype = "folders" Then
                    ' TrimEnd drops trailing separators so GetFileName returns the last directory
                    ' name. For example, "C:\Data\Reports\" gives "Reports" rather than an empty
                    ' string.
                    Dim dirname As String = Path.GetFileName(p.TrimEnd(Path.DirectorySeparatorChar, "\"c))
                    ' The tree node's imagekey is passed as foldertype. A workspace node therefore
                    ' creates the new folder through the workspace endpoint, and any other node
                    ' creates it through the folder endpoint.
                    Dim newfolder As Object = CreateOrFindFolder(folderid, dirname, imagekey, False, False)
                    If newfolder Is Nothing Then
                        lvi = lvProgress.Items.Add("Unable to create folder " & dirname & " in " & foldername)
                        lvi.ForeColor = Color.Red
                        WriteException("Unable to create folder " & dirname & " in " & foldername)
                    Else
                        ' The contents are imported into the folder the server returned. Its type
                        ' is "folder", so nested directories are created through the folder
                        ' endpoint.
                        ImportFolder(p, newfolder("id"), "folder", newfolder("name"))
                    End If
                Else
                    ImportOneFile(p, folderid, foldername)
                End If
            Next
        Catch ex As Exception
            ' An exception ends the remaining paths, but the summary, progress reset and
            ' re-enabling of commands below still run.
            WriteLog(bolLog, "ERROR: in ImportChosen: " & ex.Message)
            WriteException("ERROR: in ImportChosen: " & ex.Message)
        End Try

        sw.Stop()

        WriteLog(bolLog, "***************** Import Summary *****************")
        WriteLog(bolLog, "Number of docs imported: " & totalimporteddocs.ToString)
        WriteLog(bolLog, "Number of duplicate docs not imported: " & totalduplicatedocs.ToString)
        WriteLog(bolLog, "Number of skipped docs not imported: " & totalskippedimportededdocs.ToString)
        WriteLog(bolLog, "Number of failed imports: " & totalfailedimportededdocs.ToString)
        WriteLog(bolLog, "Time to import (s): " & Math.Round(sw.ElapsedMilliseconds / 1000, 3).ToString)
        WriteLog(bolLog, "**************************************************")

        lvi = lvProgress.Items.Add("***************** Import Summary *****************")
        lvi = lvProgress.Items.Add("Number of docs imported: " & totalimporteddocs.ToString)
        lvi = lvProgress.Items.Add("Number of duplicate docs not imported: " & totalduplicatedocs.ToString)
        lvi = lvProgress.Items.Add("Number of skipped docs not imported: " & totalskippedimportededdocs.ToString)
        lvi = lvProgress.Items.Add("Number of failed imports: " & totalfailedimportededdocs.ToString)
        If totalimporteddocs > 0 Then
            ' The average appears only when something was imported, which avoids dividing by zero.
            ' For example, 12.5 s for 5 documents gives 2.5.
            lvi = lvProgress.Items.Add("Average import time per doc (s): " & Math.Round(sw.ElapsedMilliseconds / 1000 / totalimporteddocs, 3).ToString)
        End If
        lvi = lvProgress.Items.Add("Import Finished")
        lvi.ForeColor = Color.LightCoral
        lvi.EnsureVisible()
        WriteLog(bolLog, "Import Finished")
        UpdateProgress(100, totalimporteddocs, pbarImport.Maximum)

        ' The flag is cleared and commands are re-enabled whether the run finished, hit a limit or
        ' threw.
        bolProcessing = False
        EnableCommands(True)
    End Sub

    ''' <summary>
    ''' Imports one file through ImportFile, retried as the ZIP import does. Returns False when the
    ''' import has to stop (trial limit reached or stopped by the user).
    ''' </summary>
    Private Function ImportOneFile(filepath As String, folderid As String, foldername As String) As Boolean
        Dim returncode As String = ""
        Dim newdoc As Object = Nothing
        Dim importattempts As Integer = 0
        Dim lvi As ListViewItem

        ' Returning False at once lets ImportFolder's file loop stop as soon as the run is halted.
        If bolProcessing = False Then Return False

        If pbarImport.Value < pbarImport.Maximum Then pbarImport.Value += 1
        ' The percentage is Value over Maximum times 100. For example, 3 of 12 gives 25. Math.Max
        ' keeps an empty Maximum from dividing by zero.
        UpdateProgress(CInt(pbarImport.Value / Math.Max(pbarImport.Maximum, 1) * 100), pbarImport.Value, pbarImport.Maximum)

        ' Attempts repeat until ImportFile sets "200" or "201", or until importretrycount attempts
        ' have been made. Skips and duplicates come back as "200", so they are not retried. The
        ' first pass starts with an empty code, so it runs without a pause. A count of zero or
        ' less means ImportFile is never called.
        While returncode <> "201" And returncode <> "200" And importattempts < importretrycount
            If returncode <> "" Then
                Thread.Sleep(1000)
                lvi = lvProgress.Items.Add("Retrying import " & filepath)
                lvi.ForeColor = Color.Red
                lvi.EnsureVisible()
                WriteLog(bolLog, "Status Code: " & returncode & "...Retrying import " & filepath)
            End If
            importattempts += 1
            ImportFile(filepath, folderid, "folder", foldername, returncode, "normal", newdoc, 0, 0, 0)
        End While
        ' A file is counted as failed once, after all its attempts, not once per attempt.
        If returncode <> "201" And returncode <> "200" Then totalfailedimportededdocs += 1

        'check if there is no import pro license and the document limit has been reached
        If totalimporteddocs >= doclimitimportpro And bolLicensedImportPro = False And bolLicensedImport = True Then
            lvi = lvProgress.Items.Add("No import pro license: Only 10 documents can be imported")
            lvi.ForeColor = Color.DarkOrange
            lvi.EnsureVisible()
            WriteLog(bolLog, "No import pro license: Only 10 documents can be imported")
            bolProcessing = False
        End If

        'check if there is no import license and the document limit has been reached
        If totalimporteddocs >= doclimitimport And bolLicensedImport = False And bolLicensedImportPro = False Then
            lvi = lvProgress.Items.Add("No import license: Only 10 documents can be imported")
            lvi.ForeColor = Color.DarkOrange
            lvi.EnsureVisible()
            WriteLog(bolLog, "No import license: Only 10 documents can be imported")
            bolProcessing = False
        End If

        ' Queued UI events run between files before the flag is returned to the caller.
        Application.DoEvents()
        Return bolProcessing
    End Function

    ''' <summary>
    ''' Imports the files of a directory into folderid, then each subdirectory into a folder of the
    ''' same name found or created below it.
    ''' </summary>
    Private Sub ImportFolder(path As String, folderid As String, foldertype As String, foldername As String)
        Dim lvi As ListViewItem
        Try
            WriteLog(bolLog, "Importing directory " & path & " into " & foldername)
            ' Only this directory's own files are imported first. Subdirectories follow
            ' depth-first, each into its matching server folder.
            For Each f In Directory.GetFiles(path)
                If ImportOneFile(f, folderid, foldername) = False Then Exit For
            Next
            For Each d In Directory.GetDirectories(path)
                If bolProcessing = False Then Exit For
                ' IO.Path is written out because the parameter named path hides the Path class.
                ' foldertype describes the current parent.
                Dim subfolder As Object = CreateOrFindFolder(folderid, IO.Path.GetFileName(d), foldertype, False, False)
                If subfolder Is Nothing Then
                    lvi = lvProgress.Items.Add("Unable to create folder " & IO.Path.GetFileName(d) & " in " & foldername)
                    lvi.ForeColor = Color.Red
                    WriteException("Unable to create folder " & IO.Path.GetFileName(d) & " in " & foldername)
                Else
                    ' Each recursive call has its own Try, so a failure inside one subtree is
                    ' logged there, and the loop here continues with the next sibling.
                    ImportFolder(d, subfolder("id"), "folder", subfolder("name"))
                End If
            Next
        Catch ex As Exception
            WriteLog(bolLog, "ERROR: in ImportFolder: " & path & " : " & ex.Message)
            ' WriteException returns the node it adds, so the exception message is nested under
            ' the directory line.
            Dim e As TreeNode = WriteException("Error importing directory " & path)
            WriteException(ex.Message, e)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the folder named foldername directly below parentid, creating it when there is none.
    ''' foldertype is the parent's type: "workspace" creates through the workspace, any other type
    ''' through the parent folder. An empty name stands for the parent itself. Nothing on failure.
    ''' </summary>
    Private Function CreateOrFindFolder(parentid As String, foldername As String, foldertype As String, bolCSV As Boolean, bolPST As Boolean) As Object
        ' Every REST path below is built from the library prefix of parentid.
        Dim libname As String = parentid.Split("!")(0)
        Dim result As Object
        Try
            ' An empty name returns the parent's own data, fetched from the workspace or folder
            ' endpoint depending on foldertype.
            If foldername = "" Then
                If foldertype = "workspace" Then
                    result = RestCall("/libraries/" & libname & "/workspaces/" & parentid, "GET", "")
                Else
                    result = RestCall("/libraries/" & libname & "/folders/" & parentid, "GET", "")
                End If
                If result Is Nothing Then Return Nothing
                Return result("data")
            End If

            ' Existing folders are searched first, so importing the same directory tree again
            ' reuses folders instead of creating copies.
            result = RestCall("/libraries/" & libname & "/folders?container_id=" & HttpUtility.UrlEncode(parentid) & "&name=" & HttpUtility.UrlEncode(foldername), "GET", "")
            If result IsNot Nothing Then
                For Each f In result("data")("results")
                    ' The name test compares late-bound values under Option Compare Text, so
                    ' "reports" matches an existing "Reports".
                    If f("name") = foldername Then Return f
                Next
            End If

            ' The POST body serialises to {"name":"...","folder_type":"regular"}.
            Dim body As New Dictionary(Of String, Object) From {{"name", foldername}, {"folder_type", "regular"}}
            If foldertype = "workspace" Then
                result = RestCall("/libraries/" & libname & "/workspaces/" & parentid & "/folders", "POST", JsonConvert.SerializeObject(body))
            Else
                result = RestCall("/libraries/" & libname & "/folders/" & parentid & "/subfolders", "POST", JsonConvert.SerializeObject(body))
            End If
            ' A Nothing result from RestCall is passed back as Nothing, which callers report as
            ' "Unable to create folder".
            If result Is Nothing Then Return Nothing
            result = result("data")
            ' bolCSV and bolPST only change the log wording.
            If bolCSV Then
                WriteLog(bolLog, "Folder created " & result("id") & " " & foldername & " (CSV import)")
            ElseIf bolPST Then
                WriteLog(bolLog, "Folder created " & result("id") & " " & foldername & " (PST import)")
            Else
                WriteLog(bolLog, "Folder created " & result("id") & " " & foldername)
            End If
            Return result
        Catch ex As Exception
            ' Any exception is logged and turned into Nothing, so callers need only the Is Nothing
            ' check.
            WriteLog(bolLog, "ERROR: in CreateOrFindFolder: " & parentid & " " & foldername & " : " & ex.Message)
            WriteException("ERROR: in CreateOrFindFolder: " & parentid & " " & foldername & " : " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The server's document type for a file extension (without the dot). False when the server
    ''' has no type for it.
    ''' </summary>
    Private Function GetDocType(extension As String, ByRef doctype As String) As Boolean
        ' An empty extension returns False without a server call, so ImportFile counts a file
        ' without an extension as not configured.
        If extension = "" Then Return False
        ' The lookup uses the form-level libraryid, not the library taken from a folder id.
        Dim result As Object = RestCall("/libraries/" & libraryid & "/types?alias=" & HttpUtility.UrlEncode(extension), "GET", "")
        If result IsNot Nothing Then
            If result.containskey("data") Then
                ' Only the first returned type is used. An empty data list falls through to False.
                For Each t In result("data")
                    doctype = t("id")
                    Return True
                Next
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' True when the folder already holds a document of this name with the file's extension and
    ''' size; duplicateobj is then that document (database, document_number).
    ''' </summary>
    Private Function IsDuplicate(docname As String, folderid As String, filepath As String, ByRef duplicateobj As Object) As Boolean
        Dim finfo As New FileInfo(filepath)
        ' The server query filters by name only. The loop below also requires the extension and
        ' the exact byte size to match.
        Dim result As Object = RestCall("/libraries/" & folderid.Split("!")(0) & "/folders/" & folderid & "/documents?name=" & HttpUtility.UrlEncode(docname), "GET", "")
        If result IsNot Nothing Then
            If result.containskey("data") Then
                For Each d In result("data")
                    ' For example, "Lease.docx" of 2048 bytes matches a document named "Lease"
                    ' with extension "docx" and size 2048. Under Option Compare Text the name and
                    ' extension comparisons are case-insensitive.
                    If d("name") = docname And d("extension") = finfo.Extension.TrimStart(".") And CLng(d("size")) = finfo.Length Then
                        duplicateobj = d
                        Return True
                    End If
                Next
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' The same check for an entry extracted from a ZIP: docname is the entry's name, filepath the
    ''' temporary file it was extracted to (same extension and size).
    ''' </summary>
    Private Function IsZipDuplicate(docname As String, folderid As String, filepath As String, ByRef duplicateobj As Object) As Boolean
        ' The temporary file supplies the extension and size, while docname supplies the entry's
        ' name, so the same three-way match applies.
        Return IsDuplicate(docname, folderid, filepath, duplicateobj)
    End Function

End Class
