Option Compare Text

Imports Microsoft.VisualBasic.FileIO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Searches the chosen database for workspaces by name and by up to three fields, one search
    ''' per CSV row when a CSV file is given, and lists them in tvSearch.
    ''' </summary>
    Private Sub SearchWorkspacesCursor()
        ' Each pair is a query key and a raw value. The value goes through GetCSVString with the
        ' current CSV row before it is used.
        Dim criteria As New List(Of KeyValuePair(Of String, String))
        Dim rows As New List(Of String())
        Try
            Me.Cursor = Cursors.WaitCursor
            tvSearch.Nodes.Clear()
            tvSearch.ImageList = ImageList1
            ' The text is wrapped in wildcards, so "smith" is sent as "*smith*".
            If txtSearch.Text <> "" Then criteria.Add(New KeyValuePair(Of String, String)("name_or_description", "*" & txtSearch.Text & "*"))
            Dim combos() As ComboBox = {cboSearchField1, cboSearchField2, cboSearchField3}
            Dim values() As TextBox = {txtSearchField1, txtSearchField2, txtSearchField3}
            For i As Integer = 0 To 2
                ' The combo entries read "Label (fieldid)".
                If combos(i).Text.Contains("(") And values(i).Text <> "" Then
                    ' The field id is the text after the last "(", minus the closing ")". "Client
                    ' (custom1)" gives the key "custom1".
                    criteria.Add(New KeyValuePair(Of String, String)(combos(i).Text.Substring(combos(i).Text.LastIndexOf("(") + 1).TrimEnd(")"c), values(i).Text))
                End If
            Next

            ' With no CSV file, one empty row is added so the search still runs exactly once.
            If txtCSVFile.Text = "" Then
                rows.Add(New String() {})
            ElseIf IO.File.Exists(txtCSVFile.Text) Then
                Using reader As New TextFieldParser(txtCSVFile.Text)
                    reader.Delimiters = New String() {","}
                    While Not reader.EndOfData
                        rows.Add(reader.ReadFields())
                    End While
                End Using
            Else
                ' When the file is missing, rows stays empty, so no search runs and the count
                ' shows "Found: 0".
                MessageBox.Show("CSV file " & txtCSVFile.Text & " does not exist")
            End If

            For Each row As String() In rows
                ' The database name is also resolved per row, so each CSV row can target a
                ' different library.
                Dim database As String = GetCSVString(cbxDatabases.Text, row, False)
                Dim query As String = ""
                For Each criterion In criteria
                    Dim value As String = GetCSVString(criterion.Value, row, False)
                    ' A criterion whose resolved value is empty is dropped. Values are escaped, so
                    ' "a b" becomes "a%20b".
                    If value <> "" Then query &= "&" & criterion.Key & "=" & Uri.EscapeDataString(value)
                Next
                Dim nextcursor As String = ""
                ' Cursor paging: each response's cursor is sent with the next request. The loop
                ' ends when no cursor comes back.
                Do
                    Dim endpoint As String = "/libraries/" & database & "/workspaces?paging_mode=standard_cursor&sort_order=asc&total=true&limit=" & txtNonDocItemLimit.Text & query
                    If nextcursor <> "" Then endpoint &= "&cursor=" & Uri.EscapeDataString(nextcursor)
                    Dim results = RestCall(endpoint, "GET")
                    ' A response without data ends paging for this row only. The remaining rows
                    ' still run.
                    If results Is Nothing OrElse Not results.containskey("data") Then Exit Do
                    nextcursor = ""
                    If results.containskey("cursor") Then nextcursor = results("cursor")
                    ' Nodes from every row and page are added to the same tree, so overlapping
                    ' rows give duplicate nodes.
                    For Each workspace In results("data")("results")
                        Dim node As TreeNode = tvSearch.Nodes.Add(workspace("name"))
                        node.Tag = workspace("id")
                        node.ImageKey = "workspace"
                        node.SelectedImageKey = "workspace"
                    Next
                Loop While nextcursor <> ""
            Next
            lblSearchCount.Text = "Found: " & tvSearch.Nodes.Count.ToString
        Catch ex As Exception
            WriteLog(bolLog, "ERROR: in SearchWorkspacesCursor: " & ex.Message)
            WriteExceptionLog("ERROR: in SearchWorkspacesCursor: " & ex.Message)
        End Try
        ' This sits outside the Try, so the wait cursor is cleared even after an error.
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Loads a workspace, tab, category, folder or subscription node's children.
    ''' </summary>
    Private Sub TreeDoubleClick(node As TreeNode)
        ' Nodes with no Tag are ignored.
        If node Is Nothing OrElse node.Tag Is Nothing Then Exit Sub
        Select Case node.ImageKey
            Case "workspace", "tab", "category", "folder", "subscription"
                Me.Cursor = Cursors.WaitCursor
                ' Existing children are cleared first, so repeated double-clicks do not duplicate
                ' them.
                node.Nodes.Clear()
                ExpandNode(node.Tag, node, False)
                node.Expand()
                Me.Cursor = Cursors.Default
        End Select
    End Sub

    Private Sub tvMyMatters_DoubleClick(sender As Object, e As EventArgs) Handles tvMyMatters.DoubleClick
        TreeDoubleClick(tvMyMatters.SelectedNode)
    End Sub

End Class
