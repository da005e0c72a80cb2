' Turns one parsed CSV row into an import. It first resolves the target workspace, then builds a
' folder path inside it, and then does one of three things: imports a whole directory, extracts a
' zip, or builds a metadata dictionary and imports a single document. The workspace record found
' first is used by every later step, since its "name", "id", "wstype" and "database" entries feed
' the display path, folder creation and metadata validation. With boltest set, the row is only
' checked and reported in lvProgress, and no folder creation, directory, zip or document import
' runs. Option Compare Text makes every = and <> on strings here case-insensitive, so "<NONE>",
' "<SKIP>" and "Comments" match in any case; Dictionary keys and String methods such as Contains
' are not affected.
Option Compare Text
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns the value from CSVImportDoc, typed Object because no As clause is given, or Nothing
    ''' for every other outcome. csvfields is read by position: csvfilenamefieldnumber gives the
    ''' local file or directory path, csvfoldermapfieldnumber the value used to build folders, and
    ''' typefield the type matched against the directory and zip lists. versionimporttype, docnum
    ''' and version are only passed on to CSVImportDoc. Exceptions raised in the main body are
    ''' caught and reported here rather than passed to the caller.
    ''' </summary>
    Private Function ProcessCSVRow(ByVal csvfields As String(), ByVal csvfilenamefieldnumber As Integer, ByVal csvfoldermapfieldnumber As Integer, ByVal boltest As Boolean, ByVal versionimporttype As Integer, ByVal docnum As Integer, ByVal version As Integer, ByVal typefield As Integer)
        Dim progressitem As ListViewItem
        ' jsonresults is late-bound and holds the workspace record once one is resolved, read with
        ' string keys and a late-bound containskey call. While it is Nothing the row has no usable
        ' workspace, and the large If block further down skips all folder and import work.
        Dim jsonresults = Nothing
        Dim strdestinationfolder As String = ""
        Dim strWorkspaceName As String = ""
        Dim strWorkspaceArtifactid As String = ""
        ' Collects the final field values sent to CSVImportDoc; it is recreated before filling, so
        ' only entries built for this row are sent.
        Dim dicCustomMetadata As New Dictionary(Of String, String)
        Dim newdoc As Object = Nothing
        Dim treeparent As TreeNode
        Dim strNewFileName As String = ""
        Dim mappingrow As ListViewItem
        Dim ofileinfo As FileInfo

        Try
            Debug.Print(Join(csvfields, ","))
            ' Each row first gets a progress line with its raw fields rejoined by commas, and the
            ' row's own error or status lines are added right after it, so lvProgress reads as a
            ' row followed by its outcome.
            progressitem = lvProgress.Items.Add(String.Join(",", csvfields))
            progressitem.EnsureVisible()
            'find workspace based on workspace name in csv file
            If rbCSVImportIntoMetadataWorkspaces.Checked = True Then
                'find corresponding workspace
                Dim workspaceposition As Integer
                ' The Select reads workspaceposition after FindWorkspace returns, and its case
                ' messages give the meaning: -1 is a lookup error, 0 no match, 1 exactly one
                ' match, and anything larger an ambiguous match. Only the single-match case keeps
                ' jsonresults. Every other case sets it to Nothing, logs the row and records it in
                ' the exception tree, so the row is not imported.
                jsonresults = FindWorkspace(csvfields, workspaceposition)
                Select Case workspaceposition
                    Case -1
                        jsonresults = Nothing
                        progressitem = lvProgress.Items.Add("Error locating Workspace")
                        progressitem.ForeColor = Color.Red
                        WriteLog(bolLog, "ERROR: locating Workspace " & Join(csvfields, ","))
                        WriteException("ERROR: locating Workspace " & Join(csvfields, ","), Nothing, Nothing)
                    Case 0
                        jsonresults = Nothing
                        'No workspaces found that match
                        progressitem = lvProgress.Items.Add("No Workspace found")
                        progressitem.ForeColor = Color.Red
                        WriteLog(bolLog, "ERROR: No Workspaces found " & Join(csvfields, ","))
                        WriteException("ERROR: No Workspaces found " & Join(csvfields, ","), Nothing, Nothing)
                    Case 1
                        WriteLog(bolLog, "Workspace found " + jsonresults("name") + " " + Join(csvfields, ","))
                    Case Else
                        jsonresults = Nothing
                        'more than one workspace found
                        progressitem = lvProgress.Items.Add("Multiple Workspace found")
                        progressitem.ForeColor = Color.Red
                        WriteLog(bolLog, "ERROR: Multiple Workspaces found " & Join(csvfields, ","))
                        WriteException("ERROR: Multiple Workspaces found " & Join(csvfields, ","), Nothing, Nothing)
                End Select
            ElseIf rbCSVImportIntoWorkspace.Checked = True Then
                'use workspaceid to locate workspace artifactid
                'needed a way to error out the creation of folders when the workspace is not found
                If IsNothing(jsonresults) Then
                    ' The label must contain "!". The text before the first "!" becomes the
                    ' library segment of the REST path, and the whole label text becomes the
                    ' workspace segment: a label "LIB1!W9" gives
                    ' "/libraries/LIB1/workspaces/LIB1!W9". An empty label, or one without "!",
                    ' goes to the message box branch instead.
                    If lblWorkspaceID.Text <> "" And lblWorkspaceID.Text.Contains("!") Then
                        Dim workspaceid = lblWorkspaceID.Text.Split("!")
                        strWorkspaceArtifactid = "/libraries/" + workspaceid(0) + "/workspaces/" + lblWorkspaceID.Text
                        ' A response with a "data" key is unwrapped, so later lookups of "name",
                        ' "id", "wstype" and "database" read the workspace record itself. A
                        ' response without "data" is reported as a lookup error. When RestCall
                        ' returns Nothing, no message is added and the row is skipped.
                        jsonresults = RestCall(strWorkspaceArtifactid, "GET", "")
                        If jsonresults IsNot Nothing Then
                            If jsonresults.containskey("data") Then
                                jsonresults = jsonresults("data")
                            Else
                                progressitem = lvProgress.Items.Add("Error locating workspace using Workspace ID")
                                progressitem.ForeColor = Color.Red
                                WriteLog(bolLog, "ERROR: locating Workspace using Workspace ID " & lblWorkspaceID.Text)
                                WriteException("ERROR: locating Workspace using Workspace ID " & lblWorkspaceID.Text, Nothing, Nothing)
                                jsonresults = Nothing
                            End If
                        End If
                    Else
                        ' Raised on each call while no workspace is selected. jsonresults stays
                        ' Nothing, so after the tab switches to TabMyMatters this row is skipped.
                        MessageBox.Show("Please select a workspace for the CSV import")
                        TabControl1.SelectedTab = TabMyMatters
                    End If
                End If
            Else
                ' With neither workspace option selected, no workspace is resolved and the row
                ' produces only its progress line.
                jsonresults = Nothing
            End If
            ' Everything below needs the resolved workspace record. strdestinationfolder starts as
            ' the expanded base folder and is then extended by the chosen folder option; with the
            ' same-folder option, whose branch is empty, it stays as the base folder alone.
            If jsonresults IsNot Nothing Then
                'only check the import folder if the original import folder text box has any text
                If txtWorkspaceFolder.Text <> "" Then
                    'check folder path for any variables - handles, 
                    '<<import_path>> - relativity import folder
                    'variables from the csv file <<variable>>
                    strdestinationfolder = CheckForVariablesInFolderPath(txtWorkspaceFolder.Text, jsonresults)
                    WriteLog(bolLog, "Doc will be imported into " & strdestinationfolder)
                Else
                    strdestinationfolder = ""
                End If
                'RDC has 2 options for folder paths
                'putting all docs into a different folder than the import folder
                'doc path corresponds to folderpath in workspace
                '1 import all docs into the same folder and use a metadata field to display a filepath
                If rbAddDocsToSameFolder.Checked Then
                    '2 create folder paths based on metadata filepath
                ElseIf rbAddDocsToFilepathFolders.Checked = True Then
                    ' The folder-map field is split on backslashes. The segments from the 1-based
                    ' txtFolderPathStartNumber up to, but not including, the last one are
                    ' appended, and the last segment is dropped as the file name. For
                    ' "C:\Data\ClientA\Reports\a.pdf" with start number 2, indexes 1 to 3 give
                    ' "Data\ClientA\Reports". A start number that points at the file-name segment
                    ' adds nothing, and non-numeric text makes CInt throw into the Catch.
                    Dim strArray() As String = csvfields(csvfoldermapfieldnumber).Split("\")
                    Debug.Print(strArray(CInt(txtFolderPathStartNumber.Text) - 1))
                    For i = CInt(txtFolderPathStartNumber.Text) - 1 To strArray.GetUpperBound(0) - 1
                        If strdestinationfolder = "" Then
                            strdestinationfolder = strArray(i)
                        Else
                            strdestinationfolder += "\" + strArray(i)
                        End If
                    Next
                    '3 import metadata map
                ElseIf rbAddDocsBasedonMetadataMap.Checked = True Then
                    ' Only the first mapping row whose text equals the folder-map field, ignoring
                    ' case, is used. Its second column is a folder template that goes through the
                    ' same variable expansion as the base folder and is appended to it. With no
                    ' matching row, the destination stays as the base folder.
                    For Each foldermapping In lvCSVFolderMappings.Items
                        If foldermapping.Text.ToUpper = csvfields(csvfoldermapfieldnumber).ToUpper Then
                            If strdestinationfolder = "" Then
                                strdestinationfolder = CheckForVariablesInFolderPath(foldermapping.SubItems(1).Text, jsonresults)
                            Else
                                strdestinationfolder += "\" + CheckForVariablesInFolderPath(foldermapping.SubItems(1).Text, jsonresults)
                            End If
                            Exit For
                        End If
                    Next
                End If
                'StartsWith is used when importing into the root folder and the folder path starts with a \
                'root folder is represented as empty string or nothing
                If strdestinationfolder.StartsWith("\") Then
                    ' strWorkspaceName is the display path: the workspace name, a backslash, then
                    ' the destination. Name "Matter A" with destination "Inbox\Q1" gives "Matter
                    ' A\Inbox\Q1". A destination "\Inbox" gives "Matter A\Inbox" without a doubled
                    ' separator, and an empty destination gives "Matter A\" with a trailing one.
                    ' It is shown in test runs and passed to CSVImportDoc.
                    strWorkspaceName = jsonresults("name") + strdestinationfolder
                Else
                    strWorkspaceName = jsonresults("name") + "\" + strdestinationfolder
                End If
                If boltest = True Then
                    progressitem = lvProgress.Items.Add("Import location will be " + strWorkspaceName)
                    progressitem.ForeColor = Color.Green
                End If
                ' The file-name column holds a local path that is tested below with
                ' Directory.Exists or File.Exists, so a relative value resolves against the
                ' process's current directory.
                strNewFileName = csvfields(csvfilenamefieldnumber)
                'If checking for valid import files here then no processing of metadata is required
                If validBatchCSVImportDirectories.Contains(csvfields(typefield).ToLower) Then
                    If Directory.Exists(strNewFileName) Then
                        ' Runs in test runs as well: Item2 of GetDirectoryStats is added to
                        ' pbarImport.Maximum, so the progress bar range grows for each directory
                        ' row found.
                        Dim dirstats As Tuple(Of Long, Integer) = GetDirectoryStats(strNewFileName)
                        pbarImport.Maximum += dirstats.Item2
                        progressitem = lvProgress.Items.Add("Directory defined in CSV file will be imported: " + strNewFileName)
                        progressitem.ForeColor = Color.Green
                        If boltest = False Then
                            'jsonresults is workspace
                            Dim folderparts() As String = strdestinationfolder.Split("\")
                            Dim incrementcount As Integer = 0
                            Dim folderjson = jsonresults
                            Dim subfolderparentid = ""
                            For Each subfoldername In folderparts
                                incrementcount += 1
                                If incrementcount = 1 Then
                                    folderjson = CreateOrFindFolder(folderjson("id"), subfoldername, folderjson("wstype"), True, False)
                                    subfolderparentid = folderjson("id")
                                Else
                                    folderjson = CreateOrFindFolder(subfolderparentid, subfoldername, folderjson("folder_type"), True, False)
                                    subfolderparentid = folderjson("id")
                                End If
                            Next
                            ' folderjson now holds the deepest folder, so its name goes with
                            ' its id.
                            ImportFolder(strNewFileName, subfolderparentid, "folder", folderjson("name"))
                        End If
                    End If
                Else
                    If File.Exists(strNewFileName) Then
                        ofileinfo = New FileInfo(strNewFileName)
                        ' Extraction needs both the checkbox and a zip type in the type column. A
                        ' zip row that fails either test falls through to the single-document
                        ' branch and is imported as an ordinary file with metadata.
                        If chkExtractZipFiles.Checked And validBatchCSVImportZipTypes.Contains(csvfields(typefield).ToLower) Then
                            progressitem = lvProgress.Items.Add("Zip file will be extracted and imported: " + strNewFileName)
                            progressitem.ForeColor = Color.Green
                            If boltest = False Then
                                'jsonresults is workspace
                                Dim folderparts() As String = strdestinationfolder.Split("\")
                                Dim incrementcount As Integer = 0
                                Dim folderjson = jsonresults
                                Dim subfolderparentid = ""
                                For Each subfoldername In folderparts
                                    incrementcount += 1
                                    If incrementcount = 1 Then
                                        folderjson = CreateOrFindFolder(folderjson("id"), subfoldername, folderjson("wstype"), True, False)
                                        subfolderparentid = folderjson("id")
                                    Else
                                        folderjson = CreateOrFindFolder(subfolderparentid, subfoldername, folderjson("folder_type"), True, False)
                                        subfolderparentid = folderjson("id")
                                    End If
                                Next
                                ImportNestedZip(subfolderparentid, strNewFileName, Path.GetFileName(strNewFileName), False)
                            End If
                        Else
                            'loop thru rows on metadata mapping to create a new array to include additional info to validate metadata
                            Dim dicProfileFields As New Dictionary(Of String, String)
                            Dim dicDefaultProfileFields As New Dictionary(Of String, String)
                            Dim strfullmessage As String = ""
                            ' Mapping row i pairs with csvfields(i) by position, so a mapping list
                            ' with more rows than this row has fields makes csvfields(i) throw,
                            ' and the row ends in the Catch. Rows whose text is "<NONE>", or whose
                            ' second column is blank or "<SKIP>", are ignored.
                            For i = 0 To lvCSVImportFieldMappings.Items.Count - 1
                                mappingrow = lvCSVImportFieldMappings.Items(i)
                                If mappingrow.Text <> "<NONE>" Then
                                    If mappingrow.SubItems(1).Text <> "" And mappingrow.SubItems(1).Text <> "<SKIP>" Then
                                        If mappingrow.SubItems(1).Text = "Comments" Then
                                            'read comments to put into comments
                                            If strfullmessage = "" Then
                                                ' Each row mapped to "Comments" adds one "header:
                                                ' value" line, where SubItems(0) is the row's own
                                                ' text. Mapped columns Note="abc" and Ref="42" give
                                                ' "Note: abc", a newline, then "Ref: 42".
                                                strfullmessage = mappingrow.SubItems(0).Text & ": " & csvfields(i)
                                            Else
                                                strfullmessage += vbNewLine & mappingrow.SubItems(0).Text & ": " & csvfields(i)
                                            End If
                                        Else
                                            ' Both dictionaries get the same Tag key in the same
                                            ' step, so later code can read the default for any key
                                            ' present in dicProfileFields without checking. Keys
                                            ' match exactly, regardless of Option Compare Text, so
                                            ' a Tag must be spelled exactly as the lowercase keys
                                            ' read below ("name", "type", "custom1" and so on) to
                                            ' be used. A Tag repeated on two mapped rows makes Add
                                            ' throw and sends the row to the Catch.
                                            dicProfileFields.Add(mappingrow.Tag, csvfields(i))
                                            dicDefaultProfileFields.Add(mappingrow.Tag, mappingrow.SubItems(2).Text)
                                        End If
                                    End If
                                End If
                            Next
                            ' Starts empty for this row; when any Comments columns were mapped,
                            ' the joined comment is its first entry.
                            dicCustomMetadata = New Dictionary(Of String, String)
                            If strfullmessage <> "" Then
                                dicCustomMetadata.Add("comment", strfullmessage)
                            End If
                            'check for required dtSearch fields - name, type, class
                            Dim strName As String = ""
                            ' Names longer than 254 characters keep only their first 254, so a
                            ' 300-character name loses its last 46. A mapped but empty name is
                            ' still sent as an empty string.
                            If dicProfileFields.ContainsKey("name") Then
                                If dicProfileFields.Item("name").ToString.Length > 254 Then
                                    strName = dicProfileFields.Item("name").ToString.Substring(0, 254)
                                Else
                                    strName = dicProfileFields.Item("name")
                                End If
                                dicCustomMetadata.Add("name", strName)
                            End If
                            'type metadata in csv that is not found in the default values check for validity
                            If dicProfileFields.ContainsKey("type") Then
                                ' Type is resolved in order: the CSV value first, then the mapped
                                ' default, each validated against the workspace's "database". If
                                ' both fail, no type is sent. The reasons go to the log, and to
                                ' lvProgress only when chkDebug is checked. Unlike class, type has
                                ' no form-level fallback.
                                If ValidateMetadata(boltest, "types", dicProfileFields.Item("type"), jsonresults("database")) Then
                                    dicCustomMetadata.Add("type", dicProfileFields.Item("type"))
                                Else
                                    'bad value in csv then check default value 
                                    WriteLog(bolLog, "Invalid Doc Type in csv row")
                                    If chkDebug.Checked Then
                                        progressitem = lvProgress.Items.Add("Invalid Doc Type in csv row")
                                        progressitem.ForeColor = Color.Red
                                        progressitem.EnsureVisible()
                                    End If
                                    'check here if default metadata is in profile
                                    If dicDefaultProfileFields.Item("type") <> "" Then
                                        ' The default is read without ContainsKey because it was
                                        ' added together with the CSV value; a blank default skips
                                        ' straight to a log line.
                                        If ValidateMetadata(boltest, "types", dicDefaultProfileFields.Item("type"), jsonresults("database")) Then
                                            dicCustomMetadata.Add("type", dicDefaultProfileFields.Item("type"))
                                        Else
                                            WriteLog(bolLog, "Invalid Default Doc Type " & dicDefaultProfileFields.Item("type"))
                                            If chkDebug.Checked Then
                                                progressitem = lvProgress.Items.Add("Invalid Default Doc Type " & dicDefaultProfileFields.Item("type"))
                                                progressitem.ForeColor = Color.Red
                                                progressitem.EnsureVisible()
                                            End If
                                        End If
                                    Else
                                        WriteLog(bolLog, "Default Doc Type not defined in row " & strNewFileName)
                                    End If
                                End If
                            Else
                                WriteLog(bolLog, "Doc Type not defined in row " & strNewFileName)
                            End If
                            'class metadata in csv that is not found in the default values check for validity
                            If dicProfileFields.ContainsKey("class") Then
                                ' Class follows the same order as type, CSV value then default,
                                ' validated against "classes".
                                If ValidateMetadata(boltest, "classes", dicProfileFields.Item("class"), jsonresults("database")) Then
                                    dicCustomMetadata.Add("class", dicProfileFields.Item("class"))
                                Else
                                    'bad value in csv then check default value 
                                    WriteLog(bolLog, "Invalid Doc Class in csv row")
                                    If chkDebug.Checked Then
                                        progressitem = lvProgress.Items.Add("Invalid Doc Class in csv row")
                                        progressitem.ForeColor = Color.Red
                                        progressitem.EnsureVisible()
                                    End If
                                    'check here if default metadata is in profile
                                    If dicDefaultProfileFields.Item("class") <> "" Then
                                        If ValidateMetadata(boltest, "classes", dicDefaultProfileFields.Item("class"), jsonresults("database")) Then
                                            dicCustomMetadata.Add("class", dicDefaultProfileFields.Item("class"))
                                        Else
                                            WriteLog(bolLog, "Invalid Default Doc Class " & dicDefaultProfileFields.Item("class"))
                                            If chkDebug.Checked Then
                                                progressitem = lvProgress.Items.Add("Invalid Default Doc Class " & dicDefaultProfileFields.Item("class"))
                                                progressitem.ForeColor = Color.Red
                                                progressitem.EnsureVisible()
                                            End If
                                        End If
                                    Else
                                        WriteLog(bolLog, "Default Doc Class not defined in row " & strNewFileName)
                                    End If
                                End If
                            Else
                                WriteLog(bolLog, "Doc Class not defined in row " & strNewFileName)
                            End If
                            'class metadata not found in csv metadata so add doc class based on file type
                            If Not dicCustomMetadata.ContainsKey("class") Then
                                ' When neither the CSV nor the default gave a valid class, the
                                ' form supplies one by extension: ".msg" files in any case take
                                ' cbEmailDocClass, and all others take cbDocClass. A blank combo
                                ' leaves class unset. ofileinfo was built from the same path once
                                ' the file was found.
                                If ofileinfo.Extension.ToUpper = ".MSG" Then
                                    If cbEmailDocClass.Text <> "" Then
                                        dicCustomMetadata.Add("class", cbEmailDocClass.Text)
                                    End If
                                Else
                                    If cbDocClass.Text <> "" Then
                                        dicCustomMetadata.Add("class", cbDocClass.Text)
                                    End If
                                End If
                            End If
                            'author
                            'if the csv metadata has the author lookup the author object and get the artifactid 
                            'else try and use the default author
                            'if the default author is not found then use the importing user object
                            If dicProfileFields.ContainsKey("author") Then
                                ' Author is validated against "users", first the CSV value and
                                ' then the default. When both fail, or the column is not mapped,
                                ' cbAuthor fills it; only an empty cbAuthor leaves the document
                                ' without an author.
                                If ValidateMetadata(boltest, "users", dicProfileFields.Item("author"), jsonresults("database")) Then
                                    dicCustomMetadata.Add("author", dicProfileFields.Item("author"))
                                Else
                                    'bad value in csv then check default value 
                                    WriteLog(bolLog, "Invalid Author in csv row")
                                    If chkDebug.Checked Then
                                        progressitem = lvProgress.Items.Add("Invalid Author in csv row")
                                        progressitem.ForeColor = Color.Red
                                        progressitem.EnsureVisible()
                                    End If
                                    'check here if default metadata is in profile
                                    If dicDefaultProfileFields.Item("author") <> "" Then
                                        If ValidateMetadata(boltest, "users", dicDefaultProfileFields.Item("author"), jsonresults("database")) Then
                                            dicCustomMetadata.Add("author", dicDefaultProfileFields.Item("author"))
                                        Else
                                            WriteLog(bolLog, "Invalid Default Author " & dicDefaultProfileFields.Item("author"))
                                            If chkDebug.Checked Then
                                                progressitem = lvProgress.Items.Add("Invalid Author " & dicDefaultProfileFields.Item("author"))
                                                progressitem.ForeColor = Color.Red
                                                progressitem.EnsureVisible()
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                WriteLog(bolLog, "Author not defined in row " & strNewFileName)
                            End If
                            If dicCustomMetadata.ContainsKey("author") = False Then
                                If cbAuthor.Text <> "" Then
                                    dicCustomMetadata.Add("author", cbAuthor.Text)
                                Else
                                    WriteLog(bolLog, "No Default Author specified in Import Options")
                                    If chkDebug.Checked Then
                                        progressitem = lvProgress.Items.Add("No Default Author specified in Import Options")
                                        progressitem.ForeColor = Color.Red
                                        progressitem.EnsureVisible()
                                    End If
                                End If
                            End If
                            'operator
                            'if the csv metadata has the operator validate it
                            'else try and use the default operator
                            If dicProfileFields.ContainsKey("operator") Then
                                ' Operator uses the same CSV-then-default validation against
                                ' "users", but has no form fallback and writes no log line when
                                ' the column is not mapped.
                                If ValidateMetadata(boltest, "users", dicProfileFields.Item("operator"), jsonresults("database")) Then
                                    dicCustomMetadata.Add("operator", dicProfileFields.Item("operator"))
                                Else
                                    'bad value in csv then check default value 
                                    WriteLog(bolLog, "Invalid Operator in csv row")
                                    If chkDebug.Checked Then
                                        progressitem = lvProgress.Items.Add("Invalid Operator in csv row")
                                        progressitem.ForeColor = Color.Red
                                        progressitem.EnsureVisible()
                                    End If
                                    'check here if default metadata is in profile
                                    If dicDefaultProfileFields.Item("operator") <> "" Then
                                        If ValidateMetadata(boltest, "users", dicDefaultProfileFields.Item("operator"), jsonresults("database")) Then
                                            dicCustomMetadata.Add("operator", dicDefaultProfileFields.Item("operator"))
                                        Else
                                            WriteLog(bolLog, "Invalid Default Operator " & dicDefaultProfileFields.Item("operator"))
                                            If chkDebug.Checked Then
                                                progressitem = lvProgress.Items.Add("Invalid Default Operator " & dicDefaultProfileFields.Item("operator"))
                                                progressitem.ForeColor = Color.Red
                                                progressitem.EnsureVisible()
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            'add create date
                            If dicProfileFields.ContainsKey("createdate") Then
                                'Convert date value into a format that will work with most datetime fields
                                'convert date into formate  yyyy-MM-ddTHH:mm:ss.fffffffzzz
                                'this is the relativity date format
                                If IsDate(dicProfileFields.Item("createdate")) Then
                                    ' IsDate and Convert.ToDateTime both parse with the current
                                    ' culture, so the same text can read differently under other
                                    ' regional settings; values IsDate rejects are reported and
                                    ' left out. "zzz" writes the machine's local UTC offset into
                                    ' the value. A supervised import also fills create_date with
                                    ' the same string.
                                    dicCustomMetadata.Add("file_create_date", Convert.ToDateTime(dicProfileFields.Item("createdate")).ToString("yyyy-MM-ddTHH:mm:ss.fffffffzzz"))
                                    If chkSupervisedImport.Checked Then
                                        dicCustomMetadata.Add("create_date", Convert.ToDateTime(dicProfileFields.Item("createdate")).ToString("yyyy-MM-ddTHH:mm:ss.fffffffzzz"))
                                    End If
                                Else
                                    progressitem = lvProgress.Items.Add("Invalid create date format detected " & dicProfileFields.Item("createdate"))
                                    progressitem.ForeColor = Color.Red
                                    WriteLog(bolLog, "Invalid create date format " & dicProfileFields.Item("createdate") & " " & strNewFileName)
                                End If
                            End If
                            If dicProfileFields.ContainsKey("editdate") Then
                                'Convert date value into a format that will work with most datetime fields
                                'convert date into formate  yyyy-MM-ddTHH:mm:ss.fffffffzzz
                                'this is the relativity date format
                                If IsDate(dicProfileFields.Item("editdate")) Then
                                    ' The edit date uses the same parse and format as the create
                                    ' date, filling file_edit_date, plus edit_date for supervised
                                    ' imports.
                                    dicCustomMetadata.Add("file_edit_date", Convert.ToDateTime(dicProfileFields.Item("editdate")).ToString("yyyy-MM-ddTHH:mm:ss.fffffffzzz"))
                                    If chkSupervisedImport.Checked Then
                                        dicCustomMetadata.Add("edit_date", Convert.ToDateTime(dicProfileFields.Item("editdate")).ToString("yyyy-MM-ddTHH:mm:ss.fffffffzzz"))
                                    End If
                                Else
                                    progressitem = lvProgress.Items.Add("Invalid edit date format detected " & dicProfileFields.Item("editdate"))
                                    progressitem.ForeColor = Color.Red
                                    WriteLog(bolLog, "Invalid edit date format " & dicProfileFields.Item("editdate") & " " & strNewFileName)
                                End If
                            End If

                            'needed a way to handle metadata into custom1, custom2,custom3, etc
                            'key is the metadata embedded in the tag of the listview row

                            'check for custom metadata
                            'add data from csv to metadata or use the default metadata if the field is blank
                            If dicProfileFields.ContainsKey("custom1") Then
                                ' Only the custom keys tested in this sequence are copied; other
                                ' keys gathered from the mapping, such as custom13, never reach
                                ' dicCustomMetadata. Each call gets the CSV value, the mapped
                                ' default, the target dictionary and the workspace's "database".
                                AddCSVToProfile(boltest, "custom1", dicProfileFields.Item("custom1"), dicDefaultProfileFields.Item("custom1"), dicCustomMetadata, jsonresults("database"))
                            End If

                            If dicProfileFields.ContainsKey("custom2") Then
                                ' custom2 is resolved with custom1 as its parent, and both custom1
                                ' values are read with Item. A custom2 mapping therefore needs a
                                ' custom1 mapping too; without it, the lookup throws and the row
                                ' ends in the Catch.
                                AddCSVToProfileParentChild(boltest, "custom2", dicProfileFields.Item("custom2"), dicDefaultProfileFields.Item("custom2"), dicProfileFields.Item("custom1"), dicDefaultProfileFields.Item("custom1"), dicCustomMetadata, jsonresults("database"))
                            End If

                            If dicProfileFields.ContainsKey("custom3") Then
                                AddCSVToProfile(boltest, "custom3", dicProfileFields.Item("custom3"), dicDefaultProfileFields.Item("custom3"), dicCustomMetadata, jsonresults("database"))
                            End If

                            If dicProfileFields.ContainsKey("custom4") Then
                                AddCSVToProfile(boltest, "custom4", dicProfileFields.Item("custom4"), dicDefaultProfileFields.Item("custom4"), dicCustomMetadata, jsonresults("database"))
                            End If

                            If dicProfileFields.ContainsKey("custom5") Then
                                AddCSVToProfile(boltest, "custom5", dicProfileFields.Item("custom5"), dicDefaultProfileFields.Item("custom5"), dicCustomMetadata, jsonresults("database"))
                            End If

                            If dicProfileFields.ContainsKey("custom6") Then
                                AddCSVToProfile(boltest, "custom6", dicProfileFields.Item("custom6"), dicDefaultProfileFields.Item("custom6"), dicCustomMetadata, jsonresults("database"))
                            End If

                            If dicProfileFields.ContainsKey("custom7") Then
                                AddCSVToProfile(boltest, "custom7", dicProfileFields.Item("custom7"), dicDefaultProfileFields.Item("custom7"), dicCustomMetadata, jsonresults("database"))
                            End If

                            If dicProfileFields.ContainsKey("custom8") Then
                                AddCSVToProfile(boltest, "custom8", dicProfileFields.Item("custom8"), dicDefaultProfileFields.Item("custom8"), dicCustomMetadata, jsonresults("database"))
                            End If

                            If dicProfileFields.ContainsKey("custom9") Then
                                AddCSVToProfile(boltest, "custom9", dicProfileFields.Item("custom9"), dicDefaultProfileFields.Item("custom9"), dicCustomMetadata, jsonresults("database"))
                            End If

                            If dicProfileFields.ContainsKey("custom10") Then
                                AddCSVToProfile(boltest, "custom10", dicProfileFields.Item("custom10"), dicDefaultProfileFields.Item("custom10"), dicCustomMetadata, jsonresults("database"))
                            End If

                            If dicProfileFields.ContainsKey("custom11") Then
                                AddCSVToProfile(boltest, "custom11", dicProfileFields.Item("custom11"), dicDefaultProfileFields.Item("custom11"), dicCustomMetadata, jsonresults("database"))
                            End If

                            If dicProfileFields.ContainsKey("custom12") Then
                                AddCSVToProfile(boltest, "custom12", dicProfileFields.Item("custom12"), dicDefaultProfileFields.Item("custom12"), dicCustomMetadata, jsonresults("database"))
                            End If

                            If dicProfileFields.ContainsKey("custom29") Then
                                AddCSVToProfile(boltest, "custom29", dicProfileFields.Item("custom29"), dicDefaultProfileFields.Item("custom29"), dicCustomMetadata, jsonresults("database"))
                            End If

                            If dicProfileFields.ContainsKey("custom30") Then
                                ' custom30 pairs with custom29 the same way, so a custom30 mapping
                                ' needs a custom29 mapping too.
                                AddCSVToProfileParentChild(boltest, "custom30", dicProfileFields.Item("custom30"), dicDefaultProfileFields.Item("custom30"), dicProfileFields.Item("custom29"), dicDefaultProfileFields.Item("custom29"), dicCustomMetadata, jsonresults("database"))
                            End If

                            If boltest = False Then
                                ' newdoc is assigned only here. Test runs, folders, zips and skipped
                                ' rows return Nothing.
                                newdoc = CSVImportDoc(strWorkspaceName, jsonresults, strdestinationfolder, strNewFileName, dicCustomMetadata, versionimporttype, docnum, version)
                            End If

                        End If
                    Else
                        ' A missing file is reported with the whole row, both in the log and in
                        ' the exception tree, and the row returns Nothing.
                        progressitem = lvProgress.Items.Add("File not found")
                        progressitem.ForeColor = Color.Red
                        WriteLog(bolLog, "ERROR: File not found " & Join(csvfields, ","))
                        WriteException("ERROR: File not found " & Join(csvfields, ","), Nothing, Nothing)
                    End If
                End If
            End If
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim errorline As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            errorline = errorline.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in ProcessCSVRow: Line number " & errorline & " : " & ex.Message)
            progressitem = lvProgress.Items.Add(ex.Message)
            progressitem.ForeColor = Color.Red
            progressitem.EnsureVisible()
            ' WriteException returns a TreeNode, which is passed back in as the parent, so the
            ' exception message nests under the "Error in ProcessCSVRow routine" node.
            treeparent = WriteException("Error in ProcessCSVRow routine", Nothing, Nothing)
            WriteException(ex.Message, treeparent, Nothing)
        End Try
        ' progressitem is set at the top and again in the Catch block, so it is never Nothing here.
        progressitem.EnsureVisible()
        ' DoEvents lets the form process pending messages before the next row, so lvProgress and
        ' pbarImport repaint as each row finishes.
        Application.DoEvents()
        Return newdoc
    End Function

End Class
