' Uploads one local file into a folder of a REST document service, sending a JSON document profile
' and the file bytes together in a single multipart POST. Option Compare Text makes every plain
' string comparison and Select Case in this file case-insensitive, so "ZIP" and "zip" match alike.
' The work runs in a fixed order: load the folder and its workspace, reject temp, empty and
' unconfigured files, check for duplicates, fill the profile and any required fields from the
' folder, the workspace or the form, then stream the upload and read the reply. Progress and
' outcome go to a ListView row, the log, the exception tree and the form-level counters of
' imported, duplicate and skipped documents.
Option Compare Text

Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json

Partial Public Class Form1
    Inherits Form


    ''' <summary>
    ''' Imports the single file at filepath into folder folderid and returns True only when the
    ''' server accepted a new document or a non-duplicate email. returncode reports the outcome to
    ''' the caller: "0" just before the upload request, the HTTP status of the reply or of a failed
    ''' request, "-1" for a closed connection, and "200" for files deliberately skipped or found to
    ''' be duplicates. newdocobj receives the server's data object after an upload. docnum and
    ''' version are only used for supervised imports with versionimporttype 1, and newdocprofile and
    ''' docname let the caller preset profile values and the document name.
    ''' </summary>
    Private Function ImportFile(filepath As String, folderid As String, foldertype As String, foldername As String, ByRef returncode As String, importtype As String, ByRef newdocobj As Object, versionimporttype As Integer, docnum As Integer, version As Integer, Optional newdocprofile As Dictionary(Of String, String) = Nothing, Optional docname As String = "") As Boolean
        Dim returnobject As Object
        Dim doctype As String = ""
        ' The author value comes from the author combo box and the operator value from the form's
        ' userid; both are written only when the caller's profile lacks them.
        Dim strUserName As String = cbAuthor.Text
        Dim operatorname As String = userid
        Dim strtext As String
        Dim objReader As StreamReader
        Dim strResponseData As String
        Dim classobj As Object
        Dim duplicateobj As Object = Nothing
        Dim errNode As TreeNode
        Dim errCount As Integer
        Dim errItem As Object
        Dim folderobj As Object = Nothing
        Dim dbobj As Object = Nothing
        ' haserror becomes True when any required field cannot be filled; once set it stays True
        ' and blocks the upload for this file.
        Dim haserror As Boolean = False
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim isSuccess As Boolean
        Dim errNode2 As TreeNode
        Dim removestr As String = "\s\(\d+v\d+\)" 'Regex to remove version suffix
        ' flIsEmail is set for .msg files and later decides whether the server's reply is read as
        ' an email result, where an activity_date key marks a duplicate.
        Dim flIsEmail As Boolean = False
        Dim flIsNRL As Boolean = False
        Dim displaymessage As String = ""
        ' flSuccess is the return value; every path that does not end in an accepted upload leaves
        ' it False.
        Dim flSuccess As Boolean
        ' Any exception not handled further in lands in the Catch at the end, which logs it and
        ' returns False.
        Try
            ' The progress label depends on the import kind: PST items show the profile's name
            ' entry or a fixed unknown-subject text, and every other kind shows docname when given
            ' and the file path otherwise.
            If importtype.ToUpper = "PST" Then
                If newdocprofile IsNot Nothing Then
                    If newdocprofile.ContainsKey("name") Then
                        displaymessage = "Importing: " & newdocprofile("name")
                    Else
                        displaymessage = "Importing: Unknown email subject"
                    End If
                Else
                    displaymessage = "Importing: Unknown email subject"
                End If
            Else

                If docname <> "" Then
                    displaymessage = "Importing: " & docname
                Else
                    displaymessage = "Importing: " & filepath
                End If
            End If
            ' One ListView row is created per call; later steps rewrite this row's text and
            ' colour, while the email and document result paths and the move-mode delete add
            ' further rows.
            Dim msg As ListViewItem = lvProgress.Items.Add(displaymessage)
            ' DoEvents processes pending window messages so the new row is painted before the
            ' blocking REST calls below start.
            Application.DoEvents()
            flSuccess = False 'file uploaded successfully
            'Get folder details (profile fields, security, email rules etc)
            Dim libname As String = folderid.Split("!")(0)
            Dim endpoint As String = customerendpoint & "/libraries/" & libname & "/folders/" & folderid
            ' RestCall returns a late-bound object that is probed with containskey and Item; a
            ' Nothing result or one without a data key is treated as folder not found.
            folderobj = RestCall(endpoint, "GET", "")
            If folderobj IsNot Nothing Then
                If folderobj.containskey("data") Then
                    ' The reply is unwrapped to its data entry, which supplies workspace_id here
                    ' and the profile defaults used later for subclass and required custom fields.
                    folderobj = folderobj.Item("data")
                    'Get Database level profile fields
                    endpoint = customerendpoint + "/libraries/" + libname + "/workspaces/" + folderobj.Item("workspace_id")
                    ' The workspace record is fetched so its top-level keys can serve as
                    ' second-choice defaults for required custom fields; dbobj ends as Nothing
                    ' when the folder had no data or the workspace reply has no data key.
                    dbobj = RestCall(endpoint, "GET", "")
                    If dbobj IsNot Nothing Then
                        If dbobj.containskey("data") Then
                            dbobj = dbobj.Item("data")
                        Else
                            dbobj = Nothing
                        End If
                    End If
                Else
                    folderobj = Nothing
                    dbobj = Nothing
                End If
            End If
            ' Everything below needs the folder record; when it could not be loaded, the Else at
            ' the end reports the folder as missing, changes no counter and leaves returncode as
            ' the caller passed it.
            If folderobj IsNot Nothing Then
                Dim importThisFile As Boolean = True
                Dim finfo As New IO.FileInfo(filepath)
                ' Names beginning with a tilde are treated as temporary files: they are skipped,
                ' counted among the skipped documents and given returncode "200".
                If finfo.Name.StartsWith("~") Then
                    importThisFile = False
                End If
                If importThisFile Then
                    ' Zero-length files are rejected here, before any duplicate check or upload,
                    ' so an empty file never reaches the server.
                    If finfo.Length > 0 Then
                        'check to see if this file should be imported to p above (based on its extension)
                        Dim strextension As String = finfo.Extension
                        ' FileInfo.Extension includes the leading dot, so ".msg" becomes "msg"; a
                        ' file with no extension yields an empty string.
                        If strextension.StartsWith(".") Then
                            strextension = strextension.Substring(1)
                        End If
                        ' docClass starts empty, so the extension test below always picks between
                        ' the email and the document class combo boxes.
                        Dim docClass As String = ""
                        ' Without a name from the caller, the document name is the file name
                        ' without its extension, so "Report (3v2).docx" gives "Report (3v2)"
                        ' before the version suffix is removed.
                        If docname = "" Then
                            docname = IO.Path.GetFileNameWithoutExtension(filepath)
                        End If
                        'Remove versioning from file name
                        Dim coll As MatchCollection = Regex.Matches(docname, removestr)
                        ' Each match is whitespace followed by a bracketed pair such as " (3v2)",
                        ' and every occurrence of that text is removed, so "Report (3v2)" becomes
                        ' "Report"; Regex matching is case-sensitive regardless of Option Compare,
                        ' so " (3V2)" is kept.
                        For Each m In coll
                            docname = docname.Replace(m.ToString, "")
                        Next
                        'Document name must be less than 255 characters
                        If docname.Length > 254 Then
                            ' Names longer than 254 characters are cut to their first 254, so a
                            ' 300-character name loses its last 46.
                            docname = docname.Substring(0, 254)
                        End If
                        ' GetDocType decides whether the extension is importable; doctype, passed
                        ' to it, is later written as the profile type, and a False result sends
                        ' the file to the unconfigured-extension branch near the end.
                        If GetDocType(strextension, doctype) Then

                            ' ToUpper makes both "msg" and "MSG" mark the file as an email; emails
                            ' take their class from the email class combo box and all other files
                            ' from the document class combo box.
                            If strextension.ToUpper = "MSG" Then 'Test to see if the file is an email
                                If docClass = "" Then docClass = cbEmailDocClass.Text
                                flIsEmail = True
                            Else
                                If docClass = "" Then docClass = cbDocClass.Text
                            End If
                            ' duplicatedoc stays False when the duplicate check box is off or the
                            ' import type matches none of the cases below.
                            Dim duplicatedoc As Boolean = False
                            If chkCheckForDuplicates.Checked Then
                                ' Under Option Compare Text these case labels match without regard
                                ' to case, so "ZIP" selects the zip check, and PST imports are
                                ' never checked for duplicates.
                                Select Case importtype
                                    Case "normal"
                                        ' IsDuplicate receives the cleaned document name, the
                                        ' folder and the path; duplicateobj is what the duplicate
                                        ' branch later reads database and document_number from.
                                        duplicatedoc = IsDuplicate(docname, folderid, filepath, duplicateobj)
                                        'don't check for duplicates in subfolders
                                    Case "zip"
                                        duplicatedoc = IsZipDuplicate(docname, folderid, filepath, duplicateobj)
                                    Case "pst"
                                        duplicatedoc = False
                                    Case "csv"
                                        ' CSV imports match on the name from the caller's profile
                                        ' when it has one, so a profile name different from the
                                        ' file name is what gets compared.
                                        If newdocprofile.ContainsKey("name") Then
                                            duplicatedoc = IsDuplicate(newdocprofile("name"), folderid, filepath, duplicateobj)
                                        Else
                                            duplicatedoc = IsDuplicate(docname, folderid, filepath, duplicateobj)
                                        End If
                                End Select
                            End If
                            ' Only non-duplicates continue to the upload; duplicates go to the
                            ' branch near the end that counts them, may delete the source and sets
                            ' returncode "200".
                            If duplicatedoc = False Then
                                'Check to see if the user file properties are imported w
                                'The check for file size is based on an entry in the windows registry.
                                'the UseFileSizeOnImport key is set to Y (default) if scanning file properties
                                'and set to N if registry scanning feature is disabled since disk scanning is expensive
                                Dim useFileSizeImportValue As Boolean 'if this is true get the file size
                                ' The key is opened read-only; when it is absent
                                ' useFileSizeImportValue keeps its default False, so no size is
                                ' sent for any file.
                                regKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, False)
                                If regKey IsNot Nothing Then
                                    ' Only the value N, in any case, turns the size off; any other
                                    ' text, including the "Y" default for a missing value, turns
                                    ' it on.
                                    If regKey.GetValue("UseFileSizeOnImport", "Y").toupper = "N" Then
                                        useFileSizeImportValue = False
                                    Else
                                        useFileSizeImportValue = True
                                    End If
                                    ' The key is closed as soon as the flag is read, since nothing
                                    ' else in the import uses it.
                                    regKey.Close()
                                End If
                                ' Only the "folder" type is handled; any other foldertype skips
                                ' the profile build and the upload, leaving flSuccess False,
                                ' returncode unchanged and the row at its initial text.
                                Select Case foldertype
                                    Case "folder"
                                        'Set the mandatory Weldavo Folder properties
                                        'Pass this object to the upload endpoint to set document profile fields (mandatory and user defined)
                                        'metadata object will be sent as JSON in POST body
                                        Dim profilein As New Dictionary(Of String, Object)

                                        ' profilevalues becomes the doc_profile object of the JSON
                                        ' profile part, one entry per profile field with its value
                                        ' held as text.
                                        Dim profilevalues As Dictionary(Of String, String) = New Dictionary(Of String, String)
                                        If newdocprofile IsNot Nothing Then
                                            ' This assignment shares the caller's dictionary
                                            ' rather than copying it, so every default added
                                            ' below, and the supervised fields added later, remain
                                            ' in newdocprofile after the call.
                                            profilevalues = newdocprofile
                                            ' Caller-supplied values win: each default is added
                                            ' only when its key is missing, which also keeps
                                            ' Dictionary.Add from throwing on a duplicate key.
                                            If Not profilevalues.ContainsKey("name") Then
                                                profilevalues.Add("name", docname)
                                            End If
                                            If Not profilevalues.ContainsKey("type") Then
                                                profilevalues.Add("type", doctype)
                                            End If
                                            If Not profilevalues.ContainsKey("class") Then
                                                profilevalues.Add("class", docClass)
                                            End If
                                            If Not profilevalues.ContainsKey("author") Then
                                                profilevalues.Add("author", strUserName)
                                            End If
                                            If Not profilevalues.ContainsKey("operator") Then
                                                profilevalues.Add("operator", operatorname)
                                            End If
                                            If Not profilevalues.ContainsKey("file_create_date") Then
                                                ' Dates use the round-trip "o" format, an ISO 8601
                                                ' text with fractional seconds and, for these local
                                                ' times, the UTC offset.
                                                profilevalues.Add("file_create_date", finfo.CreationTime.ToString("o"))
                                            End If
                                            If Not profilevalues.ContainsKey("file_edit_date") Then
                                                profilevalues.Add("file_edit_date", finfo.LastWriteTime.ToString("o"))
                                            End If
                                            ' The size is the file length in bytes as decimal
                                            ' text, so a 3000000-byte file sends "3000000", and it
                                            ' is only added when the registry flag allows it.
                                            If useFileSizeImportValue Then
                                                If Not profilevalues.ContainsKey("size") Then
                                                    profilevalues.Add("size", finfo.Length.ToString())
                                                End If
                                            End If
                                        Else
                                            ' Without a caller profile a fresh dictionary gets the
                                            ' same defaults unconditionally; since it starts
                                            ' empty, none of these Add calls can collide.
                                            profilevalues.Add("name", docname)
                                            profilevalues.Add("author", strUserName)
                                            profilevalues.Add("operator", operatorname)
                                            profilevalues.Add("type", doctype)
                                            profilevalues.Add("class", docClass)
                                            profilevalues.Add("file_create_date", finfo.CreationTime.ToString("o"))
                                            profilevalues.Add("file_edit_date", finfo.LastWriteTime.ToString("o"))
                                            If useFileSizeImportValue Then
                                                profilevalues.Add("size", finfo.Length.ToString())
                                            End If
                                        End If
                                        'Check to see if any custom1 or custom2, or other mandatory profile fields are missing. If they are
                                        'check to see if they have a default value set in the selected folder. The richest file object we
                                        'have is the default document profile, however, if the value is not here, we will check the db and library
                                        'levels
                                        'For example, weldaVo requires custom 2 field to be set for every document (to validate the
                                        'uniqueness) of an weldaVo reference code number. Often default values for custom1/custom2
                                        'are set on the folder or library level. To cover this scenario, the object will check
                                        'to see if custom2 has been set with a default value (a default value set on the folder
                                        'object represents the richest default value). If not, it will check to see if there are
                                        'default values is set on the database. Finally if this fails, it will check the library level
                                        'errors
                                        If chkDebug.Checked Then
                                            ' Both branches above guarantee a class key, so this
                                            ' lookup and the class endpoint below have a value to
                                            ' use.
                                            WriteLog(True, "DEBUG: Checking Required Fields for " & profilevalues("class"))
                                        End If
                                        ' The class record tells whether a subclass is required
                                        ' and which fields are required; if it cannot be loaded or
                                        ' has no data, both checks are skipped and the upload goes
                                        ' ahead with the profile as built.
                                        endpoint = customerendpoint & "/libraries/" & libname & "/classes/" & profilevalues("class")
                                        classobj = RestCall(endpoint, "GET", "")
                                        If classobj IsNot Nothing Then
                                            If classobj.containskey("data") Then
                                                classobj = classobj.Item("data")
                                                'Check to see if the Sub Class is required but no has not been selected by user
                                                If classobj.containskey("subclass_required") Then
                                                    ' The subclass comes first from the caller's
                                                    ' profile, then from the folder's profile defaults,
                                                    ' then from the subclass combo box; only when none
                                                    ' of them supplies one does haserror block the
                                                    ' upload.
                                                    If classobj("subclass_required") = True Then
                                                        If profilevalues.ContainsKey("subclass") = False Then
                                                            'The default doc class has sub classes assigned to it but not set on the folder level
                                                            'check to see if there is a default set on the database level
                                                            If folderobj("profile").containskey("subclass") Then
                                                                'The default subclass class is set at the database level
                                                                profilevalues.Add("subclass", folderobj("profile").Item("subclass"))
                                                            Else
                                                                'Aborting import of document (a required field has not been set and there is no default) i.e. Sub Class required but no default
                                                                If cbDocSubClass.Text <> "" Then
                                                                    profilevalues.Add("subclass", cbDocSubClass.Text)
                                                                Else
                                                                    WriteLog(bolLog, "ERROR: Unable to set required field subclass, aborting import")
                                                                    WriteException("ERROR: Unable to set required field subclass, aborting import")
                                                                    haserror = True
                                                                End If
                                                            End If

                                                        End If
                                                    End If
                                                End If
                                                'Check to see if any required profile fields have not been set
                                                'This should never be called if you have consitent folder/cabinet/database design
                                                If classobj.containskey("required_fields") Then
                                                    ' classobj is reused to hold the required_fields
                                                    ' list, so from here on it no longer refers to the
                                                    ' whole class record.
                                                    classobj = classobj.Item("required_fields")
                                                    ' The loop does not stop at the first field it
                                                    ' cannot fill, so every missing required field is
                                                    ' logged before the upload is refused.
                                                    For Each reqfield In classobj
                                                        If chkDebug.Checked Then
                                                            WriteLog(True, "DEBUG: Required Field " & reqfield)
                                                        End If
                                                        ' Field names are lowered before matching, so
                                                        ' "Custom1" and "custom1" behave alike; names
                                                        ' without a case below are neither filled nor
                                                        ' reported.
                                                        Select Case reqfield.tolower
                                                            Case "custom1"
                                                                ' A value already present in the profile is kept as
                                                                ' it is and never replaced by a folder or workspace
                                                                ' default.
                                                                If profilevalues.ContainsKey("custom1") = False Then
                                                                    'The profilevalues is a user defined Dictionary. Profilevalues are set to default profile values
                                                                    'as per the current default Doc class. Only Name, Author, Type and Class are set when this Dictionary
                                                                    'is first created.
                                                                    'check to see if custom1 is set on the folder (the folder object has the richest metadata)
                                                                    If folderobj("profile").containskey("custom1") Then
                                                                        ' The folder's profile defaults are tried first; the
                                                                        ' late-bound value is stored as text in the string
                                                                        ' dictionary.
                                                                        profilevalues.Add("custom1", folderobj("profile").Item("custom1"))
                                                                    Else
                                                                        'If custom1 is not default on the folder, check to see if there is a default value in the database
                                                                        If dbobj IsNot Nothing Then
                                                                            ' Workspace defaults are looked up as top-level keys
                                                                            ' of the workspace record, not under a profile key
                                                                            ' as on the folder.
                                                                            If dbobj.containskey("custom1") Then
                                                                                profilevalues.Add("custom1", dbobj.Item("custom1"))
                                                                            Else
                                                                                ' The message goes to both the log and the exception
                                                                                ' tree, and haserror makes the later check refuse
                                                                                ' the upload for this file.
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom1, aborting import")
                                                                                WriteException("ERROR: Unable to set required field custom1, aborting import")
                                                                                haserror = True
                                                                            End If
                                                                        Else
                                                                            ' When the workspace record could not be loaded
                                                                            ' there is no second source, so the field counts as
                                                                            ' unfillable.
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom1, aborting import")
                                                                            WriteException("ERROR: Unable to set required field custom1, aborting import")
                                                                            haserror = True
                                                                        End If

                                                                    End If

                                                                End If
                                                            ' custom2 through custom12, custom29 and custom30
                                                            ' repeat the custom1 logic with their own key, so a
                                                            ' change to the lookup order has to be made in each
                                                            ' case.
                                                            Case "custom2"
                                                                If profilevalues.ContainsKey("custom2") = False Then
                                                                    'check to see if custom2 is set on the folder (the folder object has the richest metadata)
                                                                    If folderobj("profile").containskey("custom2") Then
                                                                        profilevalues.Add("custom2", folderobj("profile").Item("custom2"))
                                                                    Else
                                                                        'If custom2 is not default on the folder, check to see if there is a default value in the database
                                                                        If dbobj IsNot Nothing Then
                                                                            If dbobj.containskey("custom2") Then
                                                                                profilevalues.Add("custom2", dbobj.Item("custom2"))
                                                                            Else
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom2, aborting import")
                                                                                WriteException("ERROR: Unable to set required field custom2, aborting import")
                                                                                haserror = True
                                                                            End If
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom2, aborting import")
                                                                            WriteException("ERROR: Unable to set required field custom2, aborting import")
                                                                            haserror = True
                                                                        End If

                                                                    End If

                                                                End If
                                                            Case "custom3"
                                                                If profilevalues.ContainsKey("custom3") = False Then
                                                                    'check to see if custom3 is set on the folder (the folder object has the richest metadata)
                                                                    If folderobj("profile").containskey("custom3") Then
                                                                        profilevalues.Add("custom3", folderobj("profile").Item("custom3"))
                                                                    Else
                                                                        'If custom3 is not default on the folder, check to see if there is a default value in the database
                                                                        If dbobj IsNot Nothing Then
                                                                            If dbobj.containskey("custom3") Then
                                                                                profilevalues.Add("custom3", dbobj.Item("custom3"))
                                                                            Else
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom3, aborting import")
                                                                                WriteException("ERROR: Unable to set required field custom3, aborting import")
                                                                                haserror = True
                                                                            End If
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom3, aborting import")
                                                                            WriteException("ERROR: Unable to set required field custom3, aborting import")
                                                                            haserror = True
                                                                        End If

                                                                    End If

                                                                End If
                                                            Case "custom4"
                                                                If profilevalues.ContainsKey("custom4") = False Then
                                                                    'check to see if custom4 is set on the folder (the folder object has the richest metadata)
                                                                    If folderobj("profile").containskey("custom4") Then
                                                                        profilevalues.Add("custom4", folderobj("profile").Item("custom4"))
                                                                    Else
                                                                        'If custom4 is not default on the folder, check to see if there is a default value in the database
                                                                        If dbobj IsNot Nothing Then
                                                                            If dbobj.containskey("custom4") Then
                                                                                profilevalues.Add("custom4", dbobj.Item("custom4"))
                                                                            Else
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom4, aborting import")
                                                                                WriteException("ERROR: Unable to set required field custom4, aborting import")
                                                                                haserror = True
                                                                            End If
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom4, aborting import")
                                                                            WriteException("ERROR: Unable to set required field custom4, aborting import")
                                                                            haserror = True
                                                                        End If

                                                                    End If
                                                                End If
                                                            Case "custom5"
                                                                If profilevalues.ContainsKey("custom5") = False Then
                                                                    'check to see if custom5 is set on the folder (the folder object has the richest metadata)
                                                                    If folderobj("profile").containskey("custom5") Then
                                                                        profilevalues.Add("custom5", folderobj("profile").Item("custom5"))
                                                                    Else
                                                                        'If custom5 is not default on the folder, check to see if there is a default value in the database
                                                                        If dbobj IsNot Nothing Then
                                                                            If dbobj.containskey("custom5") Then
                                                                                profilevalues.Add("custom5", dbobj.Item("custom5"))
                                                                            Else
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom5, aborting import")
                                                                                WriteException("ERROR: Unable to set required field custom5, aborting import")
                                                                                haserror = True
                                                                            End If
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom5, aborting import")
                                                                            WriteException("ERROR: Unable to set required field custom5, aborting import")
                                                                            haserror = True
                                                                        End If

                                                                    End If
                                                                End If
                                                            Case "custom6"
                                                                If profilevalues.ContainsKey("custom6") = False Then
                                                                    'check to see if custom6 is set on the folder (the folder object has the richest metadata)
                                                                    If folderobj("profile").containskey("custom6") Then
                                                                        profilevalues.Add("custom6", folderobj("profile").Item("custom6"))
                                                                    Else
                                                                        'If custom6 is not default on the folder, check to see if there is a default value in the database
                                                                        If dbobj IsNot Nothing Then
                                                                            If dbobj.containskey("custom6") Then
                                                                                profilevalues.Add("custom6", dbobj.Item("custom6"))
                                                                            Else
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom6, aborting import")
                                                                                WriteException("ERROR: Unable to set required field custom6, aborting import")
                                                                                haserror = True
                                                                            End If
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom6, aborting import")
                                                                            WriteException("ERROR: Unable to set required field custom6, aborting import")
                                                                            haserror = True
                                                                        End If

                                                                    End If
                                                                End If
                                                            Case "custom7"
                                                                If profilevalues.ContainsKey("custom7") = False Then
                                                                    'check to see if custom7 is set on the folder (the folder object has the richest metadata)
                                                                    If folderobj("profile").containskey("custom7") Then
                                                                        profilevalues.Add("custom7", folderobj("profile").Item("custom7"))
                                                                    Else
                                                                        'If custom7 is not default on the folder, check to see if there is a default value in the database
                                                                        If dbobj IsNot Nothing Then
                                                                            If dbobj.containskey("custom7") Then
                                                                                profilevalues.Add("custom7", dbobj.Item("custom7"))
                                                                            Else
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom7, aborting import")
                                                                                WriteException("ERROR: Unable to set required field custom7, aborting import")
                                                                                haserror = True
                                                                            End If
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom7, aborting import")
                                                                            WriteException("ERROR: Unable to set required field custom7, aborting import")
                                                                            haserror = True
                                                                        End If

                                                                    End If
                                                                End If
                                                            Case "custom8"
                                                                If profilevalues.ContainsKey("custom8") = False Then
                                                                    'check to see if custom8 is set on the folder (the folder object has the richest metadata)
                                                                    If folderobj("profile").containskey("custom8") Then
                                                                        profilevalues.Add("custom8", folderobj("profile").Item("custom8"))
                                                                    Else
                                                                        'If custom8 is not default on the folder, check to see if there is a default value in the database
                                                                        If dbobj IsNot Nothing Then
                                                                            If dbobj.containskey("custom8") Then
                                                                                profilevalues.Add("custom8", dbobj.Item("custom8"))
                                                                            Else
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom8, aborting import")
                                                                                WriteException("ERROR: Unable to set required field custom8, aborting import")
                                                                                haserror = True
                                                                            End If
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom8, aborting import")
                                                                            WriteException("ERROR: Unable to set required field custom8, aborting import")
                                                                            haserror = True
                                                                        End If

                                                                    End If
                                                                End If
                                                            Case "custom9"
                                                                If profilevalues.ContainsKey("custom9") = False Then
                                                                    'check to see if custom9 is set on the folder (the folder object has the richest metadata)
                                                                    If folderobj("profile").containskey("custom9") Then
                                                                        profilevalues.Add("custom9", folderobj("profile").Item("custom9"))
                                                                    Else
                                                                        'If custom9 is not default on the folder, check to see if there is a default value in the database
                                                                        If dbobj IsNot Nothing Then
                                                                            If dbobj.containskey("custom9") Then
                                                                                profilevalues.Add("custom9", dbobj.Item("custom9"))
                                                                            Else
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom9, aborting import")
                                                                                WriteException("ERROR: Unable to set required field custom9, aborting import")
                                                                                haserror = True
                                                                            End If
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom9, aborting import")
                                                                            WriteException("ERROR: Unable to set required field custom9, aborting import")
                                                                            haserror = True
                                                                        End If

                                                                    End If
                                                                End If
                                                            Case "custom10"
                                                                If profilevalues.ContainsKey("custom10") = False Then
                                                                    'check to see if custom10 is set on the folder (the folder object has the richest metadata)
                                                                    If folderobj("profile").containskey("custom10") Then
                                                                        profilevalues.Add("custom10", folderobj("profile").Item("custom10"))
                                                                    Else
                                                                        'If custom10 is not default on the folder, check to see if there is a default value in the database
                                                                        If dbobj IsNot Nothing Then
                                                                            If dbobj.containskey("custom10") Then
                                                                                profilevalues.Add("custom10", dbobj.Item("custom10"))
                                                                            Else
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom10, aborting import")
                                                                                WriteException("ERROR: Unable to set required field custom10, aborting import")
                                                                                haserror = True
                                                                            End If
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom10, aborting import")
                                                                            WriteException("ERROR: Unable to set required field custom10, aborting import")
                                                                            haserror = True
                                                                        End If

                                                                    End If
                                                                End If
                                                            Case "custom11"
                                                                If profilevalues.ContainsKey("custom11") = False Then
                                                                    'check to see if custom11 is set on the folder (the folder object has the richest metadata)
                                                                    If folderobj("profile").containskey("custom11") Then
                                                                        profilevalues.Add("custom11", folderobj("profile").Item("custom11"))
                                                                    Else
                                                                        'If custom11 is not default on the folder, check to see if there is a default value in the database
                                                                        If dbobj IsNot Nothing Then
                                                                            If dbobj.containskey("custom11") Then
                                                                                profilevalues.Add("custom11", dbobj.Item("custom11"))
                                                                            Else
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom11, aborting import")
                                                                                WriteException("ERROR: Unable to set required field custom11, aborting import")
                                                                                haserror = True
                                                                            End If
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom11, aborting import")
                                                                            WriteException("ERROR: Unable to set required field custom11, aborting import")
                                                                            haserror = True
                                                                        End If

                                                                    End If
                                                                End If
                                                            Case "custom12"
                                                                If profilevalues.ContainsKey("custom12") = False Then
                                                                    'check to see if custom12 is set on the folder (the folder object has the richest metadata)
                                                                    If folderobj("profile").containskey("custom12") Then
                                                                        profilevalues.Add("custom12", folderobj("profile").Item("custom12"))
                                                                    Else
                                                                        'If custom12 is not default on the folder, check to see if there is a default value in the database
                                                                        If dbobj IsNot Nothing Then
                                                                            If dbobj.containskey("custom12") Then
                                                                                profilevalues.Add("custom12", dbobj.Item("custom12"))
                                                                            Else
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom12, aborting import")
                                                                                WriteException("ERROR: Unable to set required field custom12, aborting import")
                                                                                haserror = True
                                                                            End If
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom12, aborting import")
                                                                            WriteException("ERROR: Unable to set required field custom12, aborting import")
                                                                            haserror = True
                                                                        End If

                                                                    End If
                                                                End If
                                                            ' There are no cases for custom13 to custom28, so a
                                                            ' class requiring one of those passes through the
                                                            ' loop without the field being filled or haserror
                                                            ' being set.
                                                            Case "custom29"
                                                                If profilevalues.ContainsKey("custom29") = False Then
                                                                    'check to see if custom29 is set on the folder (the folder object has the richest metadata)
                                                                    If folderobj("profile").containskey("custom29") Then
                                                                        profilevalues.Add("custom29", folderobj("profile").Item("custom29"))
                                                                    Else
                                                                        'If custom29 is not default on the folder, check to see if there is a default value in the database
                                                                        If dbobj IsNot Nothing Then
                                                                            If dbobj.containskey("custom29") Then
                                                                                profilevalues.Add("custom29", dbobj.Item("custom29"))
                                                                            Else
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom29, aborting import")
                                                                                WriteException("ERROR: Unable to set required field custom29, aborting import")
                                                                                haserror = True
                                                                            End If
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom29, aborting import")
                                                                            WriteException("ERROR: Unable to set required field custom29, aborting import")
                                                                            haserror = True
                                                                        End If

                                                                    End If
                                                                End If
                                                            Case "custom30"
                                                                If profilevalues.ContainsKey("custom30") = False Then
                                                                    'check to see if custom30 is set on the folder (the folder object has the richest metadata)
                                                                    If folderobj("profile").containskey("custom30") Then
                                                                        profilevalues.Add("custom30", folderobj("profile").Item("custom30"))
                                                                    Else
                                                                        'If custom30 is not default on the folder, check to see if there is a default value in the database
                                                                        If dbobj IsNot Nothing Then
                                                                            If dbobj.containskey("custom30") Then
                                                                                profilevalues.Add("custom30", dbobj.Item("custom30"))
                                                                            Else
                                                                                WriteLog(bolLog, "ERROR: Unable to set required field custom30, aborting import")
                                                                                WriteException("ERROR: Unable to set required field custom30, aborting import")
                                                                                haserror = True
                                                                            End If
                                                                        Else
                                                                            WriteLog(bolLog, "ERROR: Unable to set required field custom30, aborting import")
                                                                            WriteException("ERROR: Unable to set required field custom30, aborting import")
                                                                            haserror = True
                                                                        End If

                                                                    End If

                                                                End If
                                                        End Select
                                                    Next
                                                End If
                                            Else
                                            End If
                                        End If
                                        If profilein.ContainsKey("warnings_for_required_and_disabled_fields") = False Then
                                            ' This flag sits at the top level of the profile JSON,
                                            ' beside doc_profile rather than inside it.
                                            profilein.Add("warnings_for_required_and_disabled_fields", True)
                                        End If
                                        'haserror is an object that is set to true if any required profile fields are not set and there is no default value
                                        'for the required field on the folder object or elsewhere - in which case the required field cannot
                                        'be set and the import will fail. We check to see if there is an error before importing the file to
                                        'save processing
                                        If haserror = False Then


                                            'Imports are two different types - supervised and non supervised. We direct the file to supervised documents if versioning is
                                            'required otherwise we use the default POST endpoint
                                            If chkSupervisedImport.Checked Then 'Checkbox supervised import checked

                                                'A supervised check in permit import files and allows you to set document profile fields, including document/version
                                                'or document number which is used when folder security is audited.
                                                endpoint = customerendpoint & "/libraries/" & libname & "/folders/" & folderid & "/documents/supervised"
                                                'available optional document fields - "document_number", "create_date", "edit_date", "size", "version_comment", "extension"
                                                If profilevalues.ContainsKey("create_date") = False Then
                                                    ' Supervised imports also get create_date and
                                                    ' edit_date from the file times, in the same "o"
                                                    ' format as file_create_date and file_edit_date,
                                                    ' unless the caller supplied them.
                                                    profilevalues.Add("create_date", finfo.CreationTime.ToString("o"))
                                                End If
                                                If profilevalues.ContainsKey("edit_date") = False Then
                                                    profilevalues.Add("edit_date", finfo.LastWriteTime.ToString("o"))
                                                End If
                                                ' versionimporttype 1 sends supervised_import_type
                                                ' "specify_doc_num" together with a document number
                                                ' and version; any other value sends "new_doc_num"
                                                ' and no number or version.
                                                If versionimporttype = 1 Then
                                                    If profilein.ContainsKey("supervised_import_type") = False Then
                                                        profilein.Add("supervised_import_type", "specify_doc_num")
                                                    End If
                                                    If profilevalues.ContainsKey("document_number") = False Then
                                                        ' docnum and version are Integers stored as text, so
                                                        ' docnum 1234 and version 2 become "1234" and "2"; a
                                                        ' caller's own document_number or version entry
                                                        ' takes precedence.
                                                        profilevalues.Add("document_number", docnum)
                                                    End If
                                                    If profilevalues.ContainsKey("version") = False Then
                                                        profilevalues.Add("version", version)
                                                    End If
                                                    ' The extension is sent without its dot, for example
                                                    ' "docx", from the value trimmed earlier.
                                                    If profilevalues.ContainsKey("extension") = False Then
                                                        profilevalues.Add("extension", strextension)
                                                    End If

                                                Else
                                                    If profilein.ContainsKey("supervised_import_type") = False Then
                                                        profilein.Add("supervised_import_type", "new_doc_num")
                                                    End If
                                                    If profilevalues.ContainsKey("extension") = False Then
                                                        profilevalues.Add("extension", strextension)
                                                    End If

                                                End If
                                            Else
                                                ' Without supervision the file goes to the folder's
                                                ' plain documents endpoint, and none of the
                                                ' supervised fields are added.
                                                endpoint = customerendpoint & "/libraries/" & libname & "/folders/" & folderid & "/documents"
                                            End If

                                            ' doc_profile is added last so it carries every field
                                            ' gathered above; Add cannot collide because profilein
                                            ' started empty and received only the two flag keys
                                            ' before this.
                                            profilein.Add("doc_profile", profilevalues)
                                            ' Debug logging sits in its own Try with an empty
                                            ' Catch, so a failure while formatting the log lines
                                            ' cannot stop the upload.
                                            Try
                                                'Logging of import
                                                If chkDebug.Checked Then
                                                    WriteLog(True, "DEBUG: File Import Endpoint = " & endpoint)
                                                    WriteLog(True, "DEBUG: Importing file " & filepath)
                                                    For x = 0 To profilein.Keys.Count - 1
                                                        ' doc_profile is skipped here because its entries
                                                        ' are logged one by one in the next loop, whereas
                                                        ' the dictionary's own ToString shows only its type
                                                        ' name.
                                                        If profilein.Keys(x) <> "doc_profile" Then
                                                            WriteLog(True, "DEBUG: " & profilein.Keys(x).ToString & "|" & profilein.Values(x).ToString)
                                                        End If
                                                    Next
                                                    For x = 0 To profilevalues.Keys.Count - 1
                                                        WriteLog(True, "DEBUG: (doc_profile) " & profilevalues.Keys(x).ToString & "|" & profilevalues.Values(x).ToString)
                                                    Next
                                                End If
                                            Catch ex As Exception
                                            End Try

                                            Dim boundary As String
                                            Dim LF As String
                                            ' The boundary is ten dashes followed by the current
                                            ' tick count in hexadecimal, so uploads started at
                                            ' different moments get different boundaries.
                                            boundary = String.Format("----------{0}", DateTime.Now.Ticks.ToString("x"))
                                            ' LF opens a part with CRLF, two dashes, the boundary
                                            ' and CRLF; Closure ends the body with the boundary
                                            ' followed by two more dashes, as multipart/form-data
                                            ' requires.
                                            LF = String.Format(vbCrLf & "--{0}" & vbCrLf, boundary)
                                            Dim Closure As String
                                            Closure = String.Format(vbCrLf & "--{0}--" & vbCrLf, boundary)

                                            ' The token is refreshed before the request is built,
                                            ' because the header below reads x_auth_token only
                                            ' once, at this point.
                                            RefreshToken()
                                            Dim req As HttpWebRequest = WebRequest.CreateHttp(endpoint)
                                            ' txtTimeout holds seconds, converted from text and
                                            ' multiplied, so "30" gives 30000 milliseconds and
                                            ' non-numeric text throws into the outer Catch; the
                                            ' streaming path below then sets the timeout to -1.
                                            req.Timeout = CInt(txtTimeout.Text * 1000)
                                            req.Method = "POST"
                                            req.Accept = "application/json"
                                            req.KeepAlive = True
                                            req.Headers("X-Auth-Token") = x_auth_token
                                            ' The same boundary string has to appear in this
                                            ' header and in LF and Closure, otherwise the server
                                            ' cannot split the body into its parts.
                                            req.ContentType = String.Format("multipart/form-data; boundary={0}", boundary)


                                            'Build the file upload request string
                                            Dim reqstr As New StringBuilder
                                            reqstr.Append(LF)
                                            ' The first part, named profile, carries the JSON of
                                            ' profilein; the part header lines and the blank line
                                            ' after them separate it from the JSON text.
                                            reqstr.Append("Content-Disposition: form-data;name=""profile"";" &
                                                                                    "Content-Type=""application/json""" & vbCrLf)
                                            reqstr.Append("charset=utf-8" & vbCrLf)
                                            reqstr.Append("Content-Transfer-Encoding: 8bit" & vbCrLf)
                                            reqstr.Append(vbCrLf)
                                            ' Json.NET writes the nested dictionaries as nested
                                            ' JSON objects, so profilein becomes an object with
                                            ' the flags at the top and doc_profile as an inner
                                            ' object.
                                            reqstr.Append(JsonConvert.SerializeObject(profilein))
                                            reqstr.Append(LF)
                                            ' The second part, named myFile, carries the raw file
                                            ' bytes under the file's name without its folder, so a
                                            ' path ending in "Report.docx" is sent as filename
                                            ' "Report.docx"; the blank line appended next ends the
                                            ' part header and the bytes follow directly.
                                            reqstr.Append(String.Format("Content-Disposition: form-data;name =""myFile"";filename=""{0}""" & vbCrLf, IO.Path.GetFileName(filepath)))
                                            reqstr.Append("Content-Type: application/octet-stream;charset=ISO-8859-1" & vbCrLf)
                                            reqstr.Append(vbCrLf)


                                            ' With newMode True the body is streamed chunk by
                                            ' chunk straight into the request instead of being
                                            ' assembled in memory first.
                                            Dim newMode As Boolean = True

                                            If newMode Then
                                                Dim inFileStream As FileStream

                                                ' The file is sent in chunks of 1310720 bytes, which
                                                ' is 1280 KiB, so memory use stays bounded whatever
                                                ' the file size.
                                                Dim chunksize As Integer = 1310720
                                                Dim nDataLen As Long


                                                ' The same encoding must be used for the length count
                                                ' above and for every write below.
                                                Dim utf8 As Encoding = New UTF8Encoding
                                                ' A value of -1 removes the limit on waiting for the
                                                ' server's 100-Continue reply.
                                                req.ContinueTimeout = -1
                                                ' With write buffering off, bytes go out as they are
                                                ' written instead of the whole body being held in
                                                ' memory, which is why ContentLength must be set
                                                ' before GetRequestStream and must equal the bytes
                                                ' actually written.
                                                req.AllowWriteStreamBuffering = False
                                                req.AllowReadStreamBuffering = False
                                                ' An infinite request timeout replaces the
                                                ' txtTimeout value so a long upload is not cut off
                                                ' partway.
                                                req.Timeout = -1

                                                ' The file is opened before the length is computed,
                                                ' since inFileStream.Length supplies the file's
                                                ' share of ContentLength.
                                                inFileStream = IO.File.OpenRead(filepath)
                                                Dim headerbytes = utf8.GetBytes(reqstr.ToString())
                                                nDataLen = reqstr.Length + inFileStream.Length + Closure.Length


                                                ' ContentLength has to count bytes, and UTF-8
                                                ' encodes non-ASCII characters of the JSON or file
                                                ' name in two to four bytes each, so the encoded
                                                ' header length is used; Closure holds only ASCII
                                                ' characters, so its character count equals its byte
                                                ' count.
                                                nDataLen = headerbytes.Length + inFileStream.Length + Closure.Length

                                                ' For example, a 500-byte header, a 3000000-byte
                                                ' file and a 33-byte closure give a ContentLength of
                                                ' 3000533; writing any other number of bytes makes
                                                ' HttpWebRequest throw.
                                                req.ContentLength = nDataLen

                                                Try
                                                    ' Disposing the request stream at the end of the
                                                    ' Using completes the body before GetResponse below
                                                    ' waits for the server's reply.
                                                    Using dataStream As System.IO.Stream = req.GetRequestStream
                                                        ' Both stream timeouts are infinite so a slow
                                                        ' network does not abort a long write.
                                                        dataStream.WriteTimeout = -1 'Timeout.Infinite
                                                        dataStream.ReadTimeout = -1 'Timeout.Infinite
                                                        ' Encoding the same text again gives the same bytes
                                                        ' that were counted in headerbytes, so ContentLength
                                                        ' still matches.
                                                        Dim buffer3 = utf8.GetBytes(reqstr.ToString())

                                                        ' The header bytes go first, then the file chunks,
                                                        ' then the closure, in the same order their lengths
                                                        ' were summed.
                                                        dataStream.Write(buffer3, 0, buffer3.Length)
                                                        ' The BinaryReader wraps the same FileStream, so
                                                        ' each ReadBytes moves inFileStream.Position forward
                                                        ' and drives the loop condition.
                                                        Dim binaryReader As BinaryReader = New BinaryReader(inFileStream)
                                                        Do While inFileStream.Position < inFileStream.Length
                                                            ' ReadBytes returns at most chunksize bytes and fewer
                                                            ' on the last chunk. Only the bytes actually read
                                                            ' are written.
                                                            buffer3 = binaryReader.ReadBytes(chunksize)
                                                            dataStream.Write(buffer3, 0, buffer3.Length)
                                                            ' The row shows the share of the file read so far,
                                                            ' rounded to a whole percent, and is rewritten only
                                                            ' when that text changes; for a 3000000-byte file
                                                            ' the chunks end at 1310720, 2621440 and 3000000
                                                            ' bytes, giving 44%, 87% and 100%.
                                                            If msg.Text <> CInt((inFileStream.Position / inFileStream.Length) * 100).ToString & "% " & displaymessage Then
                                                                msg.Text = CInt((inFileStream.Position / inFileStream.Length) * 100).ToString & "% " & displaymessage
                                                            End If
                                                            ' DoEvents keeps the window responsive and lets each
                                                            ' new percentage appear between chunks.
                                                            Application.DoEvents()
                                                        Loop
                                                        buffer3 = utf8.GetBytes(Closure)
                                                        dataStream.Write(buffer3, 0, buffer3.Length)
                                                        ' The file is closed inside the Using, so it is no
                                                        ' longer held open when the move option deletes it
                                                        ' later.
                                                        inFileStream.Close()
                                                        binaryReader.Close()
                                                    End Using
                                                Catch ex As Exception
                                                    ' On a write failure the file handle is closed and
                                                    ' the exception is rethrown unchanged, so the outer
                                                    ' Catch logs it and the function returns False.
                                                    Debug.Print(ex.Message)
                                                    inFileStream.Close()
                                                    Throw
                                                End Try
                                            Else

                                                Dim stream = New MemoryStream()
                                                Dim _data As Byte()
                                                _data = System.Text.Encoding.Unicode.GetBytes(reqstr.ToString())
                                                stream.Write(_data, 0, _data.Length)


                                                Dim binaryReader As BinaryReader = New BinaryReader(File.OpenRead(filepath))
                                                _data = binaryReader.ReadBytes(binaryReader.BaseStream.Length)
                                                stream.Write(_data, 0, _data.Length)

                                                _data = System.Text.Encoding.Unicode.GetBytes(Closure)
                                                stream.Write(_data, 0, _data.Length)
                                                stream.Flush()

                                                req.ContentLength = stream.Length
                                                Dim reqStream = req.GetRequestStream()
                                                stream.WriteTo(reqStream)

                                                binaryReader.Close()
                                            End If


                                            Dim resp As HttpWebResponse = Nothing
                                            Try
                                                ' These ServicePointManager settings are
                                                ' process-wide static values, not properties of this
                                                ' one request.
                                                ServicePointManager.Expect100Continue = True
                                                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                                                ' returncode stays "0" unless a reply or a
                                                ' WebException carrying a response replaces it, or
                                                ' the closed-connection case below sets "-1".
                                                returncode = "0"
                                                ' GetResponse throws WebException for HTTP error
                                                ' statuses as well as for network failures, so a
                                                ' server rejection arrives in the Catch below with
                                                ' its response attached.
                                                resp = req.GetResponse()
                                            Catch respex As WebException
                                                Dim httpResponse As HttpWebResponse
                                                httpResponse = respex.Response
                                                WriteLog(bolLog, "ERROR: Unable to import file " & filepath)
                                                WriteException("ERROR: Unable to import file " & filepath)
                                                WriteLog(bolLog, "ERROR: " & respex.Message)
                                                WriteException("ERROR: " & respex.Message)
                                                If httpResponse IsNot Nothing Then
                                                    ' The numeric status is stored as text, so a 429
                                                    ' reply gives "429", which the no-result branch
                                                    ' further down reports with its own message.
                                                    returncode = CType(httpResponse.StatusCode, Integer)
                                                End If
                                                If respex.Message = "The underlying connection was closed: An unexpected error occurred on a receive." Then
                                                    ' The match is on this exact message text; any other
                                                    ' wording leaves the status already stored in place.
                                                    returncode = "-1" 'never try this error again, its not recoverable
                                                End If
                                                ' TrafficOptimisation is given the error response as
                                                ' well, which is Nothing when no response arrived.
                                                TrafficOptimisation(respex.Response)
                                                Dim strResponse2 As String
                                                Dim objResponse As HttpWebResponse
                                                objResponse = respex.Response
                                                If objResponse IsNot Nothing Then
                                                    ' The error body is read and logged so the server's
                                                    ' explanation appears next to the status; the Using
                                                    ' closes the reader.
                                                    Using errReader As New StreamReader(objResponse.GetResponseStream())
                                                        strResponse2 = errReader.ReadToEnd()
                                                    End Using
                                                    WriteLog(bolLog, "ERROR: " & strResponse2)
                                                    WriteException("ERROR: " & strResponse2)
                                                End If

                                            End Try
                                            ' resp is set only when GetResponse succeeded, so a
                                            ' failed request skips parsing and falls through to
                                            ' the error reporting below with returnobject still
                                            ' Nothing.
                                            If resp IsNot Nothing Then

                                                ' Success statuses are stored the same way, so 201
                                                ' gives "201".
                                                returncode = CType(resp.StatusCode, Integer)
                                                TrafficOptimisation(resp)

                                                objReader = New StreamReader(resp.GetResponseStream, System.Text.Encoding.UTF8)
                                                strtext = objReader.ReadToEnd()
                                                objReader.Close()
                                                resp.Close()
                                                ' JavaScriptSerializer turns a JSON object into a
                                                ' Dictionary(Of String, Object), which is why
                                                ' containskey and Item work on the result through
                                                ' late binding.
                                                returnobject = New JavaScriptSerializer().Deserialize(Of Object)(strtext)
                                                ' After a successful reply the token expiry is reset
                                                ' to token_expires_seconds seconds from now.
                                                token_expiry = DateAdd(DateInterval.Second, token_expires_seconds, Now)
                                            End If

                                            ' A reply without a data key leaves the row as it is
                                            ' and flSuccess False, with no log entry.
                                            If returnobject IsNot Nothing Then

                                                If returnobject.containskey("data") Then
                                                    returnobject = returnobject.Item("data")
                                                    ' The caller receives the data object itself, the
                                                    ' same dictionary the log lines below read id,
                                                    ' database and document_number from.
                                                    newdocobj = returnobject
                                                    If flIsEmail Then
                                                        ' The code treats a reply containing activity_date
                                                        ' as an email that already exists, counting it as a
                                                        ' duplicate instead of an import.
                                                        If returnobject.containskey("activity_date") Then
                                                            totalduplicatedocs += 1
                                                            msg = lvProgress.Items.Add("Duplicate email " & returnobject.Item("id"))
                                                            If importtype.ToUpper = "ZIP" Then
                                                                WriteLog(bolLog, "Duplicate Email " & returnobject.Item("database") & "." & returnobject.Item("document_number") & " from ZIP folder " & foldername & ": " & docname)
                                                            Else
                                                                WriteLog(bolLog, "Duplicate Email " & returnobject.Item("database") & "." & returnobject.Item("document_number") & " " & filepath)
                                                            End If
                                                            msg.ForeColor = Color.Gray
                                                            flSuccess = False
                                                            returncode = "200" 'This is not a failure - we just want to exit and have this document recorded as completed

                                                        Else
                                                            msg = lvProgress.Items.Add("Email imported " & returnobject.Item("id"))
                                                            If importtype.ToUpper = "ZIP" Then
                                                                WriteLog(bolLog, "Email imported " & returnobject.Item("database") & "." & returnobject.Item("document_number") & " from ZIP folder " & foldername & ": " & docname)
                                                            Else
                                                                WriteLog(bolLog, "Email imported " & returnobject.Item("database") & "." & returnobject.Item("document_number") & " " & filepath)
                                                            End If
                                                            msg.ForeColor = Color.Black
                                                            flSuccess = True
                                                            totalimporteddocs += 1
                                                        End If
                                                    Else
                                                        msg = lvProgress.Items.Add("Document imported " & returnobject.Item("id"))
                                                        ' ZIP imports log foldername and docname instead of
                                                        ' the file path; ToUpper makes any case of "zip"
                                                        ' qualify.
                                                        If importtype.ToUpper = "ZIP" Then
                                                            WriteLog(bolLog, "Document imported " & returnobject.Item("database") & "." & returnobject.Item("document_number") & " from ZIP folder " & foldername & ": " & docname)
                                                        Else
                                                            WriteLog(bolLog, "Document imported " & returnobject.Item("database") & "." & returnobject.Item("document_number") & " " & filepath)
                                                        End If
                                                        msg.ForeColor = Color.Black
                                                        flSuccess = True
                                                        totalimporteddocs += 1
                                                    End If

                                                    msg.EnsureVisible()
                                                    ' In move mode the source is deleted whenever the
                                                    ' server returned a data object, which includes
                                                    ' emails reported as duplicates; a delete failure is
                                                    ' logged but changes neither flSuccess nor
                                                    ' returncode.
                                                    If rbMove.Checked Then
                                                        Try
                                                            IO.File.Delete(filepath)
                                                            WriteLog(bolLog, "Source file deleted " & filepath)
                                                            msg = lvProgress.Items.Add("Source file deleted " & filepath)
                                                            msg.ForeColor = Color.BlueViolet
                                                            msg.EnsureVisible()
                                                        Catch ex As Exception
                                                            WriteLog(bolLog, "ERROR: Unable to delete source file " & filepath & " " & ex.Message)
                                                            errNode = WriteException("Unable to delete source file " & filepath)
                                                            errNode = WriteException(ex.Message, errNode)
                                                        End Try
                                                    End If

                                                End If
                                            Else

                                                ' Only a 429 status gets its own message; every
                                                ' other failure is reported here as unknown, with
                                                ' the detail already written to the log by the
                                                ' WebException handler.
                                                If returncode = "429" Then
                                                    msg.Text = "429 Timeout encountered when importing file " & filepath
                                                    msg.ForeColor = Color.Red
                                                    msg.EnsureVisible()
                                                    WriteLog(bolLog, "ERROR: 429 timeout error importing file " & filepath)
                                                    WriteException("ERROR: 429 timout error importing file " & filepath)
                                                    flSuccess = False
                                                Else
                                                    msg.Text = "Unknown error encountered when importing file " & filepath
                                                    msg.ForeColor = Color.Red
                                                    msg.EnsureVisible()
                                                    WriteLog(bolLog, "ERROR: Unknown error importing file " & filepath)
                                                    WriteException("ERROR: Unknown error importing file " & filepath)
                                                    flSuccess = False
                                                End If


                                            End If

                                        Else
                                            ' Reached when a required subclass or custom field had
                                            ' no value anywhere; nothing was sent to the server
                                            ' and returncode stays as the caller passed it.
                                            msg.Text = "Import aborted, required fields not found for doc class " & docClass & " " & filepath
                                            msg.ForeColor = Color.Red
                                            msg.EnsureVisible()
                                            flSuccess = False
                                        End If
                                End Select
                            Else
                                ' A duplicate adds to totalduplicatedocs and reports where the
                                ' existing document lives, using the database and document_number
                                ' read from duplicateobj.
                                totalduplicatedocs += 1
                                ' This equality test is case-insensitive under Option Compare
                                ' Text, so "ZIP" also takes the zip wording.
                                If importtype = "zip" Then
                                    msg.Text = "Document not imported: Duplicate found " & duplicateobj("database") & "." & duplicateobj("document_number") & " from ZIP folder " & foldername & ": " & docname
                                    WriteLog(bolLog, "Document not imported: Duplicate found " & duplicateobj("database") & "." & duplicateobj("document_number") & " from ZIP folder " & foldername & ": " & docname)
                                Else
                                    msg.Text = "Document not imported: Duplicate found " & duplicateobj("database") & "." & duplicateobj("document_number") & " " & filepath
                                    WriteLog(bolLog, "Document not imported: Duplicate found " & duplicateobj("database") & "." & duplicateobj("document_number") & " " & filepath)
                                End If
                                msg.ForeColor = Color.Gray
                                msg.EnsureVisible()
                                flSuccess = False
                                returncode = "200" 'This is not a failure - we just want to exit and have this document recorded as completed
                                'Delete the file if "delete duplicates" is checked
                                If chkDeleteDuplicates.Checked Then
                                    ' Duplicates are deleted only when the delete-duplicates box
                                    ' is checked, independent of the move option, and a failed
                                    ' delete only adds log and exception entries.
                                    Try
                                        IO.File.Delete(filepath)
                                        WriteLog(bolLog, "Source file deleted (document already imported) " & filepath)
                                        msg.Text = "Source file deleted (document already imported) " & filepath
                                        msg.ForeColor = Color.BlueViolet
                                        msg.EnsureVisible()
                                    Catch ex As Exception
                                        WriteLog(bolLog, "ERROR: Unable to delete source file " & filepath & " " & ex.Message)
                                        errNode = WriteException("Unable to delete source file: " & filepath)
                                        errNode = WriteException(ex.Message, errNode)
                                    End Try
                                End If
                            End If
                        Else
                            ' Files whose extension GetDocType rejects are counted as skipped, and
                            ' both the row tooltip and the exception tree carry a hint naming the
                            ' extension in upper case.
                            totalskippedimportededdocs += 1
                            msg.Text = "File extension not configured for import " & filepath
                            msg.ForeColor = Color.Red
                            msg.EnsureVisible()
                            msg.ToolTipText = "To import these files, create a new File Type in the weldaVo Control Center with " & strextension.ToUpper & " set as the App Extension"
                            WriteLog(bolLog, "ERROR: File extension not configured for import " & filepath)
                            errNode = WriteException("File extension not configured for import " & filepath)
                            errNode = WriteException("To import these files, create a new File Type in the weldaVo Control Center with " & strextension.ToUpper & " set as the App Extension", errNode)
                            flSuccess = False
                            returncode = "200" 'This is not a failure - we just want to exit and have this document recorded as completed
                        End If
                    Else
                        ' Empty files share the skipped counter with temp files and unconfigured
                        ' extensions, and all three report returncode "200".
                        totalskippedimportededdocs += 1
                        msg.Text = "Zero byte file will not be imported " & filepath
                        msg.ForeColor = Color.Red
                        msg.EnsureVisible()
                        WriteLog(bolLog, "ERROR: Zero byte file will not be imported " & filepath)
                        errNode = WriteException("Zero byte file will not be imported " & filepath)
                        returncode = "200" 'This is not a failure - we just want to exit and have this document recorded as completed
                        flSuccess = False
                    End If
                Else
                    totalskippedimportededdocs += 1
                    msg.Text = "temp file will not be imported " & filepath
                    msg.ForeColor = Color.Red
                    msg.EnsureVisible()
                    WriteLog(bolLog, "ERROR: temp file will not be imported " & filepath)
                    errNode = WriteException("temp file will not be imported " & filepath)
                    flSuccess = False
                    returncode = "200" 'This is not a failure - we just want to exit and have this document recorded as completed
                End If
            Else
                ' When the folder cannot be loaded no counter changes and returncode keeps the
                ' caller's value, so the caller can tell this case from a deliberate skip.
                WriteLog(bolLog, "ERROR: Unable to find folder " & folderid & "not found " & filepath)
                WriteException("ERROR: Unable to find folder id " & folderid & " " & filepath)
                msg.Text = "Import aborted, cannot find folder " & folderid & " " & filepath
                msg.ForeColor = Color.Red
                msg.EnsureVisible()

            End If

        Catch ex As Exception
            ' The StackTrace is built with file information, so its text contains ":line " markers
            ' wherever line data is available.
            Dim st As StackTrace = New StackTrace(ex, True)
            Dim objErr As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            objErr = objErr.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in ImportFile: Line number " & objErr & " : " & ex.Message)
            ' A new row is added here because msg, declared inside the Try block, is out of scope
            ' in the Catch; the failure also gets its own exception-tree node holding the message
            ' and the line text.
            Dim msg As ListViewItem = lvProgress.Items.Add("ERROR importing file " & filepath)
            msg.ForeColor = Color.Red
            msg.EnsureVisible()
            WriteLog(bolLog, "ERROR importing file " & filepath)
            errNode2 = WriteException("File not imported " & filepath)
            WriteException(ex.Message, errNode2)
            WriteException("Line Number: " & objErr, errNode2)
            flSuccess = False
        End Try
        ' A final DoEvents lets the last row updates paint before control returns to the caller.
        Application.DoEvents()
        Return flSuccess
    End Function

End Class
