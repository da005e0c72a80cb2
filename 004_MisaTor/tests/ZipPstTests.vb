Imports System.IO
Imports SharpCompress.Archives
Imports SharpCompress.Archives.Zip
Imports SharpCompress.Common
Imports SharpCompress.Readers

''' <summary>
''' Import from ZIP and from PST, run from Form1 against the document server stand-in and the
''' Outlook/Redemption stand-ins, unlicensed (trial mode). encrypted.zip holds Letters/signed.txt
''' and prices.txt under the password "secret"; sample.pst (a ZIP renamed .pst, see README) holds
''' Inbox (2 messages), Inbox/Projects (1) and Sent Items (1).
''' </summary>
Public Class ZipPstTests
    Implements IDisposable
    ' The server keeps what is imported until it restarts: every run uses new names.
    Private ReadOnly Stamp As String = DateTime.Now.ToString("HHmmssfff")
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "misator-zip-" & Stamp)
    Private ReadOnly Data As String = Path.GetDirectoryName(New Uri(GetType(ZipPstTests).Assembly.CodeBase).LocalPath)

    Public Sub New()
        Directory.CreateDirectory(Dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub

    ''' <summary>Writes a plain ZIP holding each name with its own name as content.</summary>
    Private Function MakeZip(name As String, ParamArray entries() As String) As String
        Dim p = Path.Combine(Dir, name)
        Using zip = ZipArchive.Create()
            For Each e In entries
                zip.AddEntry(e, New MemoryStream(Text.Encoding.UTF8.GetBytes("content of " & e)), True)
            Next
            zip.SaveTo(p, CompressionType.Deflate)
        End Using
        Return p
    End Function

    ''' <summary>
    ''' A copy of sample.pst whose Inbox is named Inbox + stamp and whose messages carry the stamp,
    ''' so that the server, which skips e-mails it already holds, takes them as new.
    ''' </summary>
    Private Function StampedPst() As String
        Dim p = Path.Combine(Dir, "mail.pst")
        Using sample = ArchiveFactory.Open(Path.Combine(Data, "sample.pst")), copy = ZipArchive.Create()
            For Each e In sample.Entries.Where(Function(x) Not x.IsDirectory)
                Dim header = Text.Encoding.UTF8.GetBytes("X-Run: " & Stamp & vbCrLf)
                Dim bytes As New MemoryStream()
                bytes.Write(header, 0, header.Length)
                e.WriteTo(bytes)
                bytes.Position = 0
                copy.AddEntry(e.Key.Replace("Inbox/", "Inbox" & Stamp & "/"), bytes, True)
            Next
            copy.SaveTo(p, CompressionType.Deflate)
        End Using
        Return p
    End Function

    ''' <summary>
    ''' Logs in with the import options filled and selects a node of the workspace tree. Imports go
    ''' to admin's archive workspace, which no export test reads.
    ''' </summary>
    Private Function ImportForm(user As String, ParamArray texts() As String) As MisaTor.Form1
        Dim form = LoggedIn(user, user & "-pass")
        Control(form, "cbAuthor").Text = user
        Control(form, "cbDocClass").Text = "DOC"
        Control(form, "cbEmailDocClass").Text = "EMAIL"
        OpenNode(form, texts)
        Return form
    End Function

    ''' <summary>Right-clicks the workspace tree and picks the menu item, then "opens" the file as the dialog would.</summary>
    Private Sub OpenZip(form As Object, file As String)
        RightClick(Control(form, "tvMyMatters")).Items("ImportFromZIPToolStripMenuItem").PerformClick()
        Control(form, "txtZipFile").Text = file
        Control(form, "btnReload").PerformClick()
    End Sub

    Private Sub OpenPst(form As Object, file As String)
        RightClick(Control(form, "tvMyMatters")).Items("ImportFromPSTToolStripMenuItem").PerformClick()
        Control(form, "txtPSTFile").Text = file
        form.GetType().GetMethod("ViewPSTFile", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(form, {file})
    End Sub

    ''' <summary>Left- or right-clicks a node of the tree by its path of texts.</summary>
    Private Function ClickNode(form As Object, tree As String, button As MouseButtons, ParamArray texts() As String) As TreeNode
        Dim tv As TreeView = Control(form, tree)
        Dim found As TreeNode = Nothing
        For Each t In texts
            found = If(found Is Nothing, tv.Nodes, found.Nodes).Cast(Of TreeNode)().First(Function(n) n.Text = t)
        Next
        CallMember(form, tree & "_NodeMouseClick", tv, New TreeNodeMouseClickEventArgs(found, button, 1, 0, 0))
        Return found
    End Function

    Private Function AllNodes(nodes As TreeNodeCollection) As IEnumerable(Of TreeNode)
        Return nodes.Cast(Of TreeNode)().SelectMany(Function(n) {n}.Concat(AllNodes(n.Nodes)))
    End Function

    Private Function Paths(nodes As TreeNodeCollection) As IEnumerable(Of String)
        Return AllNodes(nodes).Select(Function(n) n.FullPath)
    End Function

    ''' <summary>The documents of the folder reached from folderid by the folder names, as "name.extension type class".</summary>
    Private Function Docs(form As Object, folderid As String, ParamArray names() As String) As String()
        For Each n In names
            folderid = CallMember(form, "CreateOrFindFolder", folderid, n, "folder", False, False)("id")
        Next
        Dim found As Object() = CallMember(form, "RestCall", "/libraries/ARCHIVE/folders/" & folderid & "/documents", "GET", "")("data")
        Return found.Select(Function(d) CStr(d("name") & "." & d("extension") & " " & d("type") & " " & d("class"))).OrderBy(Function(s) s).ToArray()
    End Function

    <Fact>
    Public Sub ZipOpenShowsItsFoldersAndTheFilesOfTheClickedOne()
        Dim form = ImportForm("jdoe", "My Matters", "Acme Ltd - Supply Contract", "Documents", "Empty folder")
        OpenZip(form, MakeZip("docs.zip", "top.txt", "Letters/a.pdf", "Letters/b.docx", "Letters/Old/c.txt"))
        Assert.Equal("TabImportFromZIP", Control(form, "TabControl1").SelectedTab.Name)
        Assert.Equal("Importing into Acme Ltd - Supply Contract\Documents\Empty folder", Control(form, "lblImportZIPLocation").Text)
        Assert.Equal({"docs.zip", "docs.zip\Letters", "docs.zip\Letters\Old"}, Paths(Control(form, "tvZIPFolders").Nodes))
        Control(form, "chkViewZipFiles").Checked = True
        ClickNode(form, "tvZIPFolders", MouseButtons.Left, "docs.zip", "Letters")
        Dim files = CType(Control(form, "lvZipFiles"), ListView).Items.Cast(Of ListViewItem)()
        Assert.Equal({"a.pdf", "b.docx"}, files.Select(Function(i) i.Text))
        Dim icons As ImageList = Control(form, "ImgLargeListView")
        Assert.Equal({icons.Images.IndexOfKey(".pdf"), icons.Images.IndexOfKey(".docx")}, files.Select(Function(i) i.ImageIndex))
        Assert.DoesNotContain(-1, files.Select(Function(i) i.ImageIndex))
        form.Close()
    End Sub

    <Fact>
    Public Sub EncryptedZipAsksForThePasswordAndReloadOpensItWithTheOneTyped()
        Dim form = ImportForm("jdoe", "My Matters", "Acme Ltd - Supply Contract", "Documents", "Empty folder")
        OpenZip(form, Path.Combine(Data, "encrypted.zip"))
        Assert.Empty(Control(form, "tvZIPFolders").Nodes)
        Control(form, "txtZIPPassword").Text = "wrong"
        Control(form, "btnReload").PerformClick()
        Assert.Empty(Control(form, "tvZIPFolders").Nodes)
        Control(form, "txtZIPPassword").Text = "secret"
        Control(form, "btnReload").PerformClick()
        Assert.Equal({"The zip file is password protected, please enter a password and reload the zip file",
                      "The zip file is password protected and the pasword supplied is incorrect"}, Messages)
        Assert.Equal({"encrypted.zip", "encrypted.zip\Letters"}, Paths(Control(form, "tvZIPFolders").Nodes))
        form.Close()
    End Sub

    <Fact>
    Public Sub ZipImportFromHereBringsTheFolderAndItsSubfoldersAndAnInnerZipAsADocument()
        Dim form = ImportForm("admin", "My Matters", "Gamma plc - Old Matter")
        Dim target As String = CType(Control(form, "tvMyMatters"), TreeView).SelectedNode.Tag
        Dim letters = "Letters" & Stamp
        ' A sibling whose name starts with the chosen folder's is left out; NOTES has no extension.
        OpenZip(form, MakeZip("mixed.zip", "top.txt", letters & "2/e.txt", letters & "/a.pdf", letters & "/NOTES", letters & "/inner.zip", letters & "/Old/c.txt", "Other/d.txt"))
        ' Nested ZIP import is a licensed option: unlicensed it is off and can't be turned on.
        Assert.False(Control(form, "chkNestedZip").Enabled Or Control(form, "chkNestedZip").Checked)
        ClickNode(form, "tvZIPFolders", MouseButtons.Right, "mixed.zip", letters)
        RightClick(Control(form, "tvZIPFolders")).Items("ImportFromHereToolStripMenuItem").PerformClick()
        Assert.Equal({"a.pdf ACROBAT DOC", "inner.zip ZIP DOC"}, Docs(form, target, letters))
        Assert.Equal({"c.txt ANSI DOC"}, Docs(form, target, letters, "Old"))
        Assert.Contains("Number of docs imported from ZIP: 3", Progress(form))
        Assert.Contains("Number of skipped docs not imported from ZIP: 1", Progress(form))
        form.Close()
    End Sub

    <Fact>
    Public Sub PstOpenShowsItsFolderTree()
        Dim form = ImportForm("jdoe", "My Matters", "Acme Ltd - Supply Contract", "Documents", "Empty folder")
        OpenPst(form, Path.Combine(Data, "sample.pst"))
        Assert.Equal("TabPST", Control(form, "TabControl1").SelectedTab.Name)
        Assert.Equal("Importing into Acme Ltd - Supply Contract\Documents\Empty folder", Control(form, "lblImportPSTLocation").Text)
        Assert.Equal({"Personal Folders", "Personal Folders\Inbox", "Personal Folders\Inbox\Projects", "Personal Folders\Sent Items"},
                     Paths(Control(form, "trvPSTFolders").Nodes))
        Assert.Empty(Messages)
        ' With no folder selected the menu does nothing.
        CType(Control(form, "trvPSTFolders"), TreeView).SelectedNode = Nothing
        RightClick(Control(form, "trvPSTFolders")).Items("tsmiImportPSTFolders").PerformClick()
        form.Close()
    End Sub

    <Fact>
    Public Sub PstImportBringsFoldersAndMessagesAndSkipsThemTheSecondTime()
        Dim form = ImportForm("admin", "My Matters", "Gamma plc - Old Matter")
        Dim target As String = CType(Control(form, "tvMyMatters"), TreeView).SelectedNode.Tag
        Dim inbox = "Inbox" & Stamp
        OpenPst(form, StampedPst())
        ClickNode(form, "trvPSTFolders", MouseButtons.Right, "Personal Folders", inbox)
        RightClick(Control(form, "trvPSTFolders")).Items("tsmiImportPSTFolders").PerformClick()
        Assert.Equal({"Delivery dates.msg MIME EMAIL", "Invoice 4711.msg MIME EMAIL"}, Docs(form, target, inbox))
        Assert.Equal({"Widget project plan.msg MIME EMAIL"}, Docs(form, target, inbox, "Projects"))
        Assert.Contains("Number of emails imported from PST: 3", Progress(form))
        RightClick(Control(form, "trvPSTFolders")).Items("tsmiImportPSTFolders").PerformClick()
        Assert.Contains("Number of duplicate emails not imported from PST: 3", Progress(form))
        Assert.Equal(2, Docs(form, target, inbox).Length)
        form.Close()
    End Sub

    <Fact>
    Public Sub PstMessageThatCannotBeSavedCountsAsNotImported()
        Dim form = ImportForm("admin", "My Matters", "Gamma plc - Old Matter")
        Dim pst = Path.Combine(Dir, "long.pst")
        Using zip = ZipArchive.Create()
            ' A message id too long for a file name: saving the message throws.
            Dim eml = "Message-ID: <" & New String("x"c, 300) & "@example.com>" & vbCrLf & "Subject: Long id" & vbCrLf & vbCrLf & "body"
            zip.AddEntry("Long" & Stamp & "/long.eml", New MemoryStream(Text.Encoding.UTF8.GetBytes(eml)), True)
            zip.SaveTo(pst, CompressionType.Deflate)
        End Using
        OpenPst(form, pst)
        ClickNode(form, "trvPSTFolders", MouseButtons.Right, "Personal Folders", "Long" & Stamp)
        RightClick(Control(form, "trvPSTFolders")).Items("tsmiImportPSTFolders").PerformClick()
        Assert.Contains("Total number of emails not imported from PST: 1", Progress(form))
        form.Close()
    End Sub

    <Fact>
    Public Sub CountFilesInZipFolderCountsEveryDepthOfThatFolderOnly()
        Dim form = OpenForm()
        Using archive = ArchiveFactory.Open(MakeZip("count.zip", "a.txt", "docs/b.txt", "docs/sub/c.txt", "docs2/d.txt"))
            Assert.Equal(4, CallMember(form, "CountFilesInZipFolder", archive, ""))
            Assert.Equal(2, CallMember(form, "CountFilesInZipFolder", archive, "docs"))
            Assert.Equal(1, CallMember(form, "CountFilesInZipFolder", archive, "docs/sub/"))
        End Using
        form.Close()
    End Sub

End Class
