' Exports documents and workspaces from a remote document service that is reached through REST
' calls relative to customerendpoint. ExportSearch turns a "~"-delimited search string into
' workspace queries, either once or once per row of a CSV file, and hands each workspace found to
' ExportFolder. ExportOrphanDocs pages through a library's documents that match a workspace's
' custom1 and custom2 values and retries ExportDoc on each one. Every request goes through
' RestCall, which refreshes the token, sends the call and returns the parsed JSON. Paging uses the
' response "cursor", and the loops stop when bolProcessing becomes False.
Option Compare Text
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web.Script.Serialization
Imports iwfs
Imports System.Net
Imports System.Text
Imports iw
Imports IWInterfaces
Imports Newtonsoft.Json

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub ExportOrphanDocs(folderid As String, foldername As String, exportpath As String)
        'Current workspace
        'get orphaned doc id
        Dim workspace_custom1 As String = ""
        Dim workspace_custom2 As String = ""
        Dim strEndpoint As String = ""
        Dim [lib] As String = ""
        Dim results As Object
        Dim bolContinue As Boolean = True
        Dim nextcursor As String = ""
        Dim bolDuplicateFile As Boolean = False
        Dim ThisDoc As Object
        Dim bolContinueExport As Boolean = True
        Dim item1 As ListViewItem

        ' Counts failed attempts for the current document. It is reset for each document, and the
        ' tenth failure gives up on it.
        Dim intErrorCount As Integer = 0
        Dim bolDocExportedOK As Boolean


        Try
            If bolLicensedExportPro Then
                'Get workspace custom 1 value
                [lib] = folderid.Substring(0, folderid.IndexOf("!"))
                strEndpoint = ("/libraries/" + [lib] + "/workspaces/" + folderid)
                Dim folderresult = RestCall(strEndpoint, "GET")

                ' The JSON parser yields nested dictionaries, so the workspace fields sit under
                ' "data".
                folderresult = folderresult("data")
                workspace_custom1 = folderresult("custom1")
                workspace_custom2 = folderresult("custom2")

                If workspace_custom1 = "" Or workspace_custom2 = "" Then
                    WriteLog(bolLog, "Cannot export orphaned docs where there is no custom1 or custom2 value for workspace " + foldername)
                    Exit Sub
                End If

                If Not Directory.Exists(exportpath) Then
                    Directory.CreateDirectory(exportpath)
                End If

                item1 = lvProgress.Items.Add("Exporting orphaned docs for workspace " + foldername)
                item1.ForeColor = Color.DarkGray
                item1.EnsureVisible()
                WriteLog(bolLog, "Exporting orphaned docs for workspace " + foldername)
                ' Each pass fetches one page of up to doclimitexport documents. The loop ends on
                ' an empty page, on a page shorter than the limit, or when bolProcessing is
                ' cleared.
                While bolContinue And bolProcessing


                    strEndpoint = ("/libraries/" + [lib] + "/documents?paging_mode=standard_cursor&sort_order=asc&include_subtree=false&total=true&limit=" + doclimitexport.ToString)
                    ' Only follow-up pages carry a cursor, and the token is refreshed before those
                    ' requests.
                    If nextcursor <> "" Then
                        If chkDebug.Checked Then
                            WriteLog(True, "DEBUG: cursor=" & nextcursor)
                        End If
                        RefreshToken()
                        strEndpoint = strEndpoint + "&cursor=" + (nextcursor)
                    End If
                    ' Without latest=false the query returns only the latest versions, which
                    ' matches the checkbox being ticked.
                    If chkLatestVersionsOnly.Checked = False Then
                        strEndpoint = strEndpoint + "&latest=false"
                    End If
                    If workspace_custom1 <> "" Then
                        strEndpoint = strEndpoint + "&custom1=" + System.Web.HttpUtility.UrlEncode(workspace_custom1)
                    End If
                    If workspace_custom2 <> "" Then
                        strEndpoint = strEndpoint + "&custom2=" + System.Web.HttpUtility.UrlEncode(workspace_custom2)
                    End If


                    results = RestCall(strEndpoint, "GET")
                    If bolLicensedExportPro Then

                        Try
                            ' A missing "cursor" key leaves nextcursor unchanged, and any
                            ' late-binding failure here is ignored.
                            If results.containskey("cursor") Then
                                nextcursor = results("cursor")
                            End If
                        Catch ex As Exception
                            'do nothing
                        End Try
                    Else
                        bolContinue = False
                    End If

                    ' The JSON array comes back as an object array, so .length is resolved
                    ' late-bound.
                    results = results("data")("results")


                    If results.length > 0 Then
                        Try
                            ' A short page means there are no more documents. For example, 37
                            ' results with a limit of 50 stops the loop after this page. If the
                            ' comparison throws, paging also stops.
                            If results.length < doclimitexport Then
                                bolContinue = False
                            End If
                        Catch ex As Exception
                            bolContinue = False
                        End Try


                        For Each ThisDoc In results
                            ' Documents whose id is already in exportedwsdocs are skipped, so a
                            ' document is not exported twice.
                            If Not exportedwsdocs.Contains(ThisDoc("id")) Then

                                bolContinueExport = True
                                intErrorCount = 0
                                ' On success this method itself does not clear bolContinueExport.
                                ' The loop relies on ExportDoc, which receives the flag as an
                                ' argument, to end it.
                                While bolContinueExport
                                    If intErrorCount > 0 Then
                                        item1 = lvProgress.Items.Add("Error exporting " + ThisDoc("id") + "...Retrying export (" + intErrorCount.ToString + ")")
                                        item1.EnsureVisible()
                                        item1.ForeColor = Color.DarkOrange
                                        WriteLog(bolLog, "Error exporting " + ThisDoc("id") + "...Retrying export (" + intErrorCount.ToString + ")")
                                        WriteException("Error exporting " + ThisDoc("id") + "...Retrying export (" + intErrorCount.ToString + ")")
                                    End If

                                    If ExportDoc(ThisDoc, exportpath, bolDuplicateFile, bolContinueExport, "") Then
                                        bolDocExportedOK = True
                                    Else
                                        ' With intErrorCount starting at 0, failures raise it to 1
                                        ' through 9, and the failure at 9 stops the retries. That
                                        ' makes ten attempts in total.
                                        If intErrorCount >= 9 Then
                                            bolContinueExport = False
                                            bolDocExportedOK = False
                                        Else
                                            intErrorCount += 1
                                        End If

                                    End If

                                    ' Lets the form repaint and handle the stop button between
                                    ' attempts.
                                    Application.DoEvents()
                                End While

                                If bolDocExportedOK = False Then
                                    item1 = lvProgress.Items.Add("Export failed for document: " & ThisDoc("id"))
                                    item1.EnsureVisible()
                                    item1.ForeColor = Color.Red
                                    WriteLog(bolLog, "ERROR: Export failed for document: " & ThisDoc("id"))
                                    WriteException("ERROR: Export failed for document: " & ThisDoc("id"))
                                End If

                            End If
                            ' Checked after every document so a stop request takes effect
                            ' mid-page.
                            If Not bolProcessing Then
                                Exit For
                            End If
                        Next
                    Else
                        bolContinue = False
                    End If


                End While
            Else
                item1 = lvProgress.Items.Add("Cannot export orphaned docs in unlicensed app for workspace " + foldername)
                item1.ForeColor = Color.DarkGray
                item1.EnsureVisible()
                WriteLog(bolLog, "Cannot export orphaned docs in unlicensed app for workspace" + foldername)
            End If

        Catch EX As Exception
            Dim st As New StackTrace(EX, True)
            ' Takes the text after the first ":line " in the trace as the line number. If that
            ' marker is absent, IndexOf returns -1 and the substring starts at index 5 instead.
            Dim strErrorLineNo As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            strErrorLineNo = strErrorLineNo.Replace(Chr(13) + Chr(10), "")
            WriteLog(bolLog, "ERROR: in ExportOrphanDocs: Line number " + strErrorLineNo + " : " + EX.Message)
            WriteException("ERROR: in ExportOrphanDocs: Line number " + strErrorLineNo + " : " + EX.Message)
        End Try

    End Sub


    ''' <summary>
    ''' The search string is "~"-delimited. Item 0 is "name=library", item 1 is "name=csvpath"
    ''' (empty for a standard search), and every later item is a "param=value" query filter.
    ''' </summary>
    Private Sub ExportSearch(searchstring As String)

        Dim strdatabase As String
        Dim strcustomsearchid As String
        Dim strsearchitems() As String
        Dim strEndpoint As String
        Dim bolContinue As Boolean = True
        Dim nextcursor As String = ""
        Dim results As Object
        Dim i As Integer = 0
        Dim strParam As String
        Dim strValue As String
        Dim csvdatabase As String = ""
        Dim bolParamHasCSV As Boolean = False
        ' Split is given this one-character string, so each "~" separates items.
        Dim strdelimiter As String = "~"

        Try
            SaveSettings()
            ' Setting bolProcessing and showing the stop button lets the loops below, and
            ' ExportFolder, be interrupted.
            bolProcessing = True
            btnStopExport.Visible = True
            ' A string without "~" does nothing beyond saving the settings.
            If searchstring.Contains(strdelimiter) Then
                WriteLog(bolLog, "Exporting search : " + searchstring)
                strsearchitems = searchstring.Split(strdelimiter)

                'Database
                strdatabase = strsearchitems(0).Split("=")(1)

                'Custom search
                strcustomsearchid = strsearchitems(1).Split("=")(1)
                If strcustomsearchid = "" Then
                    'standard search
                    Do While bolContinue
                        ' The page size comes from txtNonDocItemLimit, and the endpoint is rebuilt
                        ' from scratch on every page before filters and the cursor are added.
                        strEndpoint = ("/libraries/" + strdatabase + "/workspaces?paging_mode=standard_cursor&sort_order=asc&total=true&limit=" + txtNonDocItemLimit.Text.ToString)


                        'build search parameters
                        For i = 2 To strsearchitems.Length - 1
                            ' For example, "custom1=A B" appends "&custom1=A+B" because the value
                            ' is URL-encoded. The parameter name is not encoded.
                            strParam = strsearchitems(i).Split("=")(0)
                            strValue = strsearchitems(i).Split("=")(1)

                            strEndpoint = strEndpoint + "&" + strParam + "=" + System.Web.HttpUtility.UrlEncode(strValue)
                        Next

                        If nextcursor <> "" Then
                            If chkDebug.Checked Then
                                WriteLog(True, "DEBUG: cursor=" & nextcursor)
                            End If
                            RefreshToken()
                            strEndpoint = strEndpoint + "&cursor=" + (nextcursor)
                        End If

                        results = RestCall(strEndpoint, "GET")
                        'get cursor
                        If results IsNot Nothing Then
                            If results.containskey("cursor") Then
                                nextcursor = results("cursor")
                            End If
                            If results.containskey("data") Then
                                results = results("data")
                                If results.containskey("results") Then
                                    results = results("results")

                                    Try
                                        ' The count is compared with the textbox text, which is
                                        ' converted at run time. A non-numeric limit throws and
                                        ' stops paging after this page.
                                        If results.length < txtNonDocItemLimit.Text Then
                                            bolContinue = False
                                        End If
                                    Catch ex As Exception
                                        bolContinue = False
                                    End Try
                                    For Each ThisItem In results
                                        'get workspace contents
                                        If bolProcessing Then
                                            ' Each workspace found is exported under txtExportTo,
                                            ' with the export path also used as the base path.
                                            ExportFolder(ThisItem("id"), ThisItem("name"), txtExportTo.Text, txtExportTo.Text, True, False, "workspace")
                                        Else
                                            Exit For
                                        End If

                                    Next
                                End If
                            End If
                        Else
                            bolContinue = False
                        End If

                    Loop
                Else
                    'Custom search
                    If File.Exists(strcustomsearchid) Then

                        WriteLog(bolLog, "Searching for workspaces using CSV File " + strcustomsearchid)

                        ' The CSV file is decoded as UTF-8.
                        Dim oReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(strcustomsearchid, System.Text.Encoding.UTF8)

                        Dim currentRow As String()
                        Dim intsearchcount As Integer = 0
                        Dim bolshowcontinue As Boolean = False

                        oReader.Delimiters = New String() {","}
                        oReader.TextFieldType = FileIO.FieldType.Delimited

                        ' Each row gets fresh paging state: its cursor is cleared and the
                        ' continuation prompt is re-armed.
                        While Not oReader.EndOfData

                            intsearchcount += 1

                            currentRow = oReader.ReadFields()


                            ' The row is logged with its fields rejoined by "~".
                            WriteLog(bolLog, "CSV data row " + intsearchcount.ToString + " : " + String.Join(strdelimiter, currentRow))

                            'Begin search per row
                            bolContinue = True
                            bolshowcontinue = False
                            nextcursor = ""

                            'reset
                            While bolContinue

                                ' The first page of a row is fetched without asking. Each later
                                ' page needs a Yes, and No moves on to the next row.
                                If bolshowcontinue Then
                                    If MessageBox.Show("Load next " + txtNonDocItemLimit.Text.ToString + "?", "Searching workspaces", MessageBoxButtons.YesNo) = DialogResult.No Then
                                        Exit While
                                    End If
                                Else
                                    bolshowcontinue = True
                                End If

                                ' A library value starting with "%csv" is resolved through
                                ' GetCSVString against the current row. It is accepted only if the
                                ' result is non-empty and no longer starts with "%csv"; otherwise
                                ' the whole search ends.
                                If strdatabase.StartsWith("%csv") Then
                                    bolParamHasCSV = False
                                    csvdatabase = GetCSVString(strdatabase, currentRow, bolParamHasCSV)

                                    If csvdatabase <> "" And Not csvdatabase.StartsWith("%csv") Then
                                        strEndpoint = ("/libraries/" + csvdatabase + "/workspaces?paging_mode=standard_cursor&sort_order=asc&total=true&limit=" + txtNonDocItemLimit.Text.ToString)
                                    Else
                                        MessageBox.Show("Database value not found in CSV file")
                                        Me.Cursor = Cursors.Default
                                        oReader.Close()
                                        Exit Sub
                                    End If
                                Else
                                    strEndpoint = ("/libraries/" + strdatabase + "/workspaces?paging_mode=standard_cursor&sort_order=asc&total=true&limit=" + txtNonDocItemLimit.Text.ToString)
                                End If

                                ' Cleared before the filters are built so that only the filters
                                ' can set it. If none of them does, the row makes no request.
                                bolParamHasCSV = False

                                'build search parameters
                                For i = 2 To strsearchitems.Length - 1

                                    strParam = strsearchitems(i).Split("=")(0)
                                    strValue = strsearchitems(i).Split("=")(1)

                                    ' Each filter value is resolved against the row, and a filter
                                    ' whose resolved value is empty is left out of the query.
                                    csvdatabase = GetCSVString(strValue, currentRow, bolParamHasCSV)

                                    If csvdatabase <> "" Then
                                        strEndpoint = strEndpoint + "&" + strParam + "=" + System.Web.HttpUtility.UrlEncode(csvdatabase)
                                    End If

                                Next

                                ' Rows whose filters do not draw on the CSV are skipped by ending
                                ' their paging loop at once.
                                If bolParamHasCSV Then

                                    If nextcursor <> "" Then
                                        If chkDebug.Checked Then
                                            WriteLog(True, "DEBUG: cursor=" & nextcursor)
                                        End If
                                        RefreshToken()
                                        strEndpoint = strEndpoint + "&cursor=" + (nextcursor)
                                    End If

                                    results = RestCall(strEndpoint, "GET")
                                    'get cursor
                                    If results IsNot Nothing Then
                                        If results.containskey("cursor") Then
                                            nextcursor = results("cursor")
                                        End If
                                        If results.containskey("data") Then
                                            results = results("data")
                                            If results.containskey("results") Then
                                                results = results("results")

                                                Try
                                                    ' This is the same short-page test as the standard
                                                    ' search. A page smaller than the limit ends this
                                                    ' row's paging.
                                                    If results.length < txtNonDocItemLimit.Text Then
                                                        bolContinue = False
                                                    End If
                                                Catch ex As Exception
                                                    bolContinue = False
                                                End Try
                                                For Each ThisItem In results
                                                    'get workspace contents
                                                    If bolProcessing Then
                                                        ExportFolder(ThisItem("id"), ThisItem("name"), txtExportTo.Text, txtExportTo.Text, True, False, "workspace")
                                                    Else
                                                        Exit For
                                                    End If

                                                Next
                                            End If
                                        End If
                                    End If
                                Else
                                    bolContinue = False
                                End If

                            End While

                        End While
                        ' Closed here and also before the early exit when the library lookup
                        ' fails.
                        oReader.Close()


                        lblSearchCount.Text = "Found: " + tvSearch.Nodes.Count.ToString
                    Else
                        WriteLog(bolLog, "CSV File " + txtCSVFile.Text + " does not exist")
                    End If


                End If

            End If


        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim strErrorLineNo As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            strErrorLineNo = strErrorLineNo.Replace(Chr(13) + Chr(10), "")
            WriteLog(bolLog, "ERROR: in ExportSearch: Line number " + strErrorLineNo + " : " + ex.Message)
            WriteException("ERROR: in ExportSearch: Line number " + strErrorLineNo + " : " + ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Returns the parsed JSON response, or Nothing when a WebException is caught. Other exceptions
    ''' propagate to the caller.
    ''' </summary>
    Public Function RestCall(endpoint As String, method As String, Optional jsonstring As String = "")

        Try
            'create the HttpWebRequest and configure
            ServicePointManager.Expect100Continue = True
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            ' Relative paths such as "/libraries/X/documents" are prefixed with customerendpoint,
            ' and full URLs are used as given.
            If Not endpoint.StartsWith("http") Then
                endpoint = customerendpoint + endpoint
            End If

            ' The token is refreshed before every call, so a long export keeps a valid
            ' X-Auth-Token.
            RefreshToken()

            Dim request As HttpWebRequest = WebRequest.CreateHttp(endpoint)
            ' txtTimeout holds seconds and is converted at run time. For example, "30" gives 30000
            ' ms.
            request.Timeout = txtTimeout.Text * 1000

            request.Method = method
            request.Accept = "*/*"

            request.Headers("X-Auth-Token") = x_auth_token

            request.ContentType = "application/json"
            ' A body is written only for a non-empty jsonstring, so plain GETs send no content.
            If jsonstring <> "" Then


                Dim requestdata As Byte() = Encoding.UTF8.GetBytes(jsonstring)
                request.ContentLength = requestdata.Length

                ' Send data...
                Dim requestStream As Stream = request.GetRequestStream()
                requestStream.Write(requestdata, 0, requestdata.Length)
                requestStream.Close()

            End If

            If chkDebug.Checked Then
                WriteLog(True, "DEBUG: Endpoint=" + (endpoint))
            End If


            Dim response As HttpWebResponse = request.GetResponse()
            TrafficOptimisation(response)
            ' The response is read as UTF-8, and jsonstring is reused to hold the response text.
            Dim reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
            jsonstring = reader.ReadToEnd()
            reader.Close()
            response.Close()
            ' JavaScriptSerializer returns dictionaries for JSON objects and object arrays for
            ' JSON arrays, and callers index the result late-bound on that basis.
            Dim jsresult As Object = New JavaScriptSerializer().DeserializeObject(jsonstring)

            ' Each successful call moves token_expiry to token_expires_seconds from now.
            token_expiry = DateAdd(DateInterval.Second, token_expires_seconds, Now())

            Return jsresult
        Catch exw As WebException

            ' When the server replied with an error status, its body is logged along with the
            ' message and the endpoint.
            Dim wr = DirectCast(exw.Response, HttpWebResponse)
            If wr IsNot Nothing Then
                Dim strerror As String
                Using sr As New StreamReader(wr.GetResponseStream())
                    strerror = sr.ReadToEnd()
                End Using
                WriteLog(bolLog, "ERROR in RESTCALL: " + strerror)
                WriteExceptionLog("ERROR in RESTCALL: " + strerror)
            End If
            WriteLog(bolLog, "ERROR in RESTCALL: " + exw.Message)
            WriteLog(bolLog, "ERROR in RESTCALL - Endpoint: " + endpoint)
            WriteExceptionLog("ERROR in RESTCALL: " + exw.Message)
            WriteExceptionLog("ERROR in RESTCALL - Endpoint: " + endpoint)
        End Try

    End Function


    ''' <summary>
    ''' Reserves a document number in the given library through the reserve endpoint.
    ''' </summary>
    Private Function GetNextDocNum(db As String) As Long
        ' Returns 0 if the call fails, if RestCall returns Nothing, or if the expected fields are
        ' missing, since every error is caught below.
        GetNextDocNum = 0

        Try


            Dim Endpoint As String = ("/libraries/" + db + "/documents/reserve")
            Dim results = RestCall(Endpoint, "GET")

            results = results("data")
            GetNextDocNum = results("document_number")

        Catch EX As Exception
            WriteLog(bolLog, "ERROR: in GetNextDocNum: " + EX.Message)
            WriteException("ERROR: in GetNextDocNum: " + EX.Message)

        End Try

    End Function

End Class
