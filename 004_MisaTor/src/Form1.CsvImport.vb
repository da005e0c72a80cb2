' Imports rows of a delimited text file as documents: one document per row or, when the field
' mappings mark an id column and a version column, documents with versions. CSVImport drives the
' run. It works out from the mapping list which CSV columns hold the file path, folder key, id,
' version and type, then either sends parsed records straight to ProcessCSVRow or hands a
' validated DataTable to CSVVersionImport. ValidateCSVForVersionImport builds that table through
' ConvertCsvToDataTable and rejects it when FindDuplicateRows finds a repeated id/version pair or
' when a row lacks either value. Shared form state ties the steps together: bolProcessing ends the
' loops, the progress bar and lvProgress report progress, and the licence flags cap how many
' documents one run creates. Option Compare Text makes every = and <> between strings in this file
' ignore case.
Option Compare Text
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.IO
Imports System.Net.Mail
Imports System.Threading
Imports System.ComponentModel
Imports iw4 = iwhost.iwclass
Imports Newtonsoft.Json
Imports SharpCompress.Archives.Zip
Imports SharpCompress.Common
Imports Microsoft.WindowsAPICodePack.Shell
Imports System.Threading.Tasks.Parallel
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only when the mapping list, the file and every CSV row pass. On any failure it
    ''' reports in lvProgress and the log and returns False. The ByRef dt receives the parsed table,
    ''' so CSVImport can pass it to CSVVersionImport without parsing the file again.
    ''' </summary>
    Private Function ValidateCSVForVersionImport(ByRef dt As DataTable) As Boolean
        ValidateCSVForVersionImport = True
        Dim delimiter As String = ","
        Dim testlinearr As String()
        Dim totalrecords As Integer = 0
        Dim versionidfield As Integer = -1
        Dim versionfield As Integer = -1
        Dim versionid As String
        Dim version As String
        Dim rowcount As Integer = -1
        Dim lvi As ListViewItem
        Dim ParentNode As TreeNode
        Try
            ' SubItems(3) of each mapping row is read below, so the list view needs more than
            ' three columns before any row is inspected.
            If lvCSVImportFieldMappings.Columns.Count > 3 Then
                If File.Exists(txtCSVImportFile.Text) Then
                    ' An empty combo keeps the comma, and the word Tab becomes a tab character,
                    ' the same way CSVImport reads the delimiter.
                    If cboDelimiterImport.Text <> "" Then delimiter = cboDelimiterImport.Text
                    If delimiter = "Tab" Then delimiter = vbTab
                    Dim parser As New FileIO.TextFieldParser(txtCSVImportFile.Text, System.Text.Encoding.UTF8)
                    parser.Delimiters = New String() {delimiter}
                    parser.TextFieldType = FileIO.FieldType.Delimited
                    parser.HasFieldsEnclosedInQuotes = True
                    If chkFirstRowFieldNames.Checked = True Then
                        testlinearr = parser.ReadFields
                        totalrecords = (IO.File.ReadAllLines(txtCSVImportFile.Text).Length) - 1
                    Else
                        totalrecords = (IO.File.ReadAllLines(txtCSVImportFile.Text).Length)
                    End If
                    parser.Close()
                    ' The row index in the mapping list is used as the CSV column index, so the
                    ' mappings must list columns in file order. If several rows are marked id or
                    ' version, the last one wins.
                    For row As Integer = 0 To lvCSVImportFieldMappings.Items.Count - 1
                        If lvCSVImportFieldMappings.Items(row).SubItems(3).Text.ToLower = "id" Then versionidfield = row
                        If lvCSVImportFieldMappings.Items(row).SubItems(3).Text.ToLower = "version" Then versionfield = row
                    Next
                    If versionidfield > -1 And versionfield > -1 Then
                        'Check csv for duplicate id+versions
                        dt = ConvertCsvToDataTable(txtCSVImportFile.Text, delimiter, chkFirstRowFieldNames.Checked, versionfield)
                        If dt Is Nothing Then 'failed to create a datatable
                            lvi = lvProgress.Items.Add("Unable to check CSV table, data is in the incorrect format")
                            lvi.EnsureVisible()
                            lvi.ForeColor = Color.Red
                            WriteLog(bolLog, "Unable to check CSV table, data is in the incorrect format")
                            ValidateCSVForVersionImport = False
                        Else
                            ' Every repeat of an id/version pair is listed, so a pair that appears
                            ' three times produces two messages.
                            Dim duplicates As List(Of DataRow) = FindDuplicateRows(dt, versionidfield, versionfield)
                            If duplicates.Count > 0 Then
                                ValidateCSVForVersionImport = False
                                For Each drow In duplicates
                                    lvi = lvProgress.Items.Add("Duplicate id/version found for ID:" & drow.ItemArray(versionidfield).ToString & ", Version:" & drow.ItemArray(versionfield).ToString)
                                    lvi.EnsureVisible()
                                    lvi.ForeColor = Color.Red
                                    WriteLog(bolLog, "Duplicate id/version found for ID:" & drow.ItemArray(versionidfield).ToString & ", Version:" & drow.ItemArray(versionfield).ToString)
                                Next
                            Else
                                ' Reached only when there are no duplicates. The check stops at
                                ' the first row whose id or version is empty and leaves the result
                                ' False.
                                For Each row As DataRow In dt.Rows
                                    versionid = row.ItemArray(versionidfield)
                                    version = row.ItemArray(versionfield)
                                    lvi = lvProgress.Items.Add("Checking version import data, ID:" & versionid & ", Version:" & version)
                                    lvi.EnsureVisible()
                                    ' An id cell left blank in the file is stored as an empty
                                    ' string, so such a row is caught here.
                                    If versionid = "" Or version = "" Then
                                        ValidateCSVForVersionImport = False
                                        lvi = lvProgress.Items.Add("Rows found without version id or version data, ID: " + String.Join(", ", row.ItemArray))
                                        lvi.EnsureVisible()
                                        lvi.ForeColor = Color.Red
                                        WriteLog(bolLog, "Rows found without version id or version data, ID: " + String.Join(", ", row.ItemArray))
                                        Exit For
                                    End If
                                    ' Lets the progress list repaint while long files are checked.
                                    System.Windows.Forms.Application.DoEvents()
                                Next
                            End If
                        End If
                    Else
                        ValidateCSVForVersionImport = False
                        lvi = lvProgress.Items.Add("Version fields not defined")
                        lvi.EnsureVisible()
                        lvi.ForeColor = Color.Red
                        WriteLog(bolLog, "Version fields not defined")
                    End If
                Else
                    ValidateCSVForVersionImport = False
                    lvi = lvProgress.Items.Add("No csv file found")
                    lvi.EnsureVisible()
                    lvi.ForeColor = Color.Red
                    WriteLog(bolLog, "No csv file found")
                End If
            Else
                ValidateCSVForVersionImport = False
                lvi = lvProgress.Items.Add("Not enough columns defined")
                lvi.EnsureVisible()
                lvi.ForeColor = Color.Red
                WriteLog(bolLog, "Not enough columns defined")
            End If
        Catch ex As Exception
            ValidateCSVForVersionImport = False
            Dim st As StackTrace = New StackTrace(ex, True)
            ' The line number is taken from the stack trace text after the first ':line ' marker.
            ' With no marker, IndexOf gives -1 and the cut starts at character 5.
            Dim linenumber As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            linenumber = linenumber.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in ValidateCSVForVersionImport: Line number " & linenumber & " : " & ex.Message)
            lvi = lvProgress.Items.Add(ex.Message)
            lvi.ForeColor = Color.Red
            lvi.EnsureVisible()
            ParentNode = WriteException("Error in ValidateCSVForVersionImport routine", Nothing, Nothing)
            WriteException(ex.Message, ParentNode, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Keys each row by its id and version text joined with '|', for example 'A|3'. The first row
    ''' with a key is kept and every later row with that key is returned, so rows (A,1), (A,2),
    ''' (A,1) return only the third and an empty table returns an empty list. The HashSet compares
    ''' keys with case, unlike the Option Compare Text string tests elsewhere in this file.
    ''' </summary>
    Public Function FindDuplicateRows(dt As DataTable, versionidfield As Integer, versionfield As Integer) As List(Of DataRow)
        Dim hashset As New HashSet(Of String)
        Dim dups As New List(Of DataRow)

        For Each row As DataRow In dt.Rows
            Dim key As String = row.ItemArray(versionidfield).ToString & "|" & row.ItemArray(versionfield).ToString
            If hashset.Contains(key) Then
                dups.Add(row)
            Else
                hashset.Add(key)
            End If
        Next

        Return dups
    End Function
    ''' <summary>
    ''' Reads the whole file into a table whose column at index versionfield is Integer and whose
    ''' other columns are String, trimming each field. Whether the first line holds names is read
    ''' from chkFirstRowFieldNames, and separator sets the delimiter.
    ''' </summary>
    Public Function ConvertCsvToDataTable(csvFilePath As String, separator As String, fieldnames As Boolean, versionfield As Integer) As DataTable
        Dim dt As New DataTable()

        Using parser As New FileIO.TextFieldParser(csvFilePath)
            parser.TextFieldType = FileIO.FieldType.Delimited
            parser.SetDelimiters(separator)
            Dim currentRow As String()

            'Read headers if required
            If chkFirstRowFieldNames.Checked = True Then
                If Not parser.EndOfData Then
                    currentRow = parser.ReadFields
                    ' Repeated header names make Columns.Add throw, so header names must be
                    ' distinct.
                    For c As Integer = 0 To currentRow.Count - 1
                        If c = versionfield Then
                            ' Integer typing makes the later sort order versions by number, so 2
                            ' comes before 10 instead of after it as text would.
                            dt.Columns.Add(New DataColumn(currentRow(c), GetType(Integer)))
                        Else
                            dt.Columns.Add(New DataColumn(currentRow(c), GetType(String)))
                        End If
                    Next
                End If
            End If

            'Read In Data and fill datatable
            While Not parser.EndOfData
                currentRow = parser.ReadFields
                ' Without a header row the first row sets the columns, named Column1, Column2, ...
                If dt.Columns.Count = 0 Then
                    For c As Integer = 0 To currentRow.Count - 1
                        ' The column at index versionfield is Integer here too, so tables with and
                        ' without a header sort versions the same way.
                        dt.Columns.Add(New DataColumn("", If(c = versionfield, GetType(Integer), GetType(String))))
                    Next
                End If
                ' Fields are stored by position. A record with more fields than the header or
                ' first row throws, and a shorter one leaves the remaining cells DBNull.
                Dim newDataRow As DataRow = dt.NewRow
                For k As Integer = 0 To currentRow.Length - 1
                    ' The Integer column converts the trimmed text on assignment, and text that is
                    ' not a whole number throws.
                    newDataRow(k) = currentRow(k).Trim
                Next
                dt.Rows.Add(newDataRow)
            End While
        End Using
        Return dt
    End Function
    ''' <summary>
    ''' Imports a validated table as documents with versions. Rows are sorted by id and then by
    ''' version, so all rows of one id are adjacent and the lowest version comes first. That first
    ''' row creates the document. Each later row of the same id goes to ProcessCSVRow with 1 as the
    ''' fifth argument, the first row's document_number and its own version. Example: rows (B,2),
    ''' (A,3), (A,1) run as A1 new, A3 added to A1's document, then B2 new.
    ''' </summary>
    Private Sub CSVVersionImport(dt As DataTable, csvfilenamefieldnumber As Integer, versionidfield As Integer, versionfield As Integer, typefield As Integer, csvfoldermapfieldnumber As Integer, bolTest As Boolean)
        Dim alNames As New List(Of String)
        Dim sort As String
        Dim delimiter As String = ","
        Dim lastversionid As String = ""
        Dim id As Integer = 0
        Dim testlinearr As String()
        Dim result As Object
        Dim lvi As ListViewItem
        Dim ParentNode As TreeNode
        Dim totalrows As Integer = 0
        Try
            If File.Exists(txtCSVImportFile.Text) Then
                If cboDelimiterImport.Text <> "" Then delimiter = cboDelimiterImport.Text
                If delimiter = "Tab" Then delimiter = vbTab
                ' Column names come from dt, so the sort works with header names or default Column
                ' names. ToTable makes a sorted copy and leaves dt's own row order unchanged.
                sort = dt.Columns(versionidfield).ToString + " ASC, " + dt.Columns(versionfield).ToString + " ASC"
                dt.DefaultView.Sort = sort
                Dim sortedDt As DataTable = dt.DefaultView.ToTable()
                For Each row As DataRow In sortedDt.Rows
                    ' The bar's Maximum was set in CSVImport from the file's line count, so each
                    ' table row moves the bar one step.
                    pbarImport.Value += 1
                    UpdateProgress(pbarImport.Value / pbarImport.Maximum * 100, pbarImport.Value, pbarImport.Maximum)
                    ' A row whose type value is a batch ZIP type or directory type stops the whole
                    ' run, because those values drive batch imports. Rows before it have already
                    ' been passed to ProcessCSVRow.
                    If Not validBatchCSVImportZipTypes.Contains(row.ItemArray(typefield).ToString.ToLower) And Not validBatchCSVImportDirectories.Contains(row.ItemArray(typefield).ToString.ToLower) Then
                        Debug.Print(row.ItemArray(versionidfield) & "," & row.ItemArray(versionfield))
                        ' DBNull cells become empty strings here, so ProcessCSVRow receives the
                        ' row as a string array like a parsed CSV line.
                        testlinearr = (From field In row.ItemArray
                                       Select field.ToString().Trim()).ToArray()

                        ' Under Option Compare Text this test ignores case, so ids that differ
                        ' only in case count as the same document.
                        If row.ItemArray(versionidfield) <> lastversionid Then
                            ' totalrows counts documents created, not rows, so versions do not use
                            ' up the licence limit.
                            totalrows += 1
                            result = ProcessCSVRow(testlinearr, csvfilenamefieldnumber, csvfoldermapfieldnumber, bolTest, 0, 0, 0, typefield)
                            lastversionid = row.ItemArray(versionidfield)
                            If Not result Is Nothing Then
                                ' id keeps the new document's number for the later version rows of
                                ' this id. It changes only when another first row succeeds.
                                id = result("document_number")
                            Else
                                ' A first row for which ProcessCSVRow returns Nothing does not
                                ' count toward the licence limit, and the next row of its id is
                                ' taken as the first row.
                                totalrows -= 1
                                lastversionid = ""
                            End If
                        Else
                            result = ProcessCSVRow(testlinearr, csvfilenamefieldnumber, csvfoldermapfieldnumber, bolTest, 1, id, row.ItemArray(versionfield), typefield)
                        End If
                        ' The limits are checked after the row is processed, so the row that
                        ' reaches the limit is still processed and the loop then stops. Example:
                        ' with a limit of 10, the tenth new document is created and its remaining
                        ' versions are not processed. This check applies when the plain import
                        ' licence is held without the pro licence, and the next one applies when
                        ' neither licence is held.
                        If totalrows >= doclimitimportpro And Not bolLicensedImportPro And bolLicensedImport Then
                            lvi = lvProgress.Items.Add("No import pro license: Only 10 documents can be imported from a CSV file")
                            lvi.EnsureVisible()
                            lvi.ForeColor = Color.DarkOrange
                            WriteLog(bolLog, "No import pro license: Only 10 documents can be imported from a CSV file")
                            bolProcessing = False
                            Exit For
                        End If
                        If totalrows >= doclimitimport And Not bolLicensedImport And Not bolLicensedImportPro Then
                            lvi = lvProgress.Items.Add("No import license: Only 10 documents can be imported from a CSV file")
                            lvi.EnsureVisible()
                            lvi.ForeColor = Color.DarkOrange
                            WriteLog(bolLog, "No import license: Only 10 documents can be imported from a CSV file")
                            bolProcessing = False
                            Exit For
                        End If
                        ' DoEvents lets queued UI input run. Anything it runs that clears
                        ' bolProcessing ends the loop at the next test.
                        System.Windows.Forms.Application.DoEvents()
                        If bolProcessing = False Then Exit For
                    Else
                        lvi = lvProgress.Items.Add("Unable to do version imports with ZIP or DIRECTORIES specified as doc type values as these are used for batch imports")
                        lvi.EnsureVisible()
                        lvi.ForeColor = Color.Red
                        WriteLog(bolLog, "Unable to do version imports with ZIP or DIRECTORIES specified as doc type values as these are used for batch imports")
                        bolProcessing = False
                        Exit For
                    End If
                Next
                ' Cleared after every normal pass through the loop, so the form is no longer
                ' marked as processing.
                bolProcessing = False
            End If
        Catch ex As Exception
            Dim st As StackTrace = New StackTrace(ex, True)
            Dim linenumber As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            linenumber = linenumber.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in CSVVersionImport: Line number " & linenumber & " : " & ex.Message)
            WriteExceptionLog("ERROR: in CSVVersionImport: Line number " & linenumber & " : " & ex.Message)
            lvi = lvProgress.Items.Add(ex.Message)
            lvi.ForeColor = Color.Red
            lvi.EnsureVisible()
            ParentNode = WriteException("Error in CSVVersionImport routine", Nothing, Nothing)
            WriteException(ex.Message, ParentNode, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Runs a complete CSV import from the form's settings and reports a summary. It decides on
    ''' version mode by whether any mapping row is marked id and any is marked version. In version
    ''' mode the table built by ValidateCSVForVersionImport goes to CSVVersionImport. Otherwise each
    ''' parsed record goes straight to ProcessCSVRow until the file ends, a licence limit is reached
    ''' or bolProcessing is cleared.
    ''' </summary>
    Private Sub CSVImport(bolTest As Boolean)
        Dim testlinearr() As String
        Dim versionidfield As Integer = -1
        Dim csvfieldnamerowcount As Integer
        Dim lvi As ListViewItem
        Dim csvfilenamefieldnumber As Integer
        Dim csvfoldermapfieldnumber As Integer
        Dim totalrecords As Integer = 0
        Dim ParentNode As TreeNode
        Dim delimiter As String = ","
        Dim foundid As Boolean = False
        Dim foundversion As Boolean = False
        Dim bolversionimport As Boolean = False
        Dim dt As New DataTable
        Dim versionfield As Integer
        Dim typefield As Integer
        Dim bolisvalid As Boolean = True

        ResetExceptions()

        ' The counters are reset before each run because the summary below reports them.
        totalduplicatedocs = 0
        totalfailedimportededdocs = 0
        totalimporteddocs = 0
        totalsize = 0
        totalskippedimportededdocs = 0

        Try
            WriteLog(bolLog, "Supervised Import Mode " & chkSupervisedImport.Checked.ToString)
            If File.Exists(txtCSVImportFile.Text) Then
                Dim sw As New Stopwatch
                sw.Start()
                bolProcessing = True
                btnStopExport.Visible = True
                ' The progress maximum is the count of physical lines, header included. One is
                ' subtracted below when the first row holds field names.
                totalrecords = File.ReadLines(txtCSVImportFile.Text).Count
                pbarImport.Maximum = totalrecords
                pbarImport.Value = 0
                ' The calculation thread is a background thread that runs alongside the import,
                ' and cancelCalculation is set True once the import ends.
                calculationThread = New Thread(AddressOf CalculateProgress)
                calculationThread.IsBackground = True
                calculationThread.Start()
                cancelCalculation = False
                TabControl1.SelectedTab = tabProgress

                For Each lvitem As ListViewItem In lvCSVImportFieldMappings.Items
                    If lvitem.SubItems(3).Text.ToLower = "id" Then foundid = True
                    If lvitem.SubItems(3).Text.ToLower = "version" Then foundversion = True
                Next
                ' Both markers must be present. An id column alone or a version column alone gives
                ' an ordinary one-row-per-document import.
                If foundid = True And foundversion = True Then bolversionimport = True Else bolversionimport = False
                SetProgressView("CSVImport")

                ' Validation runs only in version mode, so an ordinary import keeps bolisvalid
                ' True and an empty dt.
                If bolversionimport Then bolisvalid = ValidateCSVForVersionImport(dt)
                If bolisvalid = False Then
                    TabControl1.SelectedTab = tabProgress
                    lvi = lvProgress.Items.Add("CSV File failed version import testing")
                    lvi.EnsureVisible()
                    lvi.ForeColor = Color.Red
                    WriteLog(bolLog, "CSV File failed version import testing")
                Else
                    If cboDelimiterImport.Text <> "" Then delimiter = cboDelimiterImport.Text
                    If delimiter = "Tab" Then delimiter = vbTab
                    WriteLog(bolLog, "CSV Import delimiter = " & delimiter)
                    ' This parser is opened in both modes. In version mode it only consumes the
                    ' header row, and the records come from dt instead.
                    Dim parser As New FileIO.TextFieldParser(txtCSVImportFile.Text, System.Text.Encoding.UTF8)
                    parser.Delimiters = New String() {delimiter}
                    parser.TextFieldType = FileIO.FieldType.Delimited
                    If chkFirstRowFieldNames.Checked = True Then
                        pbarImport.Maximum -= 1
                        testlinearr = parser.ReadFields
                        csvfieldnamerowcount = (IO.File.ReadAllLines(txtCSVImportFile.Text).Length) - 1
                    Else
                        csvfieldnamerowcount = (IO.File.ReadAllLines(txtCSVImportFile.Text).Length)
                    End If

                    ' csvfoldermapfieldnumber stays 0 when no header name matches or no mapping
                    ' row carries the marker.
                    If rbAddDocsBasedonMetadataMap.Checked = True Then
                        If chkFirstRowFieldNames.Checked = True Then
                            For i As Integer = 0 To testlinearr.GetUpperBound(0)
                                If testlinearr(i).ToUpper = cboFolderMetadataField.Text.ToUpper Then
                                    csvfoldermapfieldnumber = i
                                    Exit For
                                End If
                            Next
                        Else
                            ' Without a header, the combo holds a 1-based column number, so 3
                            ' becomes index 2. Text that is not a number makes CInt throw, which
                            ' ends in the Catch.
                            csvfoldermapfieldnumber = CInt(cboFolderMetadataField.Text)
                            csvfoldermapfieldnumber -= 1
                        End If
                    ElseIf rbAddDocsToFilepathFolders.Checked = True Then
                        ' Takes the first mapping row marked <PATHANDFILENAME>, whereas the loop
                        ' below keeps the last one for the file name column.
                        For row As Integer = 0 To lvCSVImportFieldMappings.Items.Count - 1
                            If lvCSVImportFieldMappings.Items(row).SubItems(1).Text = "<PATHANDFILENAME>" Then
                                csvfoldermapfieldnumber = row
                                Exit For
                            End If
                        Next
                    End If

                    ' When no mapping row matches, each index defaults to 0, except
                    ' versionidfield, which stays -1. Where several rows match, the last one wins.
                    For row As Integer = 0 To lvCSVImportFieldMappings.Items.Count - 1
                        If lvCSVImportFieldMappings.Items(row).SubItems(1).Text = "<PATHANDFILENAME>" Then csvfilenamefieldnumber = row
                        If lvCSVImportFieldMappings.Items(row).SubItems(3).Text.ToLower = "id" Then versionidfield = row
                        If lvCSVImportFieldMappings.Items(row).SubItems(3).Text.ToLower = "version" Then versionfield = row
                        If Not lvCSVImportFieldMappings.Items(row).Tag Is Nothing Then
                            ' Tag is an Object, so ToLower is a late-bound call on whatever the
                            ' row's Tag holds.
                            If lvCSVImportFieldMappings.Items(row).Tag.ToLower = "type" Then
                                typefield = row
                            End If
                        End If
                    Next
                    If bolversionimport = True Then
                        CSVVersionImport(dt, csvfilenamefieldnumber, versionidfield, versionfield, typefield, csvfoldermapfieldnumber, bolTest)
                    Else
                        Dim totaldocs As Integer = 0
                        Dim result
                        ' When the parser reaches the end, that pass still runs the licence checks
                        ' and DoEvents before the loop test ends it.
                        While bolProcessing = True
                            If Not parser.EndOfData Then
                                pbarImport.Value += 1
                                UpdateProgress(pbarImport.Value / pbarImport.Maximum * 100, pbarImport.Value, pbarImport.Maximum)
                                totaldocs += 1
                                testlinearr = parser.ReadFields()
                                result = ProcessCSVRow(testlinearr, csvfilenamefieldnumber, csvfoldermapfieldnumber, bolTest, 0, 0, 0, typefield)
                            Else
                                bolProcessing = False
                            End If
                            ' Rows counted in totalduplicatedocs are subtracted, so duplicates do
                            ' not use up the licence limit. As in CSVVersionImport, the check
                            ' follows the row, so the row that reaches the limit is still
                            ' processed.
                            If totaldocs - totalduplicatedocs >= doclimitimportpro And Not bolLicensedImportPro And bolLicensedImport Then
                                lvi = lvProgress.Items.Add("No import pro license: Only 10 documents can be imported from a CSV file")
                                lvi.EnsureVisible()
                                lvi.ForeColor = Color.DarkOrange
                                WriteLog(bolLog, "No import pro license: Only 10 documents can be imported from a CSV file")
                                bolProcessing = False
                                Exit While
                            End If
                            If totaldocs - totalduplicatedocs >= doclimitimport And Not bolLicensedImport And Not bolLicensedImportPro Then
                                lvi = lvProgress.Items.Add("No import license: Only 10 documents can be imported from a CSV file")
                                lvi.EnsureVisible()
                                lvi.ForeColor = Color.DarkOrange
                                WriteLog(bolLog, "No import license: Only 10 documents can be imported from a CSV file")
                                bolProcessing = False
                                Exit While
                            End If
                            System.Windows.Forms.Application.DoEvents()
                        End While
                    End If
                    parser.Close()
                End If
                sw.Stop()

                ' Set after either import mode finishes or after validation fails.
                cancelCalculation = True
                WriteLog(bolLog, "***************** Import Summary *****************")
                WriteLog(bolLog, "Number of docs imported from CSV: " & totalimporteddocs.ToString)
                WriteLog(bolLog, "Number of duplicate docs not imported from CSV: " & totalduplicatedocs.ToString)
                WriteLog(bolLog, "Number of skipped docs not imported from CSV: " & totalskippedimportededdocs.ToString)
                WriteLog(bolLog, "Number of failed imports from CSV: " & totalfailedimportededdocs.ToString)
                WriteLog(bolLog, "Time to import from (s): " & Math.Round(sw.ElapsedMilliseconds / 1000, 3).ToString)
                ' The average is written only when something was imported, so no division by zero
                ' reaches the log.
                If totalimporteddocs > 0 Then WriteLog(bolLog, "Average import time per doc (s): " & Math.Round((sw.ElapsedMilliseconds / 1000) / totalimporteddocs, 3).ToString)
                WriteLog(bolLog, "**************************************************")

                lvi = lvProgress.Items.Add("***************** Import Summary *****************")
                lvi = lvProgress.Items.Add("Number of docs imported from CSV: " & totalimporteddocs.ToString)
                lvi = lvProgress.Items.Add("Number of duplicate docs not imported from CSV: " & totalduplicatedocs.ToString)
                lvi = lvProgress.Items.Add("Number of skipped docs not imported from CSV: " & totalskippedimportededdocs.ToString)
                lvi = lvProgress.Items.Add("Number of failed imports from CSV: " & totalfailedimportededdocs.ToString)
                If totalimporteddocs > 0 Then lvi = lvProgress.Items.Add("Average import time per doc (s): " & Math.Round((sw.ElapsedMilliseconds / 1000) / totalimporteddocs, 3).ToString)
                ' Scrolls to the last summary line, which is the average when documents were
                ' imported and the failure count otherwise.
                lvi.EnsureVisible()

                lvi = lvProgress.Items.Add("Finished")
                lvi.ForeColor = Color.Green
                lvi.EnsureVisible()
                btnStopExport.Visible = False
            End If
        Catch ex As Exception
            ' Errors raised in this method, such as a non-numeric folder column number or a
            ' malformed record from the parser, are reported here.
            Dim st As StackTrace = New StackTrace(ex, True)
            Dim linenumber As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            linenumber = linenumber.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in CSVImport: Line number " & linenumber & " : " & ex.Message)
            lvi = lvProgress.Items.Add(ex.Message)
            lvi.ForeColor = Color.Red
            lvi.EnsureVisible()
            ParentNode = WriteException("Error in CSVImport routine", Nothing, Nothing)
            WriteException(ex.Message, ParentNode, Nothing)
        End Try
    End Sub
End Class
