' Exports one repository container (workspace, folder, category, search folder, tab or shortcut)
' to disk, then walks its children through REST calls and calls itself for each sub-container. The
' output directory comes from the export-type combo box and the long-path rule. ExportDocs writes
' the documents, and its per-folder counters feed shared run-wide and per-workspace totals.
' Form-level state is shared across the recursion: bolProcessing stops the walk, exportedfolders
' keeps each workspace to one export per run, and the report file is built as nested lists that a
' workspace call opens and closes. Option Compare Text makes the = and Select Case type
' comparisons case-insensitive, and Option Strict Off allows the late-bound access to resultObj
' and subItem.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Microsoft.WindowsAPICodePack.Shell

Partial Public Class Form1
	Inherits System.Windows.Forms.Form
	''' <summary>
	''' exportpath is the parent's output directory and wsrootpath is the enclosing workspace's
	''' output directory. hasdocs decides whether ExportDocs runs at all, so False exports no
	''' documents from this container. Recursive calls pass the current savepath as the child's
	''' exportpath, so in the default export type the disk tree mirrors the repository tree.
	''' </summary>
	Private Sub ExportFolder(ByVal folderid As String, ByVal foldername As String, ByVal exportpath As String, ByVal wsrootpath As String, ByVal isworkspace As Boolean, ByVal hasdocs As Boolean, ByVal foldertype As String)
		Dim resultObj As Object
		Dim subItem As Object
		Dim repositoryid As String
		Dim url As String
		Dim parentfolderpath As String
		Dim savepath As String
		Dim bolExport As Boolean
		Dim ExportItem As ListViewItem
		Dim intExtraFileNameCount As Integer
		Dim intExportedDocsCount As Integer
		Dim intFailedExportDocsCount As Integer
		Dim intDuplicateDocsCount As Integer
		Dim strExceptionFileName As String
		Dim strExportType As String
		Dim bolIsLongFolderPath As Boolean

		Try

			'20180518 - logging changes
			'now just getting the name of the folder and appending it to exportpath
			savepath = exportpath & "\" & CheckName(foldername)
			bolExport = True
			intExtraFileNameCount = 0
			intExportedDocsCount = 0
			intFailedExportDocsCount = 0
			intDuplicateDocsCount = 0
			parentfolderpath = ""

			'20230228 - flat file export options
			strExportType = cbExportType.Text
			' Flat File replaces the target with the root export box, so every container at any
			' depth writes into that one directory.
			If strExportType = "Flat File (No Folders)" Then
				'just export everything to the root path, regardless of if it is a workspace or folder
				savepath = txtExportTo.Text
			ElseIf strExportType = "Workspace Flat File (Folder for each workspace)" Then
				'a exported workspaces should be exported to there own folders otherwise inside the workspace folders
				If foldertype = "workspace" Then
					'check if the workspace is already at the root, if it is then don't modify the savepath
					If savepath.EndsWith("\" & CheckName(foldername)) Then
						'if savepath already ends with foldername, then we don't need to do anything
						savepath = savepath
					Else
						If savepath.EndsWith("\") Then
							savepath = savepath & foldername
						Else
							savepath = savepath & "\" & foldername
						End If
					End If
				Else
					' A non-workspace container writes into its workspace's directory, which is
					' how this mode flattens the folders under each workspace.
					savepath = wsrootpath
				End If
			End If

			' When bolProcessing has been cleared, the call does nothing; a call with an empty
			' folderid is skipped too.
			If bolProcessing = True Then
				'20230713 - not all folders have doc counts, so don't try to process them
				If folderid <> "" Then
					' Each branch only sets parentfolderpath and writes log and progress lines.
					' Workspaces use their own name instead of GetFolderPath and also open a new
					' nested list in the report.
					Select Case foldertype
						Case "category"
							parentfolderpath = GetFolderPath(folderid)
							WriteLog(bolLog, "--------------------------------------------------")
							WriteLog(bolLog, "Processing category " & folderid & " - " & parentfolderpath)
							ExportItem = lvProgress.Items.Add("Processing category " & parentfolderpath)
							ExportItem.ForeColor = Color.DarkOrange
							ExportItem.EnsureVisible()
						Case "folder", "regular"
							WriteLog(bolLog, "--------------------------------------------------")
							parentfolderpath = GetFolderPath(folderid)
							WriteLog(bolLog, "Processing folder " & folderid & " - " & parentfolderpath)
							ExportItem = lvProgress.Items.Add("Processing folder " & parentfolderpath)
							ExportItem.ForeColor = Color.DarkGreen
							ExportItem.EnsureVisible()
						Case "searchfolder", "search"
							WriteLog(bolLog, "--------------------------------------------------")
							parentfolderpath = GetFolderPath(folderid)
							If chkSkipSearchFolders.Checked = True Then
								WriteLog(bolLog, "Skipping search folder " & folderid & " - " & parentfolderpath)
								ExportItem = lvProgress.Items.Add("Skipping search folder " & parentfolderpath)
								ExportItem.ForeColor = Color.DarkGreen
								ExportItem.EnsureVisible()
							Else
								WriteLog(bolLog, "--------------------------------------------------")
								WriteLog(bolLog, "Processing search folder " & folderid & " - " & parentfolderpath)
								ExportItem = lvProgress.Items.Add("Processing search folder " & parentfolderpath)
								ExportItem.ForeColor = Color.DarkGreen
								ExportItem.EnsureVisible()
							End If
						Case "folder_shortcut"
							WriteLog(bolLog, "--------------------------------------------------")
							parentfolderpath = GetFolderPath(folderid)
							WriteLog(bolLog, "Processing my favorites folder " & folderid & " - " & parentfolderpath)
							ExportItem = lvProgress.Items.Add("Processing my favorites folder " & parentfolderpath)
							ExportItem.ForeColor = Color.DarkGreen
							ExportItem.EnsureVisible()
						Case "workspace"
							'reset workspace totals
							workspaceexporteddocs = 0
							workspacefailedexporteddocs = 0
							workspaceduplicatedocs = 0
							parentfolderpath = foldername
							WriteLog(bolLog, "==================================================")
							WriteLog(bolLog, "Processing workspace " & folderid & " - " & parentfolderpath)
							ExportItem = lvProgress.Items.Add("Processing workspace " & parentfolderpath)
							ExportItem.ForeColor = Color.DarkBlue
							ExportItem.EnsureVisible()
							WriteReportRow(reportfilename, AllowedLevelValues.OpenList, "💼 " & parentfolderpath, "")
						Case "workspace_shortcut"
							'reset workspace totals
							workspaceexporteddocs = 0
							workspacefailedexporteddocs = 0
							workspaceduplicatedocs = 0
							parentfolderpath = foldername
							WriteLog(bolLog, "==================================================")
							WriteLog(bolLog, "Processing workspace " & folderid & " - " & parentfolderpath)
							ExportItem = lvProgress.Items.Add("Processing workspace " & parentfolderpath)
							ExportItem.ForeColor = Color.DarkBlue
							ExportItem.EnsureVisible()
							WriteReportRow(reportfilename, AllowedLevelValues.OpenList, "💼 " & parentfolderpath, "")
						Case "tab"
							WriteLog(bolLog, "--------------------------------------------------")
							parentfolderpath = GetFolderPath(folderid)
							WriteLog(bolLog, "Processing tab " & folderid & " - " & parentfolderpath)
							ExportItem = lvProgress.Items.Add("Processing tab " & parentfolderpath)
							ExportItem.ForeColor = Color.Blue
							ExportItem.EnsureVisible()
						Case Else
							WriteLog(bolLog, "WARNING: Unknown folder type " & foldertype)
							' An unrecognised type shows a blocking message box with the type and
							' then carries on; later it gets an empty url, so its children are not
							' walked.
							MsgBox(foldertype)
					End Select
					' Lets the form repaint the progress list and handle pending events while the
					' export runs on the UI thread.
					System.Windows.Forms.Application.DoEvents()

					' exportedfolders keeps workspace IDs for the rest of the run. A workspace
					' reached a second time, such as through a shortcut to an already exported
					' workspace, returns here before any folder or document work, although its log
					' line and report row above are already written.
					If isworkspace = True Then
						workspacesize = 0
						If exportedfolders.Contains(folderid) = True Then
							WriteLog(bolLog, "Workspace already exported")
							ExportItem = lvProgress.Items.Add("Workspace already exported")
							ExportItem.ForeColor = Color.DarkBlue
							ExportItem.EnsureVisible()
							Exit Sub
						Else
							exportedfolders.Add(folderid)
						End If
					End If

					'if this is a workspace, then reset the wsrootpath and exportedwsdocs collections
					If isworkspace = True Then
						' From here on, wsrootpath is this workspace's own directory, which the
						' Workspace Flat File mode, the Extra folder and the Orphan folder all
						' build on; exportedwsdocs is emptied so it starts fresh for this
						' workspace.
						wsrootpath = savepath
						exportedwsdocs.Clear()
					End If

					' The repository ID is the part of folderid before the first "!", so
					' "LIB1!1234" gives "LIB1". An ID without "!" makes Substring throw, and the
					' Catch at the end logs it.
					repositoryid = folderid.Substring(0, folderid.IndexOf("!"))

					'20240125 - skip empty folders
					If foldertype = "searchfolder" Or foldertype = "search" Then
						'search folders always have at least one 7 search criteria defaults
						If chkSkipSearchFolders.Checked = True Then
							bolExport = False
							WriteLog(bolLog, "Skipping search folder")
						Else
							bolExport = True
						End If
					Else
						'all other folders can be checked for empty
						If chkSkipEmptyFolders.Checked = True Then
							'soft categories don't return doc counts, so need to use different method to count their contents
							If foldertype = "category" Then
								' Categories are checked through their children list instead of a
								' document count, and an empty data array marks them to be
								' skipped.
								url = "/libraries/" & repositoryid & "/users/" & userid & "/my-matters/categories/" & folderid & "/children"
								resultObj = RestCall(url, "GET", "")
								If resultObj Is Nothing = False Then
									resultObj = resultObj("data")
									If resultObj.length = 0 Then
										bolExport = False
										WriteLog(bolLog, "Skipping empty folder")
									End If
								End If
							Else
								'other folder types can use document counts
								url = "/libraries/" & repositoryid & "/documents?total=true&results=true&container_id=" & folderid
								' Other types ask the documents query for results in this
								' container, and an empty results array marks the folder as empty.
								' If the call returns Nothing, the folder is still exported.
								resultObj = RestCall(url, "GET", "")
								If resultObj Is Nothing = False Then
									resultObj = resultObj("data")
									resultObj = resultObj("results")
									If resultObj.length = 0 Then
										bolExport = False
										WriteLog(bolLog, "Skipping empty folder")
									End If
								End If
							End If
						End If
					End If


					' A skipped container creates no directory, exports no documents and is not
					' walked into, but a workspace still reaches its summary below.
					If bolExport = True Then
						'check path length
						If chkUseLongFilePaths.Checked = True Then
							bolIsLongFolderPath = False
						Else
							' Without the long-path option, targets over 240 characters are
							' redirected to an Extra folder under the workspace root. For example,
							' a 250-character path inside workspace "C:\Out\WS" sends its
							' documents to "C:\Out\WS\Extra".
							If Len(savepath) > 240 Then
								' A workspace's own path is the long one, so its Extra folder goes
								' beside it, in the folder it would have been created in.
								If isworkspace = True Then wsrootpath = exportpath
								WriteLog(bolLog, "Long folder name detected : " & savepath)
								WriteLog(bolLog, "Exporting docs to : " & wsrootpath & "\Extra")
								Try
									bolIsLongFolderPath = True
									savepath = wsrootpath & "\Extra"
								Catch ex As Exception
									WriteLog(bolLog, "ERROR: Trying to set Extra path " & ex.Message)
									WriteException("ERROR: Trying to set Extra path " & ex.Message, Nothing, Nothing)
								End Try
							Else
								bolIsLongFolderPath = False
							End If
						End If

						' A bolJustSize run only counts, so no directories are created. With long
						' paths on, the \\?\ prefix lets Windows create directories beyond the
						' normal path length limit.
						If bolJustSize = False Then
							'create folder on disk
							If chkUseLongFilePaths.Checked = True Then
								If System.IO.Directory.Exists("\\?\" & savepath) = False Then
									System.IO.Directory.CreateDirectory("\\?\" & savepath)
								End If
							Else
								If System.IO.Directory.Exists(savepath) = False Then
									System.IO.Directory.CreateDirectory(savepath)
								End If
							End If
						End If

						Dim ExportedFolderNode As TreeNode
						If hasdocs = True Then
							Dim sw As New Stopwatch
							sw.Start()
							' ExportDocs fills the four counters, which start at zero for each
							' call, and they are then added to the totals. Failed exports go only
							' into the workspace total, not a run-wide one.
							ExportDocs(repositoryid, folderid, savepath, intExportedDocsCount, intFailedExportDocsCount, intDuplicateDocsCount, intExtraFileNameCount, foldertype)
							sw.Stop()
							totalexporteddocs += intExportedDocsCount
							totalduplicatedocs += intDuplicateDocsCount
							workspaceexporteddocs += intExportedDocsCount
							workspacefailedexporteddocs += intFailedExportDocsCount
							workspaceduplicatedocs += intDuplicateDocsCount
							If bolJustSize = False Then
								WriteLog(bolLog, "----------------- Folder Summary -----------------")
								If isworkspace = True Then
									' Strips the export root and its separator, so root "C:\Out"
									' and wsrootpath "C:\Out\WS" log "WS".
									WriteLog(bolLog, "Workspace: " & wsrootpath.Substring(txtExportTo.Text.Length + 1))
								End If
								WriteLog(bolLog, "Folder: " & folderid & " - " & parentfolderpath)
								If bolJustSize = False Then
									WriteLog(bolLog, "Number of docs exported: " & intExportedDocsCount.ToString)
									WriteLog(bolLog, "Number of failed exports: " & intFailedExportDocsCount.ToString)
									WriteLog(bolLog, "Number of duplicates: " & intDuplicateDocsCount.ToString)
									WriteLog(bolLog, "Time to export folder (s): " & Math.Round(sw.ElapsedMilliseconds / 1000, 3).ToString)
									If intExportedDocsCount > 0 Then
										' Logged only when some documents were exported; for
										' example, 4500 ms for 3 docs gives 1.5.
										WriteLog(bolLog, "Average export time per doc (s): " & Math.Round(sw.ElapsedMilliseconds / 1000 / intExportedDocsCount, 3).ToString)
									End If
								Else
									WriteLog(bolLog, "Number of docs: " & intExportedDocsCount.ToString)
								End If
								If intFailedExportDocsCount > 0 Then
									' Failed exports add a node to the exceptions list, with the
									' folder's details written as its children.
									strExceptionFileName = GetFolderPath(repositoryid, folderid)
									ExportedFolderNode = WriteException("There are failed exports for folder " & strExceptionFileName, Nothing, Nothing)
									WriteException("Folder ID: " & folderid, ExportedFolderNode, Nothing)
									WriteException("Number of successful exports: " & intExportedDocsCount.ToString, ExportedFolderNode, Nothing)
									WriteException("Number of failed exports: " & intFailedExportDocsCount.ToString, ExportedFolderNode, Nothing)
									WriteException("Number of duplicates: " & intDuplicateDocsCount.ToString, ExportedFolderNode, Nothing)
								End If
							Else
								' In a size-only run, the exported counter is logged as the number
								' of documents found.
								WriteLog(bolLog, "Number of documents in folder: " & folderid & " - " & parentfolderpath & " : " & intExportedDocsCount.ToString)
							End If
						Else
							Select Case foldertype
								Case "folder", "regular", "searchfolder", "search", "folder_shortcut"
									WriteLog(bolLog, "No docs in folder to export")
							End Select
						End If
						' Folders and categories use the folders children route, and workspaces
						' and their shortcuts use the workspaces route; both exclude documents and
						' emails. Tabs also return documents and emails, which the loop below
						' skips. txtNonDocItemLimit is sent as the item limit.
						Select Case foldertype
							Case "folder", "regular", "category"
								'get subfolders
								url = "/libraries/" & repositoryid & "/folders/" & folderid & "/children?total=true&limit=" & txtNonDocItemLimit.Text.ToString & "&exclude_docs=true&exclude_emails=true"
							Case "workspace"
								'get subfolders
								url = "/libraries/" & repositoryid & "/workspaces/" & folderid & "/children?total=true&limit=" & txtNonDocItemLimit.Text.ToString & "&exclude_docs=true&exclude_emails=true"
							Case "workspace_shortcut"
								'get subfolders
								url = "/libraries/" & repositoryid & "/workspaces/" & folderid & "/children?total=true&limit=" & txtNonDocItemLimit.Text.ToString & "&exclude_docs=true&exclude_emails=true"
							Case "tab"
								'get subfolders
								url = "/libraries/" & repositoryid & "/folders/" & folderid & "/children?total=true&limit=" & txtNonDocItemLimit.Text.ToString
							Case Else
								url = ""
						End Select
						If url <> "" Then
							resultObj = RestCall(url, "GET", "")
							If resultObj Is Nothing = False Then
								' The children are logged first in a separate pass, so the whole
								' list appears before any recursion adds its own log lines.
								WriteLog(bolLog, "Sub Folders found " & resultObj("data").length.ToString)
								'first list the folders
								For Each subItem In resultObj("data")
									If subItem("wstype") = "folder" Then
										WriteLog(bolLog, subItem("folder_type") & " " & subItem("id") & " - " & subItem("name"))
									Else
										WriteLog(bolLog, subItem("wstype") & " " & subItem("id") & " - " & subItem("name"))
									End If
								Next
								' The first child row is written at OpenList and the rest at Sibling;
								' the RawHtml row after the loop is written only if at least one
								' child row was written.
								Dim intWFItemCount As Integer = 0
								For Each subItem In resultObj("data")
									intWFItemCount += 1
									If intWFItemCount = 1 Then
										WriteReportRow(reportfilename, AllowedLevelValues.OpenList, "📂 " + subItem("name"), "")
									Else
										WriteReportRow(reportfilename, AllowedLevelValues.Sibling, "📂 " + subItem("name"), "")
									End If
									' Each child is exported by a recursive call with this call's
									' savepath as its parent directory. Categories also become
									' their children's wsrootpath and get hasdocs False. Regular
									' folders pass the server's has_documents flag, search folders
									' always look for documents and tabs never do. A workspace
									' shortcut is followed to its target's id and exported as a
									' workspace.
									Select Case subItem("wstype")
										Case "folder"
											Select Case subItem("folder_type")
												Case "category"
													ExportFolder(subItem("id"), subItem("name"), savepath, savepath, False, False, subItem("folder_type"))
												Case "regular", "folder"
													ExportFolder(subItem("id"), subItem("name"), savepath, wsrootpath, False, subItem("has_documents"), subItem("folder_type"))
												Case "search"
													ExportFolder(subItem("id"), subItem("name"), savepath, wsrootpath, False, True, subItem("folder_type"))
												Case "tab"
													ExportFolder(subItem("id"), subItem("name"), savepath, wsrootpath, False, False, subItem("folder_type"))
											End Select
										Case "workspace"
											ExportFolder(subItem("id"), subItem("name"), savepath, savepath, True, False, "workspace")
										Case "workspace_shortcut"
											ExportFolder(subItem("target")("id"), subItem("name"), savepath, savepath, True, False, "workspace")
										Case "document", "email"
											Exit Select
									End Select
									' After each child, pending events are processed; if
									' bolProcessing was cleared meanwhile, the remaining children
									' are skipped.
									System.Windows.Forms.Application.DoEvents()
									If bolProcessing = False Then
										Exit For
									End If
								Next
								If intWFItemCount > 0 Then
									WriteReportRow(reportfilename, AllowedLevelValues.RawHtml, "</OL>", "")
								End If
							End If
						End If
					End If

					' A workspace's orphan documents are exported only with the option checked and
					' bolLicensedExportPro set, into an Orphan folder under the workspace root.
					If isworkspace = True Then
						'the checks will only do something if it is a workspace
						If chkOrphaned.Checked = True And bolLicensedExportPro = True Then ExportOrphanDocs(folderid, foldername, wsrootpath & "\Orphan")
						WriteLog(bolLog, "================= Workspace Summary ==================")
						WriteLog(bolLog, "Workspace: " & foldername)
						If bolJustSize = False Then
							WriteLog(bolLog, "Number of docs exported: " & workspaceexporteddocs.ToString)
							WriteLog(bolLog, "Number of failed exports: " & workspacefailedexporteddocs.ToString)
							WriteLog(bolLog, "Number of duplicates: " & workspaceduplicatedocs.ToString)
						Else
							WriteLog(bolLog, "Number of docs: " & workspaceexporteddocs.ToString)
							' The size is shown in MB below 1000 MB and in GB otherwise; for
							' example, 2147483648 bytes is 2048 MB and logs 2 GB.
							If workspacesize / 1024 / 1024 < 1000 Then
								WriteLog(bolLog, "Size of export: " & Math.Round(workspacesize.ToString / 1024 / 1024, 2).ToString & " MB")
							Else
								WriteLog(bolLog, "Size of export: " & Math.Round(workspacesize.ToString / 1024 / 1024 / 1024, 2).ToString & " GB")
							End If
						End If
						' Closes as many report lists as reportindentcount shows open and leaves
						' it at zero, so the next workspace starts at the top level of the report.
						Do While reportindentcount > 0
							WriteReportRow(reportfilename, AllowedLevelValues.RawHtml, "</OL>", "")
							reportindentcount -= 1
						Loop
					End If
				End If
			End If
		Catch ex As Exception
			Dim st = New StackTrace(ex, True)
			Dim strError As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
			strError = strError.Replace(vbCrLf, "")
			WriteLog(bolLog, "ERROR: in ExportFolder: Line number " & strError & " : " & ex.Message)
			WriteException("ERROR: in ExportFolder: Line number " & strError & " : " & ex.Message, Nothing, Nothing)
		End Try
	End Sub
End Class
