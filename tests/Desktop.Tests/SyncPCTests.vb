Imports System.IO
Imports mGALSyncDesktop.mGALSync

''' <summary>The Outlook sync copies the address list into the Outlook contacts.</summary>
Public Class SyncPCTests
    ''' <summary>
    ''' Each entry is flat property tag/value pairs that AddAddressList reads two at a time; two
    ''' entries are in Sales, one is in Engineering and one has no department, which is how the
    ''' filter and category tests divide them.
    ''' </summary>
    Private Shared ReadOnly Ann As Object() = {PR_DISPLAY_NAME, "Ann Lee", PR_GIVEN_NAME, "Ann", PR_SURNAME, "Lee", PR_SMTP_ADDRESS, "ann.lee@example.com", PR_BUSINESS_TELEPHONE_NUMBER, "0101", PR_DEPARTMENT_NAME, "Sales"}
    Private Shared ReadOnly Bob As Object() = {PR_DISPLAY_NAME, "Bob Marsh", PR_GIVEN_NAME, "Bob", PR_SURNAME, "Marsh", PR_SMTP_ADDRESS, "bob.marsh@example.com", PR_BUSINESS_TELEPHONE_NUMBER, "0202", PR_DEPARTMENT_NAME, "Sales"}
    Private Shared ReadOnly Carla As Object() = {PR_DISPLAY_NAME, "Carla Diaz", PR_SMTP_ADDRESS, "carla.diaz@example.com", PR_DEPARTMENT_NAME, "Engineering"}
    Private Shared ReadOnly David As Object() = {PR_DISPLAY_NAME, "David Okafor", PR_SMTP_ADDRESS, "david.okafor@example.com"}

    ''' <summary>A profile holding Ann, Bob, Carla and David in the Global Address List, and settings that ask nothing.</summary>
    Private Function NewProfile(ByVal ParamArray settings() As Object) As String
        Dim profile As String = OutlookProfile.Create(TestEnvironment.Reset())
        ' The entries are written in reverse order; Names sorts the results, so the list order
        ' does not matter.
        OutlookProfile.AddAddressList(profile, "Global Address List", David, Carla, Bob, Ann)
        ' A limit of 100 is above the four entries, so the size question does not appear; the
        ' caller's settings are written afterwards and can replace it.
        TestEnvironment.SetSettings("WarnWhenGALSizeExceeds", 100)
        TestEnvironment.SetSettings(settings)
        Return profile
    End Function

    ''' <summary>Clicks the control that starts the sync, waits for its thread to end, and gives back its last status line.</summary>
    Private Function Sync(Optional ByVal control As String = "btnSyncPC") As String
        ' This device folder is never created, so the window is undocked and only the Outlook sync
        ' runs.
        Dim form As mGALSyncDesktop.mGALSync = TestEnvironment.Start(Path.Combine(Root, "no device"), Environment.GetEnvironmentVariable("OUTLOOK_STANDIN_DIR"))
        Try
            ' RunJob returns only after the sync thread has ended, so the status list is complete.
            TestEnvironment.RunJob(form, control)
            Dim lines As ListBox.ObjectCollection = CType(TestEnvironment.GetPrivate(form, "ListBox1"), ListBox).Items
            ' The last status line carries the result; an empty list would throw here.
            Return CStr(lines(lines.Count - 1))
        Finally
            TestEnvironment.Close(form)
        End Try
    End Function

    Private Function Names(ByVal profile As String) As String
        ' Indexing by FullName throws for a contact without one; every contact in these tests has
        ' one.
        Dim list As List(Of String) = OutlookProfile.ReadContacts(profile).ConvertAll(Function(c) c("FullName"))
        list.Sort()
        ' Sorting and joining with ", " lets each expectation be written as one alphabetical
        ' string.
        Return String.Join(", ", list)
    End Function

    <Fact>
    Public Sub SyncAddsUpdatesAndRemovesOnlyGALContacts()
        Dim profile As String = NewProfile()
        ' An existing GAL contact for a list entry, holding a business phone that differs from the
        ' list.
        OutlookProfile.AddContact(profile, "FullName", "Bob Marsh", "Categories", "GAL", "BusinessTelephoneNumber", "9999", "Email1DisplayName", "Bob Marsh(bob.marsh@example.com)")
        ' A GAL contact that has no entry in the list, which the sync is expected to remove.
        OutlookProfile.AddContact(profile, "FullName", "Old Leaver", "Categories", "GAL")
        ' A contact outside the GAL category, which the sync must leave in place.
        OutlookProfile.AddContact(profile, "FullName", "Private Friend", "Categories", "Personal")

        Assert.EndsWith("Outlook Sync complete!", Sync())

        Assert.Equal("Ann Lee, Bob Marsh, Carla Diaz, David Okafor, Private Friend", Names(profile))
        Dim ann As Dictionary(Of String, String) = OutlookProfile.FindContact(profile, "Ann Lee")
        Assert.Equal("GAL", ann("Categories"))
        Assert.Equal("ann.lee@example.com", ann("Email1Address"))
        Assert.Equal("Lee", ann("LastName"))
        ' The phone from the address list, 0202, overwrites the stale 9999.
        Assert.Equal("0202", OutlookProfile.FindContact(profile, "Bob Marsh")("BusinessTelephoneNumber"))
        ' LastSyncSuccess is written only when the sync completes; the abort test expects it to be
        ' absent.
        Assert.NotNull(TestEnvironment.GetSetting("LastSyncSuccess"))
    End Sub

    ''' <summary>A list of hundreds of entries, as real address lists are, in full details after the size question.</summary>
    <Fact>
    Public Sub SyncOfHundredsOfEntriesAddsThemAll()
        ' No size limit is stored, so 600 entries trigger the size question, which is answered
        ' "Yes".
        Dim profile As String = OutlookProfile.Create(TestEnvironment.Reset())
        ' Range(1000, 600) makes Person 1000 through Person 1599.
        OutlookProfile.AddAddressList(profile, "Global Address List", Enumerable.Range(1000, 600).Select(Function(i) New Object() {PR_DISPLAY_NAME, "Person " & i, PR_SMTP_ADDRESS, "p" & i & "@example.com", PR_DEPARTMENT_NAME, "Sales"}).ToArray())
        ' Full details makes the sync copy Department, which is checked on the last entry.
        TestEnvironment.SetSettings("DefaultInformationIsFull", 1)

        Using myDialogs As New Dialogs("Yes")
            Assert.EndsWith("Outlook Sync complete!", Sync())
            ' Exactly one question was asked: the size question.
            Assert.Equal(1, myDialogs.Seen.Count)
        End Using

        ' Each of the 600 entries became its own contact.
        Assert.Equal(600, OutlookProfile.ReadContacts(profile).Count)
        Assert.Equal("Sales", OutlookProfile.FindContact(profile, "Person 1599")("Department"))
    End Sub

    ''' <summary>The filters decide both what is added and which GAL contacts stay (on their own stored fields).</summary>
    <Theory>
    <InlineData("Department" & vbTab & "contains" & vbTab & "sal", "Ann Lee, Bob Marsh, Private Friend")>
    <InlineData("Department" & vbTab & "doesn't contain" & vbTab & "Sales", "Carla Diaz, Private Friend")>
    <InlineData("Department" & vbTab & "is empty", "David Okafor, Private Friend")>
    Public Sub FiltersChooseTheEntries(ByVal filter As String, ByVal expected As String)
        ' One stored filter. In the first case lowercase "sal" still matches "Sales"; in the
        ' second the entry with no department is left out; in the third only that entry is kept.
        Dim profile As String = NewProfile("Filters", 1, "Filter0", filter)
        ' An existing GAL contact judged on its own stored Department; it survives only the
        ' "doesn't contain Sales" case.
        OutlookProfile.AddContact(profile, "FullName", "Carla Diaz", "Categories", "GAL", "Department", "Engineering")
        OutlookProfile.AddContact(profile, "FullName", "Private Friend", "Categories", "Personal")

        ' The File menu's item starts the same Outlook sync as the button.
        Assert.EndsWith("Outlook Sync complete!", Sync("mnuFileSyncPC"))

        Assert.Equal(expected, Names(profile))
        ' The next sync finds the contacts it made still passing the filter, and leaves them as they are.
        Dim synced As String = File.ReadAllText(Path.Combine(profile, "Contacts.txt"))
        Sync()
        Assert.Equal(synced, File.ReadAllText(Path.Combine(profile, "Contacts.txt")))
    End Sub

    <Fact>
    Public Sub AdditionalCategoryComesFromTheChosenField()
        ' The category value is "GAL" followed by ", " and the entry's Department.
        Dim profile As String = NewProfile("AdditionalCategory", 1, "AdditionalCategoryField", "Department")

        Sync()

        Assert.Equal("GAL, Sales", OutlookProfile.FindContact(profile, "Ann Lee")("Categories"))
        ' An entry with no department keeps only "GAL", with no trailing separator.
        Assert.Equal("GAL", OutlookProfile.FindContact(profile, "David Okafor")("Categories"))
    End Sub

    <Fact>
    Public Sub FiltersMatchingNoEntryAbortWithContactsUnchanged()
        ' No entry has this company, so the filtered list is empty.
        Dim profile As String = NewProfile("Filters", 1, "Filter0", "Company" & vbTab & "is (exactly)" & vbTab & "Nobody Ltd")
        OutlookProfile.AddContact(profile, "FullName", "Old Leaver", "Categories", "GAL")
        Dim before As String = File.ReadAllText(Path.Combine(profile, "Contacts.txt"))

        ' The sync stops before touching any contact, so the GAL contact is not removed and the
        ' file stays identical.
        Assert.EndsWith("Outlook Sync aborted", Sync())

        Assert.Equal(before, File.ReadAllText(Path.Combine(profile, "Contacts.txt")))
        Assert.Null(TestEnvironment.GetSetting("LastSyncSuccess"))
    End Sub
End Class
