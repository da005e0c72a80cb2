Option Compare Text

Imports System.IO
Imports System.Net
Imports System.Xml
Imports weldaVo.Work.Tools.Host
Imports Microsoft.Win32

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns "licensed", "expired", "nolicense" or "Error", and fills the ByRef expiry date and
    ''' location ("online", "local", "missing" or "Error") along the way. The online copy is tried
    ''' first unless bolOffline is set. The AppData copy is read only while the status is still
    ''' "nolicense", so an online answer of "expired" is final and no older local file can override
    ''' it. Passing forceonline turns off the local fallback entirely.
    ''' </summary>
    Private Function CheckEncodedLicense(ByRef licenseproduct As String, ByRef expirydate As DateTime _
                                         , ByRef location As String, forceonline As Boolean) As String
        Dim ds As New DataSet
        ' This is the same path DownloadLocalLicenseFile writes to after a successful online
        ' check, so this local copy is the one cached from the last online validation.
        Dim strFile As String = Environ("Appdata") + "\MisaTor\encodedlicense.xml"
        Dim strXSDFile As String = Application.StartupPath + "\encodedlicense.xsd"
        Dim strFileContents As String
        Dim encodedtext As String = ""
        Dim objReader As StreamReader
        Dim objStream As Stream
        Dim objXsdStream As Stream
        Dim objRequest As HttpWebRequest
        Dim objXSDrequest As HttpWebRequest
        Dim objResponse As HttpWebResponse
        Dim objXSDResponse As HttpWebResponse
        Dim bolLicenseFileCheckOK As Boolean = False
        ' Default result; it stays "nolicense" whenever neither source yields a matching domain
        ' and product.
        Dim status As String = "nolicense"
        Try
            If bolOffline Then
                'for offline working this assumes that it is
                'is using a pre-loaded encodedlicense
                'there is no facilty to dynmaically generate the encodedlicense xml
                status = "nolicense" 'not licensed
            Else
                Try
                    'check if license file is online
                    location = "online"
                    ' Both the license and its schema are requested. A failure of either request
                    ' lands in the catch below and marks the license as missing, which lets the
                    ' local fallback run.
                    objRequest = HttpWebRequest.Create(onlinelicensefile)
                    objXSDrequest = HttpWebRequest.Create(onlinexsdfile)
                    objResponse = objRequest.GetResponse()
                    objXSDResponse = objXSDrequest.GetResponse()

                    If objResponse.StatusCode = HttpStatusCode.OK Then
                        objStream = objResponse.GetResponseStream()
                        objXsdStream = objXSDResponse.GetResponseStream()
                        objReader = New StreamReader(objStream)
                        strFileContents = objReader.ReadToEnd()
                        ' The online file is decrypted with onlineencryptionpassword, while the
                        ' cached local file uses clientdomain as its key, so the two copies are
                        ' not interchangeable.
                        Dim enc As New Encrypt(onlineencryptionpassword)
                        encodedtext = enc.DecryptData(strFileContents)
                        ds.ReadXmlSchema(objXsdStream)
                    Else
                        location = "missing"
                        encodedtext = "" 'not licensed
                        ' Throwing here sends the non-OK case through the same catch as a network
                        ' failure, so both are logged the same way.
                        Throw New Exception("Could Not retrieve document from the URL, response code:  " + CInt(objResponse.StatusCode).ToString)
                    End If
                    ' CheckLicenseXML sets status and expirydate. If the XML cannot be interpreted
                    ' it sets location to "Error", which blocks the local fallback below; Option
                    ' Compare Text makes the later test against "error" match that value
                    ' regardless of case.
                    bolLicenseFileCheckOK = CheckLicenseXML(licenseproduct, encodedtext, expirydate, location, status)
                Catch ex As Exception
                    WriteLog(bolLog, "ERROR: in CheckEncodedLicense 2: " + ex.Message)
                    WriteLog(bolLog, "ERROR: Failed trying to check online license files: " + onlinelicensefile + ", " + onlinexsdfile)
                    WriteExceptionLog("ERROR: in CheckEncodedLicense 2: " + ex.Message)
                    WriteExceptionLog("ERROR: Failed trying to check online license files: " + onlinelicensefile + ", " + onlinexsdfile)
                    ' Reaching here leaves status at "nolicense", so the local copy is tried next
                    ' unless forceonline is set.
                    location = "missing"
                    encodedtext = "" 'not licensed
                    bolLicenseFileCheckOK = False
                End Try
            End If

            'If offline or could not find or check online copy of encodedlicense.xml then fall back to Appdata copy unless force online requested
            If (status = "nolicense") And (location <> "error") Then
                ' All three conditions are needed: the cached license, the schema file beside the
                ' executable, and no force-online request. If any one fails, status keeps its
                ' current value.
                If (File.Exists(strFile)) And (File.Exists(strXSDFile)) And (Not forceonline) Then
                    Try
                        location = "local"
                        objReader = My.Computer.FileSystem.OpenTextFileReader(strFile)
                        strFileContents = objReader.ReadToEnd()
                        objReader.Close()
                        ' The key matches the one DownloadLocalLicenseFile uses when encrypting,
                        ' so the cache only decrypts for the same clientdomain that wrote it.
                        Dim enc As New Encrypt(clientdomain)
                        encodedtext = enc.DecryptData(strFileContents)
                        ds.ReadXmlSchema(strXSDFile)
                        bolLicenseFileCheckOK = CheckLicenseXML(licenseproduct, encodedtext, expirydate, location, status)
                    Catch ex As Exception
                        WriteLog(bolLog, "ERROR in CheckEncodedLicense 1: " + ex.Message)
                        WriteLog(bolLog, "Failed trying To check local license files: " + strFile + ", " + strXSDFile)
                        WriteExceptionLog("ERROR in CheckEncodedLicense 1: " + ex.Message)
                        WriteExceptionLog("Failed trying To check local license files: " + strFile + ", " + strXSDFile)
                        location = "missing"
                        encodedtext = "" 'not licensed
                        bolLicenseFileCheckOK = False
                    End Try
                End If
            End If
        Catch ex As Exception
            ' Only failures outside the two inner handlers reach here. expirydate is set to the
            ' current time so an "Error" status never comes with a leftover future date.
            location = "Error"
            status = "Error"
            expirydate = Now
            'Write exception in previous call (or if in this function, this call too) to text file log
            Dim st = New StackTrace(ex, True)
            ' Takes everything after the first ":line " marker and strips line breaks, so the text
            ' holds the first frame's line number followed by any remaining frames on one line.
            ' Without debug symbols the marker is absent, IndexOf returns -1 and the substring
            ' starts at index 5.
            Dim strLineNumber = st.ToString().Substring(st.ToString().IndexOf(":line ") + 6)
            strLineNumber = strLineNumber.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in CheckEncodedLicense: Line number " + strLineNumber + " : " + ex.Message)
            WriteExceptionLog("ERROR: in CheckEncodedLicense: Line number " + strLineNumber + " : " + ex.Message)
        End Try
        Return status
    End Function
    ''' <summary>
    ''' Parses the decrypted license XML and looks for the clientdomain entry with a product
    ''' matching licenseproduct, comparing both case-insensitively. It returns True only for a match
    ''' whose expiry is still in the future. Status becomes "licensed" or "expired", or stays
    ''' "nolicense" when nothing matches.
    ''' </summary>
    Private Function CheckLicenseXML(licenseproduct As String, decodedtext As String, ByRef expirydate As DateTime, ByRef location As String, ByRef status As String) As Boolean
        Dim ds As New DataSet
        Dim strValidUntil As String
        Dim strValidUntilDay As String
        Dim strValidUntilMonth As String
        Dim strValidUntilYear As String
        Dim acDomains() As String
        Try
            CheckLicenseXML = False
            status = "nolicense"

            ' An empty string, as set after a failed download or decrypt, skips parsing and leaves
            ' the result False with status "nolicense".
            If decodedtext <> "" Then

                Dim sr As StringReader = New StringReader(decodedtext)

                Dim xmlreader As XmlReader = XmlReader.Create(sr)

                ' The schema is inferred from the XML itself. Product elements nested inside
                ' Domain produce the "Domain_Product" relation that GetChildRows uses below.
                ds.ReadXml(xmlreader)
                Dim dtDomains As DataTable = ds.Tables("Domain")
                For Each objRowDomain As DataRow In dtDomains.Rows
                    Debug.Print(objRowDomain("DomainName"))
                    ' DomainName may hold a comma-separated list of domains that share one license
                    ' entry. Each entry is compared exactly as split, with no trimming, so spaces
                    ' around the commas stay part of the name.
                    If objRowDomain("DomainName").ToString.Contains(",") Then
                        acDomains = objRowDomain("DomainName").ToString.Split(",")
                        For Each domain As String In acDomains
                            'check for particular customer and product match
                            If clientdomain.ToUpper = domain.ToUpper Then
                                For Each objRowProductLicense As DataRow In objRowDomain.GetChildRows("Domain_Product")
                                    If objRowProductLicense("ProductName").toupper = licenseproduct.ToUpper Then
                                        strValidUntil = objRowProductLicense("expirydate")
                                        ' The expiry text is read as day/month/year: "31/12/2030"
                                        ' splits into "31", "12" and "2030" and gives 31 December
                                        ' 2030. Text with fewer than three parts raises an
                                        ' exception, which the catch below turns into location
                                        ' "Error".
                                        strValidUntilDay = strValidUntil.Split("/")(0)
                                        strValidUntilMonth = strValidUntil.Split("/")(1)
                                        strValidUntilYear = strValidUntil.Split("/")(2)
                                        ' The built date is midnight at the start of the expiry
                                        ' day, so the comparison with Now treats a license dated
                                        ' today as already expired.
                                        expirydate = New Date(strValidUntilYear, strValidUntilMonth, strValidUntilDay)
                                        'check if license is still valid
                                        If expirydate > Now Then
                                            'if online license pull down a local copy if necessary
                                            If location = "online" Then DownloadLocalLicenseFile(ds)
                                            ' The cache is written before the result is set.
                                            ' DownloadLocalLicenseFile swallows its own errors, so
                                            ' a failed cache write does not change the outcome.
                                            CheckLicenseXML = True
                                            status = "licensed"
                                        Else
                                            status = "expired"
                                        End If
                                        ' Stops at the first product row with a matching name;
                                        ' later rows with the same product name for this domain
                                        ' are ignored.
                                        Exit For
                                    End If
                                Next
                                ' This leaves only the loop over the comma-separated names. The
                                ' loop over Domain rows continues, so a later row matching
                                ' clientdomain can still overwrite status and expirydate.
                                Exit For
                            End If
                        Next
                    Else
                        'check for particular customer and product match
                        If clientdomain.ToUpper = objRowDomain("DomainName").toupper Then
                            ' Single-domain row: uses the same product lookup and expiry handling
                            ' as the list case above.
                            For Each objRowProductLicense As DataRow In objRowDomain.GetChildRows("Domain_Product")
                                If objRowProductLicense("ProductName").toupper = licenseproduct.ToUpper Then
                                    strValidUntil = objRowProductLicense("expirydate")
                                    strValidUntilDay = strValidUntil.Split("/")(0)
                                    strValidUntilMonth = strValidUntil.Split("/")(1)
                                    strValidUntilYear = strValidUntil.Split("/")(2)
                                    expirydate = New Date(strValidUntilYear, strValidUntilMonth, strValidUntilDay)  'check if license is still valid
                                    If expirydate > Now Then
                                        'if online license pull down a local copy if necessary
                                        If location = "online" Then DownloadLocalLicenseFile(ds)
                                        CheckLicenseXML = True
                                        status = "licensed"
                                    Else
                                        status = "expired"
                                    End If
                                    Exit For
                                End If
                            Next
                            ' Unlike the list case, this exits the loop over Domain rows. The
                            ' first single-name row that matches clientdomain decides the result,
                            ' even when that row has no matching product.
                            Exit For
                        End If
                    End If

                Next
            End If
        Catch ex As Exception
            'Write exception in previous call (or if in this function, this call too) to text file log
            Dim st = New StackTrace(ex, True)
            Dim strLineNumber = st.ToString().Substring(st.ToString().IndexOf(":line ") + 6)
            strLineNumber = strLineNumber.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in CheckLicenseXML: Line number " + strLineNumber + " : " + ex.Message)
            WriteLog(bolLog, "Failed trying to interpret " + location + " license XML")
            WriteExceptionLog("ERROR: in CheckLicenseXML: Line number " + strLineNumber + " : " + ex.Message)
            WriteExceptionLog("Failed trying to interpret " + location + " license XML")
            ' Flags the parse failure to CheckEncodedLicense, which then skips the local copy.
            location = "Error"
        End Try
        Return CheckLicenseXML
    End Function
    ''' <summary>
    ''' Writes an encrypted cache of the online license that keeps only the current clientdomain's
    ''' Domain rows, so a later offline or failed-online check can fall back to it. Errors are
    ''' logged and swallowed, so the caller's license result is unaffected.
    ''' </summary>
    Private Sub DownloadLocalLicenseFile(ds As DataSet)
        Dim dsdomain As New DataSet
        Dim dtDomains As New DataTable
        Dim dtProduct As New DataTable
        Try
            ' Works on a copy, because removing rows from ds itself would disturb the caller's For
            ' Each over its Domain rows.
            dsdomain = ds.Copy
            dtDomains = dsdomain.Tables("Domain")
            'Only store filtered domain to ensure
            '.vs. potential privacy breach if passing around entire 
            'licensing database in a flat file on end user PC
            For i As Integer = dtDomains.Rows.Count - 1 To 0 Step -1
                ' The loop runs from the last index down, so removing a row does not shift rows
                ' that have not been visited yet. Matching here is a whole-field, case-insensitive
                ' compare.
                If clientdomain.ToUpper <> dtDomains.Rows(i).Item("DomainName").toupper Then
                    dtDomains.Rows.Remove(dtDomains.Rows(i))
                End If
            Next
            Dim sw As New StringWriter()
            ' The schema is left out of the file; the local check takes it from encodedlicense.xsd
            ' beside the executable instead.
            dsdomain.WriteXml(sw, XmlWriteMode.IgnoreSchema)
            Dim enc As String = sw.ToString
            Dim objWriter As New Encrypt(clientdomain)
            Dim encodedtext As String = objWriter.EncryptData(enc)
            ' Overwrites any earlier cache. If the MisaTor folder under AppData does not exist,
            ' the write fails and the error goes to the catch.
            Dim sw2 As New System.IO.StreamWriter(Environ("Appdata") + "\MisaTor\encodedlicense.xml")
            sw2.Write(encodedtext)
            sw2.Close()
            WriteLog(bolLog, "Local license file downloaded to " + Environ("Appdata") + "\MisaTor\encodedlicense.xml")
        Catch ex As Exception
            'Write exception in previous call (or if in this function, this call too) to text file log
            Dim st = New StackTrace(ex, True)
            Dim strLineNumber = st.ToString().Substring(st.ToString().IndexOf(":line ") + 6)
            strLineNumber = strLineNumber.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in DownloadLocalLicenseFile: Line number " + strLineNumber + " : " + ex.Message)
            WriteExceptionLog("ERROR: in DownloadLocalLicenseFile: Line number " + strLineNumber + " : " + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Connects through Login, then prepares the session and loads the user's saved defaults from
    ''' the registry. Each optional setup step has its own Try, so a failure there does not stop the
    ''' rest of the connection. A failed login leads to Logout instead.
    ''' </summary>
    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnect.Click
        Dim classesurl As String = ""
        Dim regKey As RegistryKey

        If Login() Then
            ' The key is opened read-only. Every setting below is read with a default, and
            ' SaveSettings at the end writes the resulting state back.
            regKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, False)
            If chkDebug.Checked Then WriteLog(True, "DEBUG: Logging in completed")
            Try
                AddServerWord()
                AddUserIDWord()
                syserocloudurl = GetSyseroURL("SyseroCloudURL")
                If syserocloudurl <> "" Then
                    ' The placeholders are filled from the logged-in user. After an OAuth login,
                    ' Login leaves username empty, so "##username##" becomes an empty string in
                    ' that case, just as "##companyname##" always does.
                    syserocloudurl = syserocloudurl.Replace("##emailaddress##", useremail)
                    syserocloudurl = syserocloudurl.Replace("##username##", username)
                    syserocloudurl = syserocloudurl.Replace("##companyname##", "")
                End If
            Catch ex As Exception
                'nop silently ignore so that failure to create words does not prevent login
            End Try
            Try
                If chkDebug.Checked Then WriteLog(True, "DEBUG: Check NRTADMIN membership status")
                bolNRTADMINMember = IsNRTADMINMember(userid)
                WriteLog(bolLog, "Member of NRTADMIN group=" + bolNRTADMINMember.ToString)
                If rbweldaVo.Checked Then
                    'user requested weldaVo login
                    bolweldaVoLogin = True
                Else
                    'user requested standard or OAuth login
                    bolweldaVoLogin = False
                End If

                'If the user is using weldaVo login and is a group member then relogin using weldaVo but wth admin group schope
                If bolweldaVoLogin And bolNRTADMINMember Then
                    ' Admin scope applies only to a weldaVo login by a member of the NRTADMIN
                    ' group; all other users get supervised import disabled and unchecked.
                    If chkDebug.Checked Then WriteLog(True, "DEBUG: Logging back in with admin scope")
                    Logout()
                    ' If the admin re-login fails, the handler exits here. It skips the defaults,
                    ' SaveSettings and assembly logging below, and the earlier session has already
                    ' been logged out.
                    If Not LoginweldaVo("admin") Then Exit Sub
                    chkSupervisedImport.Enabled = True
                    ' Supervised import defaults to on ("Y") when no value is stored.
                    If regKey.GetValue("SupervisedImportMode", "Y").toupper = "Y" Then
                        chkSupervisedImport.Checked = True
                    Else
                        chkSupervisedImport.Checked = False
                    End If
                Else
                    chkSupervisedImport.Enabled = False
                    chkSupervisedImport.Checked = False
                End If

            Catch ex As Exception
                'nop
            End Try
            Try
                ' Only the first 250 classes are requested. Both class lists are cleared before
                ' filling so a reconnect does not duplicate entries; a reply without "data" leaves
                ' them empty.
                classesurl = customerendpoint + "/libraries/" + libraryid + "/classes?limit=250"
                Dim obj = RestCall(classesurl, "GET", "")
                cbDocClass.Items.Clear()
                cbEmailDocClass.Items.Clear()
                If obj IsNot Nothing Then
                    If obj.containskey("data") Then
                        obj = obj("data")
                        For Each objComponent In obj
                            cbDocClass.Items.Add(objComponent("id"))
                            cbEmailDocClass.Items.Add(objComponent("id"))
                        Next
                    End If
                End If
            Catch ex As Exception

            End Try
            cbAuthor.Text = regKey.GetValue("DefaultAuthor", "")
            ' Saved defaults are checked against the current library and blanked when they are not
            ' valid there, so a default from another library is not reused.
            If ValidateMetadata(False, "users", cbAuthor.Text, libraryid) = False Then cbAuthor.Text = ""
            cbDocClass.Text = regKey.GetValue("DefaultDocClass", "")
            If ValidateMetadata(False, "classes", cbDocClass.Text, libraryid) = False Then cbDocClass.Text = ""
            ' Sub-classes for the chosen class are loaded before the saved sub-class is applied,
            ' so the list matches the class. The sub-class value itself is not validated.
            GetDocSubClasses(cbDocClass.Text)
            cbDocSubClass.Text = regKey.GetValue("DefaultDocSubClass", "")
            cbEmailDocClass.Text = regKey.GetValue("DefaultEmailDocClass", "")
            If ValidateMetadata(False, "classes", cbEmailDocClass.Text, libraryid) = False Then cbEmailDocClass.Text = ""
            ' Orphan and attachment export, and the zip options below, need bolLicensedImportPro.
            ' Without it the boxes are cleared and disabled, so registry defaults cannot turn them
            ' on.
            If bolLicensedImportPro Then
                ' Option Compare Text makes this "Y" test case-insensitive, the same as the
                ' explicit ToUpper used for the zip settings.
                If regKey.GetValue("ExportOrphaned", "N") = "Y" Then
                    chkOrphaned.Checked = True
                Else
                    chkOrphaned.Checked = False
                End If
                If regKey.GetValue("ExportAttachments", "N") = "Y" Then
                    chkAttachments.Checked = True
                Else
                    chkAttachments.Checked = False
                End If
            Else
                chkOrphaned.Checked = False
                chkOrphaned.Enabled = False
                chkAttachments.Checked = False
                chkAttachments.Enabled = False
            End If
            If bolLicensedImportPro Then
                If regKey.GetValue("ExtractZipFiles", "N").toupper = "Y" Then
                    chkExtractZipFiles.Checked = True
                Else
                    chkExtractZipFiles.Checked = False
                End If
                If regKey.GetValue("ImportNestedZip", "N").toupper = "Y" Then
                    chkNestedZip.Checked = True
                Else
                    chkNestedZip.Checked = False
                End If
            Else
                'Disable zip file options which depend on premium plan zip extraction
                chkExtractZipFiles.Checked = False
                chkExtractZipFiles.Enabled = False
                chkNestedZip.Checked = False
                chkNestedZip.Enabled = False
            End If
            ' Saves the values just applied, including any defaults that validation blanked.
            SaveSettings()
            LoadSearchSettings()
            ShowWorkspaceTree()
        Else
            Logout()
        End If
        ' Assembly details are logged once per run, after the first connect attempt, whether or
        ' not it succeeded.
        If Not bolAssembliesLogged Then
            LogAssemblies()
            bolAssembliesLogged = True
        End If
    End Sub
    ''' <summary>
    ''' Disconnects and disposes the current session if there is one. Exceptions are swallowed, so
    ''' this can be called from any state, including before the first login.
    ''' </summary>
    Private Sub Logout()
        Try
            If Not session Is Nothing Then
                session.Disconnect()
                session.Dispose()
            End If
            WriteLog(bolLog, "Logged out")
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Returns True when a new connection succeeds and the user is configured in the weldaVo web
    ''' database, or when the user declines to reconnect an existing connection. Session details
    ''' such as token, endpoint, user id and library are stored in form fields for later REST calls.
    ''' </summary>
    Private Function Login() As Boolean
        'ensure that session has a value otherwise set the logged in status to false
        Dim bolReturnStatus As Boolean
        Dim bolConnect As Boolean = True
        Dim strUser As String = ""
        Try
            ' The status strip colour serves as the connection flag. Every failure path here sets
            ' it red and success sets it green, so any other colour means connected and prompts
            ' before reconnecting.
            If tsslServer.ForeColor = Color.Red Then
                bolConnect = True
            Else
                If (MessageBox.Show("Already connected, do you want to disconnect and reconnect ?", "Connect ?", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes) Then
                    lvProgress.Items.Clear()
                    tvMyMatters.Nodes.Clear()
                    Application.DoEvents()
                    Logout()
                    bolConnect = True
                Else
                    bolConnect = False
                End If
            End If
            If bolConnect Then
                tsslServer.Text = "Connecting...."
                If Not rbweldaVo.Checked Then
                    WriteLog(bolLog, "Attempting Standard/OAuth login")
                    ' Standard/OAuth login needs WebView2. bolSkipWebView2Checks lets the attempt
                    ' continue even when the check reports it missing.
                    If Not LibraryChecks.IsWebView2Installed Then
                        WriteLog(bolLog, "Login Error: WebView2 does not appear to be installed")
                        WriteExceptionLog("Login Error: WebView2 does not appear to be installed")
                        If Not bolSkipWebView2Checks Then
                            MessageBox.Show("It appears that webview2 is not installed on this PC, either install Microsoft WebView2 or use the weldaVo login option")
                            Login = False
                            Exit Function
                        End If
                    Else
                        WriteLog(bolLog, "Login: WebView2 installation found")
                    End If
                    ' The factory delegate creates a new session that replaces the field. On the
                    ' reconnect path, Logout has already disposed the earlier one.
                    session = WHostFactory.CreateOAuth2Session.Invoke(txtServerURL.Text, client_id)
                    Try
                        'Ensure server is reachable before proceding
                        If Not session.IsServerReachable Then
                            WriteLog(bolLog, "Login Error: " + txtServerURL.Text + " is not reachable")
                            tsslServer.Text = "Server is not reachable"
                            tsslServer.ForeColor = Color.Red
                            tsslUser.Text = ""
                            tsslImage.Image = My.Resources.red_cross
                            Login = False
                        Else
                            If session.Connect Then
                                ' These fields feed later REST calls. username is cleared because
                                ' this login path does not supply one.
                                x_auth_token = session.AuthToken
                                customerendpoint = session.CustomerRestEndPoint
                                userid = session.UserId
                                useremail = session.UserEmail
                                username = ""
                                libraryid = session.PreferredLibrary
                                tsslServer.Text = "Connected to " + txtServerURL.Text
                                tsslServer.ForeColor = Color.Green
                                tsslUser.Text = session.UserId
                                tsslImage.Image = My.Resources.green_tick
                                Login = True
                                strUser = userid
                            Else
                                WriteLog(bolLog, "Login Error: Unable to connect to server " + txtServerURL.Text + ": " + session.LastError)
                                WriteExceptionLog("Login Error: Unable to connect to server " + txtServerURL.Text + ": " + session.LastError)
                                tsslServer.Text = "Unable to connect to server"
                                tsslServer.ForeColor = Color.Red
                                tsslUser.Text = ""
                                tsslImage.Image = My.Resources.red_cross

                                Login = False
                            End If
                        End If
                    Catch ex As Exception
                        ' Exceptions from the session reach only the debug output, and Login keeps
                        ' its default value of False.
                        Debug.Print(ex.Message)
                    End Try

                ElseIf rbweldaVo.Checked Then
                    'use weldaVo login
                    WriteLog(bolLog, "Attempting weldaVo login")
                    strUser = txtweldaVoUserID.Text
                    ' strUser is taken from the text box because the weldaVo path does not fill
                    ' the OAuth fields above.
                    Login = LoginweldaVo("user")
                End If
                If Login = True Then
                    WriteLog(bolLog, "Logged in successfully as " + strUser)
                    'does user exist ?
                    If SetControls() Then
                        LoadMetadataSettings()
                    Else
                        WriteLog(bolLog, "User " + userid + " is not configured in the weldaVo web database. Unable to operate as this user")
                        Logout()
                        tsslServer.Text = "Unable to connect to server"
                        tsslServer.ForeColor = Color.Red
                        tsslUser.Text = ""
                        tsslImage.Image = My.Resources.red_cross
                        Login = False
                    End If
                Else
                    WriteLog(bolLog, "Log in failed")
                End If
            Else
                ' Declining to reconnect counts as success, so the caller carries on with the
                ' existing session.
                Login = True
            End If
            If chkDebug.Checked Then WriteLog(True, "DEBUG: End Login")
        Catch ex As Exception
            Dim st = New StackTrace(ex, True)
            Dim strLineNumber = st.ToString().Substring(st.ToString().IndexOf(":line ") + 6)
            strLineNumber = strLineNumber.Replace(vbCrLf, "")
            WriteLog(bolLog, "ERROR: in Login: Line number " + strLineNumber + " : " + ex.Message)
            WriteExceptionLog("ERROR: in Login: Line number " + strLineNumber + " : " + ex.Message)
            ' Unexpected errors are logged with the same line-number extraction used above and
            ' reported as a failed login.
            Login = False
        End Try
    End Function

End Class
