' Exports the documents of one library folder to a local location, counting exported, failed and
' duplicate items through the ByRef arguments. Search folders are passed to ExportSearchFolder.
' Plain folders are read either from the documents endpoint with cursor paging or, when folder-ID
' export is chosen, from the folder children endpoint, paged by document number. Each document
' goes through ExportDoc inside a retry loop of up to ten attempts, and the cursor path also
' writes a report row for each exported file. Both paths stop when bolProcessing is cleared, and
' without an export licence each reads only one page. Option Compare Text makes string equality
' tests such as the foldertype checks ignore case.
Option Compare Text

Imports System.Net.Mail
Imports System.ComponentModel
Imports System.Net
Imports Microsoft.VisualBasic.FileIO
Imports System.Security.Cryptography
Imports IWTo
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports IWInterfaces.CryptoOSS.Outside
Imports System.Net.Http
Imports SharpCompress.Common
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports System.Web.HttpUtility

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' db names the library and folderid the container. exporteddocs, faileddocs and duplicatedocs
    ''' are reset here and handed back to the caller, while totaldocsinfolder is only forwarded to
    ''' ExportSearchFolder. foldertype is only compared against "search" and "searchfolder".
    ''' </summary>
    Private Sub ExportDocs(ByVal db As String, ByVal folderid As String, ByVal location As String, ByRef exporteddocs As Integer, ByRef faileddocs As Integer, ByRef duplicatedocs As Integer, ByRef totaldocsinfolder As Integer, ByVal foldertype As String)

        Dim folderurls As New List(Of String)
        Dim url As String
        Dim documents As Object
        Dim document As Object
        Dim allversionsdoc As Object
        Dim versiondoc As Object
        ' Not reset for each document: it holds the outcome of the last retry loop and is read
        ' after each loop to decide whether a failure row is shown.
        Dim docexported As Boolean
        Dim baseurl As String = ""
        Dim autoprocessnext As Boolean = True
        ' Next-page token read from each licensed response. Empty means the first page, so the
        ' base URL is sent without a cursor.
        Dim cursor As String = ""
        Dim lastitemofprevioussearch As ListViewItem
        Dim lastitemofprevioussearchsub As ListViewItem = Nothing
        ' Passed to ExportDoc and read after a False return: True means the file was a duplicate,
        ' which is counted apart from failures and not retried.
        Dim bolDuplicateFile As Boolean = False
        Dim documentnumber As Integer = 0
        ' Smallest document_number seen so far on the children path. 0 means no page has been read
        ' yet, so the first request carries no number filter.
        Dim exportlimit As Integer = 0
        Dim shortcutcounter As Integer
        Dim retry As Boolean = True
        Dim errorcount As Integer = 0
        ' ExportDoc receives this on the documents path, and after a success it is read as the
        ' path of the exported file.
        Dim archivingname As String = ""

        ' The counters restart at zero on each call, before either branch or ExportSearchFolder
        ' runs, so counts from an earlier folder are not carried in.
        exporteddocs = 0
        faileddocs = 0
        duplicatedocs = 0

        Try

            ' The documents endpoint is used unless folder-ID export is checked for a plain
            ' folder. Search folders always take this branch, and the children branch below
            ' handles the rest.
            If chkFolderIDExport.Checked = False Or (chkFolderIDExport.Checked = True And (foldertype = "search" Or foldertype = "searchfolder")) Then

                WriteLog(bolLog, "Exporting from folder using documents endpoint and cursor - " & folderid)

                ' Searches are handed to ExportSearchFolder and folderurls stays empty, so
                ' the paging loop below does not run for them.
                If foldertype = "search" Or foldertype = "searchfolder" Then
                    ExportSearchFolder(db, folderid, location, exporteddocs, faileddocs, duplicatedocs, totaldocsinfolder)
                    Console.WriteLine("done")
                Else
                    ' Only one base URL is queued. Its query asks for standard cursor paging,
                    ' ascending order, no subtree and pages of doclimitexport items from this
                    ' container.
                    folderurls.Add("/libraries/" & db & "/documents?paging_mode=standard_cursor&sort_order=asc&include_subtree=false&limit=" & doclimitexport.ToString & "&container_id=" & folderid)
                End If

                For Each url In folderurls

                    ' baseurl keeps the unfiltered URL because url is rebuilt with cursor and
                    ' filters on every pass, and the filters must not pile up from page to page.
                    baseurl = url
                    autoprocessnext = True
                    cursor = ""

                    ' One page is handled per pass until a short or empty page, a failed call, the
                    ' single unlicensed page, or a cancel that clears bolProcessing.
                    While autoprocessnext = True And bolProcessing = True


                        If bolLicensedExport = True Or bolLicensedExportPro = True Then

                            If cursor <> "" Then

                                If chkDebug.Checked = True Then WriteLog(True, "DEBUG: cursor=" & cursor)

                                ' The new cursor replaces any earlier one because it is appended
                                ' to baseurl, not to url.
                                url = baseurl & "&cursor=" & cursor

                            End If
                        Else
                            lastitemofprevioussearch = lvProgress.Items.Add("No export license: Only 10 documents per folder can be export")
                            lastitemofprevioussearch.EnsureVisible()
                            lastitemofprevioussearch.ForeColor = Color.DarkOrange
                            ' Unlicensed requests drop cursor paging and ask for a total.
                            ' autoprocessnext is cleared after the response, so only this first
                            ' page is exported.
                            url = "/libraries/" & db & "/documents?sort_order=asc&include_subtree=false&total=true&limit=" & doclimitexport.ToString & "&container_id=" & folderid
                        End If

                        If chkLatestVersionsOnly.Checked = False Then
                            ' Without latest-only, older versions are requested as well.
                            url = url & "&latest=false"
                        End If
                        ' Emails are excluded unless chosen, as on the folder children path below.
                        If chkEmails.Checked = False Then url = url & "&exclude_emails=true"
                        ' Email-only is requested only when documents are unchecked and emails
                        ' checked. With both unchecked, only exclude_emails is added.
                        If chkDocs.Checked = False And chkEmails.Checked = True Then url = url & "&email_only=true"

                        ' A Nothing result ends paging for this URL without counting anything as
                        ' failed.
                        documents = RestCall(url, "GET")
                        If documents Is Nothing Then
                            autoprocessnext = False
                        Else
                            ' Reading the cursor is guarded so a response without one still has
                            ' its results exported. The empty Catch leaves cursor at its previous
                            ' value.
                            Try
                                If bolLicensedExport = True Or bolLicensedExportPro = True Then

                                    If documents.containskey("cursor") Then
                                        cursor = documents("cursor")
                                    End If

                                    If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Next Cursor=" & cursor)
                                Else
                                    autoprocessnext = False

                                    If chkDebug.Checked = True Then
                                        WriteLog(True, "DEBUG: No Cursor")
                                    End If
                                End If
                            Catch ex As Exception

                            End Try

                            ' From here on, documents is the results array, not the whole
                            ' response.
                            documents = documents("data")("results")

                            If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Documents found this batch=" & documents.length.ToString)

                            If documents.length > 0 Then

                                Dim docs As Integer

                                Try
                                    ' A page shorter than the page size is taken as the last one.
                                    ' For example, with doclimitexport at 100, a batch of 37 is
                                    ' exported and then paging stops. If the length cannot be
                                    ' compared, paging also stops.
                                    If documents.length < doclimitexport Then

                                        autoprocessnext = False
                                    End If
                                Catch ex As Exception
                                    autoprocessnext = False
                                End Try

                                docs = 0

                                ' docs counts position within this batch only; the first exported
                                ' row of a batch is written at OpenList and the rest at Sibling.
                                For Each document In documents

                                    docs = docs + 1

                                    If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Exporting Doc=" + document("id"))

                                    ' This code clears retry on a duplicate or after the last
                                    ' failed attempt; on success it does not clear it, so the
                                    ' loop ends only if ExportDoc does.
                                    retry = True
                                    errorcount = 0

                                    While retry = True

                                        If errorcount > 0 Then
                                            ' errorcount counts the failed attempts so far, so the
                                            ' first retry shows 1.
                                            lastitemofprevioussearch = lvProgress.Items.Add(document("id") + " ...Retrying export (" + errorcount.ToString + ")")
                                            lastitemofprevioussearch.EnsureVisible()
                                            lastitemofprevioussearch.ForeColor = Color.DarkOrange
                                            WriteLog(bolLog, document("id") + " ...Retrying export (" + errorcount.ToString + ")")
                                            WriteException(document("id") + " ...Retrying export (" + errorcount.ToString + ")", , Color.DarkOrange)
                                        End If

                                        ' On this path ExportDoc also gets archivingname, which
                                        ' then gives the report path. The children branch calls
                                        ' ExportDoc without it.
                                        If ExportDoc(document, location, bolDuplicateFile, retry, archivingname) = True Then
                                            docexported = True
                                            exporteddocs = exporteddocs + 1

                                            ' Sizes are added to both totalsize and workspacesize
                                            ' here, while the children branch adds to totalsize
                                            ' only.
                                            totalsize += document("size")
                                            workspacesize += document("size")

                                            ' Gives the path relative to the export folder. With
                                            ' txtExportTo "C:\Out" and archivingname
                                            ' "C:\Out\A\b.pdf", Replace leaves "\A\b.pdf" and the
                                            ' leading backslash is cut to give "A\b.pdf".
                                            Dim filelocation As String = archivingname.Replace(txtExportTo.Text, "")
                                            If filelocation.StartsWith("\") = True Then
                                                filelocation = filelocation.Substring(1)
                                            End If

                                            If docs = 1 Then
                                                ' Email items get an envelope icon and all others a
                                                ' page icon. The row shows name plus extension and
                                                ' carries the relative path.
                                                If document("wstype") = "email" Then
                                                    WriteReportRow(reportfilename, AllowedLevelValues.OpenList, "✉️ " + document("name") + "." + document("extension"), filelocation)
                                                Else
                                                    WriteReportRow(reportfilename, AllowedLevelValues.OpenList, "📄 " + document("name") + "." + document("extension"), filelocation)
                                                End If
                                            Else
                                                If document("wstype") = "email" Then
                                                    WriteReportRow(reportfilename, AllowedLevelValues.Sibling, "✉️ " + document("name") + "." + document("extension"), filelocation)
                                                Else
                                                    WriteReportRow(reportfilename, AllowedLevelValues.Sibling, "📄 " + document("name") + "." + document("extension"), filelocation)
                                                End If
                                            End If
                                        Else
                                            ' Duplicates count as handled: docexported is set True
                                            ' so no failure row is shown, and no further attempt
                                            ' is made.
                                            If bolDuplicateFile = True Then
                                                duplicatedocs = duplicatedocs + 1
                                                retry = False
                                                docexported = True
                                            Else
                                                ' errorcount runs from 0 to 9, so a document gets
                                                ' ten ExportDoc calls before it counts as failed.
                                                If errorcount >= 9 Then
                                                    faileddocs = faileddocs + 1
                                                    retry = False
                                                    docexported = False
                                                Else
                                                    errorcount = errorcount + 1
                                                End If
                                            End If
                                        End If

                                        ' DoEvents lets the form process input, such as a cancel
                                        ' that clears bolProcessing. Exit For then leaves both the
                                        ' retry loop and the document loop.
                                        Application.DoEvents()
                                        If bolProcessing = False Then Exit For
                                    End While

                                    ' docexported carries the outcome last set in the retry loop
                                    ' above.
                                    If docexported = False Then
                                        lastitemofprevioussearch = lvProgress.Items.Add("Export failed for document: " + document("id"))

                                        lastitemofprevioussearch.EnsureVisible()
                                        lastitemofprevioussearch.ForeColor = Color.Red
                                        WriteLog(bolLog, "ERROR: Export failed for document: " + document("id"))
                                        WriteException("ERROR: Export failed for document: " + document("id"))
                                    End If

                                Next
                                If docs > 0 Then
                                    ' Closes the ordered list for this batch. docs is above zero
                                    ' whenever the batch had items, so every non-empty batch ends
                                    ' its list.
                                    WriteReportRow(reportfilename, AllowedLevelValues.RawHtml, "</OL>", "")
                                End If
                            Else
                                ' An empty page ends paging.
                                autoprocessnext = False
                            End If
                        End If
                    End While


                    ' In size-only mode the running exported count is appended to the last
                    ' progress row. exporteddocs is cumulative for the whole call, not for this
                    ' URL.
                    If bolJustSize = True Then
                        lastitemofprevioussearchsub = lvProgress.Items(lvProgress.Items.Count - 1)
                        lastitemofprevioussearchsub.Text = lastitemofprevioussearchsub.Text & " (" & exporteddocs.ToString & ")"
                    End If
                Next
            Else
                Dim documentcount As Integer = 0

                ' Paging ends on a failed request, an empty page, on cancel, on a page made only of
                ' shortcuts, or after one page when there is no licence.
                Do


                    If bolLicensedExport = True Or bolLicensedExportPro = True Then
                        If exportlimit = 0 Then
                            ' The first page has no number filter. Later pages add
                            ' document_number=< with the smallest number seen so far, so each
                            ' request asks for numbers below those already handled.
                            url = "/libraries/" & db & "/folders/" & folderid & "/children?limit=" & doclimitexport.ToString & "&total=true&include_folders=false&exclude_shortcuts=true"
                        Else
                            url = "/libraries/" & db & "/folders/" & folderid & "/children?document_number=<" & exportlimit.ToString & "&limit=" & doclimitexport.ToString & "&total=true&include_folders=false&exclude_shortcuts=true"
                        End If

                        If chkEmails.Checked = False Then url = url & "&exclude_emails=true"

                        If chkDocs.Checked = False And chkEmails.Checked = True Then
                            url = url & "&email_only=true"
                        End If

                    Else
                        lastitemofprevioussearch = lvProgress.Items.Add("No export license: Only 10 documents per folder can be export")
                        lastitemofprevioussearch.EnsureVisible()
                        lastitemofprevioussearch.ForeColor = Color.DarkOrange
                        ' Unlicensed requests always ask for the first page, and the Loop Until
                        ' test ends paging after this pass.
                        url = "/libraries/" & db & "/folders/" & folderid & "/children?limit=" & doclimitexport.ToString & "&total=true&include_folders=false&exclude_shortcuts=true"

                        If chkEmails.Checked = False Then url = url & "&exclude_emails=true"

                        If chkDocs.Checked = False And chkEmails.Checked = True Then
                            url = url & "&email_only=true"
                        End If
                    End If

                    If chkLatestVersionsOnly.Checked = False Then
                        url = url & "&latest=false"
                    End If

                    ' On Nothing, the Loop Until test ends paging.
                    documents = RestCall(url, "GET")
                    If documents Is Nothing Then
                        If chkDebug.Checked = True Then WriteLog(True, "DEBUG: documents object returned as nothing from REST call")
                    Else
                        ' The children endpoint returns its list directly under data, unlike the
                        ' results array on the cursor path.
                        documents = documents("data")

                        If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Documents found this batch=" & documents.length.ToString)

                        If documents.length > 0 Then

                            'shortcut discovery
                            shortcutcounter = 0
                            For Each document In documents
                                ' Shortcuts are only counted. They are neither exported nor used
                                ' for paging, and a page made entirely of shortcuts ends the loop.
                                If document("wstype") = "document_shortcut" Then
                                    shortcutcounter = shortcutcounter + 1
                                Else

                                    If document("document_number") > documentnumber Then
                                        documentnumber = document("document_number")
                                    End If

                                    ' exportlimit becomes the lowest document_number on the pages
                                    ' read so far. After a page holding 50, 48 and 45 it is 45,
                                    ' and the next request asks for numbers below 45.
                                    If exportlimit = 0 Then
                                        exportlimit = document("document_number")
                                    Else
                                        If document("document_number") < exportlimit Then
                                            exportlimit = document("document_number")
                                        End If
                                    End If

                                    documentcount = documentcount + 1

                                    ' With latest-only, or when the listed item is version 1, the
                                    ' listed item itself is exported. Otherwise every version of
                                    ' its document number is fetched and exported.
                                    If chkLatestVersionsOnly.Checked = True Or document("version") = 1 Then

                                        If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Exporting Doc=" + document("id"))

                                        retry = True
                                        errorcount = 0

                                        While retry = True

                                            If errorcount > 0 Then
                                                lastitemofprevioussearch = lvProgress.Items.Add("Error exporting " + document("id") + "...Retrying export (" + errorcount.ToString + ")")
                                                lastitemofprevioussearch.EnsureVisible()
                                                lastitemofprevioussearch.ForeColor = Color.DarkOrange
                                                WriteLog(bolLog, "Error exporting " + document("id") + "...Retrying export (" + errorcount.ToString + ")")
                                                WriteException("Error exporting " + document("id") + "...Retrying export (" + errorcount.ToString + ")")
                                            End If

                                            ' The same ten-attempt rule as the cursor path
                                            ' applies, but there is no archivingname, no report
                                            ' row and no DoEvents call here.
                                            If ExportDoc(document, location, bolDuplicateFile, retry) = True Then
                                                docexported = True
                                                exporteddocs = exporteddocs + 1
                                                totalsize += document("size")
                                            Else
                                                If bolDuplicateFile = True Then
                                                    retry = False
                                                    duplicatedocs = duplicatedocs + 1
                                                    docexported = True
                                                Else
                                                    If errorcount >= 9 Then
                                                        faileddocs = faileddocs + 1
                                                        retry = False
                                                        docexported = False
                                                    Else
                                                        errorcount = errorcount + 1
                                                    End If
                                                End If
                                            End If

                                        End While

                                        ' Applies only to items exported directly. Items handled
                                        ' through the version list are checked after each version
                                        ' below.
                                        If docexported = False Then
                                            lastitemofprevioussearch = lvProgress.Items.Add("Export failed for document: " + document("id"))
                                            lastitemofprevioussearch.EnsureVisible()
                                            lastitemofprevioussearch.ForeColor = Color.Red
                                            WriteLog(bolLog, "ERROR: Export failed for document: " + document("id"))
                                            WriteException("ERROR: Export failed for document: " + document("id"))
                                        End If

                                    Else
                                        ' Lists every version of this document_number with
                                        ' latest=false. Unlike the page request, exclude_shortcuts
                                        ' is not added.
                                        url = "/libraries/" & db & "/folders/" & folderid & "/children?document_number=" & document("document_number").ToString & "&latest=false&limit=" & doclimitexport.ToString & "&total=true&include_folders=false"

                                        If chkEmails.Checked = False Then url = url & "&exclude_emails=true"

                                        If chkDocs.Checked = False And chkEmails.Checked = True Then
                                            url = url & "&email_only=true"
                                        End If

                                        allversionsdoc = RestCall(url, "GET")
                                        If Not allversionsdoc Is Nothing Then
                                            allversionsdoc = allversionsdoc("data")

                                            If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Documents found this batch=" & documents.length.ToString)

                                            If allversionsdoc.length > 0 Then
                                                ' Each version gets its own retry loop and its own
                                                ' size added to totalsize. Log and failure messages
                                                ' still name the listed document's id.
                                                For Each versiondoc In allversionsdoc

                                                    If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Exporting Doc=" + document("id"))

                                                    retry = True
                                                    errorcount = 0

                                                    While retry = True

                                                        If errorcount > 0 Then
                                                            lastitemofprevioussearch = lvProgress.Items.Add("Error exporting " + document("id") + "...Retrying export (" + errorcount.ToString + ")")
                                                            lastitemofprevioussearch.EnsureVisible()
                                                            lastitemofprevioussearch.ForeColor = Color.DarkOrange
                                                            WriteLog(bolLog, "Error exporting " + document("id") + "...Retrying export (" + errorcount.ToString + ")")
                                                            WriteException("Error exporting " + document("id") + "...Retrying export (" + errorcount.ToString + ")")
                                                        End If

                                                        If ExportDoc(versiondoc, location, bolDuplicateFile, retry) = True Then
                                                            docexported = True
                                                            exporteddocs = exporteddocs + 1
                                                            totalsize += versiondoc("size")
                                                        Else
                                                            If bolDuplicateFile = True Then
                                                                retry = False
                                                                duplicatedocs = duplicatedocs + 1
                                                                docexported = True
                                                            Else
                                                                If errorcount >= 9 Then
                                                                    faileddocs = faileddocs + 1
                                                                    retry = False
                                                                    docexported = False
                                                                Else
                                                                    errorcount = errorcount + 1
                                                                End If
                                                            End If
                                                        End If
                                                    End While

                                                    If docexported = False Then
                                                        lastitemofprevioussearch = lvProgress.Items.Add("Export failed for document: " + document("id"))
                                                        lastitemofprevioussearch.EnsureVisible()
                                                        lastitemofprevioussearch.ForeColor = Color.Red
                                                        WriteLog(bolLog, "ERROR: Export failed for document: " + document("id"))
                                                        WriteException("ERROR: Export failed for document: " + document("id"))
                                                    End If
                                                Next
                                            End If
                                        Else
                                            ' If the version list cannot be fetched, the document
                                            ' counts as one failure at once, without retries.
                                            faileddocs = faileddocs + 1
                                            WriteException("ERROR: Export failed for document: " + document("id"))
                                        End If
                                    End If
                                End If

                                ' Cancel is checked once for each listed document, after all its
                                ' versions, because these retry loops do not call DoEvents.
                                If bolProcessing = False Then Exit For

                            Next
                        Else
                            If chkDebug.Checked = True Then WriteLog(True, "DEBUG: Documents.Length=0")
                        End If
                    End If

                Loop Until documents Is Nothing OrElse (documents.length = 0 Or bolProcessing = False Or shortcutcounter = documents.length Or (bolLicensedExport = False And bolLicensedExportPro = False))


            End If

        Catch ex As Exception
            Dim trace As New StackTrace(ex, True)
            ' Takes everything after the first ":line " marker, so later frames run on once line
            ' breaks are removed. Without line info, IndexOf gives -1 and the text from index 5 is
            ' used instead.
            Dim linenumber As String = trace.ToString().Substring(trace.ToString().IndexOf(":line ") + 6)
            linenumber = linenumber.Replace(vbCrLf, "")
            ' The error is logged and shown but not rethrown, so the counters keep the values they
            ' had reached when it occurred.
            WriteLog(bolLog, "ERROR: in ExportDocs: Line number " & linenumber & " : " & ex.Message)
            WriteException("ERROR: in ExportDocs: Line number " & linenumber & " : " & ex.Message)
        End Try


    End Sub

End Class
