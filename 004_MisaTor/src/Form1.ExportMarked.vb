' Walks every entry in the marked-for-export list, either exporting documents or, with bolJustSize
' set, only counting and sizing them, and then writes a summary to the log and to the progress
' list. Each entry is dispatched by its image key to ExportContainer, ExportFolder or
' ExportSearch, and those routines add to the shared totals (totalsize, totalexporteddocs,
' totalduplicatedocs) that this routine zeroes before the loop and reports after it. The HTML
' report is started before the loop and ended after it. bolProcessing acts as the run flag: it is
' set before the loop, checked before each entry and cleared on exit. Option Compare Text makes
' every string comparison here case-insensitive, including the Select Case matches on view names
' and image keys.
Option Compare Text

Imports System
Imports System.Data
Imports System.Data.OleDb
Imports iwhost
Imports SharpCompress
Imports SharpCompress.Readers
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rebuilds the progress list as a single full-width column in details view. A viewtype that
    ''' matches neither case leaves the list with no columns and no items.
    ''' </summary>
    Private Sub SetProgressView(ByVal viewtype As String)
        lvProgress.Columns.Clear()
        lvProgress.Items.Clear()
        Select Case viewtype
            Case "Messages"
                lvProgress.Columns.Add("Message", lvProgress.Width)
                lvProgress.View = View.Details
            Case "CSVImport"
                lvProgress.Columns.Add("CSV Data", lvProgress.Width)
                lvProgress.View = View.Details
        End Select
    End Sub

    ''' <summary>
    ''' Zeroes the exception counter, empties the exception tree and sets the tab caption back to
    ''' "Exceptions", so each export run reports only its own exceptions.
    ''' </summary>
    Private Sub ResetExceptions()
        exceptioncount = 0
        trvExceptions.Nodes.Clear()
        tabExceptions.Text = "Exceptions"
    End Sub

    Private Sub ExportFromMarkedList()
        Dim target As String = ""
        Dim targetname As String = ""
        Dim sublibraryid As String = ""
        Dim result As Object
        Dim relurl As String
        Dim limiter As Integer
        Try
            ResetExceptions()
            ' A red server status label is treated as not connected. Exit Try jumps past the
            ' export, but the command and flag reset after End Try still runs.
            If tsslServer.ForeColor = Color.Red Then
                MessageBox.Show("Please connect to an weldaVo system first")
                Exit Try
            End If
            ' Exit Sub skips the reset after End Try. That is harmless here because commands have
            ' not been disabled yet.
            If txtExportTo.Text = "" Then
                MessageBox.Show("Please select an export location first")
                Exit Sub
            End If
            ' The report sits inside the export folder, e.g. "C:\Exports" gives
            ' "C:\Exports\index.html".
            reportfilename = txtExportTo.Text & "\index.html"
            EnableCommands(False)
            ' The loop checks this flag before each entry, so clearing it during a run skips the
            ' remaining entries.
            bolProcessing = True
            btnStopExport.Visible = True
            exportedfolders.Clear()
            WriteLog(bolLog, "Timeout set to " & txtTimeout.Text)
            ' The limit comes from the batch size box only for licensed exports; otherwise
            ' doclimitexport keeps its previous value. Non-numeric text fails the implicit
            ' conversion and lands in the Catch.
            If bolLicensedExport = True Or bolLicensedExportPro = True Then
                doclimitexport = txtBatchSize.Text
            End If

            Dim li As ListViewItem
            ' With an empty marked list, no report is started and no summary is written.
            If lvMarkedForExport.Items.Count > 0 Then
                lvProgress.Items.Clear()
                TabControl1.SelectedTab = tabProgress
                SetProgressView("Messages")
                SaveMetadataSettings()
                ' The metadata header is written only when both metadata and header are checked,
                ' and it is written after the settings are saved.
                If chkMetadata.Checked = True And chkHeader.Checked = True Then
                    WriteMetadataHeader()
                End If

                ' These totals are filled by the export routines called in the loop, so they must
                ' be zeroed before it for the summary to cover this run only.
                totalsize = 0
                totalexporteddocs = 0
                totalduplicatedocs = 0
                WriteReportStart(reportfilename, "Export from Marked List")
                Dim timer As New Stopwatch
                timer.Start()
                For Each li In lvMarkedForExport.Items
                    If bolProcessing = True Then
                        ' Tag carries the target identifier and Text the display name; ImageKey
                        ' decides which kind of export runs.
                        target = li.Tag
                        targetname = li.Text
                        Select Case li.ImageKey.ToString
                            Case "mymatters"
                                WriteReportRow(reportfilename, AllowedLevelValues.OpenList, "🛍️ " & userid, "")
                                ' Container URLs combine libraryid, userid and the non-document
                                ' item limit, e.g. libraryid "L1", userid "u1" and limit "500"
                                ' give "/libraries/L1/users/u1/my-matters/children?limit=500".
                                relurl = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/children?limit=" & txtNonDocItemLimit.Text.ToString
                                ExportContainer(relurl, target)
                            Case "recentmatters"
                                WriteReportRow(reportfilename, AllowedLevelValues.OpenList, "🛍️ " & userid, "")
                                relurl = "/libraries/" & libraryid & "/recent-workspaces?limit=" & txtNonDocItemLimit.Text.ToString
                                ExportContainer(relurl, target)
                            Case "myfavorites"
                                WriteReportRow(reportfilename, AllowedLevelValues.OpenList, "️⭐ " & userid, "")
                                relurl = "/libraries/" & libraryid & "/my-favorites/children?limit=" & txtNonDocItemLimit.Text.ToString
                                ExportContainer(relurl, target)
                            Case "subscriptions"
                                WriteReportRow(reportfilename, AllowedLevelValues.OpenList, "️🤵 " & userid, "")
                                ' Fetches the subscription list without a limit, then expects a
                                ' JSON object whose "data" array holds entries with a "userid".
                                ' Each subscribed user's my-matters children are exported in turn.
                                relurl = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/subscriptions"
                                result = RestCall(relurl, "GET", "")
                                result = result("data")
                                For Each item In result
                                    relurl = "/libraries/" & libraryid & "/users/" + item("userid") + "/my-matters/children?limit=" + txtNonDocItemLimit.Text.ToString
                                    ExportContainer(relurl, "subscription")
                                Next
                            Case "subscription"
                                WriteReportRow(reportfilename, AllowedLevelValues.OpenList, "️🤵 " & userid, "")
                                ' For a single subscription the Tag is used as the user id in the
                                ' URL.
                                relurl = "/libraries/" & libraryid & "/users/" & target & "/my-matters/children?limit=" & txtNonDocItemLimit.Text.ToString
                                ExportContainer(relurl, "subscription")
                            ' The two boolean arguments to ExportFolder differ by kind:
                            ' folder/regular passes False,True; workspace True,False; searchfolder
                            ' True,True; tab and category False,False.
                            Case "folder", "regular"
                                WriteReportRow(reportfilename, AllowedLevelValues.OpenList, "️📂 " & targetname, "")
                                ExportFolder(target, targetname, txtExportTo.Text, txtExportTo.Text, False, True, li.ImageKey)
                            Case "search"
                                WriteReportRow(reportfilename, AllowedLevelValues.OpenList, "️📂 " & targetname, "")
                                ' A saved search is exported by its display text, not by its Tag.
                                ExportSearch(li.Text)
                            Case "workspace"
                                WriteReportRow(reportfilename, AllowedLevelValues.OpenList, "️💼 " & targetname, "")
                                ExportFolder(target, targetname, txtExportTo.Text, txtExportTo.Text, True, False, li.ImageKey)
                            Case "searchfolder"
                                WriteReportRow(reportfilename, AllowedLevelValues.OpenList, "️📂 " & targetname, "")
                                ExportFolder(target, targetname, txtExportTo.Text, txtExportTo.Text, True, True, li.ImageKey)
                            Case "tab"
                                WriteReportRow(reportfilename, AllowedLevelValues.OpenList, "️📂 " & targetname, "")
                                ExportFolder(target, targetname, txtExportTo.Text, txtExportTo.Text, False, False, li.ImageKey)
                            Case "category"
                                WriteReportRow(reportfilename, AllowedLevelValues.OpenList, "️📂 " & targetname, "")
                                ExportFolder(target, targetname, txtExportTo.Text, txtExportTo.Text, False, False, li.ImageKey)
                            ' Entries with an unrecognised image key are skipped without a
                            ' message.
                            Case Else

                        End Select

                    End If
                Next
                ' After the loop, a cleared flag means the run was stopped before all entries were
                ' processed.
                If bolProcessing = False Then
                    li = lvProgress.Items.Add("Export manually stopped")
                    li.EnsureVisible()
                    li.ForeColor = Color.LightCoral
                    WriteLog(bolLog, "Export manually stopped")
                Else
                    WriteLog(bolLog, "Export Finished")
                    li = lvProgress.Items.Add("Export Finished")
                    li.EnsureVisible()
                    li.ForeColor = Color.LightCoral
                End If

                timer.Stop()
                WriteReportEnd(reportfilename)
                WriteLog(bolLog, "***************** Export Summary *****************")
                If bolJustSize = False Then
                    WriteLog(bolLog, "Number of docs exported: " & totalexporteddocs.ToString)
                    WriteLog(bolLog, "Number of duplicate docs: " & totalduplicatedocs.ToString)
                Else
                    WriteLog(bolLog, "Number of docs: " & totalexporteddocs.ToString)
                End If
                ' totalsize is divided as bytes. For example, 524288000 gives 500 MB, while
                ' 2147483648 gives 2048 MB, which is at least 1000, so it is shown as 2 GB.
                If (totalsize / 1024 / 1024) < 1000 Then
                    WriteLog(bolLog, "Size of export: " & Math.Round(totalsize / 1024 / 1024, 2).ToString & " MB")
                Else
                    WriteLog(bolLog, "Size of export: " & Math.Round(totalsize / 1024 / 1024 / 1024, 2).ToString & " GB")
                End If
                ' A size-only run omits timing, since no documents were transferred.
                If bolJustSize = False Then
                    WriteLog(bolLog, "Time for export (s): " & (Math.Round((timer.ElapsedMilliseconds / 1000), 3)).ToString)
                End If
                If bolJustSize = False Then
                    ' The per-document average is written only when at least one document was
                    ' counted, which avoids dividing by zero.
                    If totalexporteddocs > 0 Then
                        WriteLog(bolLog, "Average export time per doc (s): " & (Math.Round((timer.ElapsedMilliseconds / 1000 / totalexporteddocs), 3)).ToString)
                    End If
                End If
                WriteLog(bolLog, "**************************************************")
                ' Repeats the summary just logged in the progress list, using the same MB/GB rule
                ' and the same conditions.
                li = lvProgress.Items.Add("***************** Export Summary *****************")
                If bolJustSize = False Then
                    li = lvProgress.Items.Add("Number of docs exported: " & totalexporteddocs.ToString)
                    li = lvProgress.Items.Add("Number of duplicate docs: " & totalduplicatedocs.ToString)

                Else
                    li = lvProgress.Items.Add("Number of docs: " & totalexporteddocs.ToString)
                End If
                If (totalsize / 1024 / 1024) < 1000 Then
                    li = lvProgress.Items.Add("Size of export: " & Math.Round(totalsize / 1024 / 1024, 2).ToString & " MB")
                Else
                    li = lvProgress.Items.Add("Size of export: " & Math.Round(totalsize / 1024 / 1024 / 1024, 2).ToString & " GB")
                End If
                If bolJustSize = False Then
                    li = lvProgress.Items.Add("Time for export (s): " & (Math.Round((timer.ElapsedMilliseconds / 1000), 3)).ToString)
                End If
                If bolJustSize = False Then
                    If totalexporteddocs > 0 Then
                        li = lvProgress.Items.Add("Average export time per doc (s): " & (Math.Round((timer.ElapsedMilliseconds / 1000 / totalexporteddocs), 3)).ToString)
                    End If
                End If
                ' li now holds the last summary row added, so the list scrolls to the end of the
                ' summary.
                li.EnsureVisible()
            End If
        Catch ex As Exception
            Dim trace As New System.Diagnostics.StackTrace(ex, True)
            ' The line number is taken from the text after the first ":line " marker in the stack
            ' trace, which is present when debug line information is available.
            Dim linenumber As String = trace.ToString.Substring(trace.ToString.IndexOf(":line ") + 6)
            linenumber = linenumber.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in btnExportNow_Click: Line number " & linenumber & " : " & ex.Message)
            WriteException("ERROR: in btnExportNow_Click: Line number " & linenumber & " : " & ex.Message, Nothing, Nothing)
        End Try
        ' Runs after success, after the not-connected exit and after any caught exception, so the
        ' commands come back and the stop button is hidden.
        EnableCommands(True)
        bolProcessing = False
        btnStopExport.Visible = False
    End Sub

    Private Sub btnExportNow_Click(sender As System.Object, e As System.EventArgs) Handles btnExportNow.Click
        ' Real export: documents are written and the timing lines appear in the summary.
        bolJustSize = False
        ExportFromMarkedList()
    End Sub

    Private Sub btnCalulateExportSize_Click(sender As System.Object, e As System.EventArgs) Handles btnCalulateExportSize.Click
        ' Size-only pass: the same walk runs, but the summary reports a document count and size
        ' without timing.
        bolJustSize = True
        ExportFromMarkedList()
    End Sub

    Private Sub btnClearMarked_Click(sender As System.Object, e As System.EventArgs) Handles btnClearMarked.Click
        ' Clears only the marked list; the progress list and any report already written stay as
        ' they are.
        lvMarkedForExport.Items.Clear()
    End Sub

    Private Sub btnWorkspaceSearch_Click(sender As System.Object, e As System.EventArgs) Handles btnWorkspaceSearch.Click
        ' The search fields are saved before the search runs, so LoadSearchSettings can restore
        ' them later.
        SaveSearchSettings()
        SearchWorkspacesCursor()
    End Sub

    Private Sub SaveSearchSettings()
        Dim key As Microsoft.Win32.RegistryKey
        ' The settings live under the current user's software key, opened writable. If that key
        ' does not exist, OpenSubKey returns Nothing and nothing is saved.
        key = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)
        If key Is Nothing = False Then
            key.SetValue("SearchField1", cboSearchField1.Text)
            key.SetValue("SearchField2", cboSearchField2.Text)
            key.SetValue("SearchField3", cboSearchField3.Text)
            key.Close()
        End If
    End Sub

    Private Sub LoadSearchSettings()
        Dim key As Microsoft.Win32.RegistryKey
        ' A missing value defaults to an empty string. A missing key leaves the combo boxes as
        ' they are.
        key = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)
        If key Is Nothing = False Then
            cboSearchField1.Text = key.GetValue("SearchField1", "")
            cboSearchField2.Text = key.GetValue("SearchField2", "")
            cboSearchField3.Text = key.GetValue("SearchField3", "")
            key.Close()
        End If
    End Sub
End Class
