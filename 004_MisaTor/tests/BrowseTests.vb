Imports System.Drawing
Imports Microsoft.Win32

Public Class BrowseTests
    ''' <summary>
    ''' Searches the whole tree depth first, testing each node before its children; the first exact
    ''' text match wins, and the result is Nothing when no node matches.
    ''' </summary>
    Private Function FindNode(nodes As TreeNodeCollection, text As String) As TreeNode
        For Each node As TreeNode In nodes
            If node.Text = text Then Return node
            Dim found = FindNode(node.Nodes, text)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Sets the selection before calling the private handler, as a real double-click selects the
    ''' node first.
    ''' </summary>
    Private Sub DoubleClick(form As Object, node As TreeNode)
        CType(Control(form, "tvMyMatters"), TreeView).SelectedNode = node
        CallMember(form, "tvMyMatters_DoubleClick", form, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Drives the Browse tab as a user would and returns only the texts of the top-level result
    ''' nodes.
    ''' </summary>
    Private Function Search(form As Object, database As String, name As String, field As String, value As String, Optional csvFile As String = "") As String()
        Control(form, "TabControl1").SelectedTab = Control(form, "TabBrowse")
        Control(form, "cbxDatabases").Text = database
        Control(form, "txtSearch").Text = name
        Dim fieldBox As ComboBox = Control(form, "cboSearchField1")
        ' Picks the combo entry ending in "(field)", so custom1 picks an entry such as "Client
        ' (custom1)"; with no match FirstOrDefault yields Nothing.
        fieldBox.Text = fieldBox.Items.Cast(Of Object).Select(Function(i) i.ToString()).FirstOrDefault(Function(i) i.EndsWith("(" & field & ")"))
        Control(form, "txtSearchField1").Text = value
        Control(form, "txtCSVFile").Text = csvFile
        Control(form, "btnWorkspaceSearch").PerformClick()
        Return CType(Control(form, "tvSearch"), TreeView).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray()
    End Function

    <Fact>
    Public Sub OAuthLoginNeedsTheWebView2SkipSettingHere()
        Dim form = OpenForm()
        Control(form, "rbOAuth").Checked = True
        Control(form, "txtServerURL").Text = ServerUrl
        Control(form, "btnConnect").PerformClick()
        ' Messages holds the text of each message box that the helper's timer answered.
        Assert.Contains(Messages, Function(m) m.Contains("webview2 is not installed"))
        Assert.NotEqual(Color.Green, Control(form, "tsslServer").ForeColor)
        form.Close()

        ' The opt-out value sits under the program's settings key in the current user's registry
        ' hive.
        Using key = Registry.CurrentUser.CreateSubKey(SettingsKey)
            key.SetValue("SkipWebView2Checks", "Y")
        End Using
        Try
            form = OpenForm()
            Control(form, "rbOAuth").Checked = True
            Control(form, "txtServerURL").Text = ServerUrl
            Control(form, "btnConnect").PerformClick()
            Assert.Equal(Color.Green, Control(form, "tsslServer").ForeColor)
            Assert.Equal("jdoe", Control(form, "tsslUser").Text)
            ' A successful OAuth login also fills the My Matters tree.
            Assert.NotNull(FindNode(CType(Control(form, "tvMyMatters"), TreeView).Nodes, "Acme Ltd - Supply Contract"))
            form.Close()
        Finally
            Using key = Registry.CurrentUser.CreateSubKey(SettingsKey)
                key.DeleteValue("SkipWebView2Checks", False)
            End Using
        End Try
    End Sub

    <Fact>
    Public Sub DoubleClickLoadsChildrenAndClickEnablesImportByRights()
        Dim form = LoggedIn()
        Dim tree As TreeView = Control(form, "tvMyMatters")
        ' Each double-click loads one level of children, so these calls must run parent first;
        ' FindNode can only see a child after its parent has been opened.
        DoubleClick(form, FindNode(tree.Nodes, "Acme Ltd - Supply Contract"))
        DoubleClick(form, FindNode(tree.Nodes, "Documents"))
        DoubleClick(form, FindNode(tree.Nodes, "Correspondence"))
        Assert.NotNull(FindNode(tree.Nodes, "Emails"))
        Assert.NotNull(FindNode(tree.Nodes, "Bulk (12 documents)"))
        ' A left click on the folder node must enable Import Files, which the test name ties to
        ' the user's rights on that folder.
        CallMember(form, "tvMyMatters_NodeMouseClick", tree, New TreeNodeMouseClickEventArgs(FindNode(tree.Nodes, "Correspondence"), MouseButtons.Left, 1, 0, 0))
        Assert.True(CType(Control(form, "ImportFilesToolStripMenuItem"), ToolStripMenuItem).Enabled)
        form.Close()
    End Sub

    <Fact>
    Public Sub SearchFindsWorkspacesByNameByFieldAndPerCsvRow()
        Dim form = LoggedIn()
        Assert.Equal({"Acme Ltd - Supply Contract"}, Search(form, "ACTIVE", "acme", "custom1", ""))
        ' Searches by field value alone, with the name box left empty.
        Assert.Equal({"Beta Corp - Litigation"}, Search(form, "ACTIVE", "", "custom1", "BETA"))
        Dim csv = IO.Path.GetTempFileName()
        IO.File.WriteAllLines(csv, {"ACME", "BETA"})
        ' "%csv1" with a CSV file runs one search per row, here ACME and then BETA, and lists the
        ' results of both.
        Assert.Equal({"Acme Ltd - Supply Contract", "Beta Corp - Litigation"}, Search(form, "ACTIVE", "", "custom1", "%csv1", csv))
        Assert.Equal("Found: 2", Control(form, "lblSearchCount").Text)
        form.Close()
    End Sub

    <Fact>
    Public Sub AddToMyMattersShowsTheWorkspaceInTheTree()
        Dim form = LoggedIn()
        Dim found As TreeView = Control(form, "tvSearch")
        Search(form, "ARCHIVE", "gamma", "custom1", "")
        found.SelectedNode = found.Nodes(0)
        ' The menu item opens the My Matters picker; the helper's timer clicks Add while the top
        ' entry is preselected, so the workspace lands directly under the root node.
        CType(Control(form, "AddToMyMattersToolStripMenuItem"), ToolStripMenuItem).PerformClick()
        Dim myMatters = CType(Control(form, "tvMyMatters"), TreeView).Nodes("mymatters")
        Assert.Contains("Gamma plc - Old Matter", myMatters.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        form.Close()
    End Sub

    <Fact>
    Public Sub ExpiredTokensAreRenewedInBothLoginModes()
        Dim form = LoggedIn()
        Dim token = Field(form, "x_auth_token")
        ' Backdating the private expiry by a minute makes the next RestCall renew the token first;
        ' the call must still succeed and the stored token must change.
        form.GetType().GetField("token_expiry", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(form, Date.Now.AddMinutes(-1))
        Assert.NotNull(form.RestCall("/libraries", "GET"))
        Assert.NotEqual(token, Field(form, "x_auth_token"))
        form.Close()

        ' The OAuth2 session is built straight from the factory, and an expiry of Date.MinValue
        ' keeps Connected false until RenewAuthToken fetches a new token.
        Dim session = weldaVo.Work.Tools.Host.WHostFactory.CreateOAuth2Session.Invoke(ServerUrl, "misator")
        Assert.True(session.Connect())
        token = session.AuthToken
        session.GetType().GetField("expiry", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(session, Date.MinValue)
        Assert.False(session.Connected)
        session.RenewAuthToken()
        Assert.True(session.Connected)
        Assert.NotEqual(token, session.AuthToken)
    End Sub
End Class
