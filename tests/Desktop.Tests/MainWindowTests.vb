Imports System.IO
Imports mGALSyncDesktop

''' <summary>The main window: start, stop, hide and show, details, docking.</summary>
Public Class MainWindowTests
    Implements IDisposable

    ''' <summary>
    ''' Tests of the main window, each starting the program through TestEnvironment with a fresh
    ''' folder and reading the form's private controls by name. Start chooses PC or device mode by
    ''' whether the device folder exists at start, and Dispose closes whatever form the test left
    ''' open. Modal dialogs are answered by Dialogs, and waits on threads or other processes pump
    ''' the window's messages with Application.DoEvents so the form keeps responding on the test's
    ''' thread. xUnit builds a new instance per test, so myFolder is reset for every test.
    ''' </summary>
    Private ReadOnly myFolder As String = TestEnvironment.Reset()
    Private myForm As mGALSync

    ''' <summary>
    ''' The profile path names a folder this class never creates, and the device folder is only
    ''' created when docked is True, before the form loads.
    ''' </summary>
    Private Function Start(ByVal docked As Boolean) As mGALSync
        Dim myDevice As String = Path.Combine(myFolder, "device")
        If docked Then Directory.CreateDirectory(myDevice)
        myForm = TestEnvironment.Start(myDevice, Path.Combine(myFolder, "no profile"))
        Return myForm
    End Function

    ''' <summary>
    ''' Reads a private member of the current form by name and casts it with DirectCast, so asking
    ''' for the wrong type throws rather than returning Nothing.
    ''' </summary>
    Private Function Control(Of T)(ByVal name As String) As T
        Return DirectCast(TestEnvironment.GetPrivate(myForm, name), T)
    End Function

    ''' <summary>A second start of the program finds the shown window, and ends by itself without a window of its own.</summary>
    <Fact>
    Public Sub ASecondStartFindsTheWindowAndEnds()
        Start(False)
        Assert.True(Control(Of NotifyIcon)("myNotifyIcon").Visible)
        ' Runs the same executable under mono as a separate process; UseShellExecute False starts
        ' it directly so the Process object can wait on it and read its exit code.
        Using mySecond As Process = Process.Start(New ProcessStartInfo("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mGALSync.exe")) With {.UseShellExecute = False})
            Dim myEnded As Boolean = False
            ' Waits up to 100 rounds of 100 ms, about ten seconds, calling DoEvents each round so
            ' the first window can still handle messages while the second start looks for it.
            For i As Integer = 1 To 100
                Application.DoEvents()
                If mySecond.WaitForExit(100) Then myEnded = True : Exit For
            Next
            ' A second start that has not ended is killed so it cannot outlive the test.
            If Not myEnded Then mySecond.Kill()
            Assert.True(myEnded)
            Assert.Equal(0, mySecond.ExitCode)
        End Using
        Assert.True(myForm.Visible)
    End Sub

    <Fact>
    Public Sub LoadShowsTheLastSyncTheTrialAndTheModeOfTheDockedDevice()
        ' Settings are written before Start so the form's load reads them.
        TestEnvironment.SetSettings("LastSyncSuccess", "14/12/2026 09:30:00")
        Start(False)
        Assert.Equal("Last Sync: 14/12/2026 09:30:00", Control(Of Label)("lblLastSync").Text)
        Assert.Equal("Unregistered", Control(Of Label)("lblRegistered").Text)
        ' With no InstallDate set, the trial shows its full 15 days; below, an InstallDate ten
        ' days back gives 15 − 10 = 5 days.
        Assert.Equal("15 days", Control(Of Label)("lblDays").Text)
        Assert.True(Control(Of Label)("lblDays").Visible)
        Assert.True(Control(Of Button)("btnSyncPC").Visible)
        Assert.False(Control(Of Button)("btnSyncDevice").Visible)
        Assert.True(Control(Of MenuItem)("mnuFileResetPCSync").Visible)
        Assert.False(Control(Of MenuItem)("mnuFileSyncDevice").Visible)
        myForm.Close()

        ' The trial counts from the first start, stored as InstallDate.
        TestEnvironment.SetSettings("InstallDate", Date.Today.AddDays(-10).ToString("yyyy-MM-dd"))
        Start(True)
        Assert.Equal("5 days", Control(Of Label)("lblDays").Text)
        Assert.True(Control(Of Button)("btnSyncDevice").Visible)
        Assert.False(Control(Of Button)("btnSyncPC").Visible)
        Assert.True(Control(Of MenuItem)("mnuFileResetDeviceSync").Visible)
        Assert.False(Control(Of MenuItem)("mnuFileSyncPC").Visible)
    End Sub

    <Fact>
    Public Sub StopEndsARunningSyncAndSetsTheControlsBack()
        Start(False)
        Control(Of Button)("btnSyncPC").PerformClick()
        ' The thread is kept before stopping so it can be joined after the form resets its state.
        Dim mySync As Threading.Thread = myForm.mySyncThread
        ' The sync waits for the window to show its first status line.
        Assert.True(myForm.boThreadRunning)
        Assert.False(Control(Of Button)("btnSyncPC").Enabled)
        Assert.False(Control(Of MenuItem)("mnuSync").Enabled)
        Assert.False(Control(Of Button)("btnOptions").Enabled)
        Assert.True(Control(Of Button)("btnStopSync").Enabled)
        Assert.True(Control(Of MenuItem)("mnuStop").Enabled)

        ' Joins the sync thread for up to 50 × 100 ms, pumping messages between tries so whatever
        ' it still needs from the window can run.
        Control(Of MenuItem)("mnuFileStopSync").PerformClick()
        For i As Integer = 1 To 50
            Application.DoEvents()
            If mySync.Join(100) Then Exit For
        Next
        Assert.False(mySync.IsAlive)
        Assert.False(myForm.boThreadRunning)
        Assert.True(Control(Of Button)("btnSyncPC").Enabled)
        Assert.False(Control(Of Button)("btnStopSync").Enabled)
        Assert.Equal("Not Synchronized", Control(Of Label)("lblSynced").Text)
        Dim myList As ListBox = Control(Of ListBox)("ListBox1")
        Assert.Contains(myList.Items.Cast(Of String), Function(line) line.EndsWith("Synchronization stopped"))
    End Sub

    <Fact>
    Public Sub ADeviceThatDocksSwitchesToDeviceMode()
        Start(False)
        ' The device folder appears only after the window is up, so the loop polls for up to about
        ' ten seconds until device mode shows.
        Directory.CreateDirectory(Path.Combine(myFolder, "device"))
        For i As Integer = 1 To 100
            Application.DoEvents()
            If Control(Of Button)("btnSyncDevice").Visible Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.True(Control(Of Button)("btnSyncDevice").Visible)
        Assert.False(Control(Of Button)("btnSyncPC").Visible)
    End Sub

    <Fact>
    Public Sub HideAndTheTraysShowHideToggleTheWindow()
        Start(False)
        Control(Of MenuItem)("mnuFileHide").PerformClick()
        Assert.False(myForm.Visible)
        Control(Of MenuItem)("mnuShow").PerformClick()
        Assert.True(myForm.Visible)
        Control(Of MenuItem)("mnuShow").PerformClick()
        Assert.False(myForm.Visible)
    End Sub

    <Fact>
    Public Sub TheDetailsLinkHidesTheListAndShowsItAgain()
        Start(False)
        Dim myHeight As Integer = myForm.ClientSize.Height
        Dim myLink As LinkLabel = Control(Of LinkLabel)("lnkDetails")
        ' Invokes the link's protected OnLinkClicked with its first link, as a click on it would.
        TestEnvironment.CallPrivate(myLink, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(myLink.Links(0)))
        Assert.False(Control(Of ListBox)("ListBox1").Visible)
        Assert.True(myForm.ClientSize.Height < myHeight)
        Assert.Equal("Show Details", myLink.Text)
        TestEnvironment.CallPrivate(myLink, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(myLink.Links(0)))
        Assert.True(Control(Of ListBox)("ListBox1").Visible)
        Assert.Equal(myHeight, myForm.ClientSize.Height)
        Assert.Equal("Hide Details", myLink.Text)
    End Sub

    <Fact>
    Public Sub AboutOpensAsADialog()
        Start(False)
        ' The About box is answered with its OK button; Seen must then hold exactly that one
        ' caption.
        Using myDialogs As New Dialogs("OK")
            Control(Of MenuItem)("mnuHelpAbout").PerformClick()
            Assert.Equal({"About GALSync"}, myDialogs.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub ExitEndsTheProgram()
        Start(False)
        Control(Of MenuItem)("mnuExit").PerformClick()
        Assert.False(Control(Of NotifyIcon)("myNotifyIcon").Visible)
        Assert.False(myForm.Visible)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        TestEnvironment.Close(myForm)
    End Sub
End Class
