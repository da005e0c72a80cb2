Option Compare Text

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Downloads one document version into location as name.extension; a name already taken there
    ''' gets the document number and version, so "Memo.doc" becomes "Memo (1234v2).doc". Returns True
    ''' when written, or only counted when bolJustSize is set. A document already exported in this
    ''' workspace is a duplicate when duplicates are not exported. retry stays True only after a
    ''' failed download, so the caller tries again.
    ''' </summary>
    Private Function ExportDoc(document As Object, location As String, ByRef isDuplicate As Boolean, ByRef retry As Boolean, Optional ByRef writtenPath As String = "") As Boolean
        Dim strName As String = CheckName(CStr(document("name")))
        Dim strFilename As String = location & "\" & strName & "." & document("extension")
        ' As ExportFolder does, the "\\?\" prefix lets the file calls pass the usual path length limit.
        Dim strPrefix As String = ""
        Dim bolCreated As Boolean = False
        If chkUseLongFilePaths.Checked Then strPrefix = "\\?\"
        Dim created As Object = document("create_date")
        Dim edited As Object = document("edit_date")

        isDuplicate = False
        Try
            If chkIgnoreDuplicateExports.Checked And exportedwsdocs.Contains(document("id")) Then
                isDuplicate = True
                retry = False
                Return False
            End If
            If bolJustSize Then
                exportedwsdocs.Add(document("id"))
                retry = False
                Return True
            End If

            If IO.File.Exists(strPrefix & strFilename) Then
                strFilename = location & "\" & strName & " (" & document("document_number") & "v" & document("version") & ")." & document("extension")
            End If

            RefreshToken()
            Dim request = Net.WebRequest.CreateHttp(customerendpoint & "/libraries/" & document("database") & "/documents/" & document("id") & "/download")
            request.Timeout = txtTimeout.Text * 1000
            request.Method = "GET"
            request.Headers("X-Auth-Token") = x_auth_token
            Using response As Net.HttpWebResponse = request.GetResponse()
                TrafficOptimisation(response)
                bolCreated = True
                Using fs As IO.FileStream = IO.File.Create(strPrefix & strFilename)
                    response.GetResponseStream().CopyTo(fs)
                End Using
                bolCreated = False
            End Using
            token_expiry = DateAdd(DateInterval.Second, token_expires_seconds, Now())
            exportedwsdocs.Add(document("id"))
            writtenPath = strFilename
            retry = False

            ' An e-mail's file can take its sent or received date instead of the profile dates.
            If document("wstype") = "email" And (cboEmailCreated.Text Like "Email*" Or cboEmailEdited.Text Like "Email*") Then
                Dim email = RestCall("/libraries/" & document("database") & "/email/" & document("id"), "GET")("data")
                If cboEmailCreated.Text = "Email sent date/time" Then
                    created = email("sent_date")
                ElseIf cboEmailCreated.Text = "Email received date/time" Then
                    created = email("received_date")
                End If
                If cboEmailEdited.Text = "Email sent date/time" Then
                    edited = email("sent_date")
                ElseIf cboEmailEdited.Text = "Email received date/time" Then
                    edited = email("received_date")
                End If
            End If
            UpdateFileTimeStamps(strPrefix & strFilename, created, edited, edited)

            If chkMetadata.Checked Then
                WriteMetadata(document, strFilename)
            End If
            If chkAttachments.Checked And document("wstype") = "email" Then
                ExportAttachments(document, location)
            End If
            Return True
        Catch ex As Exception
            ' A partly downloaded file is removed, so the next attempt can take the same name.
            If bolCreated AndAlso IO.File.Exists(strPrefix & strFilename) Then IO.File.Delete(strPrefix & strFilename)
            WriteLog(bolLog, "ERROR: in ExportDoc: " & document("id") & " : " & ex.Message)
            WriteExceptionLog("ERROR: in ExportDoc: " & document("id") & " : " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The paths of the folders that hold the document, joined by "~" as WriteMetadata splits them.
    ''' </summary>
    Private Function GetweldaVoPath(document As Object) As String
        Dim paths As String = ""
        Dim folders = RestCall("/libraries/" & document("database") & "/documents/" & document("id") & "/folders", "GET")
        If folders IsNot Nothing Then
            For Each folder In folders("data")
                If paths <> "" Then paths &= "~"
                paths &= GetFolderPath(folder("id"))
            Next
        End If
        Return paths
    End Function

    ''' <summary>
    ''' Sets the file's dates from the server's date strings; an empty or unreadable date is left as is.
    ''' </summary>
    Private Sub UpdateFileTimeStamps(filename As String, created As Object, edited As Object, accessed As Object)
        Dim stamp As DateTime
        Try
            If DateTime.TryParse(CStr(created), stamp) Then IO.File.SetCreationTime(filename, stamp)
            If DateTime.TryParse(CStr(edited), stamp) Then IO.File.SetLastWriteTime(filename, stamp)
            If DateTime.TryParse(CStr(accessed), stamp) Then IO.File.SetLastAccessTime(filename, stamp)
        Catch ex As Exception
            WriteLog(bolLog, "ERROR: in UpdateFileTimeStamps: " & filename & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Puts a CSV row's values into the %csv1..%csv4 placeholders of value; hasCSV is set when one
    ''' was found.
    ''' </summary>
    Private Function GetCSVString(value As String, row() As String, ByRef hasCSV As Boolean) As String
        For i As Integer = 4 To 1 Step -1
            If value.Contains("%csv" & i) Then
                hasCSV = True
                If i <= row.Length Then
                    value = value.Replace("%csv" & i, row(i - 1))
                Else
                    value = value.Replace("%csv" & i, "")
                End If
            End If
        Next
        Return value
    End Function

    Private Sub RemoveFromListToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RemoveFromListToolStripMenuItem.Click
        ' Walk backwards so RemoveAt does not shift the indexes still to be visited.
        For i As Integer = lvMarkedForExport.Items.Count - 1 To 0 Step -1
            If lvMarkedForExport.Items(i).Selected Then lvMarkedForExport.Items.RemoveAt(i)
        Next
    End Sub

    ''' <summary>
    ''' Marks the Search tab's criteria as one "search" item whose text ExportSearch and EditSearch
    ''' read: "~"-separated name=value pairs, the database, the CSV file, then the name and the
    ''' chosen fields, e.g. "db=ACTIVE~search=~name_or_description=*Acme*~custom1=ACME".
    ''' </summary>
    Private Sub btnAddSearchToMarked_Click(sender As Object, e As EventArgs) Handles btnAddSearchToMarked.Click
        Dim strSearch As String = "db=" & cbxDatabases.Text & "~search=" & txtCSVFile.Text
        Dim combos() As ComboBox = {cboSearchField1, cboSearchField2, cboSearchField3}
        Dim values() As TextBox = {txtSearchField1, txtSearchField2, txtSearchField3}
        If txtSearch.Text <> "" Then strSearch &= "~name_or_description=*" & txtSearch.Text & "*"
        For i As Integer = 0 To 2
            ' The combo entries read "Label (fieldid)".
            If combos(i).Text.Contains("(") And values(i).Text <> "" Then
                strSearch &= "~" & combos(i).Text.Substring(combos(i).Text.LastIndexOf("(") + 1).TrimEnd(")"c) & "=" & values(i).Text
            End If
        Next
        For Each lvItem As ListViewItem In lvMarkedForExport.Items
            If lvItem.Text = strSearch Then Exit Sub
        Next
        Dim item As ListViewItem = lvMarkedForExport.Items.Add(strSearch, "search")
        item.Tag = strSearch
        item.ToolTipText = strSearch
    End Sub

End Class
