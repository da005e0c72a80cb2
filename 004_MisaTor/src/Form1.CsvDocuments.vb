' Drives the CSV-based document import on the main form: button handlers check the import settings
' and hand off to CSVImport, while helpers validate mapped custom values into a profile
' dictionary, resolve or create the target folder path, upload each document with retries, look up
' a workspace by mapped column values over REST, and collect distinct column values into the
' folder mapping list. CSVImportDoc keeps the last workspace id, folder path and folder object in
' csvimportwsid, csvimportfolderpath and csvimportfolder, so consecutive rows for the same folder
' skip the folder lookup. Option Compare Text makes every = and <> string comparison here ignore
' case, while String.Contains, String.Replace and List.Contains stay case-sensitive.
Option Compare Text
Imports MisaTor.ImportSettings
Imports MisaTor.ExportSettings
Imports MisaTor.ProfileForm2
Imports MisaTor.JoinProfileFieldsForm
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Web.Script.Serialization
Imports Microsoft.VisualBasic.FileIO
Imports Newtonsoft.Json

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Each entry of ListOfFolderVariables is a pair whose first item is a token to look for and
    ''' whose second item is the key read from ws; every occurrence of the token is replaced with
    ''' that value. For example, with a pair ("%01", "custom1") and ws("custom1") = "Alpha",
    ''' "Clients\%01" becomes "Clients\Alpha". Pairs are applied in list order, so a substituted
    ''' value that itself contains a later token is replaced again, and tokens not present leave the
    ''' path untouched.
    ''' </summary>
    Private Function CheckForVariablesInFolderPath(sFolderPath As String, ws As Object) As String
        Dim sNewFolderPath As String = sFolderPath

        For Each fv As List(Of String) In ListOfFolderVariables
            If sNewFolderPath.Contains(fv(0)) Then
                ' replace the variable name with the profile attribute

                sNewFolderPath = sNewFolderPath.Replace(fv(0), ws(fv(1)))
            End If
        Next

        Return sNewFolderPath

    End Function
    ''' <summary>
    ''' Adds customfield to the caller's profile only when value is non-empty; an empty value adds
    ''' nothing and the default is not tried. The value is checked with ValidateCustom against
    ''' database db with no parent; if it fails, a warning is shown and logged only in test mode,
    ''' and defaultvalue is added instead when it is non-empty and itself valid. Dictionary.Add
    ''' throws if the field is already in the profile, which lands in the Catch below.
    ''' </summary>
    Private Sub AddCSVToProfile(bolTest As Boolean, customfield As String, value As String, defaultvalue As String,
                                ByRef newdocprofile As Dictionary(Of String, String), db As String)
        Try
            Dim item As ListViewItem
            If value <> "" Then
                If ValidateCustom(customfield, value, db, "") Then
                    newdocprofile.Add(customfield, value)
                Else
                    If bolTest = True Then
                        item = lvProgress.Items.Add(customfield & " value " & value & " is invalid in database " & db)
                        item.ForeColor = Color.Red
                        WriteLog(bolLog, "METADATA WARNING: " & customfield & " value " & value & " is invalid in database " & db)
                    End If
                    If defaultvalue <> "" Then
                        If ValidateCustom(customfield, defaultvalue, db, "") Then
                            ' This notice is shown whether or not bolTest is set, unlike the
                            ' warning above it.
                            item = lvProgress.Items.Add("Using default value " & defaultvalue)
                            item.ForeColor = Color.Red
                            newdocprofile.Add(customfield, defaultvalue)
                        End If
                    End If
                End If

            End If
        Catch ex As Exception
            Dim st As StackTrace = New StackTrace(ex, True)
            ' Takes everything after the first ":line " marker in the trace text as the line
            ' number; when the trace carries no line info IndexOf gives -1, so the substring
            ' starts at index 5 and the log holds most of the trace instead.
            Dim li As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            ' CR/LF pairs are removed so the trace fits on one log line.
            li = li.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in AddCSVToProfile: Line number " & li & " : " & ex.Message)
            Dim item As ListViewItem = lvProgress.Items.Add(ex.Message)
            item.ForeColor = Color.Red
            item.EnsureVisible()
            ' The returned tree node becomes the parent under which the exception message is
            ' nested.
            Dim e As TreeNode = WriteException("Error in AddCSVToProfile routine")
            WriteException(ex.Message, e)
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as AddCSVToProfile, but the value is validated together with its parent value and
    ''' the fallback default with parentdefaultvalue, so a child value is only accepted when the
    ''' pair passes validation in database db. No on-screen notice is given when the default is
    ''' used.
    ''' </summary>
    Private Sub AddCSVToProfileParentChild(bolTest As Boolean, customfield As String, value As String, defaultvalue As String,
                                           parentvalue As String, parentdefaultvalue As String,
                                           ByRef newdocprofile As Dictionary(Of String, String), db As String)
        Try
            Dim item As ListViewItem
            If value <> "" Then

                If ValidateCustom(customfield, value, db, parentvalue) Then
                    newdocprofile.Add(customfield, value)
                Else
                    If bolTest = True Then
                        item = lvProgress.Items.Add(customfield & " value " & value & ", parent " & parentvalue & " is invalid in database " & db)
                        item.ForeColor = Color.Red
                        WriteLog(bolLog, "METADATA WARNING: " & customfield & " value " & value & ", parent " & parentvalue & " is invalid in database " & db)
                    End If
                    If defaultvalue <> "" Then

                        If ValidateCustom(customfield, defaultvalue, db, parentdefaultvalue) Then
                            newdocprofile.Add(customfield, defaultvalue)
                        End If
                    End If
                End If

            End If
        Catch ex As Exception
            Dim st As StackTrace = New StackTrace(ex, True)
            Dim li As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            li = li.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in AddCSVToProfileParentChild: Line number " & li & " : " & ex.Message)
            Dim item As ListViewItem = lvProgress.Items.Add(ex.Message)
            item.ForeColor = Color.Red
            item.EnsureVisible()
            Dim e As TreeNode = WriteException("Error in AddCSVToProfileParentChild routine")
            WriteException(ex.Message, e)
        End Try
    End Sub
    ''' <summary>
    ''' Resolves the folder for one CSV row and uploads importfilename into it, returning whatever
    ''' newdoc holds after the ImportFile calls; newdoc starts as Nothing, and Nothing is also
    ''' returned after an exception. folderpath is relative to parentfolder, which must expose "id"
    ''' and "wstype".
    ''' </summary>
    Private Function CSVImportDoc(importfullpath As String, parentfolder As Object, folderpath As String, importfilename As String, ByVal newdocprofile As Dictionary(Of String, String),
                           versionimporttype As Integer, docnum As Integer, version As Integer)


        Dim subfolder
        Dim parentid As String = parentfolder("id")
        Dim counter As Integer = 0
        Dim statuscode As String = ""
        Dim item As ListViewItem
        Dim newdoc
        Try

            ' With Option Compare Text the path comparison ignores case, so "Finance\Invoices" and
            ' "finance\invoices" reuse the same cached folder.
            If parentfolder("id") <> csvimportwsid Or folderpath <> csvimportfolderpath Then

                ' this can be retrieved from a previous call.  It saves a huge amount of time per document if you don't
                ' find the same folder every time you import a single document (based on increment only).  The list of items
                ' in the CSV being imported is sorted so the files are grouped together in the same folder.

                item = lvProgress.Items.Add("Importing into " & importfullpath)
                item.ForeColor = Color.Green
                ' Each backslash-separated segment is found or created under the previous one, so
                ' "Finance\Invoices" first resolves "Finance" in the workspace and then "Invoices"
                ' inside it. The first lookup passes the workspace's wstype, later ones the
                ' previous folder's folder_type. An empty folderpath still yields one empty
                ' segment, and a trailing backslash adds another.
                Dim foldernames As String() = folderpath.Split("\")

                For Each foldername As String In foldernames
                    counter += 1
                    If counter = 1 Then
                        subfolder = CreateOrFindFolder(parentid, foldername, parentfolder("wstype"), True, False)
                        parentid = subfolder("id")
                    Else
                        subfolder = CreateOrFindFolder(parentid, foldername, subfolder("folder_type"), True, False)
                        parentid = subfolder("id")
                    End If
                Next
                ' The cache is only updated after every segment resolved; an exception part way
                ' leaves the previous cache in place, so the next row walks the path again.
                csvimportwsid = parentfolder("id")
                csvimportfolderpath = folderpath
                ' keep the folder we want for creating new documents
                csvimportfolder = subfolder
            Else
                subfolder = csvimportfolder
            End If

            'now create the new document record then upload

            If subfolder("folder_type") = "regular" Then
                statuscode = ""
                Dim retries As Integer = 0
                ' Up to ten ImportFile calls are made until statuscode reads 200 or 201. The first
                ' pass has an empty status so it runs without delay; each later pass waits one
                ' second and logs the retry. After the tenth failed attempt the loop simply ends
                ' with no further message here.
                While statuscode <> "201" And statuscode <> "200" And retries < 10
                    Select Case statuscode
                        Case ""
                        Case Else
                            System.Threading.Thread.Sleep(1000)
                            item = lvProgress.Items.Add("Retrying import " & importfilename)
                            item.EnsureVisible()
                            item.ForeColor = Color.Red
                            WriteLog(bolLog, "Status Code: " & statuscode & "...Retrying import " & importfilename)
                    End Select
                    retries += 1
                    ' The loop's exit test depends on ImportFile setting statuscode for each
                    ' attempt.
                    ImportFile(importfilename, subfolder("id"), subfolder("wstype"), subfolder("name"), statuscode, "csv", newdoc,
                               versionimporttype, docnum, version, newdocprofile, "")
                End While
            Else
                item = lvProgress.Items.Add("Unable to import to a " + subfolder("folder_type") + "folder, please check the import folder location")
                item.ForeColor = Color.Red

                WriteLog(bolLog, "ERROR: Unable to import to a " + subfolder("folder_type") + "folder, please check the import folder location")

                WriteException("Unable to import to a " + subfolder("folder_type") + "folder, please check the import folder location")
            End If


            Return newdoc

        Catch ex As Exception
            Dim st As StackTrace = New StackTrace(ex, True)
            Dim li As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            li = li.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in CSVImportDoc: Line number " & li & " : " & ex.Message)

            item = lvProgress.Items.Add("Import failed: " & ex.Message)
            item.ForeColor = Color.Red
            WriteLog(bolLog, "ERROR: Import failed: " & importfilename)
            Dim e As TreeNode = WriteException("Import failed: " & ex.Message)
            WriteException("ERROR: in CSVImportDoc: Line number " & li & " : " & ex.Message, e)
            WriteException(ex.Message, e)
        End Try


    End Function

    ''' <summary>
    ''' Returns the single matching workspace or Nothing, and reports the outcome in retval. Mapping
    ''' row i supplies column csvfields(i), so the rows of lvCSVImportFieldMappings must follow the
    ''' CSV column order; a checked row past the end of csvfields throws and leaves retval at -1.
    ''' </summary>
    Private Function FindWorkspace(ByVal csvfields() As String, ByRef retval As Integer)
        'retval is 1 if one existing workspace is found, 0 if none is found, 2 if more than one is found, -1 on error
        Dim criteria As String = ""
        Dim item As ListViewItem
        Dim i As Integer
        Dim url As String = ""
        Dim libraryid As String = ""
        retval = -1
        Try
            Dim restresult As Object

            For i = 0 To lvCSVImportFieldMappings.Items.Count - 1
                item = lvCSVImportFieldMappings.Items(i)
                If item.Checked = True Then
                    ' A checked "Database" row, as added by
                    ' AddDatabaseNameToolStripMenuItem_Click, supplies the library id from its
                    ' third column instead of a criterion; its CSV field is never read.
                    If item.SubItems(1).Text = "Database" Then
                        libraryid = item.SubItems(2).Text
                    Else


                        If criteria = "" Then
                            ' Each criterion is the row's Tag, an equals sign and the URL-encoded
                            ' cell, joined with "&"; a Tag of "custom1" and a cell "A B" give
                            ' "custom1=A+B".
                            criteria = item.Tag + "=" + System.Web.HttpUtility.UrlEncode(csvfields(i))
                        Else
                            criteria += "&" + item.Tag + "=" + System.Web.HttpUtility.UrlEncode(csvfields(i))

                        End If
                    End If
                End If
            Next
            ' Without a library id the search runs across all workspaces; otherwise it is scoped
            ' to that library. Both ask for at most ten results, enough to tell one match from
            ' several. With no criteria the URL ends in a bare "&".
            If libraryid = "" Then
                url = "/workspaces?limit=10&" & criteria
                restresult = RestCall(url, "GET", "")
            Else
                url = "/libraries/" & libraryid & "/workspaces?paging_mode=standard_cursor&sort_order=asc&total=true&limit=10&" & criteria
                restresult = RestCall(url, "GET", "")
            End If

            ' A null response, or one lacking data or results, returns Nothing with retval still
            ' -1, the same code used for an exception.
            If Not restresult Is Nothing Then
                If restresult.containskey("data") Then
                    restresult = restresult("data")
                    If restresult.containskey("results") Then
                        ' Three results, for example, give retval 2 and no workspace, so the
                        ' caller cannot pick among them.
                        Select Case restresult("results").length
                            Case 0
                                retval = 0
                                Return Nothing
                            Case 1
                                retval = 1
                                Return restresult("results")(0)
                            Case Else
                                retval = 2
                                Return Nothing
                        End Select
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If

            End If
            Return Nothing
        Catch ex As Exception
            retval = -1
            Dim st As StackTrace = New StackTrace(ex, True)
            Dim li As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            li = li.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in FindWorkspace: Line number " & li & " : " & ex.Message)
            WriteException("ERROR: in FindWorkspace: Line number " & li & " : " & ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Only the digits 0-9 and backspace reach the text box; setting Handled suppresses any other
    ''' typed character. The Run and Test handlers still check the text with IsNumeric.
    ''' </summary>
    Private Sub txtFolderPathStartNumber_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) _
        Handles txtFolderPathStartNumber.KeyPress

        Dim key As Char = e.KeyChar

        If key >= "0"c AndAlso key <= "9"c Then
            Exit Sub
        End If

        ' 8 is the backspace key for deleting a character
        If key = ChrW(8) Then
            Exit Sub
        End If

        e.Handled = True
    End Sub

    ''' <summary>
    ''' Edits the folder column of the first selected folder mapping row, storing the entered text
    ''' as both its Text and Tag. InputBox returns an empty string on Cancel, so cancelling clears
    ''' the folder name. Errors are ignored.
    ''' </summary>
    Private Sub AssignToFolderToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AssignToFolderToolStripMenuItem.Click
        Dim item As ListViewItem
        Dim subitem As ListViewItem.ListViewSubItem
        Dim folder As String = ""
        Try

            If lvCSVFolderMappings.SelectedItems.Count > 0 Then
                item = lvCSVFolderMappings.SelectedItems.Item(0)
                subitem = item.SubItems(1)
                folder = InputBox("Custom profile fields can be used, e.g. %01, %02, %03, etc", "Enter Folder name:", subitem.Text)
                subitem.Text = folder
                subitem.Tag = folder
            End If


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reads the CSV file and adds one folder mapping row for each distinct value of the chosen
    ''' column, keeping existing rows unless the user clears them. Nothing happens when no column is
    ''' chosen or the file is missing.
    ''' </summary>
    Private Sub btnGetCSVMetadata_Click(sender As Object, e As EventArgs) Handles btnGetCSVMetadata.Click
        Dim i As Integer
        Dim columnindex As Integer = -1
        Dim currentRow As String()
        Dim bolFound As Boolean
        Dim arrUnique As List(Of String) = New List(Of String)
        Dim item As ListViewItem
        Dim delimit As String = ","
        Try


            If cboFolderMetadataField.Text <> "" Then
                If System.IO.File.Exists(txtCSVImportFile.Text) Then
                    If MessageBox.Show("Clear existing rows ?", "Folder Mappings", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                        lvCSVFolderMappings.Items.Clear()
                    End If
                    WriteLog(bolLog, "Extracting unique metadata values " & cboFolderMetadataField.Text & " from CSV file " & txtCSVImportFile.Text)
                    ' The file is decoded as UTF-8 and split on the delimiter from
                    ' cboDelimiterImport, defaulting to a comma.
                    Dim MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(txtCSVImportFile.Text, System.Text.Encoding.UTF8)
                    If cboDelimiterImport.Text <> "" Then
                        delimit = cboDelimiterImport.Text
                    End If
                    MyReader.Delimiters = New String() {delimit}
                    MyReader.TextFieldType = FieldType.Delimited
                    ' With a header row the column is matched by name ignoring case, and the
                    ' header is consumed so it is not collected as a value. If no header matches,
                    ' columnindex stays -1, every row then throws in the inner Try and is logged,
                    ' and no rows are added.
                    If chkFirstRowFieldNames.Checked = True Then
                        'get column number of metadata field selected
                        currentRow = MyReader.ReadFields
                        For i = 0 To currentRow.GetUpperBound(0)
                            If currentRow(i).ToUpper = cboFolderMetadataField.Text.ToUpper Then
                                columnindex = i
                                Exit For
                            End If
                        Next
                    Else
                        ' Without a header row the combo text is a 1-based column number, so "3"
                        ' becomes index 2. Non-numeric text throws, and the Catch below shows it.
                        columnindex = cboFolderMetadataField.Text
                        columnindex = columnindex - 1
                    End If
                    While Not MyReader.EndOfData
                        ' A bad row is logged and skipped so the rest of the file is still read.
                        Try
                            currentRow = MyReader.ReadFields
                            Debug.Print(String.Join(",", currentRow))
                            ' List.Contains is case-sensitive, so "Alpha" and "ALPHA" are both
                            ' collected here; the case-insensitive check below then adds only the
                            ' first of them.
                            If arrUnique.Contains(currentRow(columnindex)) = False Then
                                arrUnique.Add(currentRow(columnindex))
                            End If
                        Catch ex As Exception
                            ' ErrorLine holds only the line of the latest malformed-line failure,
                            ' so for other errors, such as a row too short for columnindex, it
                            ' shows an earlier bad line or an empty string.
                            WriteLog(bolLog, "ERROR: parsing row :" & MyReader.ErrorLine)
                            WriteExceptionLog("ERROR: parsing row :" & MyReader.ErrorLine)
                        End Try
                    End While
                    MyReader.Close()
                    For i = 0 To arrUnique.Count - 1
                        bolFound = False
                        ' A value already listed in the first column is skipped, so rerunning
                        ' without clearing only appends new values.
                        For Each item In lvCSVFolderMappings.Items
                            If item.Text = arrUnique(i) Then
                                bolFound = True
                                Exit For
                            End If
                        Next
                        If bolFound = False Then
                            item = lvCSVFolderMappings.Items.Add(arrUnique(i))
                            ' The folder column starts as the value itself and can be changed
                            ' through AssignToFolderToolStripMenuItem_Click.
                            item.SubItems.Add(arrUnique(i))
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Appends a checked "Database" row whose third column holds the typed name in both Text and
    ''' Tag; FindWorkspace reads that column as the library id. Cancelling the prompt stores an
    ''' empty name, which makes FindWorkspace search across all workspaces. Errors are ignored.
    ''' </summary>
    Private Sub AddDatabaseNameToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AddDatabaseNameToolStripMenuItem.Click
        Try

            Dim item As ListViewItem = lvCSVImportFieldMappings.Items.Add("<NONE>")
            item.SubItems.Add("Database")
            item.Checked = True
            Dim SubItem As ListViewItem.ListViewSubItem
            Dim strDB As String = InputBox("Enter Database name : ")
            SubItem = item.SubItems.Add(strDB)
            SubItem.Tag = strDB
            item.SubItems.Add("") 'unique identifier, read by the CSV import for every row


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Saves settings, runs the same checks as btnRunCSVImport_Click apart from the delimiter check
    ''' and registry write, then calls CSVImport with True where the Run button passes False.
    ''' Settings are saved even when a check stops the import.
    ''' </summary>
    Private Sub btnTestCSVImport_Click(sender As Object, e As EventArgs) Handles btnTestCSVImport.Click
        SaveSettings()
        If rbAddDocsToSameFolder.Checked = True And txtWorkspaceFolder.Text = "" Then
            MessageBox.Show("Please enter a starting folder for this type of import")
            txtWorkspaceFolder.Focus()
            Exit Sub
        End If
        If rbAddDocsToFilepathFolders.Checked = True And Not IsNumeric(txtFolderPathStartNumber.Text) Then
            MessageBox.Show("Please enter a number for the starting directory")
            txtFolderPathStartNumber.Focus()
            Exit Sub
        End If
        If rbAddDocsBasedonMetadataMap.Checked = True And lvCSVFolderMappings.Items.Count = 0 Then
            MessageBox.Show("Please assign the folders based on the metadata mappings")
            cboFolderMetadataField.Show()
            Exit Sub
        End If
        If FileNameSelected() = False Then
            MessageBox.Show("At least one of the CSV fields must be mapped to <PATHANDFILENAME>")
            TabControl2.SelectedTab = tabCSVFieldMappings

            Exit Sub
        End If
        If cbDocClass.Text = "" Then
            MessageBox.Show("Please enter a default doc class in the import options")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If
        If cbAuthor.Text = "" Then
            MessageBox.Show("Please enter a default author in the import options")
            tcOptions.SelectedTab = tpImportOptions
            Exit Sub
        End If
        CSVImport(True)
    End Sub

    ''' <summary>
    ''' Returns True when any mapping row's second column reads &lt;PATHANDFILENAME&gt;, whether or
    ''' not the row is checked; Option Compare Text makes the match ignore case.
    ''' </summary>
    Private Function FileNameSelected() As Boolean
        FileNameSelected = False
        For Each csvcol As ListViewItem In lvCSVImportFieldMappings.Items
            If csvcol.SubItems(1).Text = "<PATHANDFILENAME>" Then
                FileNameSelected = True
                Exit For
            End If
        Next

    End Function

    ''' <summary>
    ''' Tabs are identified by their caption. "My Workspaces" always opens; any other tab needs a
    ''' connection, shown by the server status label not being red, otherwise the user is sent back
    ''' to TabMyMatters. The ZIP and PST import tabs also require a target id to have been chosen.
    ''' </summary>
    Private Sub TabControl1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TabControl1.SelectedIndexChanged
        Debug.Print(TabControl1.SelectedTab.Text)
        Select Case TabControl1.SelectedTab.Text
            Case "My Workspaces"
                Exit Sub

            Case Else
                If tsslServer.ForeColor = Color.Red Then
                    MessageBox.Show("Please connect to an weldaVo system first")
                    TabControl1.SelectedTab = TabMyMatters
                    Exit Sub

                Else
                    Select Case TabControl1.SelectedTab.Text
                        Case "*Import From ZIP"
                            If txtZipRootImportID.Text = "" Then
                                MessageBox.Show("Please select the Workspace/Folder to import into")
                                TabControl1.SelectedTab = TabMyMatters

                            End If

                        Case "*Import From PST"
                            If txtPSTRootImportID.Text = "" Then
                                MessageBox.Show("Please select the Workspace/Folder to import into")
                                TabControl1.SelectedTab = TabMyMatters


                            End If

                    End Select
                End If
        End Select
    End Sub


    ''' <summary>
    ''' Saves settings, requires a delimiter and stores it, then applies the same checks as the Test
    ''' button before calling CSVImport(False).
    ''' </summary>
    Private Sub btnRunCSVImport_Click(sender As Object, e As EventArgs) Handles btnRunCSVImport.Click
        SaveSettings()
        Try

            ' The delimiter is stored under SOFTWARE_REG_ENTRY in the current user's registry
            ' hive; OpenSubKey gives Nothing when that key is missing, and the resulting error is
            ' caught and logged below.
            Dim regSettings As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)
            If cboDelimiterImport.Text = "" Then
                regSettings.Close()
                MessageBox.Show("Please select a delimiter for the import")
                cboDelimiterImport.Focus()
                Exit Sub
            Else
                regSettings.SetValue("DelimiterImport", cboDelimiterImport.Text)
                regSettings.Close()
            End If
            If rbAddDocsToSameFolder.Checked = True And txtWorkspaceFolder.Text = "" Then
                MessageBox.Show("Please enter a starting folder for this type of import")
                txtWorkspaceFolder.Focus()
                Exit Sub
            End If
            If rbAddDocsToFilepathFolders.Checked = True And Not IsNumeric(txtFolderPathStartNumber.Text) Then
                MessageBox.Show("Please enter a number for the starting directory")
                txtFolderPathStartNumber.Focus()
                Exit Sub
            End If
            If rbAddDocsBasedonMetadataMap.Checked = True And lvCSVFolderMappings.Items.Count = 0 Then
                MessageBox.Show("Please assign the folders based on the metadata mappings")
                cboFolderMetadataField.Show()
                Exit Sub
            End If
            If FileNameSelected() = False Then
                MessageBox.Show("At least one of the CSV fields must be mapped to <PATHANDFILENAME>")
                TabControl2.SelectedTab = tabCSVFieldMappings
                Exit Sub
            End If
            If cbDocClass.Text = "" Then
                MessageBox.Show("Please enter a default doc class in the import options")
                tcOptions.SelectedTab = tpImportOptions
                Exit Sub
            End If
            If cbAuthor.Text = "" Then
                MessageBox.Show("Please enter a default author in the import options")
                tcOptions.SelectedTab = tpImportOptions
                Exit Sub
            End If
            CSVImport(False)

        Catch ex As Exception
            Dim st As StackTrace = New StackTrace(ex, True)
            Dim li As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            li = li.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in btnRunCSVImport_Click: Line number " & li & " : " & ex.Message)
            WriteException("ERROR: in btnRunCSVImport_Click: Line number " & li & " : " & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' CheckedChanged also fires when the option is cleared, so the prompt is limited to the option
    ''' being selected without a workspace name or id; the option stays selected after the message.
    ''' </summary>
    Private Sub rbCSVImportIntoWorkspace_CheckedChanged(sender As Object, e As EventArgs) Handles rbCSVImportIntoWorkspace.CheckedChanged
        If rbCSVImportIntoWorkspace.Checked = True And (lblWorkspaceName.Text = "" Or lblWorkspaceID.Text = "") Then
            MessageBox.Show("Please select a Workspace or folder from the My Workspaces or Search tab")
            TabControl1.SelectedTab = TabMyMatters
        End If
    End Sub


End Class
