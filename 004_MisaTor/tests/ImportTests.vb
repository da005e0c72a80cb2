Imports System.IO

''' <summary>
''' Every test imports into the same server folders, so each assertion filters documents by the
''' Stamp suffix.
''' </summary>
Public Class ImportTests
    ' The server keeps what is imported until it restarts: every run uses new names.
    Private ReadOnly Stamp As String = DateTime.Now.ToString("HHmmssfff")
    ''' <summary>
    ''' Source files go under a temp folder named after the stamp; a new instance is built for each
    ''' test, so each test has its own folder.
    ''' </summary>
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "misator-import-" & Stamp)
    ''' <summary>
    ''' LoadCsv reads this; one test sets it to "Tab" before loading a tab-delimited file.
    ''' </summary>
    Private Delimiter As String = ","

    Private Function MakeFile(name As String, Optional text As String = "content") As String
        Dim p = Path.Combine(Dir, name)
        Directory.CreateDirectory(Path.GetDirectoryName(p))
        ' The content ends with the file name, so files with different names differ in size, which
        ' the duplicate check compares.
        File.WriteAllText(p, text & " " & name)
        Return p
    End Function

    Private Function ImportForm(Optional author As String = "jdoe") As Object
        Dim form = LoggedIn()
        Control(form, "cbAuthor").Text = author
        Control(form, "cbDocClass").Text = "DOC"
        Control(form, "cbEmailDocClass").Text = "EMAIL"
        ' Copy mode keeps the source files, and duplicate checking is off so repeated names in one
        ' folder still import.
        Control(form, "rbCopy").Checked = True
        Control(form, "chkCheckForDuplicates").Checked = False
        Return form
    End Function

    Private Function Docs(form As Object, folderid As String) As Object()
        ' A GET with an empty body; the "data" array holds one dictionary per document.
        Return CallMember(form, "RestCall", "/libraries/ACTIVE/folders/" & folderid & "/documents", "GET", "")("data")
    End Function

    ''' <summary>Runs action while answering each InputBox with text, as a user types it.</summary>
    Private Sub WithInput(text As String, action As Action)
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               ' Only forms whose type is exactly Form are answered, which leaves
                               ' the main form and message boxes alone; the first TextBox gets the
                               ' text, and setting DialogResult closes the modal dialog.
                               For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.GetType() Is GetType(Form)).ToList()
                                   f.Controls.OfType(Of TextBox)().First().Text = text
                                   f.DialogResult = DialogResult.OK
                               Next
                           End Sub
        ' The timer starts before the action because the action blocks inside the modal dialog
        ' until the timer answers it; disposing it afterwards stops it from answering later
        ' dialogs.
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
        Control(form, "cboDelimiterImport").Text = Delimiter
        Control(form, "txtCSVImportFile").Text = csv
        ' Reading the file fills the mapping list with one row per column, in column order, which
        ' the index i below relies on.
        CallMember(form, "ReadCSVImportFile")
        For i = 0 To fields.Length - 1
            ' An empty string leaves that column unmapped.
            If fields(i) <> "" Then MappingMenu(form, i, "WeldaVoFieldToolStripMenuItem", fields(i))
        Next
    End Sub

    ''' <summary>Selects a mapping row and clicks a context menu item (or a field in its submenu).</summary>
    Private Sub MappingMenu(form As Object, row As Integer, item As String, Optional field As String = Nothing)
        Dim lv As ListView = Control(form, "lvCSVImportFieldMappings")
        For Each li As ListViewItem In lv.Items
            ' Leaves only the given row selected before the menu is opened.
            li.Selected = (li.Index = row)
        Next
        ' Calling the Opening handler lets the menu update for the selection, as opening it on
        ' screen would, before its submenu is searched by Tag.
        CallMember(form, "ctmImportCSVFieldMappings_Opening", form, New ComponentModel.CancelEventArgs())
        Dim menu As ToolStripMenuItem = Control(form, item)
        If field Is Nothing Then menu.PerformClick() Else menu.DropDownItems.Cast(Of ToolStripItem)().First(Function(i) i.Tag = field).PerformClick()
    End Sub

    Private Function Mappings(form As Object) As String
        ' Each row becomes "Tag|third|fourth column"; the third column holds a default value,
        ' giving for example "custom1|ACME|".
        Return String.Join(";", CType(Control(form, "lvCSVImportFieldMappings"), ListView).Items.Cast(Of ListViewItem)().Select(Function(li) li.Tag & "|" & li.SubItems(2).Text & "|" & li.SubItems(3).Text))
    End Function

    <Fact>
    Public Sub ImportFilesIntoAFolder()
        Dim form = ImportForm()
        Dim folder = OpenNode(form, "My Matters", "Acme Ltd - Supply Contract", "Documents", "Import inbox")
        Dim paths = {MakeFile("note " & Stamp & ".txt"), MakeFile("scan " & Stamp & ".pdf"), MakeFile("letter " & Stamp & ".docx")}
        ' The arguments are the folder id from the node's Tag, its name, False, the kind of
        ' target, "files" and the paths.
        CallMember(form, "ImportChosen", folder.Tag, folder.Text, False, "folder", "files", paths)
        ' Stored names drop the extension, so "note 123.txt" is found by its name ending in the
        ' stamp.
        Dim mine = Docs(form, folder.Tag).Where(Function(d) d("name").EndsWith(Stamp)).ToList()
        ' The document type follows the extension: txt, pdf and docx.
        Assert.Equal({"ACROBAT", "ANSI", "WORDX"}, mine.Select(Function(d) CStr(d("type"))).OrderBy(Function(t) t))
        Assert.All(mine, Sub(d) Assert.Equal("jdoe|DOC", d("author") & "|" & d("class")))
        Assert.Contains("Number of docs imported: 3", Progress(form))
        form.Close()
    End Sub

    <Fact>
    Public Sub UnknownAuthorIsRefusedBeforeUpload()
        Dim form = ImportForm("nobody")
        OpenNode(form, "My Matters", "Acme Ltd - Supply Contract", "Documents", "Import inbox")
        Control(form, "ImportFilesToolStripMenuItem").PerformClick()
        ' The author is checked before any upload, and the options tab is shown so the user can
        ' fix it.
        Assert.Contains("Please select a valid author for the import", Messages)
        Assert.Equal("tpImportOptions", Control(form, "tcOptions").SelectedTab.Name)
        form.Close()
    End Sub

    <Fact>
    Public Sub SecondImportIsADuplicateAndMoveDeletesTheSource()
        Dim form = ImportForm()
        Control(form, "chkCheckForDuplicates").Checked = True
        Control(form, "rbMove").Checked = True
        Dim folder = OpenNode(form, "My Matters", "Acme Ltd - Supply Contract", "Documents", "Import inbox")
        Dim first = MakeFile("memo " & Stamp & ".txt")
        CallMember(form, "ImportChosen", folder.Tag, folder.Text, False, "folder", "files", {first})
        ' Move mode deletes the source once the upload succeeds.
        Assert.False(File.Exists(first))
        Dim again = MakeFile("memo " & Stamp & ".txt")
        CallMember(form, "ImportChosen", folder.Tag, folder.Text, False, "folder", "files", {again})
        Assert.Contains(Progress(form), Function(t) t.StartsWith("Document not imported: Duplicate found ACTIVE."))
        Assert.Equal(1, Field(form, "totalduplicatedocs"))
        ' A file refused as a duplicate keeps its source even in move mode, and the folder still
        ' holds a single document of that name.
        Assert.True(File.Exists(again))
        Assert.Single(Docs(form, folder.Tag).Where(Function(d) d("name") = "memo " & Stamp))
        form.Close()
    End Sub

    <Fact>
    Public Sub ImportFoldersRecreatesTheTree()
        Dim form = ImportForm()
        Dim tab = OpenNode(form, "My Matters", "Acme Ltd - Supply Contract", "Documents")
        MakeFile("top.txt")
        MakeFile(Path.Combine("Sub", "inner.txt"))
        ' Imports the whole Dir folder under the tab: Dir becomes a folder of the same name
        ' holding top, and Sub becomes its child holding inner.
        CallMember(form, "ImportChosen", tab.Tag, tab.Text, False, "tab", "folders", {Dir})
        Dim top = OpenNode(form, "My Matters", "Acme Ltd - Supply Contract", "Documents", Path.GetFileName(Dir))
        Dim inner = OpenNode(form, "My Matters", "Acme Ltd - Supply Contract", "Documents", Path.GetFileName(Dir), "Sub")
        Assert.Equal("top", Docs(form, top.Tag).Single()("name"))
        Assert.Equal("inner", Docs(form, inner.Tag).Single()("name"))
        form.Close()
    End Sub

    <Fact>
    Public Sub TrialImportStopsAfterTenDocuments()
        Dim form = ImportForm()
        Dim folder = OpenNode(form, "My Matters", "Acme Ltd - Supply Contract", "Documents", "Import inbox")
        ' Eleven files meet the trial limit of ten, so the import stops and the eleventh never
        ' reaches the server.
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
        Dim a = MakeFile("a.txt"), b = MakeFile("b.txt"), c = MakeFile("c.txt"), empty = MakeFile("empty.txt")
        File.WriteAllText(empty, "")
        OpenNode(form, "My Matters", "Acme Ltd - Supply Contract")
        Control(form, "ImportFromCSVToolStripMenuItem").PerformClick()
        ' The label shows the workspace as database!id.
        Assert.Equal("ACTIVE!100", Control(form, "lblWorkspaceID").Text)
        LoadCsv(form, {"Title,Writer,Kind,Client,File",
                       $"Alpha {Stamp},jdoe,DOC,ACME,{a}", $"Beta {Stamp},jdoe,CORR,ACME,{b}",
                       $"Gamma {Stamp},jdoe,BOGUS,ACME,{c}", $"Delta {Stamp},jdoe,DOC,ACME,{Dir}/missing.txt", $"Epsilon {Stamp},jdoe,DOC,ACME,{empty}"},
                "name", "author", "class", "custom1", "<PATHANDFILENAME>")
        ' Sets the default value on the Client row; the timer types ACME into the input box.
        WithInput("ACME", Sub() MappingMenu(form, 3, "SetDefaultValueToolStripMenuItem"))
        Dim mapped = Mappings(form)
        MappingMenu(form, 3, "SaveToolStripMenuItem")
        MappingMenu(form, 0, "ClearMappingToolStripMenuItem")
        MappingMenu(form, 0, "ClearAllMappingsToolStripMenuItem")
        ' After both clears, row 0 has lost its field and row 3 its default value, while the other
        ' rows keep their fields; Load then brings back the saved state exactly.
        Assert.Equal("||;author||;class||;custom1||;<PATHANDFILENAME>||", Mappings(form))
        MappingMenu(form, 0, "LoadToolStripMenuItem")
        Assert.Equal(mapped, Mappings(form))
        Assert.Equal("custom1|ACME|", Mappings(form).Split(";"c)(3))

        Control(form, "TabControl2").SelectedTab = Control(form, "tabCSVFolders")
        Control(form, "rbAddDocsToSameFolder").Checked = True
        Control(form, "txtWorkspaceFolder").Text = "Documents\CSV " & Stamp
        ' The test run checks each row and reports the location, the bad class, the missing file
        ' and zero imports, without uploading anything.
        Control(form, "btnTestCSVImport").PerformClick()
        Dim test = Progress(form)
        Assert.Contains("Import location will be Acme Ltd - Supply Contract\Documents\CSV " & Stamp, test)
        Assert.Contains("classes value BOGUS is invalid in database ACTIVE", test)
        Assert.Contains("File not found", test)
        Assert.Contains("Number of docs imported from CSV: 0", test)

        Control(form, "TabControl1").SelectedTab = Control(form, "tabImportCSV")
        Control(form, "btnRunCSVImport").PerformClick()
        Dim folder = OpenNode(form, "My Matters", "Acme Ltd - Supply Contract", "Documents", "CSV " & Stamp)
        Dim byName = Docs(form, folder.Tag).ToDictionary(Function(d) CStr(d("name")), Function(d) d("class") & "|" & d("custom1"))
        Assert.Equal("DOC|ACME", byName("Alpha " & Stamp))
        Assert.Equal("CORR|ACME", byName("Beta " & Stamp))
        ' The row with the invalid class imports with the default class DOC.
        Assert.Equal("DOC|ACME", byName("Gamma " & Stamp))
        ' Three documents result: the missing file is skipped and the empty file gives none.
        Assert.Equal(3, byName.Count)
        Assert.Contains("File not found", Progress(form))
        Assert.Contains("Number of docs imported from CSV: 3", Progress(form))
        Assert.Contains("Number of skipped docs not imported from CSV: 1", Progress(form))
        ' A second run reports only its own skipped file.
        Control(form, "TabControl1").SelectedTab = Control(form, "tabImportCSV")
        Control(form, "btnRunCSVImport").PerformClick()
        ' If the counter carried over from the first run, it would read 2 here.
        Assert.DoesNotContain("Number of skipped docs not imported from CSV: 2", Progress(form))
        ' A folder import after the CSV run shows Stop again.
        Assert.False(Control(form, "btnStopExport").Visible)
        CallMember(form, "ImportChosen", folder.Tag, folder.Text, False, "folder", "folders", {Path.GetDirectoryName(MakeFile(Path.Combine("After", "after.txt")))})
        ' The stop button is shown during the folder import and is left visible after it.
        Assert.True(Control(form, "btnStopExport").Visible)
        form.Close()
    End Sub

    <Fact>
    Public Sub CsvWithTabDelimiterMapsItsColumnsAndImports()
        Dim form = ImportForm()
        ' The search menu keeps Import from CSV enabled after a new search leaves nothing selected.
        Dim found As TreeView = Control(form, "tvSearch")
        Control(form, "TabControl1").SelectedTab = Control(form, "TabBrowse")
        Control(form, "cbxDatabases").Text = "ACTIVE"
        Control(form, "btnWorkspaceSearch").PerformClick()
        ' A right click on the first result selects it; the second search then leaves nothing
        ' selected.
        CallMember(form, "tvSearch_NodeMouseClick", found, New TreeNodeMouseClickEventArgs(found.Nodes(0), MouseButtons.Right, 1, 0, 0))
        Control(form, "btnWorkspaceSearch").PerformClick()
        RightClick(found).Items("ImportFromCSVToolStripMenuItem1").PerformClick()
        Dim folder = OpenNode(form, "My Matters", "Acme Ltd - Supply Contract", "Documents", "Import inbox")
        Control(form, "ImportFromCSVToolStripMenuItem").PerformClick()
        Delimiter = "Tab"
        ' The accented header keeps its accent, and the "+" signs stay literal in both headers and
        ' values.
        LoadCsv(form, {"Títle" & vbTab & "File+Path" & vbTab & "Region" & vbTab & "Office", $"Tabbed+Plus {Stamp}" & vbTab & MakeFile("tabbed.txt") & vbTab & "EU" & vbTab & "PAR"},
                "name", "<PATHANDFILENAME>", "custom29", "custom30")
        Assert.Equal("name||;<PATHANDFILENAME>||;custom29||;custom30||", Mappings(form))
        ' The folder-metadata combo lists the header names exactly as they were read.
        Assert.Equal({"Títle", "File+Path", "Region", "Office"}, CType(Control(form, "cboFolderMetadataField"), ComboBox).Items.Cast(Of String)())
        Control(form, "TabControl2").SelectedTab = Control(form, "tabCSVFolders")
        Control(form, "rbAddDocsToSameFolder").Checked = True
        Control(form, "btnRunCSVImport").PerformClick()
        ' The tab-split Region and Office columns land in custom29 and custom30.
        Assert.Equal("EU|PAR", Docs(form, folder.Tag).Where(Function(d) d("name") = "Tabbed+Plus " & Stamp).Select(Function(d) d("custom29") & "|" & d("custom30")).Single())
        form.Close()
    End Sub

    <Fact>
    Public Sub CsvLookupFilesByWorkspaceAndFolderMappings()
        Dim form = ImportForm()
        Dim a = MakeFile("a.txt"), b = MakeFile("b.txt"), c = MakeFile("c.txt")
        Control(form, "TabControl1").SelectedTab = Control(form, "tabImportCSV")
        ' Kind stays unmapped, so it only drives the choice of folder; the third row's client has
        ' no matching workspace.
        LoadCsv(form, {"Title,Client,Kind,File", $"Claim {Stamp},BETA,Pleadings,{a}", $"Note {Stamp},BETA,Notes,{b}", $"Orphan {Stamp},BETA#2,R+D,{c}"},
                "name", "custom1", "", "<PATHANDFILENAME>")
        ' With import into metadata workspaces, each row goes to the workspace whose custom1
        ' equals its Client value, as the asserted paths show.
        CType(Control(form, "lvCSVImportFieldMappings"), ListView).Items(1).Checked = True
        WithInput("ACTIVE", Sub() MappingMenu(form, 0, "AddDatabaseNameToolStripMenuItem"))
        Control(form, "rbCSVImportIntoMetadataWorkspaces").Checked = True
        Control(form, "TabControl2").SelectedTab = Control(form, "tabCSVFolders")
        Control(form, "txtWorkspaceFolder").Text = ""
        Control(form, "rbAddDocsBasedonMetadataMap").Checked = True
        ' Get Metadata lists each distinct Kind value as a folder mapping row.
        Control(form, "cboFolderMetadataField").Text = "Kind"
        Control(form, "btnGetCSVMetadata").PerformClick()
        Dim folders As ListView = Control(form, "lvCSVFolderMappings")
        folders.Items.Cast(Of ListViewItem)().Single(Function(li) li.Text = "Notes").Selected = True
        Assert.Contains(folders.Items.Cast(Of ListViewItem)(), Function(li) li.Text = "R+D")
        ' Maps Notes to a folder path whose <<custom3>> variable takes the target workspace's
        ' value.
        WithInput("<<custom3>> notes " & Stamp, Sub() Control(form, "AssignToFolderToolStripMenuItem").PerformClick())
        CallMember(form, "ctmFolderMappings_Opening", form, New ComponentModel.CancelEventArgs())
        ' The mappings are saved under a new name through the first submenu entry, then cleared
        ' and loaded back by that name.
        WithInput("map" & Stamp, Sub() Control(form, "SaveFolderMappingsToolStripMenuItem").DropDownItems(0).PerformClick())
        folders.Items.Clear()
        CallMember(form, "ctmFolderMappings_Opening", form, New ComponentModel.CancelEventArgs())
        CType(Control(form, "LoadFolderMappingsToolStripMenuItem"), ToolStripMenuItem).DropDownItems.Cast(Of ToolStripItem)().First(Function(i) i.Text = "map" & Stamp).PerformClick()
        Assert.Contains(folders.Items.Cast(Of ListViewItem)(), Function(li) li.SubItems(1).Text = "<<custom3>> notes " & Stamp)
        Control(form, "btnRunCSVImport").PerformClick()
        Assert.Contains("No Workspace found", Progress(form))
        ' Finds every document named with the stamp, then joins the names along each one's folder
        ' path with "\" to show where it landed.
        Dim paths = CType(CallMember(form, "RestCall", "/libraries/ACTIVE/documents?name=*" & Stamp, "GET", "")("data")("results"), Object()).
            ToDictionary(Function(d) CStr(d("name")), Function(d) String.Join("\", CType(CallMember(form, "RestCall", "/libraries/ACTIVE/folders/" & d("folder_id") & "/path", "GET", "")("data"), Object()).Select(Function(f) f("name"))))
        ' A Kind value that matches an existing folder name uses that folder; the mapped value
        ' creates its folder from the template, with <<custom3>> replaced by LIT.
        Assert.Equal("Beta Corp - Litigation\Pleadings", paths("Claim " & Stamp))
        Assert.Equal("Beta Corp - Litigation\LIT notes " & Stamp, paths("Note " & Stamp))
        ' The orphan row imports nothing.
        Assert.Equal(2, paths.Count)
        form.Close()
    End Sub

    <Fact>
    Public Sub CsvWithIdAndVersionColumnsImportsVersions()
        Dim form = LoggedIn("admin", "admin-pass")
        Control(form, "cbAuthor").Text = "admin"
        Control(form, "cbDocClass").Text = "DOC"
        Control(form, "chkCheckForDuplicates").Checked = False
        Control(form, "chkSupervisedImport").Checked = True
        Dim folder = OpenNode(form, "My Matters", "Acme Ltd - Supply Contract", "Documents", "Import inbox")
        Control(form, "ImportFromCSVToolStripMenuItem").PerformClick()
        ' The K rows list version 2 before version 1, and the M row for version 1 points at a
        ' missing file.
        LoadCsv(form, {"Id,Ver,Title,File", $"K{Stamp},2,Plan {Stamp},{MakeFile("v2.txt", "two")}", $"K{Stamp},1,Plan {Stamp},{MakeFile("v1.txt", "one")}",
                       $"M{Stamp},1,Memo {Stamp},{Dir}/missing.txt", $"M{Stamp},2,Memo {Stamp},{MakeFile("m2.txt")}"}, "", "", "name", "<PATHANDFILENAME>")
        MappingMenu(form, 0, "SetUniqueIdentifierFieldToolStripMenuItem")
        MappingMenu(form, 1, "SetVersionFieldToolStripMenuItem")
        Control(form, "TabControl2").SelectedTab = Control(form, "tabCSVFolders")
        Control(form, "rbAddDocsToSameFolder").Checked = True
        Control(form, "btnRunCSVImport").PerformClick()
        ' latest=false returns every version, not only the newest.
        Dim plan = CType(CallMember(form, "RestCall", "/libraries/ACTIVE/documents?latest=false&name=Plan " & Stamp, "GET", "")("data")("results"), Object())
        ' Both versions exist and share one document number, even though the CSV listed them out
        ' of order.
        Assert.Equal({1, 2}, plan.Select(Function(d) CInt(d("version"))))
        Assert.Single(plan.Select(Function(d) d("document_number")).Distinct())
        ' Version 2 of M still imports after version 1 was skipped.
        Assert.Contains(Docs(form, folder.Tag), Function(d) d("name") = "Memo " & Stamp)
        ' Without a header row the columns are mapped by number.
        File.WriteAllLines(Path.Combine(Dir, "import.csv"), {$"L{Stamp},1,Log {Stamp},{MakeFile("l1.txt")}", $"L{Stamp},2,Log {Stamp},{MakeFile("l2.txt")}"})
        Control(form, "chkFirstRowFieldNames").Checked = False
        MappingMenu(form, 0, "SetUniqueIdentifierFieldToolStripMenuItem")
        MappingMenu(form, 1, "SetVersionFieldToolStripMenuItem")
        MappingMenu(form, 2, "WeldaVoFieldToolStripMenuItem", "name")
        MappingMenu(form, 3, "WeldaVoFieldToolStripMenuItem", "<PATHANDFILENAME>")
        Control(form, "TabControl1").SelectedTab = Control(form, "tabImportCSV")
        Control(form, "btnRunCSVImport").PerformClick()
        Assert.Equal({1, 2}, CType(CallMember(form, "RestCall", "/libraries/ACTIVE/documents?latest=false&name=Log " & Stamp, "GET", "")("data")("results"), Object()).Select(Function(d) CInt(d("version"))))
        form.Close()
    End Sub

    <Fact>
    Public Sub RequiredSubclassAbortsUntilChosenAndCustomsComeFromTheWorkspace()
        Dim form = ImportForm()
        Dim folder = OpenNode(form, "My Matters", "Acme Ltd - Supply Contract", "Documents", "Import inbox")
        Control(form, "cbDocClass").Text = "CONTRACT"
        Control(form, "cbDocSubClass").Text = ""
        CallMember(form, "ImportChosen", folder.Tag, folder.Text, False, "folder", "files", {MakeFile("deal " & Stamp & ".txt")})
        ' Class CONTRACT needs a subclass, so an empty one aborts the import before upload.
        Assert.Contains(Progress(form), Function(t) t.StartsWith("Import aborted, required fields not found for doc class CONTRACT"))
        Control(form, "cbDocSubClass").Text = "BOGUS"
        CallMember(form, "cbDocSubClass_Leave", form, EventArgs.Empty)
        ' Leaving the box with an unknown subclass clears it, while the e-mail class stays EMAIL.
        Assert.Equal("|EMAIL", Control(form, "cbDocSubClass").Text & "|" & Control(form, "cbEmailDocClass").Text)
        Control(form, "cbDocSubClass").Text = "NDA"
        CallMember(form, "cbDocSubClass_Leave", form, EventArgs.Empty)
        CallMember(form, "ImportChosen", folder.Tag, folder.Text, False, "folder", "files", {MakeFile("deal " & Stamp & ".txt")})
        Dim deal = Docs(form, folder.Tag).Single(Function(d) d("name") = "deal " & Stamp)
        ' The new document's customs come from the workspace: ACME and 0001.
        Assert.Equal("CONTRACT|NDA|ACME|0001", deal("class") & "|" & deal("subclass") & "|" & deal("custom1") & "|" & deal("custom2"))
        form.Close()
    End Sub

    <Fact>
    Public Sub DuplicateNeedsSameNameExtensionAndSize()
        Dim form = ImportForm()
        Dim folder = OpenNode(form, "My Matters", "Acme Ltd - Supply Contract", "Documents", "Import inbox")
        Dim original = MakeFile("same " & Stamp & ".txt")
        CallMember(form, "ImportChosen", folder.Tag, folder.Text, False, "folder", "files", {original})
        Dim check = Function(member As String, name As String, file As String)
                        ' The fourth argument is ByRef: Invoke copies the found document back into
                        ' args(3), which gives the "ACTIVE.number" result; with no match the
                        ' result is "".
                        Dim args As Object() = {name, folder.Tag, file, Nothing}
                        Dim found = form.GetType().GetMethod(member, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(form, args)
                        Return If(found, "ACTIVE." & args(3)("document_number"), "")
                    End Function
        Dim number = check("IsDuplicate", "same " & Stamp, original)
        Assert.StartsWith("ACTIVE.", number)
        ' The same name with a different size is not a duplicate.
        Assert.Equal("", check("IsDuplicate", "same " & Stamp, MakeFile("other.txt", "longer content")))
        File.Copy(original, Path.Combine(Dir, "same " & Stamp & ".pdf"))
        ' The same size and content with another extension is not a duplicate either.
        Assert.Equal("", check("IsDuplicate", "same " & Stamp, Path.Combine(Dir, "same " & Stamp & ".pdf")))
        form.Close()
    End Sub

    <Fact>
    Public Sub CsvParsingKeepsQuotedDelimitersWithAnyDelimiter()
        Dim form = OpenForm()
        Control(form, "chkFirstRowFieldNames").Checked = True
        Dim csv = MakeFile("semi.csv")
        ' The rows test a quoted ";" inside a value, doubled quotes, and spaces around a number.
        File.WriteAllLines(csv, {"Id;Ver;Title", "A; 1 ;""Smith; Jones""", "B;2;""He said """"yes"""""""})
        Dim dt As DataTable = CallMember(form, "ConvertCsvToDataTable", csv, ";", True, 1)
        ' The Ver column is typed Integer, so " 1 " was trimmed and converted.
        Assert.Equal(GetType(Integer), dt.Columns("Ver").DataType)
        ' The surrounding quotes are removed, and a doubled quote becomes a single quote
        ' character.
        Assert.Equal({"A|1|Smith; Jones", "B|2|He said ""yes"""}, dt.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray)))
        form.Close()
    End Sub

    <Fact>
    Public Sub VersionImportRefusesARepeatedIdAndVersion()
        Dim form = ImportForm()
        Control(form, "TabControl1").SelectedTab = Control(form, "tabImportCSV")
        LoadCsv(form, {"Id,Ver,Title", "A,1,x", "A,2,y", "A,1,z"}, "", "")
        MappingMenu(form, 0, "SetUniqueIdentifierFieldToolStripMenuItem")
        MappingMenu(form, 1, "SetVersionFieldToolStripMenuItem")
        ' args(0) receives the table ByRef from the validation call and is then passed on to
        ' FindDuplicateRows.
        Dim args As Object() = {Nothing}
        Assert.False(form.GetType().GetMethod("ValidateCSVForVersionImport", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(form, args))
        Assert.Contains("Duplicate id/version found for ID:A, Version:1", Progress(form))
        ' With id column 0 and version column 1, the later A,1 row is the one reported, and its
        ' third column holds z.
        Assert.Equal("z", Assert.Single(form.FindDuplicateRows(args(0), 0, 1))(2))
        form.Close()
    End Sub

    <Fact>
    Public Sub FolderPathVariablesTakeTheWorkspaceValues()
        Dim form = OpenForm()
        Dim ws As New Dictionary(Of String, Object) From {{"name", "Acme Ltd"}, {"custom1", "ACME"}, {"custom3", "CORP"}}
        ' Each <<key>> takes the workspace's value, while an unknown key such as <<other>> stays
        ' as written.
        Assert.Equal("ACME\CORP\Acme Ltd files\<<other>>", CallMember(form, "CheckForVariablesInFolderPath", "<<custom1>>\<<custom3>>\<<name>> files\<<other>>", ws))
        form.Close()
    End Sub
End Class
