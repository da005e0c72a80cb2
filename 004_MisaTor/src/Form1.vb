' Holds the state of the main Windows Forms window, a partial class marked as designer-generated.
' Its fields keep Outlook interop and Redemption session objects, authentication token data,
' license flags and document limits for each mode, running counters for exports and imports,
' report and metadata writers, and an archive opened through SharpCompress. No field has an
' initializer, so reference fields start as Nothing and numeric fields start at zero until they
' are assigned.
Imports System.IO
Imports System.Collections.Generic
Imports Microsoft.Office.Interop
Imports System.Security
Imports SharpCompress.Archives
Imports System.IO.File
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports weldaVo.Work.Tools.Host
Imports System.ComponentModel
Imports System.Threading
Imports System.Web
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Xml.XPath
Imports Microsoft.Office.Interop.Outlook
Imports weldaVo.Work.Tools

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' These are public so other code can reach the Redemption PST store and sessions. rdoMailbox
    ''' has the same RDOSession type as RDOSession, so two sessions can be held at the same time.
    ''' </summary>
    Public objPSTStore As Redemption.RDOPstStore
    Public RDOSession As Redemption.RDOSession
    Public rdoMailbox As Redemption.RDOSession
    ''' <summary>
    ''' These are Outlook interop COM objects. The namespace and the public folders collection are
    ''' normally obtained through the application object.
    ''' </summary>
    Public objOutlook As Microsoft.Office.Interop.Outlook.Application
    Public objOutlookNS As Microsoft.Office.Interop.Outlook.NameSpace
    Public objPublicFolders As Microsoft.Office.Interop.Outlook.Folders
    Dim startTime As DateTime
    Dim calculationThread As System.Threading.Thread
    Dim cancelCalculation As Boolean
    Private reportindentcount As Integer
    Private reportfilename As String
    ''' <summary>
    ''' Because this is a Const, its value is compiled into every use. The trailing backslash lets a
    ''' subkey or value name be appended directly.
    ''' </summary>
    Public Const SOFTWARE_REG_ENTRY As String = "Software\TorneFen\MisaTor\"
    Private session As weldaVo.Work.Tools.Host.IWHostSession2
    Private bolOffline As Boolean
    Private bolProcessing As Boolean
    Dim client_id As String
    Dim client_secret As String
    Dim onlineencryptionpassword As String
    Dim onlinelicensefile As String
    Dim onlinexsdfile As String
    Dim bolLicensedExport As Boolean
    Dim bolLicensedExportPro As Boolean
    Dim bolLicensedImport As Boolean
    Dim bolLicensedImportPro As Boolean
    Dim Exportlicensestatus As String
    Dim ExportProlicensestatus As String
    Dim Importlicensestatus As String
    Dim ImportProlicensestatus As String
    Dim x_auth_token As String
    Dim refresh_token As String
    ''' <summary>
    ''' The token is tracked both by an absolute expiry time and by a lifetime in seconds.
    ''' </summary>
    Dim token_expiry As DateTime
    Dim token_expires_seconds As Integer
    Dim timeout As Integer
    Private importretrycount As Integer
    Dim locale As String
    Dim captions As Object
    Dim customerendpoint As String
    Dim bShowdocs As Boolean
    Dim userid As String
    Dim useremail As String
    Dim username As String
    Dim libraryid As String
    ''' <summary>
    ''' Fields keep the writer alive across calls. StreamWriter buffers its output, so text may not
    ''' reach the file until the writer is flushed or closed.
    ''' </summary>
    Private freport As StreamWriter
    Public bolLog As Boolean
    Private exportedfolders As List(Of String)
    Private exportedwsdocs As List(Of String)
    Private clientdomain As String
    Dim doclimitexport As Integer
    Dim doclimitexportpro As Integer
    Dim doclimitimport As Integer
    Dim doclimitimportpro As Integer
    Public fmetadata As StreamWriter
    Dim _itemDnD As ListViewItem
    Private bolweldaVoLogin As Boolean
    Private bolNRTADMINMember As Boolean
    Private NRTADMINView As Dictionary(Of String, String)
    Private bolAssembliesLogged As Boolean
    Dim exceptioncount As Integer
    ''' <summary>
    ''' These are totals for the whole run, and the workspace counters below follow the same pattern
    ''' for a single workspace. Sizes are Double, so large byte totals cannot overflow the way an
    ''' Integer would.
    ''' </summary>
    Dim totalexporteddocs As Integer
    Dim totalsize As Double
    Dim totalfailedexporteddocs As Integer
    Dim totalduplicatedocs As Integer
    Dim workspaceexporteddocs As Integer
    Dim workspacesize As Double
    Dim workspacefailedexporteddocs As Integer
    Dim workspaceduplicatedocs As Integer
    Private totalimporteddocs As Integer
    Private totalfailedimportededdocs As Integer
    Private totalskippedimportededdocs As Integer
    Private bolJustSize As Boolean
    Private bolSkipWebView2Checks As Boolean
    Public csvimportwsid As String
    Public csvimportfolderpath As String
    Public csvimportfolder As Object
    Public syserocloudurl As String

    ''' <summary>
    ''' WithEvents lets methods handle the archive's events through Handles clauses. Assigning a new
    ''' archive to the field moves those handlers to the new object.
    ''' </summary>
    Friend WithEvents Archive As IArchive
    Dim szArchivePath As String
    Private validZipExtensions() As String
    Private validBatchCSVImportZipTypes() As String
    Private validBatchCSVImportDirectories() As String
    ''' <summary>
    ''' The field is ReadOnly and has no initializer, so only a constructor can set it; otherwise it
    ''' stays Nothing.
    ''' </summary>
    Private ReadOnly _ImgListFileType As List(Of String)
    Private ListOfExportDocnameVariables As List(Of String)
    Private ListOfFolderVariables As List(Of List(Of String))

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' These are designer-created controls. WithEvents lets their event handlers be bound with
    ''' Handles clauses.
    ''' </summary>
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents ImportFoldersToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ImportFilesToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ImportFromCSVToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ImportFromZIPToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ImportFromPSTToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents tsmiExportToSyseroCloud As ToolStripMenuItem
    Friend WithEvents tsmiImportFromSyseroCloud As ToolStripMenuItem
    Friend WithEvents txtNonDocItemLimit As TextBox
    Friend WithEvents Label34 As Label

End Class
