' Builds a tree of library containers from REST responses and, on a click, turns import menu items
' on or off from the permissions the server reports for that node. ExpandNode picks an endpoint
' from the node's ImageKey and calls RestCall. For each returned item it adds a child node: the
' Tag holds the item id and the ImageKey records its kind. Later ExpandNode calls and
' tvMyMatters_NodeMouseClick both branch on that ImageKey, so the two must agree on its strings.
' Option Compare Text makes string comparisons in this file case-insensitive, including the Select
' Case tests on keys and JSON values.
Option Compare Text

Imports iwshell_lib
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web
Imports iwpicker_lib
Imports Microsoft.WindowsAPICodePack.Shell
Imports weldaVo.Work.Tools.WClientData
Imports weldaVo.Work.Tools.WPickerData
Imports System.Diagnostics.Eventing.Reader
Imports System.Security
Imports System.Data.SqlClient

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills one tree level from a single REST call and, when expandsubfolders is True, recurses
    ''' depth-first through the whole subtree, one call per container. Any exception is logged and
    ''' swallowed, so nodes added before the failure stay in the tree and the caller sees no error.
    ''' </summary>
    Private Sub ExpandNode(ByVal folderid As String, ByVal node As TreeNode, ByVal expandsubfolders As Boolean)
        Dim urlpath As String
        Dim httpbody As String = ""
        Dim objResult As Object
        Dim curNode As TreeNode
        ' The library id is the text before the first "!" in the id, so "LIB!123" gives "LIB"; an
        ' id without "!" is used whole.
        Dim libraryid As String = folderid.Split("!")(0)
        Try
            Select Case node.ImageKey
                Case "subscription"
                    ' Unlike the other branches, this one uses the form-level libraryid, takes the
                    ' user id from the node's Tag and sends no total=true.
                    urlpath = "/libraries/" + Me.libraryid + "/users/" + node.Tag + "/my-matters/children?limit=" + txtNonDocItemLimit.Text.ToString()
                    objResult = RestCall(urlpath, "Get", httpbody)
                Case "workspace"
                    urlpath = "/libraries/" & libraryid & "/workspaces/" & folderid & "/children?total=true&limit=" & txtNonDocItemLimit.Text.ToString()
                    objResult = RestCall(urlpath, "Get", httpbody)
                Case "tab"
                    urlpath = "/libraries/" & libraryid & "/tabs/" & folderid & "/children?total=true&limit=" & txtNonDocItemLimit.Text.ToString()
                    objResult = RestCall(urlpath, "Get", httpbody)
                Case "category"
                    ' Category children are read through the form-level userid, not through the
                    ' node's own Tag.
                    urlpath = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/categories/" & folderid & "/children?total=true&limit=" & txtNonDocItemLimit.Text.ToString()
                    objResult = RestCall(urlpath, "Get", httpbody)
                ' Every other ImageKey, including "folder", "searchfolder" and a node with no key,
                ' goes to the POST browse endpoint. The requested folder profile fields supply the
                ' wstype, folder_type and has_subfolders values that the loop below reads.
                Case Else
                    ' bShowdocs only changes the filters: when it is False, emails, documents and
                    ' shortcuts are excluded, so only folders come back.
                    If (bShowdocs) Then
                        urlpath = "/libraries/" & libraryid & "/folders/" & folderid & "/children/browse"
                        ' The JSON is built by concatenation, and the limit text goes in unquoted,
                        ' so it must be a number for the body to be valid JSON; "50" gives
                        ' {"limit":50,...}.
                        httpbody = "{""limit"":" & txtNonDocItemLimit.Text.ToString() & ",""profile_fields"":{""folder"":[""owner"",""owner_description"",""database"",""id"",""name"",""wstype"",""folder_type"",""has_documents"",""has_subfolders""]},"
                        httpbody += """timezone_offset"":0,"
                        httpbody += """filters"":{""exclude_emails"":false,""exclude_docs"":false,""exclude_shortcuts"":false,""include_folders"":true}}"
                    Else
                        urlpath = "/libraries/" & libraryid & "/folders/" & folderid & "/children/browse"
                        httpbody = "{""limit"":" & txtNonDocItemLimit.Text.ToString() & ",""profile_fields"":{""folder"":[""owner"",""owner_description"",""database"",""id"",""name"",""wstype"",""folder_type"",""has_documents"",""has_subfolders""]},"
                        httpbody += """timezone_offset"":0,"
                        httpbody += """filters"":{""exclude_emails"":true,""exclude_docs"":true,""exclude_shortcuts"":true,""include_folders"":true}}"
                    End If
                    objResult = RestCall(urlpath, "POST", httpbody)
            End Select

            ' objResult is late-bound and only its "data" entry is read; a Nothing result or one
            ' without "data" adds no nodes.
            If Not objResult Is Nothing Then
                If objResult.containskey("data") Then
                    For Each dataitem In objResult("data")
                        ' Items whose wstype is not folder, workspace or workspace_shortcut fall
                        ' through to the empty Case Else, so no node is created for them.
                        Select Case dataitem("wstype")
                            Case "folder"
                                ' folder_type decides the ImageKey, and "regular" becomes
                                ' "folder", which is the key the click handler tests. A
                                ' folder_type not listed here adds no node at all.
                                Select Case dataitem("folder_type")
                                    Case "category"
                                        curNode = node.Nodes.Add(dataitem("name"))
                                        curNode.Tag = dataitem("id")
                                        curNode.ImageKey = "category"
                                        curNode.SelectedImageKey = "category"
                                        If expandsubfolders Then
                                            ' has_subfolders skips the REST call for leaf folders;
                                            ' workspaces below are recursed into without this
                                            ' check.
                                            If dataitem("has_subfolders") Then
                                                ExpandNode(dataitem("id"), curNode, expandsubfolders)
                                            End If
                                        End If
                                    Case "regular"
                                        curNode = node.Nodes.Add(dataitem("name"))
                                        curNode.Tag = dataitem("id")
                                        curNode.ImageKey = "folder"
                                        curNode.SelectedImageKey = "folder"
                                        If expandsubfolders Then
                                            If dataitem("has_subfolders") Then
                                                ExpandNode(dataitem("id"), curNode, expandsubfolders)
                                            End If
                                        End If
                                    ' Search folders get a node but are never expanded, even when
                                    ' expandsubfolders is True.
                                    Case "search"
                                        curNode = node.Nodes.Add(dataitem("name"))
                                        curNode.Tag = dataitem("id")
                                        curNode.ImageKey = "searchfolder"
                                        curNode.SelectedImageKey = "searchfolder"
                                    Case "tab"
                                        curNode = node.Nodes.Add(dataitem("name"))
                                        curNode.Tag = dataitem("id")
                                        curNode.ImageKey = "tab"
                                        curNode.SelectedImageKey = "tab"
                                        If expandsubfolders Then
                                            If dataitem("has_subfolders") Then
                                                ExpandNode(dataitem("id"), curNode, expandsubfolders)
                                            End If
                                        End If
                                End Select
                            Case "workspace"
                                curNode = node.Nodes.Add(dataitem("name"))
                                curNode.Tag = dataitem("id")
                                curNode.ImageKey = "workspace"
                                curNode.SelectedImageKey = "workspace"
                                If expandsubfolders Then
                                    ' A workspace is expanded whenever expandsubfolders is True,
                                    ' with no has_subfolders check, so this costs one request per
                                    ' workspace.
                                    ExpandNode(dataitem("id"), curNode, expandsubfolders)
                                End If
                            Case "workspace_shortcut"
                                curNode = node.Nodes.Add(dataitem("name"))
                                ' A shortcut's Tag prefers the target's id, so expanding or
                                ' clicking it acts on the workspace it points to. If neither key
                                ' is present, Tag stays Nothing.
                                If (dataitem.containskey("target")) Then
                                    curNode.Tag = dataitem("target")("id")
                                ElseIf (dataitem.containskey("id")) Then
                                    curNode.Tag = dataitem("id")
                                End If
                                curNode.ImageKey = "workspace"
                                curNode.SelectedImageKey = "workspace"
                                ' The Nothing check keeps a shortcut with no id from being
                                ' expanded.
                                If expandsubfolders AndAlso curNode.Tag IsNot Nothing Then
                                    ExpandNode(curNode.Tag, curNode, expandsubfolders)
                                End If
                            Case Else

                        End Select
                    Next
                End If
            End If
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            ' If the trace has no ":line " text, IndexOf returns -1 and Substring starts at index
            ' 5 instead.
            Dim stackstring As String = st.ToString().Substring(st.ToString().IndexOf(":line ") + 6)
            stackstring = stackstring.Replace(vbNewLine, "")
            WriteLog(bolLog, "ERROR: in ExpandNode: Line number " & stackstring & " : " & ex.Message)
            WriteExceptionLog("ERROR: in ExpandNode: Line number " & stackstring & " : " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Shows the location picker only when a session exists and is connected. Each selected
    ''' location's name and ID are printed to the debug output.
    ''' </summary>
    Private Sub SelectLocation()
        Try
            If Not session Is Nothing Then
                If (session.Connected = True) Then
                    Dim selectedFolders As New ArrayList
                    Dim locPicker As New weldaVo.Work.Tools.Host.WLocationPicker2(session)
                    If (locPicker.ShowModal() = DialogResult.OK) Then
                        For Each wObj As WObject In locPicker.SelectedLocations
                            Debug.Print(wObj.GetValueByName("name"))
                            Debug.Print(wObj.ID)
                        Next
                    End If
                Else
                End If
            End If
        Catch ex As Exception
            ' Errors are logged without the stack line number, unlike the other handlers here.
            WriteLog(bolLog, "ERROR: in SelectLocation: " & ex.Message)
            WriteExceptionLog("ERROR: in SelectLocation: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the GET response has a "data" object whose entry named by access
    ''' converts to True. A Nothing response, a missing key, a false value or any exception all give
    ''' False.
    ''' </summary>
    Private Function FolderAccessAllowed(url As String, folderid As String, access As String) As Boolean
        Dim result As Object
        Dim libraryid As String = ""
        Dim _allowed As Boolean = False
        Try
            libraryid = folderid.Split("!")(0)
            result = RestCall(url, "GET", "")
            If Not result Is Nothing Then
                If result.containskey("data") Then
                    result = result("data")
                    If result.containskey(access) Then
                        ' The value is converted to Boolean by late binding, so a JSON true passes
                        ' and false fails.
                        If (result(access)) Then
                            _allowed = True
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim stackstring As String = st.ToString().Substring(st.ToString().IndexOf(":line ") + 6)
            stackstring = stackstring.Replace(vbNewLine, "")
            WriteLog(bolLog, "ERROR: in FolderAccessAllowed: Line number " & stackstring & " : " & ex.Message)
            WriteExceptionLog("ERROR: in FolderAccessAllowed: Line number " & stackstring & " : " & ex.Message)
        End Try
        Return _allowed
    End Function

    ''' <summary>
    ''' Sets up the import menu items and import fields for the clicked node from the operations the
    ''' server allows on it.
    ''' </summary>
    Private Sub tvMyMatters_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvMyMatters.NodeMouseClick
        Try
            ' The clicked node is selected first, so that a right-click also makes it the node
            ' that curNode and the import setup act on.
            tvMyMatters.SelectedNode = e.Node
            Dim urlpath As String
            Dim libraryid As String
            Dim curNode As System.Windows.Forms.TreeNode = tvMyMatters.SelectedNode
            ' Tag must hold a string id; its library part is taken the same way ExpandNode does
            ' it.
            libraryid = e.Node.Tag.Split("!")(0)
            Select Case e.Node.ImageKey
                Case "workspace"
                    ' Workspaces are checked through the workspaces operations endpoint; tabs and
                    ' folders go through the folders endpoint.
                    urlpath = "/libraries/" + libraryid + "/workspaces/" + e.Node.Tag + "/operations"
                    ' Workspaces and tabs never allow file import here; only the add_folders
                    ' permission is checked for them.
                    ImportFilesToolStripMenuItem.Enabled = False
                    If FolderAccessAllowed(urlpath, e.Node.Tag, "add_folders") Then
                        ImportFoldersToolStripMenuItem.Enabled = True
                        ImportFromCSVToolStripMenuItem.Enabled = True
                        ImportFromZIPToolStripMenuItem.Enabled = True
                        ImportFromPSTToolStripMenuItem.Enabled = True
                        ' With access granted, the ZIP, PST and CSV setup routines are called with
                        ' the selected node and False.
                        ImportFromZIP(curNode, False)
                        ImportFromPST(curNode, False)
                        ImportfromCSVSetup(curNode, False)
                    Else
                        ImportFoldersToolStripMenuItem.Enabled = False
                        ImportFromCSVToolStripMenuItem.Enabled = False
                        ImportFromZIPToolStripMenuItem.Enabled = False
                        ImportFromPSTToolStripMenuItem.Enabled = False
                        ' Without access, the import location fields are cleared as well as the
                        ' menu items turned off.
                        txtZipRootFolderType.Text = ""
                        txtZipRootImportID.Text = ""
                        lblImportZIPLocation.Text = ""
                        txtPSTRootFolderType.Text = ""
                        txtPSTRootImportID.Text = ""
                        lblImportPSTLocation.Text = ""
                        lblWorkspaceID.Text = ""
                        lblWorkspaceName.Text = ""
                        txtWorkspaceFolder.Text = ""
                    End If
                Case "tab"
                    urlpath = "/libraries/" + libraryid + "/folders/" + e.Node.Tag + "/operations"
                    ImportFilesToolStripMenuItem.Enabled = False
                    If FolderAccessAllowed(urlpath, e.Node.Tag, "add_folders") Then
                        ImportFoldersToolStripMenuItem.Enabled = True
                        ImportFromCSVToolStripMenuItem.Enabled = True
                        ImportFromZIPToolStripMenuItem.Enabled = True
                        ImportFromPSTToolStripMenuItem.Enabled = True
                        ImportFromZIP(curNode, False)
                        ImportFromPST(curNode, False)
                        ImportfromCSVSetup(curNode, False)
                    Else
                        ImportFoldersToolStripMenuItem.Enabled = False
                        ImportFromCSVToolStripMenuItem.Enabled = False
                        ImportFromZIPToolStripMenuItem.Enabled = False
                        ImportFromPSTToolStripMenuItem.Enabled = False
                        txtZipRootFolderType.Text = ""
                        txtZipRootImportID.Text = ""
                        lblImportZIPLocation.Text = ""
                        txtPSTRootFolderType.Text = ""
                        txtPSTRootImportID.Text = ""
                        lblImportPSTLocation.Text = ""
                        lblWorkspaceID.Text = ""
                        lblWorkspaceName.Text = ""
                        txtWorkspaceFolder.Text = ""

                    End If
                Case "folder"
                    urlpath = "/libraries/" + libraryid + "/folders/" + e.Node.Tag + "/operations"
                    ' For folders, add_content controls file import and add_folders controls
                    ' folder import. Each check is a separate REST call to the same URL.
                    If FolderAccessAllowed(urlpath, e.Node.Tag, "add_content") Then
                        ImportFilesToolStripMenuItem.Enabled = True
                        ImportFromZIPToolStripMenuItem.Enabled = True
                        ImportFromPSTToolStripMenuItem.Enabled = True
                        ImportFromCSVToolStripMenuItem.Enabled = True
                        ImportFromZIP(curNode, False)
                        ImportFromPST(curNode, False)
                        ImportfromCSVSetup(curNode, False)
                    Else
                        ImportFilesToolStripMenuItem.Enabled = False
                        ImportFromZIPToolStripMenuItem.Enabled = False
                        ImportFromPSTToolStripMenuItem.Enabled = False
                        ImportFromCSVToolStripMenuItem.Enabled = False
                        txtZipRootFolderType.Text = ""
                        txtZipRootImportID.Text = ""
                        lblImportZIPLocation.Text = ""
                        txtPSTRootFolderType.Text = ""
                        txtPSTRootImportID.Text = ""
                        lblImportPSTLocation.Text = ""
                        lblWorkspaceID.Text = ""
                        lblWorkspaceName.Text = ""
                        txtWorkspaceFolder.Text = ""
                    End If
                    ' This second block sets the ZIP, PST and CSV items again, so its result
                    ' overrides the first. With add_content True and add_folders False, file
                    ' import stays on but ZIP, PST and CSV end disabled with their fields cleared.
                    ' With both True, the setup routines run twice.
                    If FolderAccessAllowed(urlpath, e.Node.Tag, "add_folders") Then
                        ImportFoldersToolStripMenuItem.Enabled = True
                        ImportFromZIPToolStripMenuItem.Enabled = True
                        ImportFromPSTToolStripMenuItem.Enabled = True
                        ImportFromCSVToolStripMenuItem.Enabled = True
                        ImportFromZIP(curNode, False)
                        ImportFromPST(curNode, False)
                        ImportfromCSVSetup(curNode, False)
                    Else
                        ImportFoldersToolStripMenuItem.Enabled = False
                        ImportFromZIPToolStripMenuItem.Enabled = False
                        ImportFromPSTToolStripMenuItem.Enabled = False
                        ImportFromCSVToolStripMenuItem.Enabled = False
                        txtZipRootFolderType.Text = ""
                        txtZipRootImportID.Text = ""
                        lblImportZIPLocation.Text = ""
                        txtPSTRootFolderType.Text = ""
                        txtPSTRootImportID.Text = ""
                        lblImportPSTLocation.Text = ""
                        lblWorkspaceID.Text = ""
                        lblWorkspaceName.Text = ""
                        txtWorkspaceFolder.Text = ""
                    End If
                ' Categories, search folders, subscriptions and any other key turn off every
                ' import item and clear the import fields.
                Case Else
                    ImportFromCSVToolStripMenuItem.Enabled = False
                    ImportFromZIPToolStripMenuItem.Enabled = False
                    ImportFromPSTToolStripMenuItem.Enabled = False
                    ImportFilesToolStripMenuItem.Enabled = False
                    ImportFoldersToolStripMenuItem.Enabled = False
                    txtZipRootFolderType.Text = ""
                    txtZipRootImportID.Text = ""
                    lblImportZIPLocation.Text = ""
                    txtPSTRootFolderType.Text = ""
                    txtPSTRootImportID.Text = ""
                    lblImportPSTLocation.Text = ""
                    lblWorkspaceID.Text = ""
                    lblWorkspaceName.Text = ""
                    txtWorkspaceFolder.Text = ""
            End Select
        Catch ex As Exception
            ' Same line-number extraction as in ExpandNode, logged under the name
            ' TreeNodeMouseClick.
            Dim st As New StackTrace(ex, True)
            Dim stackstring As String = st.ToString().Substring(st.ToString().IndexOf(":line ") + 6)
            stackstring = stackstring.Replace(vbNewLine, "")
            WriteLog(bolLog, "ERROR: in TreeNodeMouseClick: Line number " & stackstring & " : " & ex.Message)
            WriteExceptionLog("ERROR: in TreeNodeMouseClick: Line number " & stackstring & " : " & ex.Message)
        End Try
    End Sub

End Class
