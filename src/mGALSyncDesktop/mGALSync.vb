' Defines the main desktop form's fields and constructor: its menu, button, label, tray icon and
' timer controls, the MAPI property tags used for desktop sync of address book entries, Win32
' imports for playing sounds and finding or showing a window, and public flags and log-file state
' held on the form. The constructor builds the controls first, then creates the RAPI connection
' and keeps its ActiveSync object as a second event source. Option Strict Off allows late binding
' and implicit narrowing conversions throughout this file.
Option Strict Off
Option Explicit On
Imports mGALCommunication
Imports System.Resources
Imports System.Threading
Imports System.Runtime.InteropServices
Imports mGALLookup
Namespace mGALSyncDesktop
Partial Public Class mGALSync
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Container for designer-created components; Dispose releases it only when disposing is True
    ''' and it is not Nothing.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Handles clauses on a WithEvents field attach when the field is assigned, so replacing a
    ''' control instance moves its handlers to the new one.
    ''' </summary>
    Friend WithEvents myNotifyIcon As System.Windows.Forms.NotifyIcon
    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents StatusBar As System.Windows.Forms.StatusBar
    Friend WithEvents MainMenu As System.Windows.Forms.MainMenu
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuOptions As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem9 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem8 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileExit As System.Windows.Forms.MenuItem
    Friend WithEvents btnOptions As System.Windows.Forms.Button
    Friend WithEvents btnSyncPC As System.Windows.Forms.Button
    Friend WithEvents mnuToolsOptions As System.Windows.Forms.MenuItem
    Friend WithEvents mnuHelpAbout As System.Windows.Forms.MenuItem
    Friend WithEvents mnuToolsRegistration As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileResetDeviceSync As System.Windows.Forms.MenuItem
    Friend WithEvents btnSyncDevice As System.Windows.Forms.Button
    Friend WithEvents MenuItem6 As System.Windows.Forms.MenuItem
    Friend WithEvents lblRegistered As System.Windows.Forms.Label
    Friend WithEvents lblDays As System.Windows.Forms.Label
    Friend WithEvents mnuFileResetPCSync As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileStopSync As System.Windows.Forms.MenuItem
    Friend WithEvents Timer As System.Windows.Forms.Timer
    Friend WithEvents mnuShow As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSync As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileSyncDevice As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileSyncPC As System.Windows.Forms.MenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
    Friend WithEvents myContextMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuStop As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem7 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem12 As System.Windows.Forms.MenuItem
    Friend WithEvents lblTrialTimeRemaining As System.Windows.Forms.Label
    Friend WithEvents mnuRegistration As System.Windows.Forms.MenuItem
    Friend WithEvents mnuHelpEmailLogFile As System.Windows.Forms.MenuItem
    Friend WithEvents mnuToolsCreateTestContact As System.Windows.Forms.MenuItem
    Friend WithEvents mnuReset As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem11 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem13 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileHide As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem10 As System.Windows.Forms.MenuItem
    Friend WithEvents lnkDetails As System.Windows.Forms.LinkLabel
    Friend WithEvents lblSynced As System.Windows.Forms.Label
    Friend WithEvents lblLastSync As System.Windows.Forms.Label
    Friend WithEvents lblThisSoftwareIs As System.Windows.Forms.Label
    Friend WithEvents btnStopSync As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
	
	''' <summary>
	''' stAppKey is built from this constant at compile time, so renaming the application also moves
	''' the per-user settings key.
	''' </summary>
	Public Const myApp As String = "mGALSync"	'APPLICATION NAME
	Public Const stAppKey As String = "SOFTWARE\EvveRix.co.uk\" & myApp	'used to store individual user specific settings
    ''' <summary>
    ''' Path has no hive prefix, so the caller must open it under a chosen registry root; the class
    ''' ID must match character for character.
    ''' </summary>
    Public Const stRegKey As String = "CLSID\{256D031B-45F3-4034-BD4A-61B92650AA52}\InprocServer32" 'REGISTRY KEY TO CHECK 4 OUTLOOK
    ''' <summary>
    ''' Stays Nothing if creating the RAPI object fails in the constructor, so any use must allow
    ''' for Nothing.
    ''' </summary>
    Private WithEvents m_rapi As mGALCommunication.RAPI

    ''' <summary>
    ''' Set from m_rapi.ActiveSync, so it is only assigned when m_rapi was created without an
    ''' exception.
    ''' </summary>
    Private WithEvents m_activesync As mGALCommunication.ActiveSync

	Public Const folderContactsConst As Integer = 5

    'GAL FIELDS not included in the mGALLookup namespace that are needed for Desktop sync only
    Public Const PR_DISPLAY_NAME As Integer = &H3001001E
    ''' <summary>
    ''' Each MAPI tag holds the property ID in the high 16 bits and the type in the low 16; 001E is
    ''' an 8-bit string, so &amp;H3A16001E is property 3A16 read as a string.
    ''' </summary>
    Public Const PR_COMPANY_NAME As Integer = &H3A16001E
    Public Const PR_SURNAME As Integer = &H3A11001E
    Public Const PR_MIDDLE_NAME As Integer = &H3A44001E
    Public Const PR_GIVEN_NAME As Integer = &H3A06001E
    Public Const PR_GENERATION As Integer = &H3A05001E
    Public Const PR_INITIALS As Integer = &H3A0A001E
    Public Const PR_DISPLAY_NAME_PREFIX As Integer = &H3A45001E
    Public Const PR_STREET_ADDRESS As Integer = &H3A29001E
    Public Const PR_LOCALITY As Integer = &H3A27001E
    Public Const PR_STATE_OR_PROVINCE As Integer = &H3A28001E
    Public Const PR_POSTAL_CODE As Integer = &H3A2A001E
    Public Const PR_BUSINESS_ADDRESS_COUNTRY As Integer = &H3A26001E
    Public Const PR_POSTAL_ADDRESS As Integer = &H3A15001E
    Public Const PR_BUSINESS_TELEPHONE_NUMBER As Integer = &H3A08001E
    Public Const PR_MOBILE_TELEPHONE_NUMBER As Integer = &H3A1C001E
    Public Const PR_TITLE As Integer = &H3A17001E
    Public Const PR_DEPARTMENT_NAME As Integer = &H3A18001E
    Public Const PR_OFFICE_LOCATION As Integer = &H3A19001E
    Public Const PR_ASSISTANT As Integer = &H3A30001E
    Public Const PR_MANAGER_NAME As Integer = &H3A4E001E
    Public Const PR_BUSINESS2_TELEPHONE_NUMBER As Integer = &H3A1B001E
    Public Const PR_BUSINESS_FAX_NUMBER As Integer = &H3A23001E
    Public Const PR_ASSISTANT_TELEPHONE_NUMBER As Integer = &H3A2E001E
    Public Const PR_HOME_TELEPHONE_NUMBER As Integer = &H3A09001E
    Public Const PR_HOME2_TELEPHONE_NUMBER As Integer = &H3A2F001E
    Public Const PR_PAGER_TELEPHONE_NUMBER As Integer = &H3A21001E
    Public Const PR_SMTP_ADDRESS As Integer = &H39FE001E
    Public Const PR_EMAIL_ADDRESS As Integer = &H3003001E
    Public Const PR_NOTES As Integer = &H3004001E
    ''' <summary>
    ''' Type 0040 is a system time (FILETIME), so this value is a timestamp rather than text.
    ''' </summary>
    Public Const PR_LAST_MODIFICATION_TIME As Integer = &H30080040
    ''' <summary>
    ''' Type 0102 is binary, so this tag and PR_ENTRYID return raw entry ID bytes, not strings.
    ''' </summary>
    Public Const PR_LONGTERM_ENTRYID_FROM_TABLE As Integer = &H66700102
    Public Const PR_ENTRYID As Integer = &HFFF0102
    ''' <summary>
    ''' Written without leading zeros, this is &amp;H00360003: property 0036 with type 0003, a
    ''' 32-bit integer.
    ''' </summary>
    Public Const PR_SENSITIVITY As Integer = &H360003

    'used to play sound effects
    Public Declare Auto Function PlaySound Lib "winmm.dll" (ByVal name As String, ByVal hmod As Integer, ByVal flags As Integer) As Integer
    ''' <summary>
    ''' PlaySound flags are combined with Or; SND_SYNC is zero, so leaving out SND_ASYNC blocks
    ''' until the sound ends, e.g. SND_ASYNC Or SND_FILENAME = &amp;H20001 plays a file without
    ''' waiting.
    ''' </summary>
    Public Const SND_SYNC As Integer = &H0
    Public Const SND_ASYNC As Integer = &H1
    Public Const SND_FILENAME As Integer = &H20000
    ''' <summary>
    ''' With this flag the name is a resource in the module whose handle is passed as hmod, not a
    ''' file path.
    ''' </summary>
    Public Const SND_RESOURCE As Integer = &H40004

    'USED TO HELP FIND AND DISPLAY THE FORM
    Declare Auto Function FindWindow Lib "user32" (<MarshalAs(UnmanagedType.LPTStr)> ByVal lpClassWindow As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpWindowName As String) As IntPtr

    ''' <summary>
    ''' FindWindow returns IntPtr.Zero when no window matches, and that handle should not be passed
    ''' on to ShowWindow.
    ''' </summary>
    Declare Auto Function ShowWindow Lib "user32" (ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Integer
	''' <summary>
	''' Shows the window without giving it focus, whereas SW_SHOW also activates it.
	''' </summary>
	Public Const SW_SHOWNOACTIVATE As Integer = 4
    Public Const SW_SHOW As Integer = 5

    'DIM a bunch of public variables
    Public boThreadRunning As Boolean = False
    Public mySyncThread As System.Threading.Thread = Nothing
    Public boLicensed As Boolean = False
    Public boFlash As Boolean = False
    Public boLogging As Boolean = False
    Public boCloseMe As Boolean = False
    Public boMinimiseMe As Boolean = False
    ''' <summary>
    ''' Holds DateTime.MinValue until first assigned, so the first comparison against it sees a very
    ''' large gap.
    ''' </summary>
    Public daDoubleClicked As DateTime 'used to limit the speed of double click
    Public stRegistration As String = ""
    Public stLogFilePath As String = ""
    ''' <summary>
    ''' Nothing until a log file is opened; any write must first check it.
    ''' </summary>
    Public swLogFile As System.IO.StreamWriter = Nothing

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' InitializeComponent runs first so the controls already exist if a RAPI or ActiveSync
        ' event fires once its handlers are bound.
        Try
            m_rapi = New mGALCommunication.RAPI
            ' Read only after m_rapi exists; if either line throws, the empty Catch lets the form
            ' construct with one or both fields left Nothing.
            m_activesync = m_rapi.ActiveSync
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Called with disposing True from Dispose() and False from finalization, when managed
    ''' components must not be touched.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' The base form disposes its own handle and child controls after the component container
        ' is released.
        MyBase.Dispose(disposing)
    End Sub
End Class
End Namespace
