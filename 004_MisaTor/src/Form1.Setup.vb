' Helpers that prepare the main form: they look up a service URL in a remote XML list, take the
' domain from the signed-in user's UPN, keep capped recent-entry autocomplete lists for the server
' and user ID boxes, and fill the list views and combo boxes from the web API. SetControls reads
' the shared txtServerURL, userid and libraryid values and sets the shared locale and captions
' fields. Option Compare Text makes the plain string comparisons below (element names, locale,
' Select Case) case-insensitive.
Option Compare Text

Imports System.Xml

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads the XML one node at a time and keeps the text of every element whose name matches
    ''' urlname, so the last match wins. Any failure is logged and returns whatever was found so
    ''' far, which is "" if nothing matched.
    ''' </summary>
    Private Function GetSyseroURL(urlname As String) As String
        Dim xmlUrls As XmlTextReader
        Dim url As String = ""
        Dim nodename As String

        Try
            xmlUrls = New XmlTextReader("http://www.downloads.example/public/serviceurls.xml")
            ' With DTDs prohibited, a document that contains one throws while reading and ends up
            ' in the Catch.
            xmlUrls.DtdProcessing = DtdProcessing.Prohibit
            While (xmlUrls.Read())
                If xmlUrls.NodeType = XmlNodeType.Element Then
                    nodename = xmlUrls.Name.ToLower()
                    If nodename = urlname Then
                        url = xmlUrls.ReadString()
                    End If
                End If
            End While
            xmlUrls.Close()
        Catch ex As Exception
            If xmlUrls IsNot Nothing Then xmlUrls.Close()
            WriteLog(bolLog, "WARNING: Unable to get url for " & urlname)
        End Try

        Return url
    End Function

    ''' <summary>
    ''' Runs whoami /upn, strips line breaks and returns the text after the first "@", so
    ''' "name@suffix" gives "suffix". Output without an "@" is returned unchanged, and any error
    ''' gives "".
    ''' </summary>
    Private Function GetDomainFromUserUPN() As String
        Dim process As New Process()
        Dim startInfo As New ProcessStartInfo("whoami", "/upn")
        Dim domain As String

        Try
            startInfo.UseShellExecute = False
            startInfo.RedirectStandardOutput = True

            process.StartInfo = startInfo

            process.Start()

            Using reader As System.IO.StreamReader = process.StandardOutput
                domain = reader.ReadToEnd()
            End Using

            domain = domain.Replace(vbCrLf, "")
            If domain.Contains("@") Then
                ' Index 1 is the piece between the first and second "@", so anything after a
                ' second "@" is dropped.
                domain = domain.Split("@"c)(1)
            End If
        Catch ex As Exception
            domain = ""
        End Try

        Return domain
    End Function

    ''' <summary>
    ''' Keeps a most-recent-first list of at most 20 server URLs. A new URL goes to the front. If 20
    ''' are already stored, the last one is removed first: 20 becomes 19, then 20 again after the
    ''' insert. A URL already in the list is left where it is.
    ''' </summary>
    Private Sub AddServerWord()
        Dim word As String
        Dim idx As Integer

        Try
            If txtServerURL.Text.Trim.Length = 0 Then
                Exit Sub
            End If
            word = txtServerURL.Text
            If Not txtServerURL.AutoCompleteCustomSource.Contains(word) Then
                ' Count > 19 means the list is full at 20 entries, so one must be removed before
                ' the insert.
                If txtServerURL.AutoCompleteCustomSource.Count > 19 Then
                    idx = txtServerURL.AutoCompleteCustomSource.Count - 1
                    txtServerURL.AutoCompleteCustomSource.RemoveAt(idx)
                End If
                txtServerURL.AutoCompleteCustomSource.Insert(0, word)
            End If
        Catch ex As Exception
            WriteLog(bolLog, "ERROR: in AddServerWord")
            WriteExceptionLog("ERROR: in AddServerWord")
        End Try
    End Sub

    ''' <summary>
    ''' Same recent-first scheme as AddServerWord, but capped at 10 entries (Count &gt; 9).
    ''' </summary>
    Private Sub AddUserIDWord()
        Dim word As String
        Dim idx As Integer

        Try
            If txtweldaVoUserID.Text.Trim.Length = 0 Then
                Exit Sub
            End If
            word = txtweldaVoUserID.Text
            If Not txtweldaVoUserID.AutoCompleteCustomSource.Contains(word) Then
                If txtweldaVoUserID.AutoCompleteCustomSource.Count > 9 Then
                    idx = txtweldaVoUserID.AutoCompleteCustomSource.Count - 1
                    txtweldaVoUserID.AutoCompleteCustomSource.RemoveAt(idx)
                End If
                txtweldaVoUserID.AutoCompleteCustomSource.Insert(0, word)
            End If
        Catch ex As Exception
            WriteLog(bolLog, "ERROR: in AddUserIDWord")
            WriteExceptionLog("ERROR: in AddUserIDWord")
        End Try
    End Sub

    ''' <summary>
    ''' Returns False only when the init-data call gives Nothing. Exceptions later in the setup are
    ''' logged, but the result stays True, so callers cannot tell that setup was only partly done.
    ''' </summary>
    Private Function SetControls() As Boolean
        Dim cc As System.Windows.Forms.ColumnHeader
        Dim allcaptions As Object
        Dim databases As Object
        Dim path As String
        Dim item As Windows.Forms.ListViewItem

        If chkDebug.Checked Then WriteLog(True, "DEBUG: Start SetControls")

        SetControls = True

        Try
            'Setup listview control
            cc = lvAvailable.Columns.Add("weldaVo Name")
            ' The zero-width first column holds the field id as the item text, while the visible
            ' Caption column shows the label.
            cc.Width = 0
            cc = lvAvailable.Columns.Add("Caption")
            cc.Width = lvAvailable.Width
            lvAvailable.View = System.Windows.Forms.View.Details
            lvAvailable.GridLines = True
            lvAvailable.FullRowSelect = True
            lvAvailable.MultiSelect = True
            lvAvailable.Items.Clear()

            cc = lvmSelected.Columns.Add("weldaVo Name")
            cc.Width = 0
            cc = lvmSelected.Columns.Add("Caption")
            cc.Width = lvmSelected.Width
            lvmSelected.View = System.Windows.Forms.View.Details
            lvmSelected.GridLines = True
            lvmSelected.FullRowSelect = True
            lvmSelected.MultiSelect = True
            lvmSelected.Items.Clear()

            'Get user and library setups from web API
            path = txtServerURL.Text & "/work/web/startup/init-data"
            allcaptions = RestCall(path, "GET", "")
            If allcaptions Is Nothing Then
                MessageBox.Show("User " & userid & " is not configured in the weldaVo web database, please contact IT")
                SetControls = False
                Exit Function
            End If

            ' Walks data.all_captions, then the entry for libraryid, then key "0" and its locale.
            ' Any missing key falls back to locale "1033".
            allcaptions = allcaptions("data")("all_captions")
            Try
                locale = allcaptions(libraryid)("0")("locale")
            Catch ex As Exception
                locale = "1033"
            End Try

            path = "/libraries/" & libraryid & "/captions?limit=999"
            ' Fetches up to 999 caption records for the current library into the shared captions
            ' field.
            captions = RestCall(path, "GET", "")
            captions = captions("data")

            'Add standard weldaVo fields
            item = lvAvailable.Items.Add("filename")
            item.SubItems.Add("Filename")
            item = lvAvailable.Items.Add("weldavopath")
            item.SubItems.Add("weldaVo Path")

            'Add standard search fields
            cboSearchField1.Items.Clear()
            cboSearchField2.Items.Clear()
            cboSearchField3.Items.Clear()
            cboSearchField1.Items.Add("Owner (owner)")
            cboSearchField2.Items.Add("Owner (owner)")
            cboSearchField3.Items.Add("Owner (owner)")

            'Add captions
            For Each m In captions
                ' Only captions in the chosen locale are used. Because comparison is
                ' case-insensitive, a locale differing only in case still matches.
                If m("locale") = locale Then
                    ' The two Select Case lists overlap. class, custom1–custom12, custom29 and
                    ' custom30 go into both the list view and the search combos. subclass goes
                    ' only into the search combos, and the other ids go only into the list view.
                    Select Case m("id")
                        Case "comments", "comment", "name", "docnum", "version", "database", "author", "operator", "last_user", "type", "class", "custom1", "custom2", "custom3", "custom4", "custom5", "custom6", "custom7", "custom8", "custom9", "custom10", "custom11", "custom12", "custom13", "custom14", "custom15", "custom16", "custom17", "custom18", "custom19", "custom20", "custom21", "custom22", "custom23", "custom24", "custom25", "custom26", "custom27", "custom28", "custom29", "custom30", "editdate", "createdate", "docsize", "default_security", "extension", "filecreatedate", "filemodifydate"
                            item = lvAvailable.Items.Add(m("id"))
                            item.SubItems.Add(m("label"))
                    End Select

                    Select Case m("id")
                        Case "class", "subclass", "custom1", "custom2", "custom3", "custom4", "custom5", "custom6", "custom7", "custom8", "custom9", "custom10", "custom11", "custom12", "custom29", "custom30"
                            ' Entries read "label (id)", the same form as the fixed "Owner
                            ' (owner)" entry, so the id can be found inside the parentheses.
                            AddSearchFields(cboSearchField1, m("label") & " (" & m("id") & ")")
                            AddSearchFields(cboSearchField2, m("label") & " (" & m("id") & ")")
                            AddSearchFields(cboSearchField3, m("label") & " (" & m("id") & ")")
                    End Select
                End If
            Next

            'Get databases
            path = "/libraries"
            databases = RestCall(path, "GET", "")
            databases = databases("data")
            cbxDatabases.Items.Clear()
            ' Each library id returned by the API becomes a choice, followed by four fixed "%csv"
            ' entries.
            For Each l In databases
                cbxDatabases.Items.Add(l("id"))
            Next
            cbxDatabases.Items.Add("%csv1")
            cbxDatabases.Items.Add("%csv2")
            cbxDatabases.Items.Add("%csv3")
            cbxDatabases.Items.Add("%csv4")

            ' Selects the current library after the list has been rebuilt.
            cbxDatabases.Text = libraryid

        Catch ex As Exception
            WriteLog(bolLog, "ERROR: in SetControls: " & ex.Message)
            WriteExceptionLog("ERROR: in SetControls: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Appends without checking for duplicates. The combos are cleared once at the start of
    ''' SetControls before they are filled.
    ''' </summary>
    Private Sub AddSearchFields(cb As ComboBox, s As String)
        cb.Items.Add(s)
    End Sub

End Class
