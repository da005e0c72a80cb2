Option Compare Text

Imports Microsoft.Win32

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
        ' GetFileType removes the empty entry once the first real file type is added.
        _ImgListFileType = New List(Of String) From {String.Empty}
    End Sub

    ''' <summary>
    ''' Loads settings in three steps. Fixed defaults are set first. Saved values are then read from
    ''' the per-user registry key. Boxes still blank get fallback numbers, and the licence flags are
    ''' worked out last.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim regKey As RegistryKey
        Dim expirydate As DateTime
        Dim location As String = ""

        validZipExtensions = {".zip"}
        validBatchCSVImportZipTypes = {"zip"}
        validBatchCSVImportDirectories = {"directory", "folder"}
        ' <<variable>> in a CSV folder path is replaced with the workspace's profile value.
        ListOfFolderVariables = New List(Of List(Of String))
        ' Each field becomes a token and field-name pair, so "custom1" gives {"<<custom1>>",
        ' "custom1"}.
        For Each field As String In {"name", "description", "owner", "custom1", "custom2", "custom3", "custom4", "custom5", "custom6"}
            ListOfFolderVariables.Add(New List(Of String) From {"<<" & field & ">>", field})
        Next
        ListOfExportDocnameVariables = New List(Of String)
        exportedfolders = New List(Of String)
        exportedwsdocs = New List(Of String)
        ' This is set before the registry read so that a failure in that Try is still logged.
        bolLog = True
        client_id = "misator"
        client_secret = ""
        bShowdocs = False
        importretrycount = 3
        ' Without a licence every export and import stops at 10 documents.
        doclimitexport = 10
        doclimitexportpro = 10
        doclimitimport = 10
        doclimitimportpro = 10
        onlinelicensefile = "http://www.downloads.example/public/encodedlicense.xml"
        onlinexsdfile = "http://www.downloads.example/public/encodedlicense.xsd"

        Try
            regKey = My.Computer.Registry.CurrentUser.OpenSubKey(SOFTWARE_REG_ENTRY, False)
            ' If the key is missing it is created, so on a first run every GetValue below returns
            ' its default.
            If regKey Is Nothing Then regKey = My.Computer.Registry.CurrentUser.CreateSubKey(SOFTWARE_REG_ENTRY)
            txtServerURL.Text = regKey.GetValue("ServerURL", "")
            txtExportTo.Text = regKey.GetValue("LastExportLocation", "")
            ' Each history list is kept as one "|"-separated string. RemoveEmptyEntries makes a
            ' missing value add nothing, and "a||b" adds two entries. AddServerWord and
            ' AddUserIDWord later cap these lists at 20 and 10 entries.
            txtServerURL.AutoCompleteCustomSource.AddRange(CStr(regKey.GetValue("ServerURLHistory", "")).Split({"|"c}, StringSplitOptions.RemoveEmptyEntries))
            txtweldaVoUserID.AutoCompleteCustomSource.AddRange(CStr(regKey.GetValue("UserIDHistory", "")).Split({"|"c}, StringSplitOptions.RemoveEmptyEntries))
            ' Any LoginType other than "weldaVo", compared ignoring case, selects OAuth.
            ' LoginOptions runs only after the radio button is set, and the saved user ID is
            ' restored only for weldaVo login.
            If regKey.GetValue("LoginType", "OAuth") = "weldaVo" Then rbweldaVo.Checked = True Else rbOAuth.Checked = True
            LoginOptions()
            If rbweldaVo.Checked Then txtweldaVoUserID.Text = regKey.GetValue("weldaVoUserID", "")
            ' Each check box keeps its state when its value is not saved.
            Dim flagnames() As String = {"ExportDocs", "ExportEmails", "ExportAttachments", "SkipEmptyFolders", "IgnoreDuplicateExports", "SkipSearchFolders", "LatestVersion", "ExportOrphaned",
                                         "Debug", "ExportUsingFolderID", "CheckForDuplicates", "SupervisedImportMode", "ExtractZipFiles", "ImportNestedZip", "ViewZipFiles", "ExportUsingLongFilePaths"}
            ' The two arrays are matched by index, so they must keep the same length and order.
            ' For example, index 8 pairs "Debug" with chkDebug.
            Dim flagboxes() As CheckBox = {chkDocs, chkEmails, chkAttachments, chkSkipEmptyFolders, chkIgnoreDuplicateExports, chkSkipSearchFolders, chkLatestVersionsOnly, chkOrphaned,
                                           chkDebug, chkFolderIDExport, chkCheckForDuplicates, chkSupervisedImport, chkExtractZipFiles, chkNestedZip, chkViewZipFiles, chkUseLongFilePaths}
            ' The box's current state picks the default. A box ticked in the designer reads "Y"
            ' when nothing is saved and stays ticked. Any saved value other than "Y" unticks it.
            For i As Integer = 0 To flagboxes.Length - 1
                If flagboxes(i).Checked Then
                    flagboxes(i).Checked = (regKey.GetValue(flagnames(i), "Y") = "Y")
                Else
                    flagboxes(i).Checked = (regKey.GetValue(flagnames(i), "N") = "Y")
                End If
            Next
            txtBatchSize.Text = regKey.GetValue("BatchSize", "")
            txtTimeout.Text = regKey.GetValue("Timeout", "")
            txtNonDocItemLimit.Text = regKey.GetValue("NonDocItemLimit", "")
            ' These use the control's current text as the default, so designer values stay when
            ' nothing is saved.
            txtPauseTime.Text = regKey.GetValue("PauseTime", txtPauseTime.Text)
            cboEmailCreated.Text = regKey.GetValue("ExportEmailCreatedDate", cboEmailCreated.Text)
            cboEmailEdited.Text = regKey.GetValue("ExportEmailEditedDate", cboEmailEdited.Text)
            cbAuthor.Text = regKey.GetValue("DefaultAuthor", "")
            cbDocClass.Text = regKey.GetValue("DefaultDocClass", "")
            cbDocSubClass.Text = regKey.GetValue("DefaultDocSubClass", "")
            cbEmailDocClass.Text = regKey.GetValue("DefaultEmailDocClass", "")
            If regKey.GetValue("ImportType", "Copy") = "Copy" Then rbCopy.Checked = True Else rbMove.Checked = True
            cbExportType.Text = regKey.GetValue("ExportType", cbExportType.Text)
            ' Only a saved "Y" turns this on. A missing or other value leaves it False.
            bolSkipWebView2Checks = (regKey.GetValue("SkipWebView2Checks", "N") = "Y")
            regKey.Close()
        Catch ex As Exception
            WriteLog(bolLog, "ERROR: in Form1_Load: " & ex.Message)
        End Try
        ' This runs after the Catch, so blank boxes get 60, 50 and 250 even when the registry read
        ' stopped partway.
        If txtTimeout.Text = "" Then txtTimeout.Text = "60"
        If txtBatchSize.Text = "" Then txtBatchSize.Text = "50"
        If txtNonDocItemLimit.Text = "" Then txtNonDocItemLimit.Text = "250"
        timeout = CInt(txtTimeout.Text)
        LoadReportSettings()
        SetProgressView("Messages")

        ' Login asks to reconnect unless the status shows no connection (red).
        tsslServer.Text = "Not connected"
        tsslServer.ForeColor = Color.Red
        tsslUser.Text = ""

        ' This returns the text after "@" in the user's UPN, or "" on failure.
        clientdomain = GetDomainFromUserUPN()
        tsslVersion.Text = "Version " & Application.ProductVersion

        ' The licence check: without a valid licence file the trial limits above stay.
        Exportlicensestatus = CheckEncodedLicense("UC Export Work", expirydate, location, False)
        ' The same expirydate and location variables are passed to all four checks.
        ExportProlicensestatus = CheckEncodedLicense("UC Export Work Pro", expirydate, location, False)
        Importlicensestatus = CheckEncodedLicense("UC Import Work", expirydate, location, False)
        ImportProlicensestatus = CheckEncodedLicense("UC Import Work Pro", expirydate, location, False)
        ' A product counts as licensed only when its status equals "licensed", ignoring case under
        ' Option Compare Text. Any other status keeps the limit of 10 documents.
        bolLicensedExport = (Exportlicensestatus = "licensed")
        bolLicensedExportPro = (ExportProlicensestatus = "licensed")
        bolLicensedImport = (Importlicensestatus = "licensed")
        bolLicensedImportPro = (ImportProlicensestatus = "licensed")
        ' The raw status strings are shown in the menu and then written to the start-up log.
        tsmUCExportLicense.Text = "UC Export Work: " & Exportlicensestatus & ", Pro: " & ExportProlicensestatus
        tsmUCImportLicense.Text = "UC Import Work: " & Importlicensestatus & ", Pro: " & ImportProlicensestatus
        WriteLog(bolLog, "Started " & tsslVersion.Text & ", licences: " & tsmUCExportLicense.Text & "; " & tsmUCImportLicense.Text)
    End Sub

    Private Sub btnStopExport_Click(sender As Object, e As EventArgs) Handles btnStopExport.Click
        ' This only clears the flag. The handler itself interrupts no running work.
        bolProcessing = False
    End Sub

    Private Sub LogAssemblies()
        ' This writes one log line for each assembly loaded in the current app domain at the
        ' moment of the call.
        For Each loaded As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
            WriteLog(bolLog, "Assembly: " & loaded.FullName)
        Next
    End Sub

End Class
