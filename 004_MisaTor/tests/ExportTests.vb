Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' The export jobs run from Form1 against the document server stand-in, unlicensed (trial mode).
''' </summary>
Public Class ExportTests
    Implements IDisposable
    ''' <summary>
    ''' A GUID in "N" format (32 hex digits) gives each instance its own export folder; xUnit builds
    ''' a new instance for every test, so each test starts from an empty folder.
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "misator-export-" & Guid.NewGuid().ToString("N"))
    Private Const Acme As String = "Acme Ltd - Supply Contract"

    Public Sub New()
        ' Removing the whole settings tree, without error when it is absent, keeps options saved
        ' by one test from shaping the next.
        Registry.CurrentUser.DeleteSubKeyTree(SettingsKey, False)
        Directory.CreateDirectory(Root)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deletes the folder and everything exported into it after each test.
        Directory.Delete(Root, True)
    End Sub

    Private Function Ready() As MisaTor.Form1
        Dim form = LoggedIn()
        Control(form, "txtExportTo").Text = Root
        Return form
    End Function

    ''' <summary>Brings the button's tab to the front and clicks it.</summary>
    Private Sub Click(form As Object, name As String)
        Dim button As Button = Control(form, name)
        ' Checks the parent, grandparent and great-grandparent; ?. yields Nothing past the top,
        ' and OfType drops Nothing and every non-TabPage, so each enclosing tab is brought to the
        ' front.
        For Each page In New Control() {button.Parent, button.Parent?.Parent, button.Parent?.Parent?.Parent}.OfType(Of TabPage)()
            CType(page.Parent, TabControl).SelectedTab = page
        Next
        ' PerformClick raises Click only when the button can be selected, which needs its tab to
        ' be shown.
        button.PerformClick()
    End Sub

    Private Sub Menu(form As Object, path As String, Optional item As String = "ExportFromHereToolStripMenuItem")
        Dim tree As TreeView = Control(form, "tvMyMatters")
        ' The path is split on "/" and each part is double-clicked in turn, so "My Matters/X"
        ' opens the root and then X, leaving X selected for the context menu.
        OpenNode(form, path.Split("/"c))
        RightClick(tree).Items(item).PerformClick()
    End Sub

    Private Function Written(Optional under As String = "") As String()
        Dim top = Path.Combine(Root, under)
        ' Gives paths relative to the folder, with forward slashes, sorted; with under "W",
        ' Root\W\Docs\a.txt becomes "Docs/a.txt". The +1 drops the separator, and an empty under
        ' lists all of Root.
        Return Directory.GetFiles(top, "*", SearchOption.AllDirectories).Select(Function(f) f.Substring(top.Length + 1).Replace("\", "/")).OrderBy(Function(f) f).ToArray()
    End Function

    Private Sub Metadata(form As Object, delimiter As String, quotes As Boolean, ParamArray fields() As String)
        Dim available As ListView = Control(form, "lvAvailable")
        For Each item As ListViewItem In available.Items
            ' Selects exactly the named fields and deselects all others before the PictureBox1
            ' handler takes the selection; the headers asserted later show these fields under
            ' their display names.
            item.Selected = fields.Contains(item.Text)
        Next
        CallMember(form, "PictureBox1_Click", Control(form, "PictureBox1"), EventArgs.Empty)
        Control(form, "cboDelimiter").Text = delimiter
        Control(form, "chkQuotes").Checked = quotes
        Control(form, "chkHeader").Checked = True
        Control(form, "chkMetadata").Checked = True
        ' Save goes through Click so the metadata tab is shown first.
        Click(form, "btnSaveMetadata")
    End Sub

    <Fact>
    Public Sub ExportFromHereWritesFoldersFilesAndMetadata()
        Dim form = Ready()
        Metadata(form, ",", False, "filename", "weldavopath", "docnum", "version", "editdate")
        Menu(form, "My Matters/" & Acme)
        Dim files = Written(Acme)
        Assert.Contains("Documents/Correspondence/Supply agreement.txt", files)
        Assert.Contains("Documents/Correspondence/Emails/RE- Delivery schedule.eml", files)
        ' The trial limit caps each folder at 10 files, even though the bulk folder's name reports
        ' 12 documents.
        Assert.Equal(10, files.Count(Function(f) f.StartsWith("Bulk (12 documents)/")))
        Assert.Equal(10, files.Count(Function(f) f.StartsWith("Acme documents by jdoe/")))
        ' A folder with no documents produces no directory.
        Assert.False(Directory.Exists(Path.Combine(Root, Acme, "Documents", "Empty folder")))
        Assert.Equal("SUPPLY AGREEMENT - draft 1" & vbLf & "Acme Ltd agrees to buy 100 widgets." & vbLf,
                     File.ReadAllText(Path.Combine(Root, Acme, "Documents/Correspondence/Supply agreement.txt")))
        Dim meta = File.ReadAllLines(Path.Combine(Root, "metadata.txt"))
        Assert.Equal("Filename,weldaVo Path,Document Number,Version,Edit Date", meta(0))
        Dim edited = New DateTime(2025, 2, 2, 11, 0, 0, DateTimeKind.Utc).ToLocalTime
        ' A row ends with the file name carrying its "(number v version)" suffix, the server path
        ' with backslashes, the number, the version, and the edit date converted from UTC to local
        ' time and formatted as a general date.
        Assert.Contains(meta, Function(l) l.EndsWith("Supply agreement (1001v2).txt," & Acme & "\Documents\Correspondence,1001,2," & FormatDateTime(edited, DateFormat.GeneralDate)))
        ' Each written file's last-write time is set to the document's edit time in local time.
        Assert.Equal(New DateTime(2025, 3, 3, 10, 0, 0, DateTimeKind.Utc).ToLocalTime, File.GetLastWriteTime(Path.Combine(Root, Acme, "Documents/Correspondence/Emails/RE- Delivery schedule.eml")))
        Assert.Contains("Export Finished", Progress(form))
        Assert.Contains("No export license: Only 10 documents per folder can be export", Progress(form))
        Assert.False(File.Exists(Path.Combine(Root, "index.html")))
        ' A workspace whose own folder passes 240 characters puts its documents in an Extra folder beside it.
        Dim longRoot = Directory.CreateDirectory(Path.Combine(Root, New String("x"c, 229 - Root.Length))).FullName
        Control(form, "txtExportTo").Text = longRoot
        Menu(form, "My Matters/" & Acme)
        Assert.True(File.Exists(Path.Combine(longRoot, "Extra", "Bulk note 01.txt")))
        Assert.False(Directory.Exists(Path.Combine(longRoot, Acme)))
        form.Close()
    End Sub

    <Fact>
    Public Sub LatestOnlySkipSearchFoldersAndEmailsOnly()
        Dim form = Ready()
        Control(form, "chkLatestVersionsOnly").Checked = True
        Control(form, "chkSkipSearchFolders").Checked = True
        Control(form, "chkDocs").Checked = False
        ' Index 2 gives the e-mail a timestamp five minutes later than the default used in the
        ' first test.
        Control(form, "cboEmailEdited").SelectedIndex = 2
        Menu(form, "My Matters/" & Acme)
        ' Only the e-mail is left, because documents are switched off and the search folder is
        ' skipped.
        Assert.Equal({"Documents/Correspondence/Emails/RE- Delivery schedule.eml"}, Written(Acme))
        Assert.False(Directory.Exists(Path.Combine(Root, Acme, "Acme documents by jdoe")))
        Assert.Equal(New DateTime(2025, 3, 3, 10, 5, 0, DateTimeKind.Utc).ToLocalTime, File.GetLastWriteTime(Path.Combine(Root, Acme, "Documents/Correspondence/Emails/RE- Delivery schedule.eml")))
        form.Close()
    End Sub

    <Fact>
    Public Sub FolderIdExportAndFlatExportTypes()
        Dim form = Ready()
        Control(form, "chkFolderIDExport").Checked = True
        Control(form, "chkIgnoreDuplicateExports").Checked = True
        Control(form, "cbExportType").Text = "Flat File (No Folders)"
        ' Another instance holds the log open: the export goes on without it.
        Using File.Open(Path.Combine(Environment.GetEnvironmentVariable("Appdata"), "MisaTor", "MisaTorLog.txt"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
            Menu(form, "My Favorites/Correspondence")
        End Using
        ' The flat export writes every file straight into Root; the folder-ID export takes both
        ' versions of one document, and the later one carries its "(number v version)" suffix.
        Assert.Equal({"Board minutes.pdf", "Letter to Acme.docx", "RE- Delivery schedule.eml", "Supply agreement (1001v2).txt", "Supply agreement.txt"}, Written())
        Control(form, "cbExportType").Text = "Workspace Flat File (Folder for each workspace)"
        Control(form, "chkLatestVersionsOnly").Checked = True
        Menu(form, "My Matters/" & Acme)
        Assert.Contains("Supply agreement.txt", Written(Acme))
        Assert.Contains("Bulk note 01.txt", Written(Acme))
        ' Workspace flat keeps one folder per workspace, with no subfolders inside it.
        Assert.Empty(Directory.GetDirectories(Path.Combine(Root, Acme)))
        ' A marked search for text with "&" finds one workspace, whose name the sanitiser changes.
        Control(form, "chkSkipEmptyFolders").Checked = False
        Control(form, "cbxDatabases").Text = "ARCHIVE"
        Control(form, "txtSearch").Text = "& Sons"
        Click(form, "btnAddSearchToMarked")
        Click(form, "btnExportNow")
        ' GetDirectories throws for a missing folder, so this also proves the sanitised workspace
        ' folder was created; the flat type leaves it without subfolders even with empty folders
        ' kept.
        Assert.Empty(Directory.GetDirectories(Path.Combine(Root, "Delta & Sons- Trusts-Estates")))
        ' The other ARCHIVE workspace does not match the "& Sons" text and is not exported.
        Assert.False(Directory.Exists(Path.Combine(Root, "Gamma plc - Old Matter")))
        form.Close()
    End Sub

    <Fact>
    Public Sub CalculateSizeCountsAndWritesNothing()
        Dim form = Ready()
        Menu(form, "My Favorites/Correspondence", "CalculateSizeToolStripMenuItem")
        ' Calculating the size must leave the export folder empty; the five sizes below sum to 768
        ' bytes.
        Assert.Empty(Directory.GetFileSystemEntries(Root))
        ' Versions 1 and 2 of 1001 (63 + 69 bytes), 1002 (28), 1003 (42) and the e-mail (566).
        Assert.Equal(63.0 + 69 + 28 + 42 + 566, Field(form, "totalsize"))
        Assert.Contains("Number of docs: 5", Progress(form))
        ' Folder-ID export lists version 1 of 1001, then fetches all its versions: 63 + 63 + 69.
        Control(form, "chkFolderIDExport").Checked = True
        Menu(form, "My Favorites/Correspondence", "CalculateSizeToolStripMenuItem")
        ' The total is 831 bytes once the first version is counted twice.
        Assert.Equal(63.0 + 63 + 69 + 28 + 42 + 566, Field(form, "totalsize"))
        form.Close()
    End Sub

    <Fact>
    Public Sub MarkRemoveClearSaveOpenDeleteAndEditSearch()
        Dim form = Ready()
        Dim marked As ListView = Control(form, "lvMarkedForExport")
        Menu(form, "My Matters/" & Acme, "MarkForExportToolStripMenuItem")
        Menu(form, "My Favorites/Correspondence", "MarkForExportToolStripMenuItem")
        Control(form, "cbxDatabases").Text = "ACTIVE"
        Control(form, "txtSearch").Text = "Acme"
        Control(form, "cboSearchField1").Text = "Client (custom1)"
        Control(form, "txtSearchField1").Text = "ACME"
        Click(form, "btnAddSearchToMarked")
        ' Each marked entry's ImageKey records its kind, in the order the items were marked.
        Assert.Equal({"workspace", "folder", "search"}, marked.Items.Cast(Of ListViewItem)().Select(Function(i) i.ImageKey))
        ' The search is stored as "~"-separated key=value parts: the database, the search text,
        ' the name box wrapped in "*" wildcards, then each field with its value.
        Assert.Equal("db=ACTIVE~search=~name_or_description=*Acme*~custom1=ACME", marked.Items(2).Text)
        marked.Items(0).Selected = True
        RightClick(marked).Items("RemoveFromListToolStripMenuItem").PerformClick()
        Assert.Equal(2, marked.Items.Count)

        ' Creating the "mine" key first gives the Save submenu an entry to click.
        Registry.CurrentUser.CreateSubKey(SettingsKey & "Marked for Export\mine").Close()
        Dim strip = RightClick(marked)
        CType(strip.Items("SaveListToolStripMenuItem"), ToolStripMenuItem).DropDownItems.Cast(Of ToolStripItem)().First(Function(i) i.Text = "mine").PerformClick()
        Click(form, "btnClearMarked")
        Assert.Equal(0, marked.Items.Count)
        strip = RightClick(marked)
        ' Opening the first saved list restores the folder and the search; the workspace removed
        ' earlier does not come back.
        CType(strip.Items("OpenSavedListToolStripMenuItem"), ToolStripMenuItem).DropDownItems(0).PerformClick()
        Dim search = marked.Items.Cast(Of ListViewItem)().Single(Function(i) i.ImageKey = "search")
        ' A search item's text equals its Tag, so the expected texts are the folder name and that
        ' Tag.
        Assert.Equal({"Correspondence", search.Tag}, marked.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).OrderBy(Function(t) t))
        CType(strip.Items("DeleteSavedListToolStripMenuItem"), ToolStripMenuItem).DropDownItems(0).PerformClick()
        Assert.Null(Registry.CurrentUser.OpenSubKey(SettingsKey & "Marked for Export\mine"))

        Control(form, "txtSearch").Text = ""
        Control(form, "txtSearchField1").Text = ""
        Dim bounds = search.Bounds
        ' The right-click handler gets a point inside the search item, so it treats that item as
        ' the one clicked for Edit Search.
        CallMember(form, "lvMarkedForExport_MouseClick", marked, New MouseEventArgs(MouseButtons.Right, 1, bounds.X + 2, bounds.Y + 2, 0))
        strip.Items("EditSearchToolStripMenuItem").PerformClick()
        ' Edit Search parses the stored text back into the name box, the field combo and the value
        ' box.
        Assert.Equal("Acme", Control(form, "txtSearch").Text)
        Assert.Equal("Client (custom1)", Control(form, "cboSearchField1").Text)
        Assert.Equal("ACME", Control(form, "txtSearchField1").Text)
        ' With nothing selected Edit Search does nothing; a value holding "~" is cut short there.
        search.Selected = False
        strip.Items("EditSearchToolStripMenuItem").PerformClick()
        Control(form, "txtSearchField1").Text = "AC~ME"
        Click(form, "btnAddSearchToMarked")
        bounds = marked.Items(marked.Items.Count - 1).Bounds
        CallMember(form, "lvMarkedForExport_MouseClick", marked, New MouseEventArgs(MouseButtons.Right, 1, bounds.X + 2, bounds.Y + 2, 0))
        strip.Items("EditSearchToolStripMenuItem").PerformClick()
        ' "AC~ME" comes back as "AC" because "~" also separates the stored parts.
        Assert.Equal("AC", Control(form, "txtSearchField1").Text)
        form.Close()
    End Sub

    <Fact>
    Public Sub ExportNowExportsEveryMarkedItem()
        Dim form = Ready()
        Menu(form, "My Favorites/Correspondence", "MarkForExportToolStripMenuItem")
        Control(form, "txtSearch").Text = "Beta"
        Click(form, "btnAddSearchToMarked")
        ' A longer file left by an earlier export under the attachment's name is replaced whole.
        Dim attachment = Path.Combine(Root, "Correspondence", "Emails", "RE- Delivery schedule (1004v1) schedule.txt")
        Directory.CreateDirectory(Path.GetDirectoryName(attachment))
        File.WriteAllText(attachment, New String("x"c, 100))
        Control(form, "chkAttachments").Checked = True
        Click(form, "btnExportNow")
        ' The 100-character file is overwritten completely: only the attachment's shorter text
        ' remains, with no trailing x's.
        Assert.Equal("Week 1: 100 units" & vbLf & "Week 2: 20 units" & vbLf, File.ReadAllText(attachment))
        Assert.Contains("Correspondence/Emails/RE- Delivery schedule.eml", Written())
        Assert.Contains("Beta Corp - Litigation/Pleadings/Statement of claim.txt", Written())
        Assert.Contains("Export Finished", Progress(form))
        form.Close()
    End Sub

    <Fact>
    Public Sub MarkedSearchWithCsvRunsOneSearchPerRow()
        Dim form = Ready()
        Dim csv = Path.Combine(Root, "rows.csv")
        ' Only the first column feeds %csv1, so the two rows give two workspace folders.
        File.WriteAllLines(csv, {"Acme,x", "Beta,y"})
        Control(form, "txtCSVFile").Text = csv
        Control(form, "txtSearch").Text = "%csv1"
        Control(form, "chkLatestVersionsOnly").Checked = True
        Click(form, "btnAddSearchToMarked")
        Click(form, "btnExportNow")
        Assert.Equal({Acme, "Beta Corp - Litigation"}, Directory.GetDirectories(Root).Select(Function(d) Path.GetFileName(d)).OrderBy(Function(d) d))
        form.Close()
    End Sub

    <Fact>
    Public Sub ExportSearchExportsTheFoundWorkspaces()
        Dim form = Ready()
        Control(form, "txtSearch").Text = "Beta"
        Click(form, "btnWorkspaceSearch")
        Click(form, "btnExportSearch")
        Assert.Contains("Beta Corp - Litigation/Pleadings/Statement of claim.txt", Written())
        ' An "&" in a folder name is kept on disk.
        Assert.Contains("Beta Corp - Litigation/R&D claims/Statement of claim.txt", Written())
        ' Nothing outside the found workspace is written.
        Assert.All(Written(), Sub(f) Assert.StartsWith("Beta Corp - Litigation/", f))
        form.Close()
    End Sub

    <Fact>
    Public Sub StopEndsARunningExport()
        Dim form = Ready()
        ' A WinForms timer ticks on the UI thread, so this handler runs only while the export lets
        ' messages through; it clicks Stop once the first file appears.
        Dim stopper As New Timer With {.Interval = 1, .Enabled = True}
        AddHandler stopper.Tick, Sub()
                                     If Directory.GetFiles(Root, "*", SearchOption.AllDirectories).Length > 0 Then Click(form, "btnStopExport")
                                 End Sub
        Menu(form, "My Matters/" & Acme)
        stopper.Dispose()
        Assert.Contains("Export manually stopped", Progress(form))
        ' Stopping after the first file leaves between 1 and 10 files.
        Assert.InRange(Written().Length, 1, 10)
        form.Close()
    End Sub

    <Fact>
    Public Sub SavedMetadataAndReportSettingsShapeTheNextExport()
        Dim form = Ready()
        ' With Tab and quotes, the header and each value are wrapped in double quotes and joined
        ' by tabs.
        Metadata(form, "Tab", True, "filename", "comment")
        Control(form, "chkExportReport").Checked = True
        Click(form, "btnSaveReportSettings")
        Assert.Contains("Report settings saved", Messages)
        Menu(form, "My Favorites/Correspondence")
        Dim meta = File.ReadAllLines(Path.Combine(Root, "metadata.txt"))
        Assert.Equal("""Filename""" & vbTab & """Comments""", meta(0))
        Assert.Contains(meta, Function(l) l.EndsWith("Board minutes.pdf""" & vbTab & """Minutes as approved"""))
        ' The report is a Pro feature: unlicensed, neither the export nor Test Report writes it.
        CallMember(form, "Button1_Click", Control(form, "Button1"), EventArgs.Empty)
        Assert.False(File.Exists(Path.Combine(Root, "index.html")))
        form.Close()
        ' The report setting survives Close and is stored as "Y" in the settings key.
        Assert.Equal("Y", Registry.CurrentUser.OpenSubKey(SettingsKey).GetValue("ExportReport"))
    End Sub

    <Fact>
    Public Sub DuplicateNamesAndCheckName()
        Dim form = Ready()
        Control(form, "chkIgnoreDuplicateExports").Checked = True
        Menu(form, "My Matters/" & Acme)
        ' Both versions of 1001 share a name; the search folder's documents come again in Bulk.
        Assert.Contains("Documents/Correspondence/Supply agreement (1001v2).txt", Written(Acme))
        ' With duplicates ignored, only 3 files land in the bulk folder.
        Assert.Equal(3, Written(Acme & "/Bulk (12 documents)").Length)
        Assert.Contains("Number of duplicate docs: 10", Progress(form))
        Dim args() As Object = {"RE: a/b*<c> ""d"". "}
        ' CheckName turns ":" and "/" into "-", drops "*", turns "<>" into "[]" and double quotes
        ' into single ones, and trims the trailing ". ".
        Assert.Equal("RE- a-b [c] 'd'", form.GetType().GetMethod("CheckName", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(form, args))
        form.Close()
    End Sub

    <Fact>
    Public Sub PagingEndsOnTheEmptyPageAfterAFullOne()
        Dim form = Ready()
        ' A limit of 1 makes each page of workspaces hold one item, so paging runs over several
        ' pages and must stop at the first empty page after a full one.
        Control(form, "txtNonDocItemLimit").Text = "1"
        Control(form, "chkLatestVersionsOnly").Checked = True
        ' An empty search text marks a search that finds both workspaces.
        Click(form, "btnAddSearchToMarked")
        Click(form, "btnExportNow")
        Assert.Equal({Acme, "Beta Corp - Litigation"}, Directory.GetDirectories(Root).Select(Function(d) Path.GetFileName(d)).OrderBy(Function(d) d))
        Assert.Contains("Export Finished", Progress(form))
        form.Close()
    End Sub
End Class
