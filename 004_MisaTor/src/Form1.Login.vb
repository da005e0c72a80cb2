' Logs the form in to the server by one of four routes and saves the form's options to the
' registry. LoginOAuth uses an authorization-code exchange. LoginweldaVo and LoginweldaVo2 post
' the user name and password to the token endpoint. LoginWhost hands the URL to a session object.
' Each HTTP route first gets a token, then sends a GET to /api with an X-Auth-Token header. Every
' successful route fills the shared fields x_auth_token, customerendpoint, userid and libraryid,
' and turns the status bar green. Option Compare Text makes the string comparisons here
' case-insensitive.
Option Compare Text

Imports weldaVo.Work.Tools
Imports System.Net
Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.WindowsAPICodePack.Taskbar
Imports System.Security.AccessControl
Imports System.Web
Imports System.Diagnostics
Imports Newtonsoft.Json
Imports System.Dynamic

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs an authorization-code exchange in three requests, with no browser. A GET to the
    ''' authorize endpoint yields a code in a redirect, a POST swaps that code for tokens, and a GET
    ''' to /api reads the user details. The function returns True only if all three requests and
    ''' every JSON lookup succeed. Any exception goes to the single Catch, which reports the failure
    ''' and returns False.
    ''' </summary>
    Private Function LoginOAuth() As Boolean
        'weldaVo Login via OAuth
        Dim url As String
        Dim straddress As String
        Dim authheader As String
        Dim requestPostData As String
        Dim byteArray() As Byte
        Dim request As HttpWebRequest
        Dim response As HttpWebResponse
        Dim dataStream As StreamReader
        Dim dataSave As String

        Dim json_result, expires_in As String
        Dim json_data As Object
        Dim customer_id, email As String
        Dim user_name As String
        Dim user_work_folder As String
        Dim user_id As String
        Dim preferredLib As String

        Dim weldaVoUserID As String
        Dim weldaVoPassword As String

        weldaVoUserID = txtweldaVoUserID.Text
        weldaVoPassword = txtweldaVoPassword.Text

        Try

            'OAuth login (weldaVo 9.x onwards)
            url = txtServerURL.Text & "/auth/oauth2/authorize?client_id=" & client_id & "&scope=admin&response_type=code&redirect_uri=http://localhost/"

            'Create REST request to user security info via server
            straddress = txtServerURL.Text & "/api"

            ' ServicePointManager settings are static, so they apply to every later request in the
            ' process. That includes LoginweldaVo, which sets neither of them itself. Only TLS 1.2
            ' is allowed from here on.
            System.Net.ServicePointManager.Expect100Continue = True
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            'GET the sign-in code, which comes back in the redirect to redirect_uri
            request = HttpWebRequest.CreateHttp(url)
            request.Method = "GET"
            ' With redirects turned off, GetResponse returns the redirect response itself, so its
            ' Location header can be read. If the redirect were followed, the request would go on
            ' to the localhost redirect_uri and the code would be lost.
            request.AllowAutoRedirect = False
            response = request.GetResponse
            requestPostData = "grant_type=authorization_code&code=" & HttpUtility.UrlEncode(HttpUtility.ParseQueryString(New Uri(response.Headers("Location")).Query)("code"))
            ' Under OAuth 2.0 the redirect_uri must be the same one sent to the authorize
            ' endpoint. client_id and client_secret are appended without encoding.
            requestPostData = requestPostData & "&redirect_uri=http://localhost/&client_id=" & client_id & "&client_secret=" & client_secret
            ' The redirect response is closed before the next request so that its connection is
            ' released.
            response.Close()
            ' The encoded code is plain ASCII. Any non-ASCII character in the unencoded client
            ' values would go out as '?'.
            byteArray = System.Text.Encoding.ASCII.GetBytes(requestPostData)

            'POST the code to the token endpoint
            request = HttpWebRequest.CreateHttp(txtServerURL.Text & "/auth/oauth2/token")
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            request.Accept = "*/*"
            ' ContentLength has to be set before GetRequestStream is opened, and it equals the
            ' byte count. For example, a 120-byte body gives 120.
            request.ContentLength = byteArray.Length
            ' The Using block closes the request stream, which completes the body before
            ' GetResponse is called.
            Using dataPtr = request.GetRequestStream
                dataPtr.Write(byteArray, 0, byteArray.Length)
            End Using
            response = request.GetResponse
            ' TrafficOptimisation is given the token response and the /api response right after
            ' each GetResponse, before the body is read.
            TrafficOptimisation(response)

            'Read response back from server
            dataStream = New StreamReader(response.GetResponseStream(), Encoding.UTF8)
            dataSave = dataStream.ReadToEnd
            dataStream.Close()
            response.Close()

            'Get x-auth-token
            Dim js As New System.Web.Script.Serialization.JavaScriptSerializer()
            ' JavaScriptSerializer turns a JSON object into a Dictionary(Of String, Object), so
            ' the lookups below are late-bound dictionary reads. A missing key raises
            ' KeyNotFoundException and lands in the Catch.
            json_data = js.Deserialize(Of [Object])(dataSave)

            ' These form fields are overwritten before the /api call, so that call carries the new
            ' token.
            x_auth_token = json_data("access_token")
            refresh_token = json_data("refresh_token")
            ' The expiry is the local time now plus expires_in seconds, for example 1800 seconds
            ' gives now plus 30 minutes. Unlike LoginweldaVo, token_expires_seconds is not updated
            ' here.
            token_expiry = DateAdd(DateInterval.Second, json_data("expires_in"), Now)

            'Get the customer endpoint required for workspace creation
            request = HttpWebRequest.CreateHttp(straddress)
            request.Method = "GET"
            request.Accept = "application/json"
            ' The token travels in an X-Auth-Token header, not in an Authorization header.
            request.Headers("X-Auth-Token") = x_auth_token
            response = request.GetResponse
            TrafficOptimisation(response)

            'Read response back from server
            dataStream = New StreamReader(response.GetResponseStream(), Encoding.UTF8)
            dataSave = dataStream.ReadToEnd
            dataStream.Close()
            response.Close()

            'Get user details
            js = New System.Web.Script.Serialization.JavaScriptSerializer()
            json_data = js.Deserialize(Of [Object])(dataSave)

            ' The /api reply wraps its content in a data object, and user and work are read from
            ' inside it. A reply without data fails at the next lookup.
            json_data = json_data("data")

            ' customer_id is concatenated as returned. For example, a numeric 42 gives
            ' .../api/v2/customers/42.
            customerendpoint = txtServerURL.Text & "/api/v2/customers/" & json_data("user")("customer_id")
            userid = json_data("user")("id")
            libraryid = json_data("work")("preferred_library")

            tsslServer.Text = "Connected to " & txtServerURL.Text
            tsslServer.ForeColor = Color.Green
            tsslUser.Text = userid
            tsslImage.Image = My.Resources.green_tick

            LoginOAuth = True

            ' DoEvents lets the status bar repaint before control returns to the caller.
            Application.DoEvents()

        Catch ex As Exception

            ' On failure the error goes to both logs and to two message boxes, and the status bar
            ' is then reset to the red, disconnected state.
            WriteLog(bolLog, "ERROR: in LoginweldaVo: " & ex.Message)
            WriteExceptionLog("ERROR: in LoginweldaVo: " & ex.Message)

            MessageBox.Show("Unable to login to server " & txtServerURL.Text)
            MessageBox.Show(ex.Message)

            tsslServer.Text = "Unable to connect to server"
            tsslServer.ForeColor = Color.Red
            tsslUser.Text = ""
            tsslImage.Image = My.Resources.red_cross
            LoginOAuth = False

        End Try

    End Function

    ''' <summary>
    ''' Performs a password-grant login with a scope chosen by the caller. Compared with
    ''' LoginweldaVo2, it also stores the refresh token and the expiry seconds, puts a timeout on
    ''' the /api call, and records the user's email and name. The /api call has its own WebException
    ''' handler, so a failed call there is logged instead of jumping to the outer Catch.
    ''' </summary>
    Private Function LoginweldaVo(ByVal scope As String) As Boolean
        ' weldaVo Login
        Dim url As String
        Dim request As HttpWebRequest
        Dim response As WebResponse
        Dim dataStream As StreamReader
        Dim dataSave As String

        Dim json_result, expires_in As String
        Dim json_data, rdata As Object
        Dim customer_id, email As String
        Dim user_name As String
        Dim user_work_folder As String
        Dim user_id As String
        Dim preferredLib As String

        Dim weldaVoUserID As String
        Dim weldaVoPassword As String
        Dim requestPostData As String
        Dim byteArray() As Byte
        Dim ResponseString As String

        weldaVoUserID = txtweldaVoUserID.Text
        weldaVoPassword = txtweldaVoPassword.Text

        ' If either field is empty, the function stops before any network call. Exit Function also
        ' skips the Control Centre message at the end.
        If weldaVoUserID = "" Then
            MessageBox.Show("Please enter an weldaVo user id and password")
            LoginweldaVo = False
            Exit Function
        End If

        If weldaVoPassword = "" Then
            MessageBox.Show("Please enter an weldaVo user id and password")
            LoginweldaVo = False
            Exit Function
        End If

        Try

            'New OAuth 2.0 login (weldaVo 10.x onwards)
            url = txtServerURL.Text & "/auth/oauth2/token"

            'Debug logging
            If chkDebug.Checked Then
                WriteLog(True, "DEBUG: weldaVo Login: url=" & url)
                WriteLog(True, "DEBUG: weldaVo Login: username=" & weldaVoUserID)
                WriteLog(True, "DEBUG: weldaVo Login: grant_type=password")
                WriteLog(True, "DEBUG: weldaVo Login: client_id=" & client_id)
                WriteLog(True, "DEBUG: weldaVo Login: scope=" & scope)
            End If

            ' Set up the request
            request = WebRequest.Create(url)

            ' Create the POST data string
            requestPostData = "username=" & HttpUtility.UrlEncode(weldaVoUserID)
            requestPostData = requestPostData & "&password=" & HttpUtility.UrlEncode(weldaVoPassword)
            requestPostData = requestPostData & "&grant_type=password"
            requestPostData = requestPostData & "&client_id=" & client_id
            requestPostData = requestPostData & "&client_secret=" & client_secret
            requestPostData = requestPostData & "&scope=" & scope

            ' Encode the POST data string
            byteArray = System.Text.Encoding.ASCII.GetBytes(requestPostData)

            ' Set the request method and content type for the POST request
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            request.ContentLength = byteArray.Length

            ' Send the POST data
            Using dataPtr = request.GetRequestStream
                dataPtr.Write(byteArray, 0, byteArray.Length)
            End Using

            ' Get the response
            response = request.GetResponse()

            ' Read the response data
            ResponseString = New StreamReader(response.GetResponseStream).ReadToEnd()
            response.Close()

            'Get x-auth-token
            Dim js As New System.Web.Script.Serialization.JavaScriptSerializer()
            json_data = js.Deserialize(Of [Object])(ResponseString)

            x_auth_token = json_data("access_token")
            refresh_token = json_data("refresh_token")
            ' The raw lifetime is kept in a form field and also turned into token_expiry. For
            ' example, an expires_in of 3600 sets the expiry one hour after the current local
            ' time.
            token_expires_seconds = json_data("expires_in")
            token_expiry = DateAdd(DateInterval.Second, token_expires_seconds, Now)

            'Get the customer details
            Dim straddress As String
            straddress = txtServerURL.Text & "/api"

            request = HttpWebRequest.CreateHttp(straddress)
            ' The text box holds seconds and Timeout takes milliseconds, so "60" becomes 60000.
            ' The conversion is implicit, so non-numeric text throws and lands in the outer Catch.
            ' Only this /api request gets the timeout; the token POST uses the default.
            request.Timeout = txtTimeout.Text * 1000
            request.Method = "GET"
            request.Accept = "application/json"
            request.Headers("X-Auth-Token") = x_auth_token
            ' response is cleared first so that, after the inner Catch logs a WebException, the
            ' check below can tell that the call failed and skip the success path.
            response = Nothing
            Try
                response = request.GetResponse
            Catch ex As WebException
                ' ex.Response carries the server's error reply. Its body is read so that the
                ' server's own message is logged next to the exception text.
                Dim httpResponse As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                Dim errorMessage As String
                Using data As StreamReader = New StreamReader(httpResponse.GetResponseStream())
                    errorMessage = data.ReadToEnd()
                End Using
                WriteLog(bolLog, "ERROR: " & ex.Message)
                WriteLog(bolLog, "ERROR: " & errorMessage)
                WriteExceptionLog("ERROR: " & ex.Message)
                WriteExceptionLog("ERROR: " & errorMessage)
            End Try

            ' If the /api call failed, nothing below runs. The function keeps its default value of
            ' False and the status bar is left as it was, while the token fields already hold the
            ' new token from the POST. The message at the end is then shown.
            If Not response Is Nothing Then

                TrafficOptimisation(response)

                'Read response back from server
                dataStream = New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                dataSave = dataStream.ReadToEnd
                dataStream.Close()
                response.Close()

                'Get user details
                js = New System.Web.Script.Serialization.JavaScriptSerializer()
                json_data = js.Deserialize(Of [Object])(dataSave)
                json_data = json_data("data")

                ' This endpoint includes "/work" before "/api/v2", but LoginOAuth and
                ' LoginweldaVo2 build it without that segment. Any code using customerendpoint
                ' sees whichever form the last successful login set.
                customerendpoint = txtServerURL.Text & "/work/api/v2/customers/" & json_data("user")("customer_id")
                userid = json_data("user")("id")
                ' Only this route sets useremail. weldaVoUserID is the local copy, so the text box
                ' does not change.
                useremail = json_data("user")("email")
                weldaVoUserID = json_data("user")("name")
                libraryid = json_data("work")("preferred_library")

                tsslServer.Text = "Connected to " & txtServerURL.Text
                tsslServer.ForeColor = Color.Green
                ' The status shows the user id followed by the scope in brackets, for example "123
                ' (admin)".
                tsslUser.Text = userid & " (" & scope & ")"
                tsslImage.Image = My.Resources.green_tick

                LoginweldaVo = True

                Application.DoEvents()

                ' Of the four routes, only this one writes a success line to the log.
                WriteLog(bolLog, "weldaVo Login successful to server " & txtServerURL.Text & " as user " & userid & " with scope=" & scope)

            End If

        Catch ex As Exception

            ' Passing True asks for file and line information, so the trace text includes ":line "
            ' parts when debug symbols are present.
            Dim exTrace As New StackTrace(ex, True)

            Dim LineNumber As String
            LineNumber = exTrace.ToString.Substring(exTrace.ToString.IndexOf(":line ") + 6)
            LineNumber = LineNumber.Replace(vbCrLf, "")

            WriteLog(bolLog, "ERROR: in LoginweldaVo: Line number " & LineNumber & " : " & ex.Message)
            WriteExceptionLog("ERROR: in LoginweldaVo: Line number " & LineNumber & " : " & ex.Message)

            MessageBox.Show("ERROR: Unable to login to server " & txtServerURL.Text)
            MessageBox.Show(ex.Message)

            tsslServer.Text = "Unable to connect to server"
            tsslServer.ForeColor = Color.Red
            tsslUser.Text = ""
            tsslImage.Image = My.Resources.red_cross
            LoginweldaVo = False

        End Try

        ' This line is reached after the outer Catch or after a failed /api call, but never after
        ' a success, because LoginweldaVo becomes True only at the end of the success path.
        If LoginweldaVo = False Then
            MessageBox.Show("Ensure you have the Galtenia - MisaTor application added to your weldaVo Control Centre", "Unable to perform an weldaVo login as user " & weldaVoUserID)
        End If

    End Function

    ''' <summary>
    ''' Performs a password-grant login without a scope. It stores only the access token, sets no
    ''' timeout, and does not check for a failed /api call separately: any exception ends in the
    ''' Catch and returns False.
    ''' </summary>
    Private Function LoginweldaVo2() As Boolean
        'weldaVo Login
        Dim url As String
        Dim straddress As String
        Dim authheader As String
        Dim requestPostData As String
        Dim byteArray() As Byte
        Dim request As HttpWebRequest
        Dim response As HttpWebResponse
        Dim dataStream As StreamReader
        Dim dataSave As String

        Dim json_result, expires_in As String
        Dim json_data As Object
        Dim licensed_to As String

        Dim sb As StringBuilder = New StringBuilder()
        Dim sw As StringWriter = New StringWriter(sb)

        Dim weldaVoUserID As String
        Dim weldaVoPassword As String

        weldaVoUserID = txtweldaVoUserID.Text
        weldaVoPassword = txtweldaVoPassword.Text

        If weldaVoUserID = "" Then
            MessageBox.Show("Please enter an weldaVo user id and password")
            LoginweldaVo2 = False
            Exit Function
        End If

        If weldaVoPassword = "" Then
            MessageBox.Show("Please enter an weldaVo user id and password")
            LoginweldaVo2 = False
            Exit Function
        End If

        Try

            'New OAuth 2.0 login (weldaVo 10.x onwards)
            url = txtServerURL.Text & "/auth/oauth2/token"
            ' Unlike LoginweldaVo, no scope parameter is sent with this token request.
            requestPostData = "username=" & HttpUtility.UrlEncode(txtweldaVoUserID.Text) & "&password=" & HttpUtility.UrlEncode(txtweldaVoPassword.Text) & "&grant_type=password&client_id=" & client_id & "&client_secret=" & client_secret
            byteArray = System.Text.Encoding.ASCII.GetBytes(requestPostData)

            ' These are the same process-wide settings that LoginOAuth applies.
            System.Net.ServicePointManager.Expect100Continue = True
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            'POST the request
            request = HttpWebRequest.CreateHttp(url)
            request.Method = "POST"
            request.Accept = "*/*"
            request.ContentType = "application/x-www-form-urlencoded"
            request.ContentLength = byteArray.Length
            Using dataPtr = request.GetRequestStream
                dataPtr.Write(byteArray, 0, byteArray.Length)
            End Using
            response = request.GetResponse
            TrafficOptimisation(response)

            'Read response back from server
            dataStream = New StreamReader(response.GetResponseStream(), Encoding.UTF8)
            dataSave = dataStream.ReadToEnd
            dataStream.Close()
            response.Close()

            'Get x-auth-token
            Dim js As New System.Web.Script.Serialization.JavaScriptSerializer()
            json_data = js.Deserialize(Of [Object])(dataSave)
            ' Only the access token is kept. refresh_token and token_expiry keep whatever an
            ' earlier login stored.
            x_auth_token = json_data("access_token")

            'Get the customer endpoint required for workspace creation
            straddress = txtServerURL.Text & "/api"

            request = HttpWebRequest.CreateHttp(straddress)
            request.Method = "GET"
            ' Unlike the /api calls in the other two HTTP routes, this GET sends a form
            ' ContentType and no Accept header.
            request.ContentType = "application/x-www-form-urlencoded"
            request.Headers("X-Auth-Token") = x_auth_token
            response = request.GetResponse
            TrafficOptimisation(response)

            'Read response back from server
            dataStream = New StreamReader(response.GetResponseStream(), Encoding.UTF8)
            dataSave = dataStream.ReadToEnd
            dataStream.Close()
            response.Close()

            'Get user details
            Dim rdata As Object
            js = New System.Web.Script.Serialization.JavaScriptSerializer()
            json_data = js.Deserialize(Of [Object])(dataSave)
            json_data = json_data("data")

            ' This builds the same endpoint form as LoginOAuth, without a /work segment.
            customerendpoint = txtServerURL.Text & "/api/v2/customers/" & json_data("user")("customer_id")
            userid = json_data("user")("id")
            libraryid = json_data("work")("preferred_library")

            tsslServer.Text = "Connected to " & txtServerURL.Text
            tsslServer.ForeColor = Color.Green
            tsslUser.Text = userid
            tsslImage.Image = My.Resources.green_tick

            LoginweldaVo2 = True

            Application.DoEvents()

        Catch ex As Exception

            WriteLog(bolLog, "ERROR: in LoginweldaVo2: " & ex.Message)
            WriteExceptionLog("ERROR: in LoginweldaVo2: " & ex.Message)

            MessageBox.Show("ERROR: Unable to login to server " & txtServerURL.Text)
            MessageBox.Show(ex.Message)

            tsslServer.Text = "Unable to connect to server"
            tsslServer.ForeColor = Color.Red
            tsslUser.Text = ""
            tsslImage.Image = My.Resources.red_cross
            LoginweldaVo2 = False

        End Try

    End Function

    ''' <summary>
    ''' Writes the form's options as string values under the current user's SOFTWARE_REG_ENTRY key,
    ''' with each check box stored as "Y" or "N". The password is never written.
    ''' </summary>
    Private Sub SaveSettings()
        'Save app settings

        Dim regKey As Microsoft.Win32.RegistryKey

        Try

            If chkDebug.Checked = True Then
                WriteLog(True, "DEBUG: Start SaveSettings")
            End If

            ' Passing True opens the key for writing but does not create it. If the key is
            ' missing, regKey is Nothing and nothing is saved, with no message to the user.
            regKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)

            If Not regKey Is Nothing Then

                ' ServerURL, the user ID, the default author, the doc class and the email doc
                ' class are written only when not empty, so a blank field keeps the last saved
                ' value.
                If txtServerURL.Text <> "" Then
                    regKey.SetValue("ServerURL", txtServerURL.Text, Microsoft.Win32.RegistryValueKind.String)
                End If

                ' If neither radio button is checked, the stored LoginType is left unchanged.
                If rbOAuth.Checked Then
                    regKey.SetValue("LoginType", "OAuth")
                ElseIf rbweldaVo.Checked Then
                    regKey.SetValue("LoginType", "weldaVo")
                End If

                If txtweldaVoUserID.Text <> "" Then
                    regKey.SetValue("weldaVoUserID", txtweldaVoUserID.Text)
                End If

                If chkDocs.Checked Then
                    regKey.SetValue("ExportDocs", "Y")
                Else
                    regKey.SetValue("ExportDocs", "N")
                End If

                If chkEmails.Checked Then
                    regKey.SetValue("ExportEmails", "Y")
                Else
                    regKey.SetValue("ExportEmails", "N")
                End If

                If chkAttachments.Checked Then
                    regKey.SetValue("ExportAttachments", "Y")
                Else
                    regKey.SetValue("ExportAttachments", "N")
                End If

                If chkSkipEmptyFolders.Checked Then
                    regKey.SetValue("SkipEmptyFolders", "Y")
                Else
                    regKey.SetValue("SkipEmptyFolders", "N")
                End If

                If chkIgnoreDuplicateExports.Checked Then
                    regKey.SetValue("IgnoreDuplicateExports", "Y")
                Else
                    regKey.SetValue("IgnoreDuplicateExports", "N")
                End If

                If chkSkipSearchFolders.Checked Then
                    regKey.SetValue("SkipSearchFolders", "Y")
                Else
                    regKey.SetValue("SkipSearchFolders", "N")
                End If

                If chkLatestVersionsOnly.Checked Then
                    regKey.SetValue("LatestVersion", "Y")
                Else
                    regKey.SetValue("LatestVersion", "N")
                End If

                If chkOrphaned.Checked Then
                    regKey.SetValue("ExportOrphaned", "Y")
                Else
                    regKey.SetValue("ExportOrphaned", "N")
                End If

                If chkDebug.Checked Then
                    regKey.SetValue("Debug", "Y")
                Else
                    regKey.SetValue("Debug", "N")
                End If

                If chkFolderIDExport.Checked Then
                    regKey.SetValue("ExportUsingFolderID", "Y")
                Else
                    regKey.SetValue("ExportUsingFolderID", "N")
                End If

                ' These are stored as strings exactly as typed and are written even when blank.
                ' They are not checked as numbers.
                regKey.SetValue("BatchSize", txtBatchSize.Text)
                regKey.SetValue("Timeout", txtTimeout.Text)
                regKey.SetValue("NonDocItemLimit", txtNonDocItemLimit.Text)
                regKey.SetValue("PauseTime", txtPauseTime.Text)

                regKey.SetValue("ExportEmailCreatedDate", cboEmailCreated.Text)
                regKey.SetValue("ExportEmailEditedDate", cboEmailEdited.Text)

                If cbAuthor.Text <> "" Then
                    regKey.SetValue("DefaultAuthor", cbAuthor.Text)
                End If
                If cbDocClass.Text <> "" Then
                    regKey.SetValue("DefaultDocClass", cbDocClass.Text)
                End If


                'Import settings
                regKey.SetValue("DefaultDocSubClass", cbDocSubClass.Text)
                If cbEmailDocClass.Text <> "" Then
                    regKey.SetValue("DefaultEmailDocClass", cbEmailDocClass.Text)
                End If

                ' Any state other than rbCopy being checked saves "Move".
                If rbCopy.Checked Then
                    regKey.SetValue("ImportType", "Copy")
                Else
                    regKey.SetValue("ImportType", "Move")
                End If

                If chkCheckForDuplicates.Checked Then
                    regKey.SetValue("CheckForDuplicates", "Y")
                Else
                    regKey.SetValue("CheckForDuplicates", "N")
                End If

                If chkSupervisedImport.Checked Then
                    regKey.SetValue("SupervisedImportMode", "Y")
                Else
                    regKey.SetValue("SupervisedImportMode", "N")
                End If

                'Export settings
                regKey.SetValue("ExportType", cbExportType.Text)

                If chkExtractZipFiles.Checked Then
                    regKey.SetValue("ExtractZipFiles", "Y")
                Else
                    regKey.SetValue("ExtractZipFiles", "N")
                End If

                If chkNestedZip.Checked Then
                    regKey.SetValue("ImportNestedZip", "Y")
                Else
                    regKey.SetValue("ImportNestedZip", "N")
                End If

                If chkViewZipFiles.Checked Then
                    regKey.SetValue("ViewZipFiles", "Y")
                Else
                    regKey.SetValue("ViewZipFiles", "N")
                End If

                If chkUseLongFilePaths.Checked Then
                    regKey.SetValue("ExportUsingLongFilePaths", "Y")
                Else
                    regKey.SetValue("ExportUsingLongFilePaths", "N")
                End If

                regKey.Close()

            End If

        Catch ex As Exception

            ' Errors here are only logged. Unlike in the login routines, the user sees no message.
            Dim exTrace As New StackTrace(ex, True)

            Dim LineNumber As String
            ' Same extraction as in LoginweldaVo. Everything after the first ":line " is kept, and
            ' line breaks are stripped.
            LineNumber = exTrace.ToString.Substring(exTrace.ToString.IndexOf(":line ") + 6)
            LineNumber = LineNumber.Replace(vbCrLf, "")

            WriteLog(bolLog, "ERROR: in SaveSettings: Line number " & LineNumber & " : " & ex.Message)
            WriteExceptionLog("ERROR: in SaveSettings: Line number " & LineNumber & " : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Logs in through a session object from the tools library instead of making HTTP calls here.
    ''' It checks that the server is reachable, then calls Connect, and copies the session's values
    ''' into the same shared fields the HTTP routes fill. refresh_token and token_expiry are not
    ''' touched.
    ''' </summary>
    Private Function LoginWhost() As Boolean
        'Software Dev Kit Login
        Dim regKey As Microsoft.Win32.RegistryKey

        Try

            tsslServer.Text = "Connecting...."
            ' The result of CreateSession2 is stored in the form-level session field, so it stays
            ' available after this function returns.
            session = weldaVo.Work.Tools.Host.WHostFactory.CreateSession2.Invoke(txtServerURL.Text)
            ' If the server cannot be reached, the function returns before Connect is tried.
            If session.IsServerReachable = False Then
                tsslServer.Text = "Server is not reachable"
                tsslServer.ForeColor = Color.Red
                tsslUser.Text = ""
                tsslImage.Image = My.Resources.red_cross
                LoginWhost = False
                Exit Function
            Else
                If session.Connect = True Then

                    ' Filling the same fields as the HTTP routes means later code reads one set of
                    ' values, whichever route logged in.
                    x_auth_token = session.AuthToken
                    customerendpoint = session.CustomerRestEndPoint
                    userid = session.UserId
                    libraryid = session.PreferredLibrary

                    tsslServer.Text = "Connected to " & txtServerURL.Text
                    tsslServer.ForeColor = Color.Green
                    tsslUser.Text = session.UserId
                    tsslImage.Image = My.Resources.green_tick

                    'Register weldaVo server
                    regKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, True)
                    If Not regKey Is Nothing Then
                        regKey.SetValue("ServerURL", txtServerURL.Text, Microsoft.Win32.RegistryValueKind.String)
                        regKey.Close()
                    End If

                    LoginWhost = True
                    Exit Function
                Else
                    tsslServer.Text = "Unable to connect to server"
                    tsslServer.ForeColor = Color.Red
                    tsslUser.Text = ""
                    tsslImage.Image = My.Resources.red_cross
                    LoginWhost = False
                    Exit Function
                End If
            End If

        Catch ex As Exception

            ' After an exception the function returns its default value of False without a message
            ' box. The status text stays at "Connecting...." unless an earlier branch had changed
            ' it.
            WriteLog(bolLog, "ERROR: in LoginWhost: " & ex.Message)
            WriteExceptionLog("ERROR: in LoginWhost: " & ex.Message)

        End Try

    End Function

End Class
