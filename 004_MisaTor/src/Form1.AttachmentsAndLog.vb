' Exports e-mail attachments for a document version, logs progress to text files, and handles the
' form's login, metadata-field and mark-for-export controls. ExportAttachments fetches the
' attachment list over REST, cleans each name with CheckName, streams each download to disk, then
' stamps the file times and optionally writes metadata. The chosen metadata fields, delimiter and
' Y/N flags pass between lvmSelected and the registry key named by SOFTWARE_REG_ENTRY, with
' SaveMetadataSettings writing them and LoadMetadataSettings reading them back. Option Compare
' Text makes the file's = and Select Case string comparisons case-insensitive, so "y" matches "Y"
' when the flags are read.
Option Compare Text
Imports System.Net
Imports System.Net.Mail
Imports DiffMatchPatch
Imports System.Runtime
Imports System.Drawing.Drawing2D
Imports Microsoft.Win32
Imports System.Net.Http
Imports Newtonsoft.Json
Imports WeldaVo

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' document is a late-bound dictionary keyed by field name, and its id, database,
    ''' document_number, version and dates must all be present. Any exception ends the whole method,
    ''' so attachments after the failing one are skipped.
    ''' </summary>
    Private Sub ExportAttachments(document As Object, location As String)
        'Export attachments for a document version
        Try

            Dim strName As String

            ' A missing or empty name makes the file names built below use the number-and-version
            ' form.
            If document.containskey("name") Then
                strName = document("name")
            Else
                strName = ""
            End If

            WriteLog(bolLog, "Exporting attachments for " & document("document_number") & "." & document("version") & " " & strName)

            Dim lst As ListViewItem

            lst = lvProgress.Items.Add("Exporting attachments for " & document("document_number") & "." & document("version") & " " & strName)
            lst.ForeColor = Color.LightBlue
            lst.EnsureVisible()


            Dim emailurl As String
            ' GET /libraries/{database}/email/{id}. Its reply's "data" object carries the
            ' "attachments" array, each entry having a "name" and an "id".
            emailurl = "/libraries/" + document("database") + "/email/" & document("id")
            Dim content = RestCall(emailurl, "GET", "")

            content = content("data")
            Dim attachments = content("attachments")

            For Each attachment In attachments
                WriteLog(bolLog, "Exporting attachment " & attachment("name"))

                lst = lvProgress.Items.Add("Exporting attachment " & attachment("name"))
                lst.ForeColor = Color.LightBlue
                lst.EnsureVisible()


                Dim strFilename As String

                ' Example: document_number 1234, version 2, name "Memo: Q1" and attachment
                ' "a/b.pdf" give location\Memo- Q1 (1234v2) a-b.pdf. With no name the result is
                ' location\1234v2 a-b.pdf.
                If strName = "" Then
                    strFilename = location & "\" & document("document_number") & "v" & document("version") & " " & CheckName(CStr(attachment("name")))
                Else
                    strFilename = location & "\" & CheckName(strName) & " (" & document("document_number") & "v" & document("version") & ") " & CheckName(CStr(attachment("name")))
                End If

                Dim downloadurl As String
                downloadurl = "/libraries/" + document("database") + "/email/" & document("id") & "/attachments/" + attachment("id") + "/download"
                ' Runs before every download, so x_auth_token is current even when a long
                ' attachment list outlasts the token.
                RefreshToken()


                ' The raw HttpWebRequest lets the binary body be copied straight to disk, with
                ' customerendpoint as the base for the relative path.
                Dim request = WebRequest.CreateHttp(customerendpoint + downloadurl)
                ' The text box holds seconds and Timeout takes milliseconds, so "30" becomes
                ' 30000. Non-numeric text throws and ends the export.
                request.Timeout = txtTimeout.Text * 1000
                request.Method = "GET"
                request.Accept = "application/json"
                request.Headers("X-Auth-Token") = x_auth_token


                Using response As HttpWebResponse = request.GetResponse()

                    TrafficOptimisation(response)

                    Dim body = response.Headers("Content-Disposition")

                    Dim cd As New System.Net.Mime.ContentDisposition(body)


                    ' File.Create overwrites any existing file of the same name. So attachments
                    ' whose cleaned names match in one document overwrite each other.
                    Using fs As System.IO.FileStream = System.IO.File.Create(strFilename)
                        Dim ReceiveStream As System.IO.Stream
                        ReceiveStream = response.GetResponseStream()


                        ' CopyTo moves the stream in buffered chunks, so the whole attachment is
                        ' never held in memory.
                        ReceiveStream.CopyTo(fs)

                    End Using
                End Using


                ' Each successful download moves the token's expiry forward to now plus
                ' token_expires_seconds.
                token_expiry = DateAdd(DateInterval.Second, token_expires_seconds, Now())

                ' Runs after both Using blocks have closed the file, so the write itself can't
                ' change the timestamps afterwards. edit_date is passed for the last two
                ' timestamps.
                UpdateFileTimeStamps(strFilename, document("create_date"), document("edit_date"), document("edit_date"))

                If chkMetadata.Checked Then
                    WriteMetadata(document, strFilename)
                End If

                ' Lets the form repaint the progress list and handle input between attachments.
                Application.DoEvents()

            Next
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)

            Dim strline As String
            ' Keeps the text after the first ":line " marker in the trace and removes its line
            ' breaks. With no line info, IndexOf gives -1 and the trace is shown minus its first
            ' five characters.
            strline = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            strline = strline.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in ExportAttachments: Line number " & strline & " : " & ex.Message)
            WriteException("ERROR: in ExportAttachments: Line number " & strline & " : " & ex.Message, Nothing, Nothing)
        End Try
    End Sub
    Private Function CheckName(ByRef s As String) As String
        ' Make sure there are no illegal characters in the file name
        Dim i As Char
        Dim strfilename As String

        Try

            strfilename = ""

            For Each i In s

                Select Case i

                    Case ":", "/", "\", "|"
                        strfilename = strfilename & "-"
                    Case vbTab, "*", "?"
                        strfilename = strfilename & " "
                    Case "<"
                        strfilename = strfilename & "["
                    Case ">"
                        strfilename = strfilename & "]"
                    Case Chr(34)
                        strfilename = strfilename & "'"
                    Case Else
                        strfilename = strfilename & i
                End Select
            Next
            ' Spaces are trimmed before the trailing dots are removed, so "report.. " becomes
            ' "report". "a ." becomes "a ", with the space left in.
            strfilename = strfilename.Trim()
            While strfilename.EndsWith(".")
                strfilename = strfilename.Substring(0, strfilename.Length() - 1)
            End While
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)

            Dim strline As String
            strline = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            strline = strline.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in CheckName: Line number " & strline & " : " & ex.Message)
            WriteException("ERROR: in CheckName: Line number " & strline & " : " & ex.Message, Nothing, Nothing)
        End Try

        Return (strfilename)
    End Function
    ''' <summary>
    ''' Appends to %APPDATA%\MisaTor\MisaTorLog.txt, but only when verbose is True. The file is
    ''' still opened when it is False.
    ''' </summary>
    Public Sub WriteLog(ByRef verbose As Boolean, ByRef strVal As String)
        Dim oWrite As IO.StreamWriter
        Dim strPath As String
        Dim strFileName As String
        Dim datNow As DateTime

        ' The log lives in an application folder under the user's roaming AppData, which is
        ' created on first use.
        strPath = Environ("Appdata") & "\MisaTor"
        strFileName = "MisaTorLog.txt"

        Try
            'Test for directory; create if it does not exist 
            If Not (System.IO.Directory.Exists(strPath)) Then
                System.IO.Directory.CreateDirectory(strPath)
            End If

            ' Both branches call AppendText, which creates the file if it is missing and appends
            ' if it exists.
            If System.IO.File.Exists(strPath & "\" & strFileName) Then

                oWrite = System.IO.File.AppendText(strPath & "\" & strFileName)
            Else

                oWrite = System.IO.File.AppendText(strPath & "\" & strFileName)
            End If

            datNow = Now
            ' Each line starts with the current time in the default DateTime format, followed by
            ' two spaces.
            If verbose Then

                oWrite.WriteLine(datNow & "  " & strVal)
            End If
        Catch ex As Exception
        End Try

        ' Errors in logging are swallowed so callers never fail because of the log. The writer is
        ' Nothing here if AppendText failed.
        If oWrite IsNot Nothing Then oWrite.Close()

    End Sub
    ''' <summary>
    ''' Like WriteLog but for a separate exception log file, and it always writes, with no verbose
    ''' switch.
    ''' </summary>
    Public Sub WriteExceptionLog(ByRef strVal As String)
        Dim oWrite As IO.StreamWriter
        Dim strPath As String
        Dim strFileName As String
        Dim datNow As DateTime

        strPath = Environ("Appdata") & "\MisaTor"
        strFileName = "MisaTorExceptionLog.txt"

        Try
            'Test for directory; create if it does not exist 
            If Not (System.IO.Directory.Exists(strPath)) Then
                System.IO.Directory.CreateDirectory(strPath)
            End If

            If System.IO.File.Exists(strPath & "\" & strFileName) Then

                oWrite = System.IO.File.AppendText(strPath & "\" & strFileName)
            Else

                oWrite = System.IO.File.AppendText(strPath & "\" & strFileName)
            End If


            datNow = Now
            oWrite.WriteLine(datNow & "  " & strVal)

            oWrite.Close()
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Clears bolProcessing and opens the registry key, creating it if it is missing, before
    ''' logging out and closing the form.
    ''' </summary>
    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        Try
            bolProcessing = False
            Dim regKey As RegistryKey
            regKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, False)
            If regKey Is Nothing Then
                regKey = My.Computer.Registry.CurrentUser.CreateSubKey(SOFTWARE_REG_ENTRY)
            End If

            regKey.Close()
        Catch ex As Exception

        End Try
        ' Outside the Try, so logout and close still happen when the registry step fails.
        Logout()
        Close()
    End Sub

    ''' <summary>
    ''' Handles rbOAuth. Both radio-button handlers call LoginOptions, so either change of choice
    ''' updates the credential boxes.
    ''' </summary>
    Private Sub rbTrusted_CheckedChanged(sender As Object, e As EventArgs) Handles rbOAuth.CheckedChanged
        LoginOptions()
    End Sub
    ''' <summary>
    ''' OAuth clears and disables the user ID and password boxes. Otherwise they are enabled again,
    ''' but their old text is not restored.
    ''' </summary>
    Private Sub LoginOptions()
        Try
            If rbOAuth.Checked Then

                txtweldaVoUserID.Enabled = False
                txtweldaVoUserID.Text = ""
                txtweldaVoPassword.Text = ""
                txtweldaVoPassword.Enabled = False
            Else
                txtweldaVoUserID.Enabled = True
                txtweldaVoPassword.Enabled = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub rbweldaVo_CheckedChanged(sender As Object, e As EventArgs) Handles rbweldaVo.CheckedChanged
        LoginOptions()
    End Sub
    ''' <summary>
    ''' Copies every selected field in lvAvailable, with its first sub-item, into lvmSelected.
    ''' Nothing stops the same field from being added twice.
    ''' </summary>
    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles PictureBox1.Click
        Dim lstSource As ListViewItem

        Dim lst As ListViewItem

        Try
            For Each lstSource In lvAvailable.Items

                If lstSource.Selected Then
                    lst = lvmSelected.Items.Add(lstSource.Text)
                    lst.SubItems.Add(lstSource.SubItems(1).Text)
                End If

            Next

        Catch ex As Exception

        End Try
    End Sub

    Private Sub PictureBox2_Click(sender As Object, e As EventArgs) Handles PictureBox2.Click
        'remove from selected
        Dim i As Short
        Dim item As ListViewItem

        Try
            ' Walks backwards so that RemoveAt does not shift the indices of items still to be
            ' visited.
            For i = lvmSelected.Items.Count - 1 To 0 Step -1
                item = lvmSelected.Items(i)

                If item.Selected Then
                    lvmSelected.Items.RemoveAt(i)
                End If
            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Records the item under the pointer as the one being dragged, or Nothing when the press lands
    ''' on empty space, which turns the move and release handlers into no-ops.
    ''' </summary>
    Private Sub lvmSelected_MouseDown(sender As Object, e As MouseEventArgs) Handles lvmSelected.MouseDown
        Try
            _itemDnD = Me.lvmSelected.GetItemAt(e.X, e.Y)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub lvmSelected_MouseMove(sender As Object, e As MouseEventArgs) Handles lvmSelected.MouseMove
        Try
            If _itemDnD Is Nothing Then
                Exit Sub
            End If
            ' Shows the split cursor for as long as an item is held. The release handler resets
            ' it.
            Me.Cursor = Cursors.HSplit
            Dim index As Integer = Math.Min(e.Y, Me.lvmSelected.Items(Me.lvmSelected.Items.Count - 1).GetBounds(ItemBoundsPortion.Entire).Bottom - 1)
            Dim itemMove As ListViewItem = Me.lvmSelected.GetItemAt(0, index)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Drops the held item above or below the item under the pointer, depending on which half of
    ''' that row the release is in.
    ''' </summary>
    Private Sub lvmSelected_MouseUp(sender As Object, e As MouseEventArgs) Handles lvmSelected.MouseUp
        Try
            If _itemDnD Is Nothing Then
                Exit Sub
            End If


            'Set the insertion index
            Try
                ' Clamps Y to the last row's bottom minus one, so a drop below the list lands on
                ' the last item. Example: three 17-pixel rows ending at 51, with a release at 80,
                ' gives 50. A drop above the first row finds no item, throws, and is ignored by
                ' the inner Try.
                Dim index As Integer = Math.Min(e.Y, Me.lvmSelected.Items(Me.lvmSelected.Items.Count - 1).GetBounds(ItemBoundsPortion.Entire).Bottom - 1)
                Dim itemMove As ListViewItem = Me.lvmSelected.GetItemAt(0, index)

                Dim rc As Rectangle = itemMove.GetBounds(ItemBoundsPortion.Entire)
                Dim InsertUp As Boolean
                If e.Y < rc.Top + (rc.Height / 2) Then
                    InsertUp = True
                Else
                    InsertUp = False
                End If

                ' Items A,B,C with A dropped on C's lower half: removing A makes C index 1, and
                ' inserting at 2 gives B,C,A. A drop on C's upper half inserts at 1 and gives
                ' B,A,C.
                If _itemDnD.Index <> itemMove.Index Then
                    If InsertUp Then
                        Me.lvmSelected.Items.Remove(_itemDnD)
                        Me.lvmSelected.Items.Insert(itemMove.Index, _itemDnD)

                    Else
                        Me.lvmSelected.Items.Remove(_itemDnD)
                        Me.lvmSelected.Items.Insert(itemMove.Index + 1, _itemDnD)

                    End If
                End If
            Catch ex As Exception

            End Try


            ' Reached even after a failed drop, so the drag state and cursor are always reset here
            ' unless the outer Try fails.
            _itemDnD = Nothing
            Me.Cursor = Cursors.Default
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when everything was written. An empty delimiter, or a missing registry key
    ''' (opened as Nothing), returns the default False.
    ''' </summary>
    Private Function SaveMetadataSettings() As Boolean
        Dim strMeta As String
        strMeta = ""

        Try
            Dim regKey As RegistryKey
            Dim lst As ListViewItem
            Dim i As Short

            regKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)

            If cboDelimiter.Text = "" Then
                MsgBox("Please select a field delimiter")
                Exit Function
            End If

            For i = 0 To lvmSelected.Items.Count - 1
                lst = lvmSelected.Items.Item(i)
                ' Builds "Text^SubItem" pairs joined by commas, such as
                ' "Title^title,Author^author". Field text must not contain "," or "^", or it will
                ' split wrongly on load.
                If strMeta = "" Then
                    strMeta = lst.Text & "^" & lst.SubItems(1).Text
                Else
                    strMeta = strMeta & "," & lst.Text & "^" & lst.SubItems(1).Text
                End If

            Next

            'Save metadata changes to registry
            regKey.SetValue("Metadata", strMeta)
            regKey.SetValue("Delimiter", cboDelimiter.Text)
            ' Flags are stored as "Y" or "N" strings, which LoadMetadataSettings reads back.
            If chkQuotes.Checked = True Then
                regKey.SetValue("Quotes", "Y")
            Else
                regKey.SetValue("Quotes", "N")
            End If
            If chkHeader.Checked = True Then
                regKey.SetValue("Header", "Y")
            Else
                regKey.SetValue("Header", "N")
            End If

            If chkMetadata.Checked = True Then
                regKey.SetValue("ExportMetadata", "Y")
            Else
                regKey.SetValue("ExportMetadata", "N")
            End If

            regKey.Close()
            Return True

        Catch ex As Exception
            Dim st As New StackTrace(ex, True)

            Dim strline As String
            strline = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            strline = strline.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in SaveMetadataSettings: Line number " & strline & " : " & ex.Message)
            WriteExceptionLog("ERROR: in SaveMetadataSettings: Line number " & strline & " : " & ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Replaces the lvmSelected contents and the delimiter, quote, header and metadata controls
    ''' with the registry values. Values that are absent fall back to "," and "N".
    ''' </summary>
    Private Sub LoadMetadataSettings()
        Try

            If chkDebug.Checked Then
                WriteLog(True, "DEBUG: Start LoadMetadataSettings")

            End If

            Dim lst As ListViewItem

            Dim tchar() As Char = {","}
            Dim mychar() As Char = {"^"}
            Dim aryMeta() As String
            Dim aryMetas() As String

            Dim j As Short
            Dim arylen As Short


            ' The list is cleared before the registry is read, so a failure below leaves it empty.
            lvmSelected.Items.Clear()

            Dim regKey As RegistryKey
            Dim strMeta As String

            regKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, False)

            strMeta = regKey.GetValue("Metadata", "")

            If strMeta <> "" Then
                aryMeta = strMeta.Split(tchar)

                arylen = UBound(aryMeta)

                For j = 0 To arylen
                    ' Each comma-separated entry splits into the field text and its sub-item. An
                    ' entry with no "^" throws, so the entries and settings after it are left
                    ' unloaded.
                    aryMetas = aryMeta(j).Split(mychar)
                    lst = lvmSelected.Items.Add(aryMetas(0))
                    lst.SubItems.Add(aryMetas(1))
                Next

            End If

            cboDelimiter.Text = regKey.GetValue("Delimiter", ",")
            cboDelimiterImport.Text = regKey.GetValue("DelimiterImport", ",")

            strMeta = regKey.GetValue("Quotes", "N")

            If strMeta = "Y" Then
                chkQuotes.Checked = True
            Else
                chkQuotes.Checked = False
            End If

            strMeta = regKey.GetValue("Header", "N")
            If strMeta = "Y" Then
                chkHeader.Checked = True
            Else
                chkHeader.Checked = False
            End If
            strMeta = regKey.GetValue("ExportMetadata", "N")

            If strMeta = "Y" Then
                chkMetadata.Checked = True
            Else
                chkMetadata.Checked = False
            End If

            lst = Nothing
            regKey.Close()

        Catch ex As Exception

            Dim st As New StackTrace(ex, True)

            Dim strline As String
            strline = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            strline = strline.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in LoadMetadataSettings: Line number " & strline & " : " & ex.Message)
            WriteExceptionLog("ERROR: in LoadMetadataSettings: Line number " & strline & " : " & ex.Message)

        End Try


    End Sub

    ''' <summary>
    ''' Reports success only when SaveMetadataSettings returns True. The failure paths show their
    ''' own message or write to the logs.
    ''' </summary>
    Private Sub btnSaveMetadata_Click(sender As Object, e As EventArgs) Handles btnSaveMetadata.Click
        If SaveMetadataSettings() Then MessageBox.Show("Metadata settings saved")
    End Sub
    ''' <summary>
    ''' Disables the commands during the export, clears bolJustSize first, and enables them again
    ''' after ExportFromHere returns.
    ''' </summary>
    Private Sub tsmSearchExport_Click(sender As Object, e As EventArgs) Handles tsmSearchExport.Click
        EnableCommands(False)
        bolJustSize = False
        ExportFromHere(sender)
        EnableCommands(True)
    End Sub

    Private Sub tslSearchMark_Click(sender As Object, e As EventArgs) Handles tslSearchMark.Click
        AddSearchWSToMarked()
    End Sub
    ''' <summary>
    ''' Adds the node selected in tvSearch to lvMarkedForExport unless an item with an equal Tag is
    ''' already there. With no selection, oNode is Nothing and the failure is only logged.
    ''' </summary>
    Private Sub AddSearchWSToMarked()
        'Marks recurrent workspaces for export

        Dim strTag As String
        strTag = ""
        Dim strNode As String
        strNode = ""
        Dim strImage As String
        strImage = ""
        Dim lvItem As ListViewItem
        Dim bolExists As Boolean
        bolExists = False

        Try
            Dim oNode As TreeNode
            oNode = tvSearch.SelectedNode

            strTag = oNode.Tag
            strNode = oNode.Text
            strImage = oNode.ImageKey


            For Each lvItem In lvMarkedForExport.Items
                If lvItem.Tag = strTag Then
                    bolExists = True
                    Exit For
                End If

            Next
            If bolExists = False Then
                ' The tooltip is the node's own text. AddtoMarked instead uses the nearest
                ' workspace ancestor.
                lvItem = lvMarkedForExport.Items.Add(strNode, strImage)
                lvItem.Tag = strTag

                lvItem.ToolTipText = strNode
            End If
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)

            Dim strline As String
            strline = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            strline = strline.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in AddSearchWSToMarked: Line number " & strline & " : " & ex.Message)
            WriteExceptionLog("ERROR: in AddSearchWSToMarked: Line number " & strline & " : " & ex.Message)
        End Try
    End Sub

    Private Sub MarkForExportToolStripMenuItem_Click(sender As Object, e As EventArgs)
        AddtoMarked()
    End Sub
    ''' <summary>
    ''' Adds the node selected in tvMyMatters to lvMarkedForExport, skipping duplicates by Tag, and
    ''' does nothing when no node is selected.
    ''' </summary>
    Private Sub AddtoMarked()
        'Marks recurrent workspaces for export
        Dim strTag As String
        strTag = ""
        Dim strNode As String
        strNode = ""
        Dim strImage As String
        strImage = ""
        Dim lvItem As ListViewItem
        Dim bolExists As Boolean
        bolExists = False

        Try
            If tvMyMatters.SelectedNode Is Nothing Then
            Else
                strTag = tvMyMatters.SelectedNode.Tag
                strNode = tvMyMatters.SelectedNode.Text
                strImage = tvMyMatters.SelectedNode.ImageKey

                For Each lvItem In lvMarkedForExport.Items
                    If lvItem.Tag = strTag Then
                        bolExists = True
                        Exit For
                    End If

                Next
                If bolExists = False Then
                    lvItem = lvMarkedForExport.Items.Add(strNode, strImage)
                    lvItem.Tag = strTag

                    Dim oNode As TreeNode
                    oNode = tvMyMatters.SelectedNode

                    ' Climbs to the nearest node whose ImageKey is "workspace", or stops at the
                    ' root if there is none. Example: selecting Sub in Workspace > Folder > Sub
                    ' sets the tooltip to "Workspace".
                    Do Until oNode.Parent Is Nothing
                        If oNode.ImageKey = "workspace" Then

                            Exit Do
                        End If
                        oNode = oNode.Parent
                    Loop
                    lvItem.ToolTipText = oNode.Text

                End If
            End If
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)

            Dim strline As String
            strline = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            strline = strline.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in AddToMarked: Line number " & strline & " : " & ex.Message)
            WriteExceptionLog("ERROR: in AddToMarked: Line number " & strline & " : " & ex.Message)
        End Try
    End Sub


End Class
