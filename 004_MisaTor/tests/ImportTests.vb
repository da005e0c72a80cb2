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
        Control(form, "rbCopy").Checked = True
        Control(form, "chkCheckForDuplicates").Checked = False
        Return form
    End Function

    Private Function Docs(form As Object, folderid As String) As Object()
        Return CallMember(form, "RestCall", "/libraries/ACTIVE/folders/" & folderid & "/documents", "GET", "")("data")
    End Function

    Private Function Progress(form As Object) As String()
        Return CType(Control(form, "lvProgress"), ListView).Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToArray()
    End Function

    ''' <summary>Runs action while answering each InputBox with text, as a user types it.</summary>
    Private Sub WithInput(text As String, action As Action)
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.GetType() Is GetType(Form)).ToList()
                                   f.Controls.OfType(Of TextBox)().First().Text = text
                                   f.DialogResult = DialogResult.OK
                               Next
                           End Sub
        t.Start()
        action()
        t.Dispose()
    End Sub

    ''' <summary>Reads a CSV into the mapping list as the file chooser does, then maps its columns.</summary>
    Private Sub LoadCsv(form As Object, lines As String(), ParamArray fields() As String)
        Dim csv = Path.Combine(Dir, "import.csv")
        Directory.CreateDirectory(Dir)
        File.WriteAllLines(csv, lines)
        Control(form, "chkFirstRowFieldNames").Checked = True
        Control(form, "cboDelimiterImport").Text = ","
        Control(form, "txtCSVImportFile").Text = csv
        CallMember(form, "ReadCSVImportFile")
        For i = 0 To fields.Length - 1
            If fields(i) <> "" Then MappingMenu(form, i, "WeldaVoFieldToolStripMenuItem", fields(i))
        Next
    End Sub

    ''' <summary>Selects a mapping row and clicks a context menu item (or a field in its submenu).</summary>
    Private Sub MappingMenu(form As Object, row As Integer, item As String, Optional field As String = Nothing)
        Dim lv As ListView = Control(form, "lvCSVImportFieldMappings")
        For Each li As ListViewItem In lv.Items
            li.Selected = (li.Index = row)
        Next
        CallMember(form, "ctmImportCSVFieldMappings_Opening", form, New ComponentModel.CancelEventArgs())
        Dim menu As ToolStripMenuItem = Control(form, item)
        If field Is Nothing Then menu.PerformClick() Else menu.DropDownItems.Cast(Of ToolStripItem)().First(Function(i) i.Tag = field).PerformClick()
    End Sub

    Private Function Mappings(form As Object) As String
        Return String.Join(";", CType(Control(form, "lvCSVImportFieldMappings"), ListView).Items.Cast(Of ListViewItem)().Select(Function(li) li.Tag & "|" & li.SubItems(2).Text & "|" & li.SubItems(3).Text))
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

    <Fact>
    Public Sub CsvTestRunThenRunIntoAWorkspaceFolder()
        Dim form = ImportForm()
        Dim a = MakeFile("a.txt"), b = MakeFile("b.txt"), c = MakeFile("c.txt")
        Node(form, "My Matters", "Acme Ltd - Supply Contract")
        Control(form, "ImportFromCSVToolStripMenuItem").PerformClick()
        Assert.Equal("ACTIVE!100", Control(form, "lblWorkspaceID").Text)
        LoadCsv(form, {"Title,Writer,Kind,Client,File",
                       $"Alpha {Stamp},jdoe,DOC,ACME,{a}", $"Beta {Stamp},jdoe,CORR,ACME,{b}",
                       $"Gamma {Stamp},jdoe,BOGUS,ACME,{c}", $"Delta {Stamp},jdoe,DOC,ACME,{Dir}/missing.txt"},
                "name", "author", "class", "custom1", "<PATHANDFILENAME>")
        WithInput("ACME", Sub() MappingMenu(form, 3, "SetDefaultValueToolStripMenuItem"))
        Dim mapped = Mappings(form)
        MappingMenu(form, 3, "SaveToolStripMenuItem")
        MappingMenu(form, 0, "ClearMappingToolStripMenuItem")
        MappingMenu(form, 0, "ClearAllMappingsToolStripMenuItem")
        Assert.Equal("||;author||;class||;custom1||;<PATHANDFILENAME>||", Mappings(form))
        MappingMenu(form, 0, "LoadToolStripMenuItem")
        Assert.Equal(mapped, Mappings(form))
        Assert.Equal("custom1|ACME|", Mappings(form).Split(";"c)(3))

        Control(form, "TabControl2").SelectedTab = Control(form, "tabCSVFolders")
        Control(form, "rbAddDocsToSameFolder").Checked = True
        Control(form, "txtWorkspaceFolder").Text = "Documents\CSV " & Stamp
        Control(form, "btnTestCSVImport").PerformClick()
        Dim test = Progress(form)
        Assert.Contains("Import location will be Acme Ltd - Supply Contract\Documents\CSV " & Stamp, test)
        Assert.Contains("classes value BOGUS is invalid in database ACTIVE", test)
        Assert.Contains("File not found", test)
        Assert.Contains("Number of docs imported from CSV: 0", test)

        Control(form, "TabControl1").SelectedTab = Control(form, "tabImportCSV")
        Control(form, "btnRunCSVImport").PerformClick()
        Dim folder = Node(form, "My Matters", "Acme Ltd - Supply Contract", "Documents", "CSV " & Stamp)
        Dim byName = Docs(form, folder.Tag).ToDictionary(Function(d) CStr(d("name")), Function(d) d("class") & "|" & d("custom1"))
        Assert.Equal("DOC|ACME", byName("Alpha " & Stamp))
        Assert.Equal("CORR|ACME", byName("Beta " & Stamp))
        Assert.Equal("DOC|ACME", byName("Gamma " & Stamp))
        Assert.Equal(3, byName.Count)
        Assert.Contains("File not found", Progress(form))
        Assert.Contains("Number of docs imported from CSV: 3", Progress(form))
        form.Close()
    End Sub
End Class
