' Builds the matter tree in tvMyMatters from REST responses, and checks the user's library access
' and NRTADMIN group membership. ShowWorkspaceTree creates four fixed root nodes. It passes each
' one, with a REST path, to showNodes, which fetches the items, filters them through
' DoesUserHaveAccessToDatabase and adds child nodes, handing folders on to ExpandNode. showNodes
' reads the response according to each root's Name, so the root keys and those tests must change
' together. Every method catches and logs its own exceptions, using a line number taken from the
' stack trace. Option Compare Text makes the = and Select Case string tests here ignore case.
Option Compare Text

Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Http
Imports System.Net.Http.Headers

Imports IWInterfaces
Imports System.Collections.Generic
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.Environment
Imports SharpCompress.Archives
Imports SharpCompress.Common

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub ShowWorkspaceTree()

        Try
            Me.tvMyMatters.Nodes.Clear()
            Me.Cursor = Cursors.WaitCursor

            tvMyMatters.Nodes.Clear()
            tvMyMatters.ImageList = ImageList1
            Dim parentnode As TreeNode
            Dim subscriptionsnode As TreeNode
            Dim recentmattersnode As TreeNode
            Dim myfavoritesnode As TreeNode

            ' showNodes tests each root's Name key to choose the JSON path. The Tag and image key
            ' reuse the same string, so ImageList1 needs an image under each key.
            parentnode = tvMyMatters.Nodes.Add("mymatters", "My Matters")
            parentnode.Tag = "mymatters"
            parentnode.ImageKey = "mymatters"
            parentnode.SelectedImageKey = "mymatters"

            subscriptionsnode = tvMyMatters.Nodes.Add("subscriptions", "Subscriptions")
            subscriptionsnode.Tag = "subscriptions"
            subscriptionsnode.ImageKey = "subscriptions"
            subscriptionsnode.SelectedImageKey = "subscriptions"

            recentmattersnode = tvMyMatters.Nodes.Add("recentmatters", "Recent Matters")
            recentmattersnode.ImageKey = "recentmatters"
            recentmattersnode.Tag = "recentmatters"
            recentmattersnode.SelectedImageKey = "recentmatters"

            myfavoritesnode = tvMyMatters.Nodes.Add("myfavorites", "My Favorites")
            myfavoritesnode.ImageKey = "myfavorites"
            myfavoritesnode.Tag = "myfavorites"
            myfavoritesnode.SelectedImageKey = "myfavorites"

            Dim url As String
            'My Matters
            url = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/children" & "?limit=" + txtNonDocItemLimit.Text.ToString()
            showNodes(parentnode, url, userid)
            'Subscriptions
            url = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/subscriptions"
            showNodes(subscriptionsnode, url, userid)
            'Recent Matters
            url = "/libraries/" & libraryid & "/recent-workspaces" & "?limit=" + txtNonDocItemLimit.Text.ToString()
            showNodes(recentmattersnode, url, userid)
            'My Favorites
            url = "/libraries/" & libraryid & "/my-favorites/children" & "?limit=" + txtNonDocItemLimit.Text.ToString()
            showNodes(myfavoritesnode, url, userid)
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim linenumber As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            linenumber = linenumber.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in ShowWorkspaceTree: Line number " & linenumber & " : " & ex.Message)
            WriteExceptionLog("ERROR: in ShowWorkspaceTree: Line number " & linenumber & " : " & ex.Message)
        End Try
        ' This line sits after the Try, and the Catch does not rethrow, so the default cursor
        ' returns whether the build succeeded or failed.
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Adds one child node per returned item under parentnode and sets its label, Tag and image
    ''' from the item's wstype. A Nothing response, or one without a "data" key, adds nothing.
    ''' </summary>
    Private Sub showNodes(ByVal parentnode As TreeNode, url As String, mmuser As String)

        Dim jResults
        Dim node As TreeNode
        Dim database As String = ""

        Try
            jResults = RestCall(url, "GET", "")
            If jResults Is Nothing Then
            ElseIf jResults.containskey("data") Then
                If parentnode.Name = "mymatters" OrElse parentnode.Name = "myfavorites" OrElse parentnode.Name = "subscriptions" Then
                    jResults = jResults("data")
                ElseIf parentnode.Name = "recentmatters" Then
                    ' Recent workspaces nest their list one level deeper, under data.results.
                    jResults = jResults("data")("results")
                End If
                For Each folder In jResults
                    ' Shortcuts carry their database on the target object; all other items carry
                    ' it directly.
                    If folder("wstype") = "workspace_shortcut" Then
                        database = folder("target")("database")
                    Else
                        database = folder("database")
                    End If

                    ' Makes one /libraries request per item, so a list of N items costs N extra
                    ' calls. Items whose database matches no library id are skipped silently.
                    If DoesUserHaveAccessToDatabase(database) Then
                        If folder("wstype") = "my_matters_subscription" Then
                            ' Subscription entries refer to a user rather than a workspace, so
                            ' they are labelled with full_name and tagged with the user id. Every
                            ' other type is labelled with name and tagged with its id.
                            node = parentnode.Nodes.Add(folder("full_name"))
                            node.Tag = folder("userid")
                        Else
                            node = parentnode.Nodes.Add(folder("name"))
                            node.Tag = folder("id")
                        End If
                        Select Case folder("wstype")
                            Case "my_matters_subscription"
                                node.ImageKey = "subscription"
                                node.SelectedImageKey = "subscription"
                            Case "folder"
                                Select Case folder("folder_type")
                                    Case "category"
                                        node.ImageKey = "category"
                                        node.SelectedImageKey = "category"
                                        ' Category nodes get the form's userid field as their
                                        ' Name, not the mmuser argument.
                                        node.Name = userid
                                        ' Category and regular folders are filled at once through
                                        ' ExpandNode; search folders are left without children.
                                        ExpandNode(folder("id"), node, False)
                                    Case "regular"
                                        node.ImageKey = "folder"
                                        node.SelectedImageKey = "folder"
                                        ExpandNode(folder("id"), node, False)
                                    Case "search"
                                        node.ImageKey = "searchfolder"
                                        node.SelectedImageKey = "searchfolder"
                                End Select
                            Case "folder_shortcut"
                                node.ImageKey = "folder"
                                node.SelectedImageKey = "folder"
                                ' Shortcut nodes have their Tag replaced with the target's id, so
                                ' later actions on the node use the target.
                                node.Tag = folder("target")("id")
                            Case "workspace"
                                node.ImageKey = "workspace"
                                node.SelectedImageKey = "workspace"
                            Case "workspace_shortcut"
                                node.ImageKey = "workspace"
                                node.SelectedImageKey = "workspace"
                                node.Tag = folder("target")("id")
                        End Select
                    End If
                    ' Pumps the message loop after each item so the form repaints during long
                    ' lists; other UI events can also run while the tree is being built.
                    Application.DoEvents()
                Next
            End If

        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim linenumber As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            linenumber = linenumber.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in ShowNodes: Line number " & linenumber & " : " & ex.Message)
            WriteExceptionLog("ERROR: in ShowNodes: Line number " & linenumber & " : " & ex.Message)
        End Try
    End Sub

    Private Function IsNRTADMINMember(user As String) As Boolean
        Dim userrole
        Dim url As String = "/libraries"
        ' This call is outside both Try blocks, so a failure here reaches the caller.
        Dim libs = RestCall(url, "GET", "")
        Dim ismember As Boolean = False
        Dim group
        Dim role

        Try
            'get the NRTADMIN view and save on variable
            NRTADMINView = New Dictionary(Of String, String)

            ' NRTADMINView is rebuilt on every call, mapping each role's database to its
            ' document_view value; libraries where the user has no role are skipped. A repeated
            ' database key makes Add throw, which ends the loop and leaves a partial map.
            For Each [lib] In libs("data")
                url = "/libraries/" + [lib]("id") + "/users/" + user + "/role"
                userrole = RestCall(url, "Get", "")
                If Not userrole Is Nothing Then
                    url = "/libraries/" + [lib]("id") + "/roles/" + userrole("role_alias")
                    role = RestCall(url, "Get", "")
                    If Not role Is Nothing Then
                        role = role("data")
                        NRTADMINView.Add(role("database"), role("m2_bits")("document_view"))
                        WriteLog(bolLog, "View role settings: " + role("database") + "=" + role("m2_bits")("document_view").ToString)
                    End If
                End If
            Next
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim linenumber As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            linenumber = linenumber.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in IsNRTAdminMember getting NRTADMINView settings: Line number " & linenumber & " : " & ex.Message)
            WriteExceptionLog("ERROR: in IsNRTAdminMember getting NRTADMINView settings: Line number " & linenumber & " : " & ex.Message)
        End Try

        Try
            ' Starts True and becomes False at the first library whose NRTADMIN group query
            ' returns an empty data list, so the user must belong to the group in every library.
            ' With no libraries, the result stays True.
            ismember = True
            For Each library In libs("data")
                url = "/libraries/" + library("id") + "/users/" + user + "/groups?alias=NRTADMIN"
                group = RestCall(url, "Get", "")
                If group("data").length = 0 Then
                    ismember = False
                    If chkDebug.Checked Then
                        WriteLog(True, "DEBUG: Not a member of NRTADMIN group in database " + library("id"))
                    End If
                    Exit For
                End If
            Next
        Catch ex As Exception
            ' Any failure, including a Nothing response, counts as not a member.
            ismember = False
            Dim st As New StackTrace(ex, True)
            Dim linenumber As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            linenumber = linenumber.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in IsNRTAdminMember checking NRTADMIN group membership: Line number " & linenumber & " : " & ex.Message)
            WriteExceptionLog("ERROR: in IsNRTAdminMember checking NRTADMIN group membership: Line number " & linenumber & " : " & ex.Message)
        End Try
        Return ismember
    End Function

    ''' <summary>
    ''' Compares folderdb, ignoring case, with the id of each library that /libraries returns; for
    ''' example, "Active" matches an id of "ACTIVE". Any exception, such as a null folderdb or a
    ''' failed call, leaves the result False.
    ''' </summary>
    Private Function DoesUserHaveAccessToDatabase(folderdb As String) As Boolean
        Dim hasaccess As Boolean

        Dim jlibResults
        Try
            hasaccess = False

            Dim url As String = "/libraries"
            jlibResults = RestCall(url, "GET", "")
            For Each library In jlibResults("data")
                If library("id").ToString.ToLower = folderdb.ToLower() Then
                    hasaccess = True
                    Exit For
                End If
            Next

        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim linenumber As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            linenumber = linenumber.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in DoesUserHaveAccessToDatabase: Line number " & linenumber & " : " & ex.Message)
            WriteExceptionLog("ERROR: in DoesUserHaveAccessToDatabase: Line number " & linenumber & " : " & ex.Message)
        End Try

        Return hasaccess
    End Function

End Class
