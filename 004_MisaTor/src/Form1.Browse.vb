Option Compare Text

Imports Microsoft.VisualBasic.FileIO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Searches the chosen database for workspaces by name and by up to three fields, one search
    ''' per CSV row when a CSV file is given, and lists them in tvSearch.
    ''' </summary>
    Private Sub SearchWorkspacesCursor()
        Dim criteria As New List(Of KeyValuePair(Of String, String))
        Dim rows As New List(Of String())
        Try
            Me.Cursor = Cursors.WaitCursor
            tvSearch.Nodes.Clear()
            tvSearch.ImageList = ImageList1
            If txtSearch.Text <> "" Then criteria.Add(New KeyValuePair(Of String, String)("name_or_description", "*" & txtSearch.Text & "*"))
            For Each field In {New With {.Name = cboSearchField1.Text, .Value = txtSearchField1.Text},
                               New With {.Name = cboSearchField2.Text, .Value = txtSearchField2.Text},
                               New With {.Name = cboSearchField3.Text, .Value = txtSearchField3.Text}}
                ' The combo entries read "Label (fieldid)".
                If field.Name.Contains("(") And field.Value <> "" Then
                    criteria.Add(New KeyValuePair(Of String, String)(field.Name.Substring(field.Name.LastIndexOf("(") + 1).TrimEnd(")"c), field.Value))
                End If
            Next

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
                MessageBox.Show("CSV file " & txtCSVFile.Text & " does not exist")
            End If

            For Each row As String() In rows
                Dim hasCSV As Boolean = False
                Dim database As String = GetCSVString(cbxDatabases.Text, row, hasCSV)
                Dim query As String = ""
                For Each criterion In criteria
                    Dim value As String = GetCSVString(criterion.Value, row, hasCSV)
                    If value <> "" Then query &= "&" & criterion.Key & "=" & Uri.EscapeDataString(value)
                Next
                Dim nextcursor As String = ""
                Do
                    Dim results = RestCall("/libraries/" & database & "/workspaces?paging_mode=standard_cursor&sort_order=asc&total=true&limit=" & txtNonDocItemLimit.Text & query &
                                           If(nextcursor <> "", "&cursor=" & Uri.EscapeDataString(nextcursor), ""), "GET")
                    If results Is Nothing OrElse Not results.containskey("data") Then Exit Do
                    nextcursor = If(results.containskey("cursor"), results("cursor"), "")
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
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Loads a workspace, tab, category, folder or subscription node's children.
    ''' </summary>
    Private Sub TreeDoubleClick(node As TreeNode)
        If node Is Nothing OrElse node.Tag Is Nothing Then Exit Sub
        Select Case node.ImageKey
            Case "workspace", "tab", "category", "folder", "subscription"
                Me.Cursor = Cursors.WaitCursor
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
