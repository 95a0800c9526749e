Namespace mGALSyncDesktop
Partial Public Class mGALSync
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(mGALSync))
        Me.ListBox1 = New System.Windows.Forms.ListBox
        Me.btnSyncPC = New System.Windows.Forms.Button
        Me.StatusBar = New System.Windows.Forms.StatusBar
        Me.btnOptions = New System.Windows.Forms.Button
        Me.MainMenu = New System.Windows.Forms.MainMenu
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.mnuFileHide = New System.Windows.Forms.MenuItem
        Me.MenuItem13 = New System.Windows.Forms.MenuItem
        Me.mnuFileSyncPC = New System.Windows.Forms.MenuItem
        Me.mnuFileSyncDevice = New System.Windows.Forms.MenuItem
        Me.mnuFileStopSync = New System.Windows.Forms.MenuItem
        Me.MenuItem6 = New System.Windows.Forms.MenuItem
        Me.mnuFileResetPCSync = New System.Windows.Forms.MenuItem
        Me.mnuFileResetDeviceSync = New System.Windows.Forms.MenuItem
        Me.MenuItem8 = New System.Windows.Forms.MenuItem
        Me.mnuFileExit = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.mnuToolsCreateTestContact = New System.Windows.Forms.MenuItem
        Me.MenuItem9 = New System.Windows.Forms.MenuItem
        Me.mnuToolsRegistration = New System.Windows.Forms.MenuItem
        Me.mnuToolsOptions = New System.Windows.Forms.MenuItem
        Me.MenuItem3 = New System.Windows.Forms.MenuItem
        Me.mnuHelpEmailLogFile = New System.Windows.Forms.MenuItem
        Me.MenuItem10 = New System.Windows.Forms.MenuItem
        Me.mnuHelpAbout = New System.Windows.Forms.MenuItem
        Me.btnSyncDevice = New System.Windows.Forms.Button
        Me.lblRegistered = New System.Windows.Forms.Label
        Me.lblDays = New System.Windows.Forms.Label
        Me.lblTrialTimeRemaining = New System.Windows.Forms.Label
        Me.lblThisSoftwareIs = New System.Windows.Forms.Label
        Me.btnStopSync = New System.Windows.Forms.Button
        Me.Timer = New System.Windows.Forms.Timer(Me.components)
        Me.myNotifyIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.myContextMenu = New System.Windows.Forms.ContextMenu
        Me.mnuShow = New System.Windows.Forms.MenuItem
        Me.MenuItem7 = New System.Windows.Forms.MenuItem
        Me.mnuSync = New System.Windows.Forms.MenuItem
        Me.mnuStop = New System.Windows.Forms.MenuItem
        Me.MenuItem11 = New System.Windows.Forms.MenuItem
        Me.mnuReset = New System.Windows.Forms.MenuItem
        Me.MenuItem5 = New System.Windows.Forms.MenuItem
        Me.mnuRegistration = New System.Windows.Forms.MenuItem
        Me.mnuOptions = New System.Windows.Forms.MenuItem
        Me.MenuItem12 = New System.Windows.Forms.MenuItem
        Me.mnuExit = New System.Windows.Forms.MenuItem
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.lnkDetails = New System.Windows.Forms.LinkLabel
        Me.lblLastSync = New System.Windows.Forms.Label
        Me.lblSynced = New System.Windows.Forms.Label
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ListBox1
        '
        Me.ListBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ListBox1.Location = New System.Drawing.Point(4, 100)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.Size = New System.Drawing.Size(352, 145)
        Me.ListBox1.TabIndex = 0
        Me.ListBox1.TabStop = False
        '
        'btnSyncPC
        '
        Me.btnSyncPC.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnSyncPC.Image = CType(resources.GetObject("btnSyncPC.Image"), System.Drawing.Image)
        Me.btnSyncPC.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnSyncPC.Location = New System.Drawing.Point(4, 4)
        Me.btnSyncPC.Name = "btnSyncPC"
        Me.btnSyncPC.Size = New System.Drawing.Size(54, 54)
        Me.btnSyncPC.TabIndex = 6
        Me.btnSyncPC.TabStop = False
        Me.btnSyncPC.Text = "Sync"
        Me.btnSyncPC.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'StatusBar
        '
        Me.StatusBar.Location = New System.Drawing.Point(0, 246)
        Me.StatusBar.Name = "StatusBar"
        Me.StatusBar.Size = New System.Drawing.Size(360, 22)
        Me.StatusBar.TabIndex = 0
        '
        'btnOptions
        '
        Me.btnOptions.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnOptions.Image = CType(resources.GetObject("btnOptions.Image"), System.Drawing.Image)
        Me.btnOptions.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnOptions.Location = New System.Drawing.Point(116, 4)
        Me.btnOptions.Name = "btnOptions"
        Me.btnOptions.Size = New System.Drawing.Size(54, 54)
        Me.btnOptions.TabIndex = 3
        Me.btnOptions.TabStop = False
        Me.btnOptions.Text = "Options"
        Me.btnOptions.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'MainMenu
        '
        Me.MainMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem1, Me.MenuItem2, Me.MenuItem3})
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 0
        Me.MenuItem1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFileHide, Me.MenuItem13, Me.mnuFileSyncPC, Me.mnuFileSyncDevice, Me.mnuFileStopSync, Me.MenuItem6, Me.mnuFileResetPCSync, Me.mnuFileResetDeviceSync, Me.MenuItem8, Me.mnuFileExit})
        Me.MenuItem1.Text = "&File"
        '
        'mnuFileHide
        '
        Me.mnuFileHide.Index = 0
        Me.mnuFileHide.Text = "Hide"
        '
        'MenuItem13
        '
        Me.MenuItem13.Index = 1
        Me.MenuItem13.Text = "-"
        '
        'mnuFileSyncPC
        '
        Me.mnuFileSyncPC.Index = 2
        Me.mnuFileSyncPC.Text = "&Synchronize"
        '
        'mnuFileSyncDevice
        '
        Me.mnuFileSyncDevice.Index = 3
        Me.mnuFileSyncDevice.Text = "&Synchronize"
        '
        'mnuFileStopSync
        '
        Me.mnuFileStopSync.Enabled = False
        Me.mnuFileStopSync.Index = 4
        Me.mnuFileStopSync.Text = "&Stop"
        '
        'MenuItem6
        '
        Me.MenuItem6.Index = 5
        Me.MenuItem6.Text = "-"
        '
        'mnuFileResetPCSync
        '
        Me.mnuFileResetPCSync.Index = 6
        Me.mnuFileResetPCSync.Text = "&Delete Sync'ed GAL Contacts"
        '
        'mnuFileResetDeviceSync
        '
        Me.mnuFileResetDeviceSync.Index = 7
        Me.mnuFileResetDeviceSync.Text = "&Delete Sync'ed GAL Contacts"
        '
        'MenuItem8
        '
        Me.MenuItem8.Index = 8
        Me.MenuItem8.Text = "-"
        '
        'mnuFileExit
        '
        Me.mnuFileExit.Index = 9
        Me.mnuFileExit.Text = "E&xit"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 1
        Me.MenuItem2.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuToolsCreateTestContact, Me.MenuItem9, Me.mnuToolsRegistration, Me.mnuToolsOptions})
        Me.MenuItem2.Text = "&Tools"
        '
        'mnuToolsCreateTestContact
        '
        Me.mnuToolsCreateTestContact.Index = 0
        Me.mnuToolsCreateTestContact.Text = "Create Test Contact"
        '
        'MenuItem9
        '
        Me.MenuItem9.Index = 1
        Me.MenuItem9.Text = "-"
        '
        'mnuToolsRegistration
        '
        Me.mnuToolsRegistration.Index = 2
        Me.mnuToolsRegistration.Text = "&Registration..."
        '
        'mnuToolsOptions
        '
        Me.mnuToolsOptions.Index = 3
        Me.mnuToolsOptions.Text = "&Options..."
        '
        'MenuItem3
        '
        Me.MenuItem3.Index = 2
        Me.MenuItem3.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuHelpEmailLogFile, Me.MenuItem10, Me.mnuHelpAbout})
        Me.MenuItem3.Text = "&Help"
        '
        'mnuHelpEmailLogFile
        '
        Me.mnuHelpEmailLogFile.Index = 0
        Me.mnuHelpEmailLogFile.Text = "Email Log File to Support"
        '
        'MenuItem10
        '
        Me.MenuItem10.Index = 1
        Me.MenuItem10.Text = "-"
        '
        'mnuHelpAbout
        '
        Me.mnuHelpAbout.Index = 2
        Me.mnuHelpAbout.Text = "&About GALSync..."
        '
        'btnSyncDevice
        '
        Me.btnSyncDevice.BackColor = System.Drawing.SystemColors.Control
        Me.btnSyncDevice.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnSyncDevice.Image = CType(resources.GetObject("btnSyncDevice.Image"), System.Drawing.Image)
        Me.btnSyncDevice.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnSyncDevice.Location = New System.Drawing.Point(4, 4)
        Me.btnSyncDevice.Name = "btnSyncDevice"
        Me.btnSyncDevice.Size = New System.Drawing.Size(54, 54)
        Me.btnSyncDevice.TabIndex = 1
        Me.btnSyncDevice.TabStop = False
        Me.btnSyncDevice.Text = "Sync"
        Me.btnSyncDevice.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'lblRegistered
        '
        Me.lblRegistered.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lblRegistered.Location = New System.Drawing.Point(264, 14)
        Me.lblRegistered.Name = "lblRegistered"
        Me.lblRegistered.Size = New System.Drawing.Size(80, 16)
        Me.lblRegistered.TabIndex = 2
        Me.lblRegistered.Text = "Unregistered"
        Me.lblRegistered.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblRegistered.Visible = False
        '
        'lblDays
        '
        Me.lblDays.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lblDays.Location = New System.Drawing.Point(296, 30)
        Me.lblDays.Name = "lblDays"
        Me.lblDays.Size = New System.Drawing.Size(48, 16)
        Me.lblDays.TabIndex = 18
        Me.lblDays.Text = "15 days"
        Me.lblDays.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblDays.Visible = False
        '
        'lblTrialTimeRemaining
        '
        Me.lblTrialTimeRemaining.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.lblTrialTimeRemaining.Location = New System.Drawing.Point(184, 30)
        Me.lblTrialTimeRemaining.Name = "lblTrialTimeRemaining"
        Me.lblTrialTimeRemaining.Size = New System.Drawing.Size(112, 16)
        Me.lblTrialTimeRemaining.TabIndex = 19
        Me.lblTrialTimeRemaining.Text = "Trial time remaining:"
        Me.lblTrialTimeRemaining.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        Me.lblTrialTimeRemaining.Visible = False
        '
        'lblThisSoftwareIs
        '
        Me.lblThisSoftwareIs.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.lblThisSoftwareIs.Location = New System.Drawing.Point(184, 14)
        Me.lblThisSoftwareIs.Name = "lblThisSoftwareIs"
        Me.lblThisSoftwareIs.Size = New System.Drawing.Size(88, 16)
        Me.lblThisSoftwareIs.TabIndex = 3
        Me.lblThisSoftwareIs.Text = "This software is:"
        Me.lblThisSoftwareIs.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        Me.lblThisSoftwareIs.Visible = False
        '
        'btnStopSync
        '
        Me.btnStopSync.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnStopSync.Enabled = False
        Me.btnStopSync.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnStopSync.Image = CType(resources.GetObject("btnStopSync.Image"), System.Drawing.Image)
        Me.btnStopSync.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnStopSync.Location = New System.Drawing.Point(60, 4)
        Me.btnStopSync.Name = "btnStopSync"
        Me.btnStopSync.Size = New System.Drawing.Size(54, 54)
        Me.btnStopSync.TabIndex = 2
        Me.btnStopSync.TabStop = False
        Me.btnStopSync.Text = "Stop"
        Me.btnStopSync.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'Timer
        '
        Me.Timer.Enabled = True
        Me.Timer.Interval = 500
        '
        'myNotifyIcon
        '
        Me.myNotifyIcon.ContextMenu = Me.myContextMenu
        Me.myNotifyIcon.Icon = CType(resources.GetObject("myNotifyIcon.Icon"), System.Drawing.Icon)
        Me.myNotifyIcon.Text = "Not Synchronized"
        Me.myNotifyIcon.Visible = True
        '
        'myContextMenu
        '
        Me.myContextMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuShow, Me.MenuItem7, Me.mnuSync, Me.mnuStop, Me.MenuItem11, Me.mnuReset, Me.MenuItem5, Me.mnuRegistration, Me.mnuOptions, Me.MenuItem12, Me.mnuExit})
        '
        'mnuShow
        '
        Me.mnuShow.DefaultItem = True
        Me.mnuShow.Index = 0
        Me.mnuShow.Text = "Show/Hide"
        '
        'MenuItem7
        '
        Me.MenuItem7.Index = 1
        Me.MenuItem7.Text = "-"
        '
        'mnuSync
        '
        Me.mnuSync.Index = 2
        Me.mnuSync.Text = "Synchronize"
        '
        'mnuStop
        '
        Me.mnuStop.Index = 3
        Me.mnuStop.Text = "Stop"
        '
        'MenuItem11
        '
        Me.MenuItem11.Index = 4
        Me.MenuItem11.Text = "-"
        '
        'mnuReset
        '
        Me.mnuReset.Index = 5
        Me.mnuReset.Text = "&Delete Sync'ed GAL Contacts"
        '
        'MenuItem5
        '
        Me.MenuItem5.Index = 6
        Me.MenuItem5.Text = "-"
        '
        'mnuRegistration
        '
        Me.mnuRegistration.Index = 7
        Me.mnuRegistration.Text = "Registration..."
        '
        'mnuOptions
        '
        Me.mnuOptions.Index = 8
        Me.mnuOptions.Text = "Options..."
        '
        'MenuItem12
        '
        Me.MenuItem12.Index = 9
        Me.MenuItem12.Text = "-"
        '
        'mnuExit
        '
        Me.mnuExit.Index = 10
        Me.mnuExit.Text = "Exit"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.Window
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.lnkDetails)
        Me.Panel1.Controls.Add(Me.lblLastSync)
        Me.Panel1.Controls.Add(Me.lblSynced)
        Me.Panel1.Location = New System.Drawing.Point(4, 60)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(352, 38)
        Me.Panel1.TabIndex = 20
        '
        'lnkDetails
        '
        Me.lnkDetails.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkDetails.LinkColor = System.Drawing.Color.Black
        Me.lnkDetails.Location = New System.Drawing.Point(276, 20)
        Me.lnkDetails.Name = "lnkDetails"
        Me.lnkDetails.Size = New System.Drawing.Size(72, 16)
        Me.lnkDetails.TabIndex = 3
        Me.lnkDetails.TabStop = True
        Me.lnkDetails.Text = "Hide Details"
        Me.lnkDetails.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lnkDetails.VisitedLinkColor = System.Drawing.Color.Black
        '
        'lblLastSync
        '
        Me.lblLastSync.Location = New System.Drawing.Point(2, 18)
        Me.lblLastSync.Name = "lblLastSync"
        Me.lblLastSync.Size = New System.Drawing.Size(278, 16)
        Me.lblLastSync.TabIndex = 1
        '
        'lblSynced
        '
        Me.lblSynced.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSynced.Location = New System.Drawing.Point(2, 2)
        Me.lblSynced.Name = "lblSynced"
        Me.lblSynced.Size = New System.Drawing.Size(342, 16)
        Me.lblSynced.TabIndex = 0
        Me.lblSynced.Text = "Not Synchronized"
        '
        'mGALSync
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(360, 268)
        Me.Controls.Add(Me.lblRegistered)
        Me.Controls.Add(Me.lblDays)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.btnStopSync)
        Me.Controls.Add(Me.lblTrialTimeRemaining)
        Me.Controls.Add(Me.lblThisSoftwareIs)
        Me.Controls.Add(Me.btnOptions)
        Me.Controls.Add(Me.StatusBar)
        Me.Controls.Add(Me.ListBox1)
        Me.Controls.Add(Me.btnSyncPC)
        Me.Controls.Add(Me.btnSyncDevice)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Menu = Me.MainMenu
        Me.Name = myApp
        Me.Text = "Fabrikam Software GALSync"
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
#End Region
    ' Prevent multiple instances of this process
    <STAThread()> _
    Public Overloads Shared Sub Main(ByVal args() As String)
        Dim hWnd As IntPtr

        ' FindWindow matches any top-level window whose title equals this string, so it must stay
        ' identical to the Me.Text set in InitializeComponent. If the two differ, a second copy
        ' starts instead of showing the running one.
        hWnd = FindWindow(Nothing, "Fabrikam Software GALSync")
        ' A zero handle means no window with that title exists, so this process becomes the
        ' running copy.
        If hWnd.ToInt32() <> 0 Then
            ' It brings the window back when it was hidden to the tray; the second process then
            ' exits without creating a form.
            ShowWindow(hWnd, SW_SHOW)
        Else
            ' Blocks until the main form closes, so the single-instance check only covers the
            ' lifetime of this window.
            System.Windows.Forms.Application.Run(New mGALSync())
        End If
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        Select Case m.Msg

            ' WM_QUERYENDSESSION, sent when Windows asks whether the session may end.
            Case &H11
                mnuFileExit_Click(Nothing, Nothing)

            ' WM_QUIT.
            Case &H12
                mnuFileExit_Click(Nothing, Nothing)

            Case &H16  ' User is logging off ...
                ' assume graceful shutdown in this case 
                mnuFileExit_Click(Nothing, Nothing)

        End Select

        ' The base handler still runs after the exit handler, so the default processing of these
        ' messages, including the end-session reply, is left to Windows Forms.
        MyBase.WndProc(m)

    End Sub

    Private Sub btnSyncDevice_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSyncDevice.Click
        mySyncDeviceThread()
    End Sub

    Private Sub btnSyncPC_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSyncPC.Click
        mySyncPCThread()
    End Sub

    Private Sub btnOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOptions.Click
        Dim options As New frmOptions
        options.StartPosition = FormStartPosition.CenterParent
        options.ShowDialog()
        options.Dispose()
    End Sub

    Private Sub mnuToolsOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuToolsOptions.Click
        Dim options As New frmOptions
        options.StartPosition = FormStartPosition.CenterParent
        options.ShowDialog()
        options.Dispose()
    End Sub

End Class
End Namespace
