Imports System.IO
Imports mGALSyncDesktop

''' <summary>
''' Delete synced contacts in Outlook and on the device, email the log, create a test contact and
''' registration.
''' </summary>
Public Class ToolsTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test gets cleared settings and its own
    ''' folder.
    ''' </summary>
    Private ReadOnly myFolder As String = TestEnvironment.Reset()
    ''' <summary>
    ''' Set by each test and closed by Dispose; Close returns at once if it is Nothing.
    ''' </summary>
    Private myForm As mGALSync

    <Fact>
    Public Sub OutlookResetRemovesTheGALContactsAndKeepsTheOthers()
        Dim myProfile As String = OutlookProfile.Create(myFolder)
        OutlookProfile.AddContact(myProfile, "FullName", "Ann Lee", "FileAs", "Lee, Ann", "Categories", "GAL")
        OutlookProfile.AddContact(myProfile, "FullName", "Own Friend", "FileAs", "Friend, Own", "Categories", "Personal")
        OutlookProfile.AddContact(myProfile, "FullName", "Bob Marsh", "FileAs", "Marsh, Bob", "Categories", "GAL, Sales")
        ' The device folder does not exist, so the window starts undocked.
        myForm = TestEnvironment.Start(Path.Combine(myFolder, "device"), myProfile)
        Using myDialogs As New Dialogs("Yes")
            TestEnvironment.RunJob(myForm, "mnuFileResetPCSync")
            ' One confirmation question was asked and answered "Yes".
            Assert.Equal(1, myDialogs.Seen.Count)
        End Using
        Assert.Equal({"Own Friend"}, OutlookProfile.ReadContacts(myProfile).ConvertAll(Function(c) c("FullName")))
        ' Both contacts whose categories include GAL are removed, even the one that also has
        ' Sales.
        Assert.Contains("2 GAL Contacts removed", StatusLines())

        ' With none left it says so and asks nothing.
        TestEnvironment.RunJob(myForm, "mnuFileResetPCSync")
        Assert.Contains("No GAL Contacts to remove", StatusLines())
    End Sub

    <Fact>
    Public Sub TestContactIsAddedToTheGALCategory()
        ' The same path that Create returns later; until then the profile does not exist.
        Dim myProfile As String = Path.Combine(myFolder, "Profile")
        myForm = TestEnvironment.Start(Path.Combine(myFolder, "device"), myProfile)
        Dim myMenu As MenuItem = DirectCast(TestEnvironment.GetPrivate(myForm, "mnuToolsCreateTestContact"), MenuItem)
        myMenu.PerformClick()
        ' With no profile folder the click reports a logon failure.
        Assert.Contains("Outlook logon failed", StatusLines())

        ' Creates the folder the window already points at, so the next click finds a profile.
        OutlookProfile.Create(myFolder)
        myMenu.PerformClick()
        Dim myContact As Dictionary(Of String, String) = OutlookProfile.FindContact(myProfile, "Test Contact")
        Assert.Equal("GAL", myContact("Categories"))
        Assert.Equal("Test", myContact("FirstName"))
        Assert.Equal("Contact", myContact("LastName"))
    End Sub

    <Fact>
    Public Sub EmailLogFileLeavesADraftWithTheLogAttached()
        Dim myProfile As String = OutlookProfile.Create(myFolder)
        myForm = TestEnvironment.Start(Path.Combine(myFolder, "device"), myProfile)
        ' Points the log at a file in the test folder that does not exist yet.
        myForm.stLogFilePath = Path.Combine(myFolder, "mGALSync.log")
        Dim myMenu As MenuItem = DirectCast(TestEnvironment.GetPrivate(myForm, "mnuHelpEmailLogFile"), MenuItem)
        Using myDialogs As New Dialogs("OK")
            myMenu.PerformClick()
            Assert.Equal({"Email Log File"}, myDialogs.Seen)
        End Using
        ' With no log file there is only the message and no draft.
        Assert.False(Directory.Exists(Path.Combine(myProfile, "Drafts")))

        File.WriteAllText(myForm.stLogFilePath, "log line")
        myMenu.PerformClick()
        ' The draft's mail is the single .txt file in Drafts; the count of 2 below means exactly
        ' one other file is there beside it.
        Dim myDraft As String = Directory.GetFiles(Path.Combine(myProfile, "Drafts"), "*.txt").Single()
        Dim myMail As Dictionary(Of String, String) = OutlookProfile.ReadBlocks(myDraft).Single()
        Assert.Equal("support@northwindsoftware.example", myMail("To"))
        Assert.Equal("mGALSync log file", myMail("Subject"))
        Assert.Equal(2, Directory.GetFiles(Path.Combine(myProfile, "Drafts")).Length)
    End Sub

    ''' <summary>
    ''' Each status line keeps only the text after its first ": ". A line without one gives IndexOf
    ''' -1, so Substring(1) drops just its first character.
    ''' </summary>
    Private Function StatusLines() As List(Of String)
        Dim myList As ListBox = DirectCast(TestEnvironment.GetPrivate(myForm, "ListBox1"), ListBox)
        Return myList.Items.Cast(Of String).Select(Function(line) line.Substring(line.IndexOf(": ") + 2)).ToList()
    End Function

    <Fact>
    Public Sub InstallWithoutTheDeviceProgramBesideTheDesktopSaysSoAndCopiesNothing()
        ' Under the test host the program's folder (Application.StartupPath) holds no Device folder.
        Dim myDevice As String = Path.Combine(myFolder, "device")
        ' The device folder exists, so the window starts docked.
        Directory.CreateDirectory(myDevice)
        myForm = TestEnvironment.Start(myDevice, Path.Combine(myFolder, "no profile"))
        Using myDialogs As New Dialogs("OK")
            ' The handler is called directly, with Nothing as sender and event arguments.
            TestEnvironment.CallPrivate(myForm, "mnuToolsInstallDevice_Click", Nothing, Nothing)
            Assert.Equal({"Install device software"}, myDialogs.Seen)
        End Using
        ' No file was copied into the device folder.
        Assert.Empty(Directory.GetFiles(myDevice))
        Assert.Contains("Device software not found", StatusLines())
    End Sub

    <Fact>
    Public Sub DeviceResetSendsTheResetFileToTheDevice()
        Dim myDevice As String = Path.Combine(myFolder, "device")
        Directory.CreateDirectory(myDevice)
        ' When backslash is not a directory separator, Path.Combine keeps "\mGALSync\mGALSync.exe"
        ' as one file name inside the device folder, matching the paths the device tests use.
        File.WriteAllText(Path.Combine(myDevice, "\mGALSync\mGALSync.exe"), "")
        myForm = TestEnvironment.Start(myDevice, Path.Combine(myFolder, "no profile"))
        ' The reset runs on the sync thread, so RunJob waits for it.
        TestEnvironment.RunJob(myForm, "mnuFileResetDeviceSync")
        Assert.True(File.Exists(Path.Combine(myDevice, "\mGALReset.dat")))
        Assert.Contains("Device Sync reset complete! Check device for progress...", StatusLines())

        ' The tray's Delete acts on the device too while one is docked.
        File.Delete(Path.Combine(myDevice, "\mGALReset.dat"))
        TestEnvironment.RunJob(myForm, "mnuReset")
        Assert.True(File.Exists(Path.Combine(myDevice, "\mGALReset.dat")))
    End Sub

    <Fact>
    Public Sub RegistrationRefusesEveryCode()
        myForm = TestEnvironment.Start(Path.Combine(myFolder, "device"), Path.Combine(myFolder, "no profile"))
        ' The code is the first queued answer; two dialogs appear during registration.
        Using myDialogs As New Dialogs("ABC-123-XYZ", "OK", "OK")
            DirectCast(TestEnvironment.GetPrivate(myForm, "mnuToolsRegistration"), MenuItem).PerformClick()
            Assert.Equal(2, myDialogs.Seen.Count)
        End Using
        Assert.False(myForm.boLicensed)
        ' A refused code leaves the label at "Unregistered".
        Assert.Equal("Unregistered", DirectCast(TestEnvironment.GetPrivate(myForm, "lblRegistered"), Label).Text)
        Assert.Contains("Registration code refused", StatusLines())
    End Sub

    ''' <summary>
    ''' xUnit calls this after each test, so the test's window is closed even when an assertion
    ''' fails.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        TestEnvironment.Close(myForm)
    End Sub
End Class
