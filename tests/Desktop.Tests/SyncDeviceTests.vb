Imports System.IO
Imports System.Threading
Imports mGALSyncDesktop.mGALSync

''' <summary>The device sync sends the new, changed and removed entries to the docked device.</summary>
Public Class SyncDeviceTests
    Private Shared ReadOnly Ann As Object() = {PR_DISPLAY_NAME, "Ann Lee", PR_GIVEN_NAME, "Ann", PR_SURNAME, "Lee", PR_BUSINESS_TELEPHONE_NUMBER, "0101", PR_SMTP_ADDRESS, "ann.lee@example.com", PR_DEPARTMENT_NAME, "Sales"}
    Private Shared ReadOnly Bob As Object() = {PR_DISPLAY_NAME, "Bob Marsh", PR_GIVEN_NAME, "Bob", PR_SURNAME, "Marsh", PR_BUSINESS_TELEPHONE_NUMBER, "0202", PR_SMTP_ADDRESS, "bob.marsh@example.com", PR_DEPARTMENT_NAME, "Sales"}
    Private Shared ReadOnly BobMoved As Object() = {PR_DISPLAY_NAME, "Bob Marsh", PR_GIVEN_NAME, "Bob", PR_SURNAME, "Marsh", PR_BUSINESS_TELEPHONE_NUMBER, "0299", PR_SMTP_ADDRESS, "bob.marsh@example.com"}
    Private Shared ReadOnly Carla As Object() = {PR_DISPLAY_NAME, "Carla Diaz", PR_SMTP_ADDRESS, "carla.diaz@example.com", PR_DEPARTMENT_NAME, "Engineering"}
    Private Shared ReadOnly David As Object() = {PR_DISPLAY_NAME, "David Okafor", PR_SMTP_ADDRESS, "david.okafor@example.com"}

    ' Their lines in the no-details layout: display name, first, last, business phone, mobile, e-mail.
    Private Shared ReadOnly AnnLine As String = Line("Ann Lee", "Ann", "Lee", "0101", "", "ann.lee@example.com")
    Private Shared ReadOnly BobLine As String = Line("Bob Marsh", "Bob", "Marsh", "0202", "", "bob.marsh@example.com")
    Private Shared ReadOnly BobMovedLine As String = Line("Bob Marsh", "Bob", "Marsh", "0299", "", "bob.marsh@example.com")
    Private Shared ReadOnly CarlaLine As String = Line("Carla Diaz", "", "", "", "", "carla.diaz@example.com")
    Private Shared ReadOnly DavidLine As String = Line("David Okafor", "", "", "", "", "david.okafor@example.com")

    Private myDevice As String

    Private Shared Function Line(ByVal ParamArray fields() As String) As String
        Return String.Join(vbTab, fields)
    End Function

    ''' <summary>
    ''' A profile whose Global Address List holds the entries, settings that ask nothing, and a docked
    ''' device with the device software on it.
    ''' </summary>
    Private Sub Dock(ByVal entries()() As Object, ByVal ParamArray settings() As Object)
        Dim folder As String = TestEnvironment.Reset()
        OutlookProfile.AddAddressList(OutlookProfile.Create(folder), "Global Address List", entries)
        TestEnvironment.SetSettings("WarnWhenGALSizeExceeds", 100)
        TestEnvironment.SetSettings(settings)
        myDevice = Path.Combine(folder, "Device")
        Directory.CreateDirectory(myDevice)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Device", "mGALSync.exe"), DeviceFile("\mGALSync\mGALSync.exe"))
        Environment.SetEnvironmentVariable("DEVICE_STANDIN_DIR", myDevice)
    End Sub

    ''' <summary>The file of the device folder that stands for this device path.</summary>
    Private Function DeviceFile(ByVal devicePath As String) As String
        Return Path.Combine(myDevice, devicePath)
    End Function

    Private Function ReadDevice(ByVal devicePath As String) As String()
        Return If(File.Exists(DeviceFile(devicePath)), File.ReadAllLines(DeviceFile(devicePath)), Nothing)
    End Function

    ''' <summary>Starts the window on the docked device, clicks the control that starts the sync, and gives back its status lines.</summary>
    Private Function Sync(Optional ByVal control As String = "btnSyncDevice") As List(Of String)
        Dim form As mGALSyncDesktop.mGALSync = TestEnvironment.Start(myDevice, Environment.GetEnvironmentVariable("OUTLOOK_STANDIN_DIR"))
        Try
            TestEnvironment.RunJob(form, control)
            Return CType(TestEnvironment.GetPrivate(form, "ListBox1"), ListBox).Items.Cast(Of String)().ToList()
        Finally
            TestEnvironment.Close(form)
        End Try
    End Function

    <Theory>
    <InlineData(0, "\mGALNoDetails", "Ann Lee|Ann|Lee|0101||ann.lee@example.com")>
    <InlineData(1, "\mGALFullDetails", "Ann Lee|Ann|Lee|||||Sales||||||0101||||||||||ann.lee@example.com")>
    Public Sub FirstSyncSendsEveryEntryAsNewInTheChosenLayout(ByVal full As Integer, ByVal files As String, ByVal annExpected As String)
        Dock({Ann, Bob, Carla}, "DefaultInformationIsFull", full)
        File.WriteAllText(DeviceFile(files & ".bak"), "")

        Assert.EndsWith("Device Sync complete! Check device for progress...", Sync().Last())

        Dim dat As String() = ReadDevice(files & ".dat")
        Assert.Equal({"Ann Lee", "Bob Marsh", "Carla Diaz"}, dat.Select(Function(l) l.Split(CChar(vbTab))(0)))
        Assert.Equal(annExpected.Replace("|", vbTab), dat(0))
        Assert.Null(ReadDevice("\mGALDelete.dat"))
        Assert.NotNull(TestEnvironment.GetSetting("LastSyncSuccess"))
    End Sub

    ''' <summary>The tray's Synchronize syncs the device while one is docked, and leaves Outlook's contacts alone.</summary>
    <Fact>
    Public Sub SyncAgainstTheBAKSendsChangedAndNewEntriesAndChangedAndMissingNames()
        Dock({Ann, BobMoved, David})
        File.WriteAllLines(DeviceFile("\mGALNoDetails.bak"), {AnnLine, BobLine, CarlaLine})

        Sync("mnuSync")

        Assert.Equal({BobMovedLine, DavidLine}, ReadDevice("\mGALNoDetails.dat"))
        Assert.Equal({"Bob Marsh", "Carla Diaz"}, ReadDevice("\mGALDelete.dat"))
        Assert.Empty(OutlookProfile.ReadContacts(Environment.GetEnvironmentVariable("OUTLOOK_STANDIN_DIR")))
    End Sub

    ''' <summary>Without the changed entry's name in the DEL file, the device would keep its old contact too.</summary>
    <Fact>
    Public Sub ChangedEntriesAloneStillSendTheDELFile()
        Dock({Ann, BobMoved})
        File.WriteAllLines(DeviceFile("\mGALNoDetails.bak"), {AnnLine, BobLine})

        Sync("mnuFileSyncDevice")

        Assert.Equal({BobMovedLine}, ReadDevice("\mGALNoDetails.dat"))
        Assert.Equal({"Bob Marsh"}, ReadDevice("\mGALDelete.dat"))
    End Sub

    <Fact>
    Public Sub NothingChangedCopiesNothing()
        Dock({Ann, Bob})
        File.WriteAllLines(DeviceFile("\mGALNoDetails.bak"), {AnnLine, BobLine})

        Assert.Contains(Sync(), Function(l) l.EndsWith("No Address List changes to Sync"))

        Assert.Null(ReadDevice("\mGALNoDetails.dat"))
        Assert.Null(ReadDevice("\mGALDelete.dat"))
        Assert.Null(TestEnvironment.GetSetting("LastSyncSuccess"))
    End Sub

    <Fact>
    Public Sub ADoesntContainFilterVetoesAnEntryThatAPositiveFilterMatched()
        Dock({Ann, Bob, Carla}, "Filters", 2, "Filter0", "Department" & vbTab & "contains" & vbTab & "Sales", "Filter1", "Name" & vbTab & "doesn't contain" & vbTab & "Bob")
        File.WriteAllText(DeviceFile("\mGALNoDetails.bak"), "")

        Sync()

        Assert.Equal({AnnLine}, ReadDevice("\mGALNoDetails.dat"))
    End Sub

    <Fact>
    Public Sub OnlyDoesntContainFiltersSendTheEntriesTheyPass()
        Dock({Ann, Bob, Carla}, "Filters", 1, "Filter0", "Name" & vbTab & "doesn't contain" & vbTab & "Bob")
        File.WriteAllText(DeviceFile("\mGALNoDetails.bak"), "")

        Sync()

        Assert.Equal({AnnLine, CarlaLine}, ReadDevice("\mGALNoDetails.dat"))
    End Sub

    ''' <summary>
    ''' With no BAK the device is reset first. A reset drops any data file already there, so the data
    ''' must land only once the device program has carried the reset out (it deletes \mGALReset.dat).
    ''' </summary>
    <Fact>
    Public Sub WithoutABAKTheDataIsSentAfterTheDeviceReset()
        Dock({Ann, Bob})
        Dim datBeforeReset As Boolean = True
        Dim deviceProgram As New Thread(
            Sub()
                For i As Integer = 1 To 400
                    If File.Exists(DeviceFile("\mGALReset.dat")) Then
                        Thread.Sleep(1500)
                        datBeforeReset = File.Exists(DeviceFile("\mGALNoDetails.dat"))
                        File.Delete(DeviceFile("\mGALReset.dat"))
                        Exit For
                    End If
                    Thread.Sleep(50)
                Next
            End Sub)
        deviceProgram.Start()

        Sync()
        deviceProgram.Join()

        Assert.False(datBeforeReset)
        Assert.Equal({AnnLine, BobLine}, ReadDevice("\mGALNoDetails.dat"))
    End Sub
End Class
