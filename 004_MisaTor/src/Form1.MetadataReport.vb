' Produces the export's side outputs: a delimited metadata file, an HTML table-of-contents report,
' and exception entries in a tree view and log. WriteMetadataHeader writes one caption row, then
' WriteMetadata builds a line per document from a field list read from the registry, and both hand
' their text to WriteMetadataLine, which appends to metadata.txt in the export folder. The report
' must be written in order: WriteReportStart creates the file, WriteReportRow appends list items,
' and WriteReportEnd closes the markup. Option Compare Text makes every "=" string comparison here
' case-insensitive, which applies to header names, "Tab", "Y" and ".svg".
Option Compare Text

Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Net.Http
Imports System.Threading
Imports iWManagedControls
Imports Microsoft.Win32
Imports System.Security.Cryptography

Imports System.Text.RegularExpressions
Imports Microsoft.WindowsAPICodePack.Dialogs

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

	Private Sub TrafficOptimisation(response As HttpWebResponse)
			If chkDebug.Checked Then
				WriteLog(True, "DEBUG: Status Code: " & CInt(response.StatusCode).ToString & " " & response.StatusCode.ToString)
				' Logs the three rate-limit headers when they appear. Because comparison is
				' case-insensitive, a header sent as "X-RateLimit-Remaining" still matches.
				For Each h In response.Headers
					If h = "x-ratelimit-remaining" Then
						WriteLog(bolLog, "DEBUG: x-ratelimit-remaining: " & response.Headers.Item("x-ratelimit-remaining").ToString)
					End If
					If h = "x-ratelimit-reset" Then
						WriteLog(bolLog, "DEBUG: x-ratelimit-reset: " & response.Headers.Item("x-ratelimit-reset").ToString)
					End If
					If h = "x-ratelimit-limit" Then
						WriteLog(bolLog, "DEBUG: x-ratelimit-limit: " & response.Headers.Item("x-ratelimit-limit").ToString)
					End If
				Next
			End If
	End Sub
	''' <summary>
	''' An omitted colour arrives as an empty Color, so it becomes red. Only top-level messages
	''' raise the count shown on the tab; child messages go under parentnode and are logged with a
	''' tab indent. The returned node lets a caller attach detail lines beneath it.
	''' </summary>
	Public Function WriteException(msg As String, Optional parentnode As TreeNode = Nothing, Optional c As Color = Nothing) As TreeNode

		If c.IsEmpty Then
			c = Color.Red
		End If
		If parentnode Is Nothing Then
			exceptioncount += 1
			tabExceptions.Text = "Exceptions (" & exceptioncount.ToString & ")"
			Dim newnode As TreeNode = trvExceptions.Nodes.Add(msg)
			WriteExceptionLog(msg)
			newnode.ForeColor = c
			Return newnode
		Else
			Dim newnode As TreeNode = parentnode.Nodes.Add(msg)
			WriteExceptionLog(vbTab & msg)
			newnode.ForeColor = c
			Return newnode
		End If
	End Function
	''' <summary>
	''' Makes up to 10 attempts, pausing one second before each retry, so a file briefly held by
	''' another process can still be written. The loop stops as soon as bolfilelocked is set True
	''' after a successful write. If all 10 attempts fail, the line is lost, and each failure is
	''' left in the log and the exceptions tree.
	''' </summary>
	Public Sub WriteMetadataLine(ByRef strVal As String)
	Dim file As System.IO.StreamWriter
	Dim strMetadataFile As String = txtExportTo.Text & "\metadata.txt"
	Dim bolfilelocked As Boolean = False
	Dim I As Integer = 0

		Do While bolfilelocked = False And I < 10
			Try
				I += 1
				If I > 1 Then
					WriteLog(bolLog, "RETRYING....")
					Thread.Sleep(1000)
				End If
				' Creates the export folder on first use, so the first write succeeds even if the
				' folder does not exist yet.
				If Not System.IO.Directory.Exists(txtExportTo.Text) Then
					System.IO.Directory.CreateDirectory(txtExportTo.Text)
				End If
				If System.IO.File.Exists(strMetadataFile) Then
					file = System.IO.File.AppendText(strMetadataFile)
				Else
					file = System.IO.File.CreateText(strMetadataFile)
				End If
				file.AutoFlush = True
				Using (file)
					file.WriteLine(strVal)
					file.Close()
					bolfilelocked = True
				End Using
			Catch ex As Exception
				If Not file Is Nothing Then
					file.Close()
				End If
				Dim st As StackTrace = New StackTrace(ex, True)
				Dim linestr As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
				linestr = linestr.Replace(vbCrLf, "")
				WriteLog(bolLog, "ERROR: in WriteMetadataLine: Line number " & linestr & " : " & ex.Message)
				WriteException("ERROR: in WriteMetadataLine: Line number " & linestr & " : " & ex.Message)
			End Try
		Loop

	End Sub
	''' <summary>
	''' The registry value "Metadata" is a comma-separated list of "key^caption" entries, and only
	''' the key is used here. For example, "filename^File Name,docnum^Doc No" with a comma delimiter
	''' and Quotes=Y produces "a.pdf","1234". A key that matches no Case adds no column.
	''' </summary>
	Private Sub WriteMetadata(ByRef document As Object, ByRef strFilename As String)
    Try
      Dim registry As Microsoft.Win32.RegistryKey
      Dim strDelimiter As String
      Dim strMetadataFields As String
      Dim arrValuePairs() As String
      Dim I As Short
      Dim arrValues() As String
      Dim strMetaLine As String = ""
      Dim quotemarks As String
		Dim strValue As String
		Dim bolRemoveQuotescomments As Boolean
		Dim weldavosavefilepath As String = ""
			If chkMetadata.Checked Then
				registry = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, False)
				strDelimiter = registry.GetValue("Delimiter", ",")
				' The delimiter defaults to a comma. The word "Tab", in any letter case, is turned
				' into a real tab character.
				If strDelimiter = "Tab" Then
					strDelimiter = vbTab
				End If
				strMetadataFields = registry.GetValue("Metadata", "")

				' Quotes=Y wraps every field in double quotes, and for comments and the generic
				' fields it also strips double quotes from the value so they cannot end a field
				' early. Document number, size, user and date values are not stripped.
				If registry.GetValue("Quotes", "N") = "Y" Then
					bolRemoveQuotescomments = True
					quotemarks = Chr(34)
				Else
					bolRemoveQuotescomments = False
					quotemarks = ""
				End If

				arrValuePairs = Regex.Split(strMetadataFields, ",")
				For I = LBound(arrValuePairs) To UBound(arrValuePairs)
					arrValues = arrValuePairs(I).Split("^")
					Select Case arrValues(0).ToLower
						Case "filename"
							If strMetaLine = "" Then
								strMetaLine = quotemarks & strFilename & quotemarks
							Else
								strMetaLine = strMetaLine & strDelimiter & quotemarks & strFilename & quotemarks
							End If
						' Only a placeholder token is written here, because the path lookup may
						' return several paths. The token is replaced once per path when the lines
						' are written.
						Case "weldavopath"
							weldavosavefilepath = GetweldaVoPath(document)
							If strMetaLine = "" Then
								strMetaLine = quotemarks & "<<weldavopath>>" & quotemarks
							Else
								strMetaLine = strMetaLine & strDelimiter & quotemarks & "<<weldavopath>>" & quotemarks
							End If
						Case "comments", "comment"
							If document.containskey("comment") Then
								' CR, LF and tab characters become spaces, so a multi-line comment
								' stays on one record and cannot create false tab-delimited
								' columns.
								strValue = document("comment").replace(vbCrLf, " ").replace(vbLf, " ").replace(ControlChars.Tab, " ")
							Else
							strValue = ""
						End If
						If bolRemoveQuotescomments Then
							strValue = strValue.Replace(Chr(34), "")
						End If
						If strMetaLine = "" Then
							strMetaLine = quotemarks & strValue & quotemarks
						Else
							strMetaLine = strMetaLine & strDelimiter & quotemarks & strValue & quotemarks
						End If
						' For these keys the lowercased configuration key is also the document
						' key, so "Author" reads document("author").
						Case "database", "version", "name", "author", "operator", "type", "class", "default_security", "custom1", "custom2", "custom3", "custom4", "custom5", "custom6", "custom7", "custom8", "custom9", "custom10", "custom11", "custom12", "custom13", "custom14", "custom15", "custom16", "custom17", "custom18", "custom19", "custom20", "custom21", "custom22", "custom23", "custom24", "custom25", "custom26", "custom27", "custom28", "custom29", "custom30", "custom31", "extension"
							If document.containskey(arrValues(0).ToLower) Then
								strValue = document(arrValues(0).ToLower)
							Else
								strValue = ""
							End If
							If bolRemoveQuotescomments Then
								strValue = strValue.Replace(Chr(34), "")
							End If
							If strMetaLine = "" Then
								strMetaLine = quotemarks & strValue & quotemarks
							Else
								strMetaLine = strMetaLine & strDelimiter & quotemarks & strValue & quotemarks
							End If
						' This field and those below map a configuration key to a different
						' document key, for example docnum to document_number and docsize to size.
						Case "docnum"
							If document.containskey("document_number") Then
								strValue = document("document_number")
							Else
								strValue = ""
							End If
							If strMetaLine = "" Then
								strMetaLine = quotemarks & strValue & quotemarks
							Else
								strMetaLine = strMetaLine & strDelimiter & quotemarks & strValue & quotemarks
							End If
						' Dates go through FormatDateTime with GeneralDate, so their text depends
						' on the current culture's short date and long time patterns.
						Case "editdate"
							If document.containskey("edit_date") Then
								strValue = document("edit_date")
							Else
								strValue = ""
							End If
							If strMetaLine = "" Then
								strMetaLine = quotemarks & FormatDateTime(strValue, DateFormat.GeneralDate) & quotemarks
							Else
								strMetaLine = strMetaLine & strDelimiter & quotemarks & FormatDateTime(strValue, DateFormat.GeneralDate) & quotemarks
							End If
						Case "createdate"
							If document.containskey("create_date") Then
								strValue = document("create_date")
							Else
								strValue = ""
							End If
							If strMetaLine = "" Then
								strMetaLine = quotemarks & FormatDateTime(strValue, DateFormat.GeneralDate) & quotemarks
							Else
								strMetaLine = strMetaLine & strDelimiter & quotemarks & FormatDateTime(strValue, DateFormat.GeneralDate) & quotemarks
							End If
						Case "docsize"
							If document.containskey("size") Then
								strValue = document("size")
							Else
								strValue = ""
							End If
							If strMetaLine = "" Then
								strMetaLine = quotemarks & strValue & quotemarks
							Else
								strMetaLine = strMetaLine & strDelimiter & quotemarks & strValue & quotemarks
							End If
						Case "last_user"
							If document.containskey("last_user") Then
								strValue = document("last_user")
							Else
								strValue = ""
							End If
							If strMetaLine = "" Then
								strMetaLine = quotemarks & strValue & quotemarks
							Else
								strMetaLine = strMetaLine & strDelimiter & quotemarks & strValue & quotemarks
							End If
						Case "filecreatedate"
							If document.containskey("file_create_date") Then
								strValue = document("file_create_date")
							Else
								strValue = ""
							End If
							If strMetaLine = "" Then
								strMetaLine = quotemarks & FormatDateTime(strValue, DateFormat.GeneralDate) & quotemarks
							Else
								strMetaLine = strMetaLine & strDelimiter & quotemarks & FormatDateTime(strValue, DateFormat.GeneralDate) & quotemarks
							End If
						Case "filemodifydate"
							If document.containskey("file_edit_date") Then
								strValue = document("file_edit_date")
							Else
								strValue = ""
							End If
							If strMetaLine = "" Then
								strMetaLine = quotemarks & FormatDateTime(strValue, DateFormat.GeneralDate) & quotemarks
							Else
								strMetaLine = strMetaLine & strDelimiter & quotemarks & FormatDateTime(strValue, DateFormat.GeneralDate) & quotemarks
							End If
					End Select
				Next
				' With no path lookup result, one line is written. The token stays in that line
				' only if weldavopath was configured and the lookup returned an empty string.
				If weldavosavefilepath = "" Then
					WriteMetadataLine(strMetaLine)
				Else
					' GetweldaVoPath returns "~"-separated paths, and one metadata line is written
					' for each, identical apart from the path column.
					For Each savefilepath As String In weldavosavefilepath.Split("~")
						Dim strMetaLine2 As String = strMetaLine.Replace("<<weldavopath>>", savefilepath)
						WriteMetadataLine(strMetaLine2)
					Next
				End If
			End If
		Catch ex As Exception
			Dim st As StackTrace = New StackTrace(ex, True)
			Dim linestr As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
			linestr = linestr.Replace(vbCrLf, "")
			WriteLog(bolLog, "ERROR: in WriteMetadata: Line number " & linestr & " : " & ex.Message)
			WriteException("ERROR: in WriteMetadata: Line number " & linestr & " : " & ex.Message)
		End Try
	End Sub
	''' <summary>
	''' Writes the caption part of each "key^caption" entry, in the same order and with the same
	''' delimiter and quote rules that WriteMetadata uses for values. An entry without "^" makes
	''' arr(1) throw, and the catch below logs the error with no header written.
	''' </summary>
	Private Sub WriteMetadataHeader()
		Try
			Dim registry As Microsoft.Win32.RegistryKey
			Dim strDelimiter As String
			Dim strMetadataFields As String
			Dim arr() As String
			Dim strMetaLine As String = ""
			If chkMetadata.CheckState = CheckState.Checked Then
				registry = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, False)
				strDelimiter = registry.GetValue("Delimiter", ",")
				If strDelimiter = "Tab" Then
					strDelimiter = vbTab
				End If
				strMetadataFields = registry.GetValue("Metadata", "")
				Dim quotemarks As String
				If registry.GetValue("Quotes", "N") = "Y" Then
					quotemarks = Chr(34)
				Else
					quotemarks = ""
				End If

				Dim arrValuePairs() As String = Regex.Split(strMetadataFields, ",")
				Dim I As Short
				For I = LBound(arrValuePairs) To UBound(arrValuePairs)
					arr = arrValuePairs(I).Split("^")
					If strMetaLine = "" Then
						strMetaLine = quotemarks & arr(1) & quotemarks
					Else
						strMetaLine = strMetaLine & strDelimiter & quotemarks & arr(1) & quotemarks
					End If
				Next
				WriteMetadataLine(strMetaLine)
			End If
		Catch ex As Exception
			Dim st As StackTrace = New StackTrace(ex, True)
			Dim linestr As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
			linestr = linestr.Replace(vbCrLf, "")
			WriteLog(bolLog, "ERROR: in WriteMetadataHeader: Line number " & linestr & " : " & ex.Message)
			WriteException("ERROR: in WriteMetadataHeader: Line number " & linestr & " : " & ex.Message)
		End Try
	End Sub
    ''' <summary>
    ''' The header template has {highlightcolour} replaced first, then the logo and
    ''' table-of-contents opening are appended, and the result is written as the start of a new
    ''' report. reportfilename must be the same path later passed to WriteReportRow and
    ''' WriteReportEnd.
    ''' </summary>
    Private Sub WriteReportStart(reportfilename As String, title As String)
    Dim txt As String = txtHTMLHeader.Text.Replace("{highlightcolour}", txtHighlightColour.Text)
    Dim imgPath As String = txtReportLogo.Text
    Dim file As System.IO.StreamWriter
    Dim svgHtml As String = ""

        If chkExportReport.Checked And bolLicensedExportPro Then
            If chkExportReport.Checked And bolLicensedExportPro Then
                If System.IO.File.Exists(reportfilename) Then

                    ' Answering No leaves any existing report untouched and writes nothing.
                    If MessageBox.Show("An existing report is already in the export location, " &
                    "do you wish to continue and overwrite this report ?", "Previous Report Found", MessageBoxButtons.YesNo) =
                    DialogResult.No Then
                        ' Exit the method.
                        Exit Sub
                    End If
                End If
            End If

            ' Tracks how many nested lists are open; WriteReportRow raises it for OpenList rows and
            ' lowers it for CloseList rows.
            reportindentcount = 0

            ' A missing logo file is skipped silently, and the report still gets its header.
            If System.IO.File.Exists(txtReportLogo.Text) Then
                ' SVG logos are embedded inline through SvgHelper. Any other image is copied into
                ' the export folder, replacing a file of the same name, and referenced by its bare
                ' file name, so it resolves relative to the report's own folder.
                If Path.GetExtension(txtReportLogo.Text) = ".svg" Then
                    ' This is a .svg not an image and needs handling
                    svgHtml += SvgHelper.AddSvgToHtml(imgPath, txtWidth.Text & "px", "0px", "", "")
                    txt += svgHtml
                Else
                    ' Handle other image types
                    Dim destinationPath As String
                    If txtExportTo.Text.EndsWith("\") Then
                        destinationPath = txtExportTo.Text & Path.GetFileName(txtReportLogo.Text)
                    Else
                        destinationPath = txtExportTo.Text & "\" & Path.GetFileName(txtReportLogo.Text)
                    End If
                    System.IO.File.Copy(txtReportLogo.Text, destinationPath, True)
                    txt = txt & "<img src=" & Chr(34) & Path.GetFileName(txtReportLogo.Text) & Chr(34) & " width=" & Chr(34) & txtWidth.Text & Chr(34) & ">"
                End If
            End If
    txt = txt & "<BR><HR style=" & Chr(34) & "BORDER-BOTTOM: 0px; BORDER-LEFT: 0px; BACKGROUND-COLOR: #6C6F70; HEIGHT: 20px; COLOR: #6C6F70; BORDER-TOP: 0px; BORDER-RIGHT: 0px" & Chr(34) & "></HR><BR><H1>Table of Contents </H1><BR>"
    ' The title is HTML-encoded, so characters such as "<" or "&" in a name cannot break the
    ' markup.
    txt = txt & "<H2>" & WebUtility.HtmlEncode(title) & "</H2>"
    txt = txt & "<BR><H3>Content </H3><HR style = " & Chr(34) & "BORDER-BOTTOM: 0px; BORDER-LEFT: 0px; BACKGROUND-COLOR: #6C6F70; HEIGHT: 10px; COLOR: #6C6F70; BORDER-TOP: 0px; BORDER-RIGHT: 0px" & Chr(34) & " ></HR>"
    txt = txt & "<DIV id=tableofcontent>"

        ' Opened with append False, so this call replaces any earlier report. Every later call
        ' reopens the file in append mode.
        file = My.Computer.FileSystem.OpenTextFileWriter(reportfilename, False)
        file.WriteLine(txt)
        file.Close()
    End If
    End Sub
    ''' <summary>
    ''' Each call opens the file, appends one line and closes it, so rows survive even if the export
    ''' stops partway. For example, OpenList "A", Sibling "B", CloseList "C" writes
    ''' "&lt;OL&gt;&lt;LI&gt;A", "&lt;LI&gt;B", "&lt;/OL&gt;&lt;LI&gt;C", and reportindentcount goes
    ''' 0→1→0.
    ''' </summary>
    Private Sub WriteReportRow(reportfilename As String, level As AllowedLevelValues, displaytext As String, doclink As String)
        Dim txt As String
        If chkExportReport.Checked And bolLicensedExportPro Then
            ' OpenList opens a nested list before its item and CloseList closes one, so each OpenList
            ' needs a matching CloseList for the lists to balance. Sibling adds a sibling item.
            Select Case level
                Case AllowedLevelValues.CloseList
                    ' The link and the display text are both HTML-encoded. An empty doclink
                    ' produces plain text instead of an anchor.
                    If doclink <> "" Then
                        txt = "</OL><LI><a href=" & Chr(34) & WebUtility.HtmlEncode(doclink) & Chr(34) & ">" & WebUtility.HtmlEncode(displaytext) & "</a>"
                    Else
                        txt = "</OL><LI>" & WebUtility.HtmlEncode(displaytext)
                    End If
                    reportindentcount -= 1
                Case AllowedLevelValues.Sibling
                    If doclink <> "" Then
                        txt = "<LI><a href=" & Chr(34) & WebUtility.HtmlEncode(doclink) & Chr(34) & ">" & WebUtility.HtmlEncode(displaytext) & "</a>"
                    Else
                        txt = "<LI>" & WebUtility.HtmlEncode(displaytext)
                    End If
                Case AllowedLevelValues.OpenList
                    If doclink <> "" Then
                        txt = "<OL><LI><a href=" & Chr(34) & WebUtility.HtmlEncode(doclink) & Chr(34) & ">" & WebUtility.HtmlEncode(displaytext) & "</a>"
                    Else
                        txt = "<OL><LI>" & WebUtility.HtmlEncode(displaytext)
                    End If
                    reportindentcount += 1
                Case AllowedLevelValues.RawHtml
                    ' RawHtml text is written as is, without the encoding the other levels
                    ' apply.
                    txt = displaytext
            End Select

            Dim file As System.IO.StreamWriter
            ' A level outside the four cases leaves txt as Nothing, and WriteLine then writes an
            ' empty line.
            file = My.Computer.FileSystem.OpenTextFileWriter(reportfilename, True)
            file.WriteLine(txt)
            file.Close()
        End If
    End Sub

    ''' <summary>
    ''' Closes the tableofcontent DIV opened by WriteReportStart. The second closing DIV and the
    ''' BODY and HTML closing tags must match markup supplied by the header template text. Lists
    ''' left open by OpenList rows are not closed here.
    ''' </summary>
    Private Sub WriteReportEnd(reportfilename As String)
    Dim file As System.IO.StreamWriter
    Dim txt As String
        If chkExportReport.Checked And bolLicensedExportPro Then
            txt = "</DIV>"
            txt = txt & "<HR style=" & Chr(34) & "BORDER-BOTTOM: 0px; BORDER-LEFT: 0px; BACKGROUND-COLOR: #6C6F70; HEIGHT: 10px; COLOR: #6C6F70; BORDER-TOP: 0px; BORDER-RIGHT: 0px" & Chr(34) & "></HR>"
            txt = txt & "</DIV><!-- Body End--><DIV id=footer></DIV></BODY></HTML>"
            file = My.Computer.FileSystem.OpenTextFileWriter(reportfilename, True)
            file.WriteLine(txt)
            file.Close()
        End If
    End Sub

End Class
