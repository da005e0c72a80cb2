' Exports the documents matched by a saved search folder to a location on disk, and keeps the
' access token used for REST calls current. ExportSearchFolder reads the folder's search profile,
' builds one document query per listed library, then pages through each query with an offset and
' passes every document to ExportDoc, retrying failures and tallying outcomes in the caller's
' ByRef counters. Its loops stop once the shared bolProcessing flag is False, and call DoEvents so
' the form stays responsive during long exports. Option Compare Text makes string comparisons,
' including the Select Case matches on profile keys, case-insensitive.
Option Compare Text

Imports System
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.IO
Imports System.Web
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization
Imports System.ComponentModel
Imports Newtonsoft.Json

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Keeps the shared x_auth_token current and, on the URL path, also replaces refresh_token and
    ''' token_expiry; any failure is only logged, so the old values stay in place.
    ''' </summary>
    Private Sub RefreshToken()
        'check to see whether the token needs to be refreshed
        Try
            ' When rbweldaVo is unchecked, the host session supplies the token and is renewed only
            ' once it reports itself disconnected. Otherwise the refresh token is exchanged at the
            ' server URL.
            If rbweldaVo.Checked = False Then
                If session IsNot Nothing Then
                    ' Nothing happens when there is no session object or while it still reports
                    ' itself connected.
                    If session.Connected = False Then
                        session.RenewAuthToken()
                        x_auth_token = session.AuthToken
                        WriteLog(bolLog, "Token Refreshed (session)")
                    End If
                End If
            Else
                'refresh 10 seconds before the expiry time to make sure it doesn't expire
                If token_expiry <= DateAdd(DateInterval.Second, 10, Now) Then
                    ' The token endpoint is the server URL typed on the form plus a fixed path.
                    Dim reqURL As String = txtServerURL.Text & "/auth/oauth2/token"
                    Dim Request As HttpWebRequest = DirectCast(WebRequest.Create(reqURL), HttpWebRequest)
                    ' Form-encoded body: only the refresh token is URL-encoded; client id and
                    ' secret are appended as they stand.
                    Dim Data As String = "grant_type=refresh_token"
                    Data &= "&refresh_token=" & HttpUtility.UrlEncode(refresh_token)
                    Data &= "&client_id=" & client_id
                    Data &= "&client_secret=" & client_secret
                    Dim ByteData() As Byte = Encoding.ASCII.GetBytes(Data)
                    Request.Method = "POST"
                    Request.ContentType = "application/x-www-form-urlencoded"
                    ' ContentLength comes from the byte count; ASCII gives one byte per character,
                    ' so it equals the string length.
                    Request.ContentLength = ByteData.Length

                    Using postStream = Request.GetRequestStream()
                        postStream.Write(ByteData, 0, ByteData.Length)
                    End Using

                    ' A non-success HTTP status makes GetResponse throw, which lands in the Catch
                    ' before any token field is overwritten.
                    Dim Response As WebResponse = Request.GetResponse
                    Dim sr As New System.IO.StreamReader(Response.GetResponseStream())
                    Dim responseText As String = sr.ReadToEnd()
                    sr.Close()
                    Response.Close()
                    Dim serializer As JavaScriptSerializer = New JavaScriptSerializer()
                    Dim json As Object = serializer.Deserialize(Of Object)(responseText)
                    x_auth_token = json("access_token")
                    refresh_token = json("refresh_token")
                    ' expires_in is in seconds; e.g. 3600 received at time T sets expiry to
                    ' T+3600s, so the check above starts refreshing once Now reaches T+3590s.
                    token_expiry = DateAdd(DateInterval.Second, json("expires_in"), Now)
                    'rather than maintain another var use the expiry datetime instead
                    WriteLog(bolLog, "Token Refreshed (url)")
                End If
            End If
        Catch ex As Exception

            Dim st = New System.Diagnostics.StackTrace(ex, True)
            ' Keeps the text after the first ":line " marker in the trace; with no marker IndexOf
            ' gives -1 and the substring starts at position 5 of the whole trace.
            Dim errorLine As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            ' Joins any remaining frames onto one line so the log entry stays on a single line.
            errorLine = errorLine.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in RefreshToken: Line number " & errorLine & " : " & ex.Message)
            WriteException("ERROR: in RefreshToken: Line number " & errorLine & " : " & ex.Message, Nothing, Nothing)

        End Try

    End Sub

    ''' <summary>
    ''' Counters are only incremented, never reset, so the caller's totals accumulate across calls.
    ''' Work runs in two phases: build the query list, then page through each query.
    ''' </summary>
    Private Sub ExportSearchFolder(db As String, folderid As String, location As String, ByRef exporteddocs As Integer, ByRef faileddocs As Integer, ByRef duplicatedocs As Integer, ByRef totaldocsinfolder As Integer)
        Dim endpoint As String
        Dim search_folder_parameters As String = ""
        Dim Searches As New List(Of String)
        Try

            endpoint = "/libraries/" & db & "/search-folders/" & folderid
            ' Fetches the search folder's definition; its searchprofile holds key/value search
            ' criteria.
            Dim json = RestCall(endpoint, "GET", "")
            Dim databases() As String
            If json IsNot Nothing Then
                ' Without data or a searchprofile, Searches stays empty and nothing is exported.
                If json.containskey("data") Then
                    json = json("data")
                    If json.containskey("searchprofile") Then
                        ' First pass only finds the comma-separated library list; e.g. "A,B"
                        ' yields two queries.
                        For Each search In json("searchprofile")
                            Select Case search.key
                                Case "databases"
                                    databases = search.value.ToString.Split(",")
                            End Select
                        Next

                        For Each database As String In databases

                            ' limit sets the page size, and the same value is the offset step used
                            ' when paging below.
                            search_folder_parameters = "/libraries/" & database & "/documents?paging_mode=standard&total=true&limit=" & doclimitexport.ToString

                            For Each search In json("searchprofile")
                                Select Case search.key
                                    Case "databases"
                                    ' Listed with no action so the library list is not passed
                                    ' through by Case Else.
                                    Case "container"
                                        ' The container id is prefixed with the folder's own
                                        ' library db, not the library being queried.
                                        search_folder_parameters &= "&container_id=" & HttpUtility.UrlEncode(db + "!" + search.value)
                                    Case "comments_fulltext"
                                        search_folder_parameters &= "&comments=" & HttpUtility.UrlEncode(search.value)
                                    Case "docnum"
                                        search_folder_parameters &= "&document_number=" & HttpUtility.UrlEncode(search.value)
                                    Case "version"
                                        search_folder_parameters &= "&document_version=" & HttpUtility.UrlEncode(search.value)
                                    Case "create_date_relative"
                                        search_folder_parameters &= "&create_date=" & HttpUtility.UrlEncode(search.value)
                                    Case "create_date_start"
                                        search_folder_parameters &= "&create_date_from=" & HttpUtility.UrlEncode(search.value)
                                    Case "create_date_end"
                                        search_folder_parameters &= "&create_date_to=" & HttpUtility.UrlEncode(search.value)
                                    Case "edit_date_relative"
                                        search_folder_parameters &= "&edit_date=" & HttpUtility.UrlEncode(search.value)
                                    Case "edit_date_start"
                                        search_folder_parameters &= "&edit_date_from=" & HttpUtility.UrlEncode(search.value)
                                    Case "edit_date_end"
                                        search_folder_parameters &= "&edit_date_to=" & HttpUtility.UrlEncode(search.value)
                                    Case "emails_only"
                                        ' These two keys only act as flags; their values are not
                                        ' read.
                                        search_folder_parameters &= "&email_only=true"
                                    Case "documents_only"
                                        search_folder_parameters &= "&exclude_emails=true"
                                    Case "fulltext"
                                        search_folder_parameters &= "&anywhere=" & HttpUtility.UrlEncode(search.value)
                                    Case Else
                                        ' Any other profile key is passed through under its own
                                        ' name, with its value URL-encoded.
                                        search_folder_parameters &= "&" & search.key & "=" & HttpUtility.UrlEncode(search.value)
                                End Select
                            Next

                            If chkLatestVersionsOnly.Checked = False Then
                                ' Only sent when the box is unchecked; otherwise the server's
                                ' default version filter applies.
                                search_folder_parameters &= "&latest=false"
                            End If
                            Searches.Add(search_folder_parameters)
                            WriteLog(bolLog, "GetSearchFolderURL=" & search_folder_parameters)
                        Next
                    End If
                End If
            End If

            For Each search As String In Searches

                endpoint = search

                ' Each query pages independently, starting at offset zero.
                Dim moredocsretrieved As Boolean = True
                Dim retrievaloffset As Integer = 0

                'Now get all the documents
                Dim docsretrieved As Integer

                Dim endpointtouse As String = endpoint
                While moredocsretrieved = True And bolProcessing = True

                    If retrievaloffset > 0 Then
                        ' The offset is appended to the base query each time, so it never
                        ' accumulates; with a limit of 100 the pages use offset=100, 200 and so
                        ' on.
                        endpointtouse = endpoint & "&offset=" & retrievaloffset.ToString
                    End If

                    ' A Nothing reply ends this query; otherwise paging goes on until a page comes
                    ' back empty, so a short last page still leads to one more request.
                    json = RestCall(endpointtouse, "GET", "")
                    If json Is Nothing Then
                        'there are no documents so ...
                        moredocsretrieved = False
                        Console.WriteLine("No docs")
                    Else
                        json = json("data")("results")
                        If json.length = 0 Then
                            Console.WriteLine("No docs2")
                            'there are no documents so ...
                            moredocsretrieved = False
                        Else

                            For Each document In json
                                ' Running count used only for console output.
                                docsretrieved += 1
                                Console.WriteLine(docsretrieved.ToString + " " + document("id"))
                                If chkDebug.Checked = True Then
                                    WriteLog(True, "DEBUG: Exporting Doc=" + document("id"))
                                End If
                                Dim bolsuccess As Boolean = True
                                Dim attempt As Integer = 0
                                Dim bolsavedoc As Boolean
                                Dim bolduplicate As Boolean
                                ' Repeats while bolsuccess stays True; the duplicate and give-up
                                ' branches clear it here, and it is also passed to ExportDoc.
                                While bolsuccess
                                    Dim lvi As ListViewItem
                                    If attempt > 0 Then
                                        lvi = lvProgress.Items.Add("Error exporting " + document("id") + "...Retrying export (" + attempt.ToString + ")")
                                        lvi.EnsureVisible()
                                        lvi.ForeColor = Color.DarkOrange
                                        WriteLog(bolLog, "Error exporting " + document("id") + "...Retrying export (" + attempt.ToString + ")")
                                        WriteException("Error exporting " + document("id") + "...Retrying export (" + attempt.ToString + ")", Nothing, Nothing)
                                    End If
                                    If ExportDoc(document, location, bolduplicate, bolsuccess, "") = True Then
                                        bolsavedoc = True
                                        exporteddocs += 1
                                        ' Accumulates each exported document's size field into the
                                        ' shared total.
                                        totalsize += document("size")
                                    Else
                                        ' A duplicate is counted separately and not retried, but
                                        ' it still counts as saved, so no failure line is shown.
                                        If bolduplicate Then
                                            duplicatedocs += 1
                                            bolsuccess = False
                                            bolsavedoc = True
                                        Else
                                            ' attempt starts at 0, so the document gets up to ten
                                            ' ExportDoc calls (attempts 0 to 9) before it is
                                            ' counted as failed.
                                            If attempt >= 9 Then
                                                'failed export
                                                faileddocs += 1
                                                bolsuccess = False
                                                bolsavedoc = False
                                            Else
                                                attempt += 1
                                            End If
                                        End If
                                    End If
                                    ' Keeps the form responsive between attempts.
                                    System.Windows.Forms.Application.DoEvents()
                                End While

                                ' Only the give-up branch leaves bolsavedoc False, so only that
                                ' case reports a failure.
                                If bolsavedoc = False Then
                                    Dim lvi As ListViewItem
                                    lvi = lvProgress.Items.Add("Export failed for document: " + document("id"))
                                    lvi.EnsureVisible()
                                    lvi.ForeColor = Color.Red
                                    WriteLog(bolLog, "ERROR: Export failed for document: " + document("id"))
                                    WriteException("ERROR: Export failed for document: " + document("id"), Nothing, Nothing)
                                End If

                                ' Checked after each document so a stop takes effect mid-page
                                ' instead of at the end of the page.
                                If bolProcessing = False Then
                                    'set the end to processing and exit out of the folder
                                    moredocsretrieved = False
                                    Exit For
                                End If
                                System.Windows.Forms.Application.DoEvents()
                            Next

                            ' With neither license flag set, paging stops after the first page, so
                            ' at most one page of doclimitexport documents is exported per query.
                            If bolLicensedExport = False And bolLicensedExportPro = False Then
                                'without an export license only the first batch of documents is exported
                                moredocsretrieved = False
                                Dim lvi As ListViewItem
                                lvi = lvProgress.Items.Add("No export license: Only 10 documents per folder can be export")
                                lvi.EnsureVisible()
                                lvi.ForeColor = Color.DarkOrange

                            End If
                        End If

                        ' Advances by the page size even when paging is about to stop; e.g. with a
                        ' limit of 50 the next request would use offset=50.
                        retrievaloffset += doclimitexport

                    End If

                End While

            Next

        Catch ex As Exception

            ' Same line-number extraction as in RefreshToken.
            Dim st = New System.Diagnostics.StackTrace(ex, True)
            Dim errorLine As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            errorLine = errorLine.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in ExportSearchFolder: Line number " & errorLine & " : " & ex.Message)
            WriteException("ERROR: in ExportSearchFolder: Line number " & errorLine & " : " & ex.Message, Nothing, Nothing)

        End Try

    End Sub

    ''' <summary>
    ''' Queries the folder's documents filtered by document number and treats any non-empty data
    ''' array as a match. If anything throws, the error is logged and the function ends without a
    ''' Return, so it yields False.
    ''' </summary>
    Private Function DocIsInFolder(db As String, folderid As String, docnum As Long) As Boolean
        Try
            Dim endpoint As String = "/libraries/" & db & "/folders/" & folderid & "/documents?total=true&document_number=" & docnum.ToString
            Dim json = RestCall(endpoint, "GET", "")
            ' Any null reply or missing data key throws here and goes to the Catch.
            json = json("data")
            If json.length = 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Dim st = New System.Diagnostics.StackTrace(ex, True)
            Dim errorLine As String = st.ToString.Substring(st.ToString.IndexOf(":line ") + 6)
            errorLine = errorLine.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in DocIsInFolder: Line number " & errorLine & " : " & ex.Message)
            WriteException("ERROR: in DocIsInFolder: Line number " & errorLine & " : " & ex.Message, Nothing, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Next returns a value from Min up to but not including Max; e.g. (1, 5) gives 1 to 4.
    ''' </summary>
    Public Function GetRandom(ByVal Min As Integer, ByVal Max As Integer) As Integer
        Dim Generator As System.Random = New System.Random()
        Return Generator.Next(Min, Max)
    End Function

    ''' <summary>
    ''' Returns True for every document; the argument is not read.
    ''' </summary>
    Private Function ExportAllowed(document As Object) As Boolean
        Return True
    End Function
End Class
