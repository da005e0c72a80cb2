Imports System.Drawing

Public Class LoginTests
    ''' <summary>
    ''' Flattens the matters tree two levels deep. Each top node gives its own text, and each of its
    ''' direct children gives "parent/child". Deeper nodes are left out, so a path such as "My
    ''' Matters/Acme Ltd - Supply Contract" matches only a direct child.
    ''' </summary>
    Private Function TreeTexts(form As Object) As String()
        Return CType(Control(form, "tvMyMatters"), TreeView).Nodes.Cast(Of TreeNode)().SelectMany(Function(n) {n.Text}.Concat(n.Nodes.Cast(Of TreeNode)().Select(Function(c) n.Text & "/" & c.Text))).ToArray()
    End Function

    <Fact>
    Public Sub WeldaVoLoginFillsTheTree()
        ' The saved import defaults stay after Connect.
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(SettingsKey)
            ' These values are written before LoggedIn creates the form, so the combo boxes
            ' checked below can only get them from the saved settings.
            key.SetValue("DefaultAuthor", "jdoe")
            key.SetValue("DefaultDocClass", "DOC")
            key.SetValue("DefaultEmailDocClass", "EMAIL")
        End Using
        Dim form = LoggedIn()
        ' Joining the three texts with "|" checks all of them in one assertion, and a failure
        ' shows every value at once.
        Assert.Equal("jdoe|DOC|EMAIL", Control(form, "cbAuthor").Text & "|" & Control(form, "cbDocClass").Text & "|" & Control(form, "cbEmailDocClass").Text)
        Assert.Equal(Color.Green, Control(form, "tsslServer").ForeColor)
        Assert.Contains("CONTRACT", CType(Control(form, "cbDocClass"), ComboBox).Items.Cast(Of Object).Select(Function(o) o.ToString()))
        Dim tree = TreeTexts(form)
        Assert.Contains("My Matters/Acme Ltd - Supply Contract", tree)
        Assert.Contains("Recent Matters/Beta Corp - Litigation", tree)
        Assert.Contains("My Favorites/Correspondence", tree)
        ' For jdoe the supervised-import box stays disabled, unlike for admin in the last test of
        ' this class.
        Assert.False(CType(Control(form, "chkSupervisedImport"), CheckBox).Enabled)
        ' The form's syserocloudurl field must hold the logged-in user name followed by "@".
        Assert.Contains("jdoe@", Field(form, "syserocloudurl"))
        form.Close()
        ' Closing the window keeps the server history.
        Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SettingsKey)
            ' The key is read only after Close, so the history must already be saved when the
            ' window closes.
            Assert.Contains(ServerUrl, key.GetValue("ServerURLHistory"))
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordFailsAndLeavesTheProgramUsable()
        Dim form = LoggedIn("jdoe", "wrong")
        Assert.Equal(Color.Red, Control(form, "tsslServer").ForeColor)
        Assert.Contains(Messages, Function(m) m.Contains("Unable to login"))
        ' Typing the right password into the same form and connecting again must turn the status
        ' green, so a failed login leaves the form able to retry without reopening.
        Control(form, "txtweldaVoPassword").Text = "jdoe-pass"
        Control(form, "btnConnect").PerformClick()
        Assert.Equal(Color.Green, Control(form, "tsslServer").ForeColor)
        form.Close()
    End Sub

    <Fact>
    Public Sub NrtAdminMemberLogsInAgainWithAdminScope()
        Dim form = LoggedIn("admin", "admin-pass")
        ' The user label ends with "(admin)" only under the admin scope, and the enabled
        ' supervised-import box below confirms that scope.
        Assert.EndsWith("(admin)", Control(form, "tsslUser").Text)
        Assert.True(CType(Control(form, "chkSupervisedImport"), CheckBox).Enabled)
        form.Close()
    End Sub
End Class
