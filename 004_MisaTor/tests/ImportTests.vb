Imports System.IO

Public Class ImportTests
    ' The server keeps what is imported until it restarts: every run uses new names.
    Private ReadOnly Stamp As String = DateTime.Now.ToString("HHmmssfff")
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "misator-import-" & Stamp)

    Private Function MakeFile(name As String, Optional text As String = "content") As String
        Dim p = Path.Combine(Dir, name)
        Directory.CreateDirectory(Path.GetDirectoryName(p))
        File.WriteAllText(p, text & " " & name)
        Return p
    End Function

    ''' <summary>Opens tree nodes by their texts as a user double-clicks them; selects the last.</summary>
    Private Function Node(form As Object, ParamArray texts() As String) As TreeNode
        Dim nodes As TreeNodeCollection = CType(Control(form, "tvMyMatters"), TreeView).Nodes
        Dim found As TreeNode = Nothing
        For Each t In texts
            found = nodes.Cast(Of TreeNode)().First(Function(n) n.Text = t)
            CallMember(form, "TreeDoubleClick", found)
            nodes = found.Nodes
        Next
        CType(Control(form, "tvMyMatters"), TreeView).SelectedNode = found
        Return found
    End Function

    Private Function ImportForm(Optional author As String = "jdoe") As Object
        Dim form = LoggedIn()
        Control(form, "cbAuthor").Text = author
        Control(form, "cbDocClass").Text = "DOC"
        Control(form, "cbEmailDocClass").Text = "EMAIL"
        Return form
    End Function

    Private Function Docs(form As Object, folderid As String) As Object()
        Return CallMember(form, "RestCall", "/libraries/ACTIVE/folders/" & folderid & "/documents", "GET", "")("data")
    End Function

    Private Function Progress(form As Object) As String()
        Return CType(Control(form, "lvProgress"), ListView).Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToArray()
    End Function

    <Fact>
    Public Sub ImportFilesIntoAFolder()
        Dim form = ImportForm()
        Dim folder = Node(form, "My Matters", "Acme Ltd - Supply Contract", "Documents", "Empty folder")
        Dim paths = {MakeFile("note " & Stamp & ".txt"), MakeFile("scan " & Stamp & ".pdf"), MakeFile("letter " & Stamp & ".docx")}
        CallMember(form, "ImportChosen", folder.Tag, folder.Text, False, "folder", "files", paths)
        Dim mine = Docs(form, folder.Tag).Where(Function(d) d("name").EndsWith(Stamp)).ToList()
        Assert.Equal({"ACROBAT", "ANSI", "WORDX"}, mine.Select(Function(d) CStr(d("type"))).OrderBy(Function(t) t))
        Assert.All(mine, Sub(d) Assert.Equal("jdoe|DOC", d("author") & "|" & d("class")))
        Assert.Contains("Number of docs imported: 3", Progress(form))
        form.Close()
    End Sub

    <Fact>
    Public Sub UnknownAuthorIsRefusedBeforeUpload()
        Dim form = ImportForm("nobody")
        Node(form, "My Matters", "Acme Ltd - Supply Contract", "Documents", "Empty folder")
        Control(form, "ImportFilesToolStripMenuItem").PerformClick()
        Assert.Contains("Please select a valid author for the import", Messages)
        Assert.Equal("tpImportOptions", Control(form, "tcOptions").SelectedTab.Name)
        form.Close()
    End Sub

    <Fact>
    Public Sub SecondImportIsADuplicateAndMoveDeletesTheSource()
        Dim form = ImportForm()
        Control(form, "chkCheckForDuplicates").Checked = True
        Control(form, "rbMove").Checked = True
        Dim folder = Node(form, "My Matters", "Acme Ltd - Supply Contract", "Documents", "Empty folder")
        Dim first = MakeFile("memo " & Stamp & ".txt")
        CallMember(form, "ImportChosen", folder.Tag, folder.Text, False, "folder", "files", {first})
        Assert.False(File.Exists(first))
        Dim again = MakeFile("memo " & Stamp & ".txt")
        CallMember(form, "ImportChosen", folder.Tag, folder.Text, False, "folder", "files", {again})
        Assert.Contains(Progress(form), Function(t) t.StartsWith("Document not imported: Duplicate found ACTIVE."))
        Assert.Equal(1, Field(form, "totalduplicatedocs"))
        Assert.True(File.Exists(again))
        Assert.Single(Docs(form, folder.Tag).Where(Function(d) d("name") = "memo " & Stamp))
        form.Close()
    End Sub

    <Fact>
    Public Sub ImportFoldersRecreatesTheTree()
        Dim form = ImportForm()
        Dim tab = Node(form, "My Matters", "Acme Ltd - Supply Contract", "Documents")
        MakeFile("top.txt")
        MakeFile(Path.Combine("Sub", "inner.txt"))
        CallMember(form, "ImportChosen", tab.Tag, tab.Text, False, "tab", "folders", {Dir})
        Dim top = Node(form, "My Matters", "Acme Ltd - Supply Contract", "Documents", Path.GetFileName(Dir))
        Dim inner = Node(form, "My Matters", "Acme Ltd - Supply Contract", "Documents", Path.GetFileName(Dir), "Sub")
        Assert.Equal("top", Docs(form, top.Tag).Single()("name"))
        Assert.Equal("inner", Docs(form, inner.Tag).Single()("name"))
        form.Close()
    End Sub

    <Fact>
    Public Sub TrialImportStopsAfterTenDocuments()
        Dim form = ImportForm()
        Dim folder = Node(form, "My Matters", "Acme Ltd - Supply Contract", "Documents", "Empty folder")
        Dim paths = Enumerable.Range(1, 11).Select(Function(i) MakeFile("trial " & i & " " & Stamp & ".txt")).ToArray()
        CallMember(form, "ImportChosen", folder.Tag, folder.Text, False, "folder", "files", paths)
        Assert.Contains("No import license: Only 10 documents can be imported", Progress(form))
        Assert.Equal(10, Docs(form, folder.Tag).Count(Function(d) d("name").StartsWith("trial ") And d("name").EndsWith(Stamp)))
        Assert.DoesNotContain(Docs(form, folder.Tag), Function(d) d("name") = "trial 11 " & Stamp)
        form.Close()
    End Sub
End Class
