Imports System.IO
Imports mGALSyncDesktop
Imports mGALSyncDesktop.mGALSync

''' <summary>The Options dialog, driven through its own controls and handlers.</summary>
Public Class OptionsTests

    ''' <summary>
    ''' Builds the dialog without showing it and runs its Load handler by reflection, with Nothing
    ''' as sender, so the controls are filled from the stored settings the same way as when the
    ''' dialog opens.
    ''' </summary>
    Private Shared Function OpenOptions() As frmOptions
        Dim options As New frmOptions
        CallPrivate(options, "frmOptions_Load", Nothing, EventArgs.Empty)
        Return options
    End Function

    ''' <summary>
    ''' Controls.Find with True also searches nested containers; taking element 0 throws when no
    ''' control has that name, and CType throws when the control is of another type, so a renamed or
    ''' retyped control fails the test.
    ''' </summary>
    Private Shared Function Ctl(Of T As Control)(ByVal options As Form, ByVal name As String) As T
        Return CType(options.Controls.Find(name, True)(0), T)
    End Function

    <Fact>
    Public Sub OKStoresWhatTheNextSyncUsesAndReopensWithIt()
        ' Reset clears every stored setting, so only what the dialog saves can reach the sync.
        Dim folder As String = Reset()
        Dim profile As String = OutlookProfile.Create(folder)
        OutlookProfile.AddAddressList(profile, "Global Address List", {PR_DISPLAY_NAME, "Gil Grey", PR_COMPANY_NAME, "Sales Ltd"})
        ' Of this list's two entries only the first has a company containing "Sales", so the
        ' filter added below keeps exactly one of them.
        OutlookProfile.AddAddressList(profile, "Sales List", {PR_DISPLAY_NAME, "Ann Lee", PR_COMPANY_NAME, "Sales Ltd", PR_DEPARTMENT_NAME, "Export", PR_LOCALITY, "Leeds"}, {PR_DISPLAY_NAME, "Bob Marsh", PR_COMPANY_NAME, "Other Ltd"})
        ' The device folder is never created, so the window starts with no device docked.
        Dim form As mGALSync = Start(Path.Combine(folder, "no device"), profile)
        ' The combo box only exists while the dialog is open, so its items are copied out in the
        ' callback and checked after Close has run.
        Dim lists As Object() = Nothing
        Try
            ' The callback receives the open dialog; Seen then tells which dialogs appeared.
            Using myDialogs As New Dialogs(
                Sub(options)
                    Dim cboAddressList As ComboBox = Ctl(Of ComboBox)(options, "cboAddressList")
                    lists = cboAddressList.Items.Cast(Of Object)().ToArray()
                    cboAddressList.SelectedItem = "Sales List"
                    Ctl(Of RadioButton)(options, "optFullDetails").Checked = True
                    ' Index 2 reopens as "Private" and reaches the contact as Sensitivity "2".
                    Ctl(Of ComboBox)(options, "cboSensitivity").SelectedIndex = 2
                    ' 250 differs from the default of 100, so reopening with 250 proves the value
                    ' was stored.
                    Ctl(Of NumericUpDown)(options, "nudWarnWhenGALSizeExceeds").Value = 250
                    Ctl(Of CheckBox)(options, "chkAdditionalCategory").Checked = True
                    ' The kept entry's department "Export" becomes its second category, giving
                    ' "GAL, Export".
                    Ctl(Of ComboBox)(options, "cboAdditionalCategoryField").SelectedItem = "Department"
                    Ctl(Of ComboBox)(options, "cboFilterField").SelectedItem = "Company"
                    Ctl(Of ComboBox)(options, "cboFilterCondition").SelectedItem = "contains"
                    Ctl(Of TextBox)(options, "txtFilterValue").Text = "Sales"
                    ' Adding puts the field/condition/value into lstFilters; only filters in the
                    ' list are saved by OK, which reopens with one.
                    Ctl(Of Button)(options, "btnAddFilter").PerformClick()
                    Ctl(Of Button)(options, "btnOK").PerformClick()
                End Sub)
                ' The dialog opens modally, so the callback runs inside this click.
                DirectCast(GetPrivate(form, "btnOptions"), Button).PerformClick()
                Assert.Equal({"Options"}, myDialogs.Seen)
            End Using
            RunJob(form, "btnSyncPC")
        Finally
            ' Runs even when an assertion fails, so the tray icon and docking events of this
            ' window cannot reach a later test.
            Close(form)
        End Try
        ' The combo starts with a blank item, then the profile's address lists in the order they
        ' were written.
        Assert.Equal(New Object() {"", "Global Address List", "Sales List"}, lists)

        ' Single fails unless the filter dropped the other entry and the Global Address List was
        ' not synced.
        Dim ann As Dictionary(Of String, String) = OutlookProfile.ReadContacts(profile).Single()
        Assert.Equal("GAL, Export", ann("Categories"))
        ' The city is copied only in full details, so this proves the optFullDetails choice took
        ' effect.
        Assert.Equal("Leeds", ann("BusinessAddressCity"))
        Assert.Equal("2", ann("Sensitivity"))

        ' A fresh dialog, filled only from what OK stored.
        Using options As frmOptions = OpenOptions()
            Assert.Equal("Sales List", Ctl(Of ComboBox)(options, "cboAddressList").Text)
            Assert.True(Ctl(Of RadioButton)(options, "optFullDetails").Checked)
            Assert.Equal("Private", Ctl(Of ComboBox)(options, "cboSensitivity").Text)
            ' NumericUpDown.Value is Decimal, hence the Decimal literal.
            Assert.Equal(250D, Ctl(Of NumericUpDown)(options, "nudWarnWhenGALSizeExceeds").Value)
            Assert.Equal("Department", Ctl(Of ComboBox)(options, "cboAdditionalCategoryField").Text)
            Assert.Equal(1, Ctl(Of ListBox)(options, "lstFilters").Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub RemovingAFilterDeletesItsStaleValue()
        Reset()
        ' Filters holds the count and FilterN each tab-joined field, condition and value; "is
        ' empty" has no value, so its text ends in a tab.
        SetSettings("Filters", 2, "Filter0", "Company" & vbTab & "contains" & vbTab & "Sales", "Filter1", "City" & vbTab & "is empty" & vbTab)
        Using options As frmOptions = OpenOptions()
            ' The selected row is the one the remove handler deletes.
            Ctl(Of ListBox)(options, "lstFilters").SelectedIndex = 0
            ' The dialog is never shown, so its handlers are invoked directly.
            CallPrivate(options, "btnRemoveFilter_Click", Nothing, EventArgs.Empty)
            CallPrivate(options, "btnOK_Click", Nothing, EventArgs.Empty)
        End Using
        Assert.Equal(1, GetSetting("Filters"))
        Assert.Equal("City" & vbTab & "is empty" & vbTab, GetSetting("Filter0"))
        ' After removing index 0 the former Filter1 is rewritten as Filter0; a Filter1 left behind
        ' would be a stale value beyond the stored count of 1.
        Assert.Null(GetSetting("Filter1"))
    End Sub

    <Fact>
    Public Sub DefaultsStoredListWithoutOutlookAndCancelWriteNothing()
        ' The profile folder is never created, so the address list box cannot be filled from
        ' Outlook.
        Environment.SetEnvironmentVariable("OUTLOOK_STANDIN_DIR", Path.Combine(Reset(), "no profile"))
        SetSettings("AddressList", "Old List")
        Using options As frmOptions = OpenOptions()
            ' The stored list name still shows even though Outlook offers no lists.
            Assert.Equal("Old List", Ctl(Of ComboBox)(options, "cboAddressList").Text)
            Assert.True(Ctl(Of RadioButton)(options, "optNoDetails").Checked)
            Assert.Equal("Normal", Ctl(Of ComboBox)(options, "cboSensitivity").Text)
            Assert.Equal(100D, Ctl(Of NumericUpDown)(options, "nudWarnWhenGALSizeExceeds").Value)
            Assert.False(Ctl(Of CheckBox)(options, "chkAdditionalCategory").Checked)
            Assert.Equal(0, Ctl(Of ListBox)(options, "lstFilters").Items.Count)
            Ctl(Of RadioButton)(options, "optFullDetails").Checked = True
            CallPrivate(options, "btnAddFilter_Click", Nothing, EventArgs.Empty)
            ' OnClick is protected and is reached through CallPrivate; the button's click sets the
            ' form's DialogResult, which the next line checks.
            CallPrivate(Ctl(Of Button)(options, "btnCancel"), "OnClick", EventArgs.Empty)
            Assert.Equal(DialogResult.Cancel, options.DialogResult)
        End Using
        Assert.Equal("Old List", GetSetting("AddressList"))
        ' Neither the radio change nor the added filter was written, because Cancel saves nothing.
        Assert.Null(GetSetting("DefaultInformationIsFull"))
        Assert.Null(GetSetting("Filters"))
    End Sub

End Class
