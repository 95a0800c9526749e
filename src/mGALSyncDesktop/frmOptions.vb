Imports Microsoft.Win32

Namespace mGALSyncDesktop
''' <summary>
''' Edits the settings that mySyncPC and mySyncDevice read under stAppKey. OK writes them all;
''' Cancel writes nothing.
''' </summary>
Public Class frmOptions
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub frmOptions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Defaults where nothing is stored: no details, Normal, 100, no additional category, no filters
        Dim stAddressList As String = ""
        cboSensitivity.SelectedIndex = 0
        nudWarnWhenGALSizeExceeds.Value = 100
        cboAdditionalCategoryField.SelectedIndex = 0
        cboFilterField.SelectedIndex = 0
        cboFilterCondition.SelectedIndex = 0

        Dim regkey As RegistryKey = Registry.LocalMachine.OpenSubKey(mGALSync.stAppKey, False)
        If Not regkey Is Nothing Then
            stAddressList = CStr(regkey.GetValue("AddressList", ""))
            optFullDetails.Checked = (CInt(regkey.GetValue("DefaultInformationIsFull", 0)) = 1)
            cboSensitivity.SelectedIndex = CInt(regkey.GetValue("Sensitivity", 0))
            nudWarnWhenGALSizeExceeds.Value = CInt(regkey.GetValue("WarnWhenGALSizeExceeds", 100))
            chkAdditionalCategory.Checked = (CInt(regkey.GetValue("AdditionalCategory", 0)) <> 0)
            Dim stField As String = CStr(regkey.GetValue("AdditionalCategoryField", ""))
            If cboAdditionalCategoryField.Items.Contains(stField) Then cboAdditionalCategoryField.SelectedItem = stField
            'Filters are stored as Filter0 through Filter(n-1)
            For intX As Integer = 0 To CInt(regkey.GetValue("Filters", 0)) - 1
                lstFilters.Items.Add(CStr(regkey.GetValue("Filter" & intX.ToString, "")))
            Next
            regkey.Close()
        End If

        'Offer blank (the default list), the lists Outlook has (indexed from 1), and the stored name
        cboAddressList.Items.Add("")
        Try
            Dim rdoAddressLists As Redemption.AddressLists = CreateObject("Redemption.AddressLists")
            For i As Integer = 1 To rdoAddressLists.Count
                Dim stName As String = rdoAddressLists.Item(i).Name
                If stName <> "" And Not cboAddressList.Items.Contains(stName) Then cboAddressList.Items.Add(stName)
            Next
        Catch
            'Outlook can't be reached: the stored name stays and can be kept
        End Try
        If Not cboAddressList.Items.Contains(stAddressList) Then cboAddressList.Items.Add(stAddressList)
        cboAddressList.SelectedItem = stAddressList
    End Sub

    Private Sub chkAdditionalCategory_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAdditionalCategory.CheckedChanged
        cboAdditionalCategoryField.Enabled = chkAdditionalCategory.Checked
    End Sub

    Private Sub btnAddFilter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddFilter.Click
        'Stored as Field, Tab, Condition, Tab, Value, as the syncs split it
        lstFilters.Items.Add(cboFilterField.Text & vbTab & cboFilterCondition.Text & vbTab & txtFilterValue.Text)
        txtFilterValue.Text = ""
    End Sub

    Private Sub lstFilters_Format(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ListControlConvertEventArgs) Handles lstFilters.Format
        'Show each filter with spaces for its tabs
        e.Value = CStr(e.ListItem).Replace(vbTab, " ")
    End Sub

    Private Sub btnRemoveFilter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveFilter.Click
        If lstFilters.SelectedIndex >= 0 Then lstFilters.Items.RemoveAt(lstFilters.SelectedIndex)
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim regkey As RegistryKey = Registry.LocalMachine.CreateSubKey(mGALSync.stAppKey)
        regkey.SetValue("AddressList", cboAddressList.Text)
        regkey.SetValue("DefaultInformationIsFull", IIf(optFullDetails.Checked, 1, 0))
        regkey.SetValue("Sensitivity", cboSensitivity.SelectedIndex)
        regkey.SetValue("WarnWhenGALSizeExceeds", CInt(nudWarnWhenGALSizeExceeds.Value))
        regkey.SetValue("AdditionalCategory", IIf(chkAdditionalCategory.Checked, 1, 0))
        regkey.SetValue("AdditionalCategoryField", cboAdditionalCategoryField.Text)
        regkey.SetValue("Filters", lstFilters.Items.Count)
        For intX As Integer = 0 To lstFilters.Items.Count - 1
            regkey.SetValue("Filter" & intX.ToString, CStr(lstFilters.Items(intX)))
        Next
        'Delete the values of filters beyond the new count
        Dim intStale As Integer = lstFilters.Items.Count
        Do While Not regkey.GetValue("Filter" & intStale.ToString) Is Nothing
            regkey.DeleteValue("Filter" & intStale.ToString)
            intStale = intStale + 1
        Loop
        regkey.Close()
        ' Needed when the form is shown modeless. Under ShowDialog, the button's DialogResult
        ' already closes it.
        Me.Close()
    End Sub

End Class
End Namespace
