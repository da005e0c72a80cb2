' Handles the export and import tab actions of the form. Saved export lists live in the current
' user's registry under a "Marked for Export" key, one subkey per list, with numbered values in
' the form "imagekey|text|tag" that the save handler writes and the open handler reads back. A
' marked search item can be parsed back onto the browse tab's search controls. On the import tab,
' choosing a CSV file reads its first row into a four-column mapping list (CSV field, mapped
' field, default value, unique identifier). A context menu, rebuilt each time it opens, then
' assigns target fields, defaults and an ID or Version marker to the selected row. Option Compare
' Text makes every = and <> string comparison in this file case-insensitive, though
' String.Contains stays ordinal.
Option Compare Text

Imports System.IO
Imports System.Text
Imports Microsoft.Win32
Imports System.Drawing.Imaging
Imports iwfmt
Imports Newtonsoft.Json


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Globals and Enums"

#End Region

#Region "Event Procedures"

#Region "Export Tab Event Procedures"

    ''' <summary>
    ''' Has no Handles clause, so it is wired at run time; sender is read late-bound and its Text
    ''' must be the saved list's name.
    ''' </summary>
    Private Sub DeleteMarkedList_Click(sender As Object, e As EventArgs)
        Try

            Dim regKey As Microsoft.Win32.RegistryKey
            ' The parent key is opened writable because deleting a subkey needs write access on
            ' its parent.
            regKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Marked for Export", True)
            If regKey Is Nothing = False Then
                ' DeleteSubKey throws if the list has subkeys of its own or does not exist; the
                ' empty Catch lets either case pass without a message.
                regKey.DeleteSubKey(sender.text)
                regKey.Close()
            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub OpenMarkedList_Click(sender As Object, e As EventArgs)
        Try

            Dim regKey As Microsoft.Win32.RegistryKey
            ' The sender's Text names the subkey, so it must match the name used when the list was
            ' saved.
            Dim strRegistryKey As String = ("Software\TorneFen\MisaTor\Marked for Export\" + sender.text)
            regKey = My.Computer.Registry.CurrentUser.OpenSubKey(strRegistryKey)
            If regKey Is Nothing = False Then
                Dim strValues As String
                Dim strKeyNum As String
                Dim strItemID As String
                Dim strItemName As String
                Dim strItemImagelistKey As String
                Dim lvItem As ListViewItem
                ' The current marked list is replaced, not merged, and this happens only when the
                ' saved key opens.
                lvMarkedForExport.Items.Clear()
                ' Value names are the sequence numbers written by SaveMarkedList_Click; items are
                ' added in the order the registry returns them.
                For Each strKeyNum In regKey.GetValueNames
                    strValues = regKey.GetValue(strKeyNum)
                    ' Empty values are skipped; any other value must hold at least two "|"
                    ' separators, or indexing the split parts throws and the Catch ends the load
                    ' part way through.
                    If strValues <> "" Then
                        ' Part 0 is the image key, part 1 the display text and part 2 the tag,
                        ' which mirrors the order SaveMarkedList_Click writes.
                        strItemImagelistKey = strValues.Split("|")(0)
                        strItemName = strValues.Split("|")(1)
                        strItemID = strValues.Split("|")(2)
                        lvItem = lvMarkedForExport.Items.Add(strItemName)
                        lvItem.Tag = strItemID
                        lvItem.ImageKey = strItemImagelistKey
                    End If
                Next
                regKey.Close()
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Also wired at run time; a sender whose Text is "Save as new list" (any case) creates a new
    ''' list, and any other Text names an existing list to overwrite.
    ''' </summary>
    Private Sub SaveMarkedList_Click(sender As Object, e As EventArgs)
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim lvItem As ListViewItem
        Dim intI As Integer = 0

        Try
            If sender.text = "Save as new list" Then
                SaveNewList()
            Else
                Dim strRegistryKey As String = "Software\TorneFen\MisaTor\Marked for Export\" + sender.text

                If MessageBox.Show("Overwrite existing saved list " + sender.text + "?", "Save export list", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                    ' Opened only to test whether the list exists, then closed before the delete
                    ' so no open handle is held on it.
                    regKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\TorneFen\MisaTor\Marked for Export\" + sender.text)
                    If regKey Is Nothing = False Then
                        regKey.Close()
                        ' Deleting and recreating the key, instead of writing over it, keeps
                        ' values with higher numbers from a longer earlier list from surviving.
                        ' For example, saving 2 items over a 5-item list would otherwise leave
                        ' values 3 to 5 behind.
                        My.Computer.Registry.CurrentUser.DeleteSubKey(strRegistryKey)
                    End If

                    ' Values are numbered from 1 in list order, so a list of 3 items writes "1",
                    ' "2" and "3".
                    regKey = My.Computer.Registry.CurrentUser.CreateSubKey(strRegistryKey)
                    For Each lvItem In lvMarkedForExport.Items
                        intI += 1
                        ' Written as image key, text and tag joined by "|", the same layout
                        ' OpenMarkedList_Click splits.
                        regKey.SetValue(intI.ToString, lvItem.ImageKey & "|" & lvItem.Text & "|" & lvItem.Tag)
                    Next
                    regKey.Close()
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' A right click selects the item under the pointer before the context menu shows, so menu
    ''' handlers that read SelectedItems(0) act on that item.
    ''' </summary>
    Private Sub lvMarkedForExport_MouseClick(sender As Object, e As MouseEventArgs) Handles lvMarkedForExport.MouseClick
        Dim lvItem As ListViewItem
        If e.Button = MouseButtons.Right Then
            lvItem = lvMarkedForExport.GetItemAt(e.X, e.Y)
            If lvItem Is Nothing = False Then
                lvItem.Selected = True
                ' Only items whose image key is "search" carry parseable criteria, so Edit search
                ' is enabled just for them.
                If lvItem.ImageKey = "search" Then
                    EditSearchToolStripMenuItem.Enabled = True
                Else
                    EditSearchToolStripMenuItem.Enabled = False
                End If
            End If
        Else
            ' A left click looks up the item but takes no action.
            lvItem = lvMarkedForExport.GetItemAt(e.X, e.Y)
            If lvItem Is Nothing = False Then
            End If
        End If
    End Sub

    Private Sub EditSearchToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EditSearchToolStripMenuItem.Click
        Dim lvItemMarked As ListViewItem
        Dim strMarkedText As String
        Dim strArray() As String
        Dim strSearch As String
        Dim intI As Integer
        Dim intFieldCount As Integer = 0

        ' With nothing selected, lvItemMarked stays Nothing and the handler does nothing.
        If lvMarkedForExport.SelectedItems.Count > 0 Then lvItemMarked = lvMarkedForExport.SelectedItems(0)
        If lvItemMarked Is Nothing = False Then
            If lvItemMarked.ImageKey = "search" Then

                ' Every search control is cleared first, so criteria from an earlier search do not
                ' mix with the parsed ones.
                cbxDatabases.Text = ""
                txtSearch.Text = ""
                cboSearchField1.Text = ""
                cboSearchField2.Text = ""
                cboSearchField3.Text = ""
                txtSearchField1.Text = ""
                txtSearchField2.Text = ""
                txtSearchField3.Text = ""

                txtCSVFile.Text = ""

                strMarkedText = lvItemMarked.Text
                ' Search items keep their criteria in the text as "~"-separated name=value
                ' pairs: first the database, then the search value, then any fields. For example,
                ' "db=X~search=Y~name_or_description=*abc*~custom1=foo" puts X in the database
                ' box, Y in the CSV file box, abc in the name box, and custom1 with foo in the
                ' first field row. Text without a "~" is left unparsed and the tab does not
                ' change.
                If strMarkedText.Contains("~") = True Then
                    strArray = strMarkedText.Split("~")
                    cbxDatabases.Text = strArray(0).Split("=")(1)
                    ' Only the part after the first "=" and up to the next "=" is kept, so a value
                    ' containing "=" or "~" is cut short.
                    strSearch = strArray(1).Split("=")(1)
                    txtCSVFile.Text = strSearch
                    Dim fieldname As String
                    Dim search As String
                    ' Entries from index 2 on are field criteria; entries without "=" are skipped
                    ' so the split indexing below cannot fail.
                    For intI = 2 To strArray.Length - 1
                        If strArray(intI).Contains("=") = False Then Continue For
                        fieldname = strArray(intI).Split("=")(0)
                        search = strArray(intI).Split("=")(1)
                        ' The name-or-description criterion goes to the free-text box with its "*"
                        ' wildcards stripped. Every other field takes the next free field row.
                        Select Case fieldname
                            Case "name_or_description"
                                txtSearch.Text = search.Replace("*", "")
                            Case Else
                                intFieldCount = intFieldCount + 1
                                ' Only three field rows exist, so a fourth or later field
                                ' criterion is counted but not shown.
                                Select Case intFieldCount
                                    Case 1
                                        cboSearchField1.Text = GetCaption(cboSearchField1, fieldname)
                                        txtSearchField1.Text = search
                                    Case 2
                                        cboSearchField2.Text = GetCaption(cboSearchField2, fieldname)
                                        txtSearchField2.Text = search
                                    Case 3
                                        cboSearchField3.Text = GetCaption(cboSearchField3, fieldname)
                                        txtSearchField3.Text = search
                                End Select
                        End Select
                    Next intI

                    ' The browse tab is shown only when the text was parsed.
                    TabControl1.SelectedTab = TabBrowse
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Finds the combo entry whose caption holds the field id in parentheses and returns it, or ""
    ''' when none matches. For example, "custom1" matches "Part (custom1)" but not "Part
    ''' (custom10)", because the closing parenthesis is part of the pattern.
    ''' </summary>
    Private Function GetCaption(cbx As ComboBox, searchfieldtext As String) As String
        Dim strResult As String = ""
        Dim objItem As Object
        For Each objItem In cbx.Items
            ' Items are compared through ToString, and the first match wins.
            If objItem.ToString.Contains("(" & searchfieldtext & ")") Then
                strResult = objItem.ToString
                Exit For
            End If
        Next
        Return strResult
    End Function

#End Region

#Region "Import Tab Event Procedures"

    Private Sub btnSelectCSVImportFile_Click(sender As Object, e As EventArgs) Handles btnSelectCSVImportFile.Click
        Dim openFileDialog = New OpenFileDialog()
        With openFileDialog
            Try
                .Title = "Select csv file with data to import"
                ' Both filter entries are the same all-files pattern, so FilterIndex 2 still shows
                ' every file.
                .Filter = "All files (*.*)|*.*|All files (*.*)|*.*"
                .FilterIndex = 2
                .RestoreDirectory = True

                If .ShowDialog() = DialogResult.OK Then
                    txtCSVImportFile.Text = .FileName
                    ' The mapping list is built as soon as a file is chosen.
                    ReadCSVImportFile()
                End If
            Catch ex As Exception

            End Try

        End With
    End Sub

    ''' <summary>
    ''' Only the first record is read. It becomes the rows of the mapping list and the items of the
    ''' folder metadata combo, and both are cleared first, so any earlier mappings are lost.
    ''' </summary>
    Private Sub ReadCSVImportFile()

        Dim intCount As Integer = 0
        Dim lvItem As ListViewItem
        ' Comma is used when the delimiter box is empty; "Tab" (any case) stands for a tab
        ' character.
        Dim strDelimiter As String = ","

        ' A missing file leaves both lists as they were.
        If File.Exists(txtCSVImportFile.Text) Then
            lvCSVImportFieldMappings.Items.Clear()
            cboFolderMetadataField.Items.Clear()
            WriteLog(bolLog, "Importing using CSV File " & txtCSVImportFile.Text)
            Using csvReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(txtCSVImportFile.Text, System.Text.Encoding.UTF8)
                If cboDelimiterImport.Text <> "" Then
                    strDelimiter = cboDelimiterImport.Text
                End If
                If strDelimiter = "Tab" Then strDelimiter = vbTab
                csvReader.Delimiters = New String() {strDelimiter}
                csvReader.TextFieldType = FileIO.FieldType.Delimited
                ' ReadFields returns Nothing at end of file, so an empty file gives an empty array
                ' and no rows.
                Dim fields As String() = If(csvReader.ReadFields(), New String() {})
                ' With headers, each row shows the header text. Otherwise the rows are numbered by
                ' column position, so a three-column file gives rows "1", "2" and "3".
                If chkFirstRowFieldNames.Checked = True Then
                    For Each fieldname In fields
                        lvItem = lvCSVImportFieldMappings.Items.Add(fieldname)
                        lvItem.SubItems.Add("") 'mapped field
                        lvItem.SubItems.Add("") 'default value - if any value specified, it is used regardless of csv values and is the start folder per db for container import
                        lvItem.SubItems.Add("") 'unique identifier
                        cboFolderMetadataField.Items.Add(fieldname)
                    Next

                Else
                    ' Each numbered row gets the same four columns as header rows, so later
                    ' handlers can index SubItems 1 to 3.
                    For Each fieldname In fields
                        intCount = intCount + 1
                        lvItem = lvCSVImportFieldMappings.Items.Add(intCount.ToString)
                        lvItem.SubItems.Add("")
                        lvItem.SubItems.Add("") 'default value - if any value specified, it is used regardless of csv values and is the start folder per db for container import
                        lvItem.SubItems.Add("") 'unique identifier
                        cboFolderMetadataField.Items.Add(intCount.ToString)
                    Next
                End If
            End Using

        End If


    End Sub

    ''' <summary>
    ''' Toggling the header option re-reads the file so row names switch between headers and column
    ''' numbers, which also clears all mappings.
    ''' </summary>
    Private Sub chkFirstRowFieldNames_CheckStateChanged(sender As Object, e As EventArgs) Handles chkFirstRowFieldNames.CheckStateChanged
        ReadCSVImportFile()
    End Sub

    ''' <summary>
    ''' Rebuilds the field drop-down from scratch on every call, so it always reflects the current
    ''' captions, locale and supervised-import setting.
    ''' </summary>
    Private Sub GetweldaVoFieldNamesForImportCSVMenu()
        Dim tsmItem As ToolStripItem
        Dim clickEventHandler As New System.EventHandler(AddressOf AssignweldaVoField_Click)

        Try
            Me.WeldaVoFieldToolStripMenuItem.DropDownItems.Clear()

            ' Four pseudo-fields come first, each tagged with its own text so the mapping row's
            ' Tag identifies them the same way as real field ids.
            tsmItem = Me.WeldaVoFieldToolStripMenuItem.DropDown.Items.Add("<SKIP>", Nothing, clickEventHandler)
            tsmItem.Tag = "<SKIP>"
            tsmItem = Me.WeldaVoFieldToolStripMenuItem.DropDown.Items.Add("<PATHANDFILENAME>", Nothing, clickEventHandler)
            tsmItem.Tag = "<PATHANDFILENAME>"
            tsmItem = Me.WeldaVoFieldToolStripMenuItem.DropDown.Items.Add("<FILENAME>", Nothing, clickEventHandler)
            tsmItem.Tag = "<FILENAME>"
            tsmItem = Me.WeldaVoFieldToolStripMenuItem.DropDown.Items.Add("<PATH>", Nothing, clickEventHandler)
            tsmItem.Tag = "<PATH>"

            Dim objDesiredItem As Object
            Dim strColumnName As Object

            ' Only captions whose locale matches the current one are used, so each field appears
            ' once with its label in that language.
            For Each objDesiredItem In captions 'lists each language - the values of interest are in the objects of the enabled language
                If objDesiredItem("locale") = locale Then
                    strColumnName = objDesiredItem("id")
                    ' Only this fixed set of field ids is offered. The menu text is the localized
                    ' label and the Tag is the id, which AssignweldaVoField_Click copies to the
                    ' mapping row.
                    If strColumnName = "name" _
                        OrElse strColumnName = "database" _
                        OrElse strColumnName = "author" _
                        OrElse strColumnName = "operator" _
                        OrElse strColumnName = "last_user" _
                        OrElse strColumnName = "type" _
                        OrElse strColumnName = "class" _
                        OrElse strColumnName = "custom1" _
                        OrElse strColumnName = "custom2" _
                        OrElse strColumnName = "custom3" _
                        OrElse strColumnName = "custom4" _
                        OrElse strColumnName = "custom5" _
                        OrElse strColumnName = "custom6" _
                        OrElse strColumnName = "custom7" _
                        OrElse strColumnName = "custom8" _
                        OrElse strColumnName = "custom9" _
                        OrElse strColumnName = "custom10" _
                        OrElse strColumnName = "custom11" _
                        OrElse strColumnName = "custom12" _
                        OrElse strColumnName = "custom13" _
                        OrElse strColumnName = "custom14" _
                        OrElse strColumnName = "custom15" _
                        OrElse strColumnName = "custom16" _
                        OrElse strColumnName = "custom17" _
                        OrElse strColumnName = "custom18" _
                        OrElse strColumnName = "custom19" _
                        OrElse strColumnName = "custom20" _
                        OrElse strColumnName = "custom21" _
                        OrElse strColumnName = "custom22" _
                        OrElse strColumnName = "custom23" _
                        OrElse strColumnName = "custom24" _
                        OrElse strColumnName = "custom25" _
                        OrElse strColumnName = "custom26" _
                        OrElse strColumnName = "custom27" _
                        OrElse strColumnName = "custom28" _
                        OrElse strColumnName = "custom29" _
                        OrElse strColumnName = "custom30" _
                        OrElse strColumnName = "comments" Then
                        tsmItem = Me.WeldaVoFieldToolStripMenuItem.DropDown.Items.Add(objDesiredItem("label"), Nothing, clickEventHandler)
                        tsmItem.Tag = objDesiredItem("id")
                    ElseIf strColumnName = "editdate" OrElse strColumnName = "createdate" Then
                        ' The edit and create dates are mappable only in supervised import mode.
                        If chkSupervisedImport.Checked = True Then
                            tsmItem = Me.WeldaVoFieldToolStripMenuItem.DropDown.Items.Add(objDesiredItem("label"), Nothing, clickEventHandler)
                            tsmItem.Tag = objDesiredItem("id")
                        End If
                    End If

                End If

            Next

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Shared click handler for every entry of the field drop-down; sender is the clicked menu
    ''' item.
    ''' </summary>
    Private Sub AssignweldaVoField_Click(sender As Object, e As EventArgs)
        Dim strText As String = ""
        Try

            If lvCSVImportFieldMappings.SelectedItems.Count > 0 Then
                Dim lvItem As ListViewItem
                Dim lvSubItem As ListViewItem.ListViewSubItem
                ' Only the first selected row is changed.
                lvItem = lvCSVImportFieldMappings.SelectedItems(0)
                strText = lvItem.Text

                ' Column 1 shows the field label, and the row's Tag keeps the field id that the
                ' import uses.
                lvSubItem = lvItem.SubItems.Item(1)
                lvSubItem.Text = sender.text
                lvItem.Tag = sender.tag

                ' Assigning a field clears the row's default value and its ID or Version marker.
                ' This assumes the row has four columns, as rows built by ReadCSVImportFile do.
                lvSubItem = lvItem.SubItems.Item(2)
                lvSubItem.Text = ""

                lvSubItem = lvItem.SubItems.Item(3)
                lvSubItem.Text = ""

            End If

        Catch ex As Exception
        End Try
    End Sub

    Private Sub ClearMappingToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ClearMappingToolStripMenuItem.Click
        Try
            If lvCSVImportFieldMappings.SelectedItems.Count > 0 Then
                Dim lvItem As ListViewItem
                Dim lvSubItem As ListViewItem.ListViewSubItem
                lvItem = lvCSVImportFieldMappings.SelectedItems(0)
                ' What gets cleared depends on how many columns the row has.
                Select Case lvItem.SubItems.Count
                    Case 1
                        lvSubItem = lvItem.SubItems.Item(1)
                        lvSubItem.Text = ""
                        lvItem.Tag = sender.tag 'mapped field tag (value) is blank
                        lvSubItem = lvItem.SubItems.Add("") 'mapped database field name is blank

                    Case 2
                        lvSubItem = lvItem.SubItems.Item(1)
                        lvSubItem.Text = ""
                        lvItem.Tag = sender.tag 'mapped field tag (value) is blank
                        lvSubItem = lvItem.SubItems.Add("") 'mapped database field name is blank

                    ' Three columns: the mapped field, its Tag and the default value are cleared.
                    Case 3
                        lvSubItem = lvItem.SubItems.Item(1)
                        lvSubItem.Text = ""
                        lvItem.Tag = "" 'mapped field tag (value) is blank
                        lvSubItem = lvItem.SubItems.Item(2)
                        lvSubItem.Text = "" 'mapped database field name is blank

                    ' Four columns, as rows built by ReadCSVImportFile have: the mapped field,
                    ' Tag, default value and identifier marker are all cleared.
                    Case 4

                        lvSubItem = lvItem.SubItems.Item(1)
                        lvSubItem.Text = "" 'clear database field name
                        lvItem.Tag = "" 'clear database field tag
                        lvSubItem = lvItem.SubItems.Item(2)
                        lvSubItem.Text = "" 'clear default field value
                        lvSubItem = lvItem.SubItems.Item(3)
                        lvSubItem.Text = "" 'clear unique identifier

                End Select
            End If

        Catch ex As Exception
        End Try
    End Sub

    Private Sub ctmImportCSVFieldMappings_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ctmImportCSVFieldMappings.Opening
        ' The drop-down is rebuilt before the menu shows, so a change to the supervised-import
        ' checkbox takes effect on the next right click.
        GetweldaVoFieldNamesForImportCSVMenu()

        ' Version importing is offered only in supervised import mode.
        If chkSupervisedImport.Checked = True Then
            VersionImportingToolStripMenuItem.Enabled = True
        Else
            VersionImportingToolStripMenuItem.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Marks the selected row as the unique identifier, so that at most one row carries "ID".
    ''' </summary>
    Private Sub SetUniqueIdentifierFieldToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SetUniqueIdentifierFieldToolStripMenuItem.Click
        Dim lvItem As ListViewItem

        Try
            If lvCSVImportFieldMappings.SelectedItems.Count > 0 Then

                ' Every row is padded to four columns first, so column 3 can be indexed, and any
                ' earlier "ID" marker is removed.
                For Each lvItem In lvCSVImportFieldMappings.Items
                    Do While lvItem.SubItems.Count < 4
                        lvItem.SubItems.Add("")
                    Loop
                    ' Column 3 holds either "ID" or "Version", so marking a Version row as ID
                    ' replaces its Version marker.
                    If lvItem.SubItems(3).Text = "ID" Then
                        lvItem.SubItems(3).Text = ""
                    End If
                Next

                ' The marker goes in both the Text and the Tag of column 3.
                lvItem = lvCSVImportFieldMappings.SelectedItems(0)
                lvItem.SubItems(3).Text = "ID"
                lvItem.SubItems(3).Tag = "ID"

            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Works the same way as the unique-identifier handler, but for the "Version" marker, so at
    ''' most one row carries "Version".
    ''' </summary>
    Private Sub SetVersionFieldToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SetVersionFieldToolStripMenuItem.Click
        Dim lvItem As ListViewItem

        Try
            If lvCSVImportFieldMappings.SelectedItems.Count > 0 Then

                For Each lvItem In lvCSVImportFieldMappings.Items
                    Do While lvItem.SubItems.Count < 4
                        lvItem.SubItems.Add("")
                    Loop
                    ' Only "Version" markers are cleared here, so an "ID" row elsewhere keeps its
                    ' marker.
                    If lvItem.SubItems(3).Text = "Version" Then
                        lvItem.SubItems(3).Text = ""
                    End If
                Next

                lvItem = lvCSVImportFieldMappings.SelectedItems(0)
                lvItem.SubItems(3).Text = "Version"
                lvItem.SubItems(3).Tag = "Version"

            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The default value is stored in column 2, in both its Text and its Tag.
    ''' </summary>
    Private Sub SetDefaultValueToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SetDefaultValueToolStripMenuItem.Click
        Dim strText As String = ""
        Try

            If lvCSVImportFieldMappings.SelectedItems.Count > 0 Then

                Dim lvItem As ListViewItem
                Dim lvSubItem As ListViewItem.ListViewSubItem
                lvItem = lvCSVImportFieldMappings.SelectedItems(0)

                lvSubItem = lvItem.SubItems(2)
                ' The prompt starts with the current value. InputBox returns "" on Cancel, so
                ' cancelling clears the default.
                strText = InputBox("Enter default value: ", , lvSubItem.Text)
                lvSubItem.Text = strText
                lvSubItem.Tag = strText

            End If

        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Settings Tab Event Procedures"

#End Region

#End Region

End Class
