Namespace mGALSyncDesktop
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOptions
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents lblAddressList As System.Windows.Forms.Label
    Friend WithEvents cboAddressList As System.Windows.Forms.ComboBox
    Friend WithEvents lblAddressListDefault As System.Windows.Forms.Label
    Friend WithEvents lblDetails As System.Windows.Forms.Label
    Friend WithEvents optNoDetails As System.Windows.Forms.RadioButton
    Friend WithEvents optFullDetails As System.Windows.Forms.RadioButton
    Friend WithEvents lblSensitivity As System.Windows.Forms.Label
    Friend WithEvents cboSensitivity As System.Windows.Forms.ComboBox
    Friend WithEvents lblWarnWhenGALSizeExceeds As System.Windows.Forms.Label
    Friend WithEvents nudWarnWhenGALSizeExceeds As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkAdditionalCategory As System.Windows.Forms.CheckBox
    Friend WithEvents cboAdditionalCategoryField As System.Windows.Forms.ComboBox
    Friend WithEvents grpFilters As System.Windows.Forms.GroupBox
    Friend WithEvents lstFilters As System.Windows.Forms.ListBox
    Friend WithEvents cboFilterField As System.Windows.Forms.ComboBox
    Friend WithEvents cboFilterCondition As System.Windows.Forms.ComboBox
    Friend WithEvents txtFilterValue As System.Windows.Forms.TextBox
    Friend WithEvents btnAddFilter As System.Windows.Forms.Button
    Friend WithEvents btnRemoveFilter As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblAddressList = New System.Windows.Forms.Label
        Me.cboAddressList = New System.Windows.Forms.ComboBox
        Me.lblAddressListDefault = New System.Windows.Forms.Label
        Me.lblDetails = New System.Windows.Forms.Label
        Me.optNoDetails = New System.Windows.Forms.RadioButton
        Me.optFullDetails = New System.Windows.Forms.RadioButton
        Me.lblSensitivity = New System.Windows.Forms.Label
        Me.cboSensitivity = New System.Windows.Forms.ComboBox
        Me.lblWarnWhenGALSizeExceeds = New System.Windows.Forms.Label
        Me.nudWarnWhenGALSizeExceeds = New System.Windows.Forms.NumericUpDown
        Me.chkAdditionalCategory = New System.Windows.Forms.CheckBox
        Me.cboAdditionalCategoryField = New System.Windows.Forms.ComboBox
        Me.grpFilters = New System.Windows.Forms.GroupBox
        Me.lstFilters = New System.Windows.Forms.ListBox
        Me.cboFilterField = New System.Windows.Forms.ComboBox
        Me.cboFilterCondition = New System.Windows.Forms.ComboBox
        Me.txtFilterValue = New System.Windows.Forms.TextBox
        Me.btnAddFilter = New System.Windows.Forms.Button
        Me.btnRemoveFilter = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        CType(Me.nudWarnWhenGALSizeExceeds, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpFilters.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblAddressList
        '
        Me.lblAddressList.Location = New System.Drawing.Point(8, 11)
        Me.lblAddressList.Name = "lblAddressList"
        Me.lblAddressList.Size = New System.Drawing.Size(124, 16)
        Me.lblAddressList.TabIndex = 0
        Me.lblAddressList.Text = "Address List:"
        '
        'cboAddressList
        '
        Me.cboAddressList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAddressList.Location = New System.Drawing.Point(136, 8)
        Me.cboAddressList.Name = "cboAddressList"
        Me.cboAddressList.Size = New System.Drawing.Size(248, 21)
        Me.cboAddressList.TabIndex = 1
        '
        'lblAddressListDefault
        '
        Me.lblAddressListDefault.Location = New System.Drawing.Point(136, 32)
        Me.lblAddressListDefault.Name = "lblAddressListDefault"
        Me.lblAddressListDefault.Size = New System.Drawing.Size(248, 16)
        Me.lblAddressListDefault.TabIndex = 2
        Me.lblAddressListDefault.Text = "Blank: Global Address List"
        '
        'lblDetails
        '
        Me.lblDetails.Location = New System.Drawing.Point(8, 57)
        Me.lblDetails.Name = "lblDetails"
        Me.lblDetails.Size = New System.Drawing.Size(124, 16)
        Me.lblDetails.TabIndex = 3
        Me.lblDetails.Text = "Default information:"
        '
        'optNoDetails
        '
        Me.optNoDetails.Checked = True
        Me.optNoDetails.Location = New System.Drawing.Point(136, 54)
        Me.optNoDetails.Name = "optNoDetails"
        Me.optNoDetails.Size = New System.Drawing.Size(100, 20)
        Me.optNoDetails.TabIndex = 4
        Me.optNoDetails.TabStop = True
        Me.optNoDetails.Text = "No details"
        '
        'optFullDetails
        '
        Me.optFullDetails.Location = New System.Drawing.Point(240, 54)
        Me.optFullDetails.Name = "optFullDetails"
        Me.optFullDetails.Size = New System.Drawing.Size(100, 20)
        Me.optFullDetails.TabIndex = 5
        Me.optFullDetails.Text = "Full details"
        '
        'lblSensitivity
        '
        Me.lblSensitivity.Location = New System.Drawing.Point(8, 85)
        Me.lblSensitivity.Name = "lblSensitivity"
        Me.lblSensitivity.Size = New System.Drawing.Size(124, 16)
        Me.lblSensitivity.TabIndex = 6
        Me.lblSensitivity.Text = "Sensitivity:"
        '
        'cboSensitivity
        '
        Me.cboSensitivity.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSensitivity.Items.AddRange(New Object() {"Normal", "Personal", "Private", "Confidential"})
        Me.cboSensitivity.Location = New System.Drawing.Point(136, 82)
        Me.cboSensitivity.Name = "cboSensitivity"
        Me.cboSensitivity.Size = New System.Drawing.Size(120, 21)
        Me.cboSensitivity.TabIndex = 7
        '
        'lblWarnWhenGALSizeExceeds
        '
        Me.lblWarnWhenGALSizeExceeds.Location = New System.Drawing.Point(8, 113)
        Me.lblWarnWhenGALSizeExceeds.Name = "lblWarnWhenGALSizeExceeds"
        Me.lblWarnWhenGALSizeExceeds.Size = New System.Drawing.Size(124, 16)
        Me.lblWarnWhenGALSizeExceeds.TabIndex = 8
        Me.lblWarnWhenGALSizeExceeds.Text = "Ask first above entries:"
        '
        'nudWarnWhenGALSizeExceeds
        '
        Me.nudWarnWhenGALSizeExceeds.Location = New System.Drawing.Point(136, 110)
        Me.nudWarnWhenGALSizeExceeds.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.nudWarnWhenGALSizeExceeds.Name = "nudWarnWhenGALSizeExceeds"
        Me.nudWarnWhenGALSizeExceeds.Size = New System.Drawing.Size(80, 21)
        Me.nudWarnWhenGALSizeExceeds.TabIndex = 9
        '
        'chkAdditionalCategory
        '
        Me.chkAdditionalCategory.Location = New System.Drawing.Point(8, 138)
        Me.chkAdditionalCategory.Name = "chkAdditionalCategory"
        Me.chkAdditionalCategory.Size = New System.Drawing.Size(124, 20)
        Me.chkAdditionalCategory.TabIndex = 10
        Me.chkAdditionalCategory.Text = "Additional category:"
        '
        'cboAdditionalCategoryField
        '
        Me.cboAdditionalCategoryField.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAdditionalCategoryField.Enabled = False
        Me.cboAdditionalCategoryField.Items.AddRange(New Object() {"Company", "Department", "State", "Office", "Country", "Manager", "City"})
        Me.cboAdditionalCategoryField.Location = New System.Drawing.Point(136, 138)
        Me.cboAdditionalCategoryField.Name = "cboAdditionalCategoryField"
        Me.cboAdditionalCategoryField.Size = New System.Drawing.Size(120, 21)
        Me.cboAdditionalCategoryField.TabIndex = 11
        '
        'grpFilters
        '
        Me.grpFilters.Controls.Add(Me.lstFilters)
        Me.grpFilters.Controls.Add(Me.cboFilterField)
        Me.grpFilters.Controls.Add(Me.cboFilterCondition)
        Me.grpFilters.Controls.Add(Me.txtFilterValue)
        Me.grpFilters.Controls.Add(Me.btnAddFilter)
        Me.grpFilters.Controls.Add(Me.btnRemoveFilter)
        Me.grpFilters.Location = New System.Drawing.Point(8, 170)
        Me.grpFilters.Name = "grpFilters"
        Me.grpFilters.Size = New System.Drawing.Size(376, 170)
        Me.grpFilters.TabIndex = 12
        Me.grpFilters.TabStop = False
        Me.grpFilters.Text = "Filters"
        '
        'lstFilters
        '
        Me.lstFilters.FormattingEnabled = True
        Me.lstFilters.Location = New System.Drawing.Point(8, 20)
        Me.lstFilters.Name = "lstFilters"
        Me.lstFilters.Size = New System.Drawing.Size(360, 82)
        Me.lstFilters.TabIndex = 0
        '
        'cboFilterField
        '
        Me.cboFilterField.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFilterField.Items.AddRange(New Object() {"Name", "Company", "Department", "State", "Office", "Country", "Manager", "City"})
        Me.cboFilterField.Location = New System.Drawing.Point(8, 110)
        Me.cboFilterField.Name = "cboFilterField"
        Me.cboFilterField.Size = New System.Drawing.Size(96, 21)
        Me.cboFilterField.TabIndex = 1
        '
        'cboFilterCondition
        '
        Me.cboFilterCondition.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFilterCondition.Items.AddRange(New Object() {"contains", "is (exactly)", "doesn't contain", "is empty", "is not empty"})
        Me.cboFilterCondition.Location = New System.Drawing.Point(108, 110)
        Me.cboFilterCondition.Name = "cboFilterCondition"
        Me.cboFilterCondition.Size = New System.Drawing.Size(104, 21)
        Me.cboFilterCondition.TabIndex = 2
        '
        'txtFilterValue
        '
        Me.txtFilterValue.Location = New System.Drawing.Point(216, 110)
        Me.txtFilterValue.Name = "txtFilterValue"
        Me.txtFilterValue.Size = New System.Drawing.Size(152, 21)
        Me.txtFilterValue.TabIndex = 3
        '
        'btnAddFilter
        '
        Me.btnAddFilter.Location = New System.Drawing.Point(216, 138)
        Me.btnAddFilter.Name = "btnAddFilter"
        Me.btnAddFilter.Size = New System.Drawing.Size(72, 24)
        Me.btnAddFilter.TabIndex = 4
        Me.btnAddFilter.Text = "Add"
        '
        'btnRemoveFilter
        '
        Me.btnRemoveFilter.Location = New System.Drawing.Point(296, 138)
        Me.btnRemoveFilter.Name = "btnRemoveFilter"
        Me.btnRemoveFilter.Size = New System.Drawing.Size(72, 24)
        Me.btnRemoveFilter.TabIndex = 5
        Me.btnRemoveFilter.Text = "Remove"
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(232, 348)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(72, 24)
        Me.btnOK.TabIndex = 13
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(312, 348)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(72, 24)
        Me.btnCancel.TabIndex = 14
        Me.btnCancel.Text = "Cancel"
        '
        'frmOptions
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(392, 380)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.grpFilters)
        Me.Controls.Add(Me.cboAdditionalCategoryField)
        Me.Controls.Add(Me.chkAdditionalCategory)
        Me.Controls.Add(Me.nudWarnWhenGALSizeExceeds)
        Me.Controls.Add(Me.lblWarnWhenGALSizeExceeds)
        Me.Controls.Add(Me.cboSensitivity)
        Me.Controls.Add(Me.lblSensitivity)
        Me.Controls.Add(Me.optFullDetails)
        Me.Controls.Add(Me.optNoDetails)
        Me.Controls.Add(Me.lblDetails)
        Me.Controls.Add(Me.lblAddressListDefault)
        Me.Controls.Add(Me.cboAddressList)
        Me.Controls.Add(Me.lblAddressList)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmOptions"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Options"
        CType(Me.nudWarnWhenGALSizeExceeds, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpFilters.ResumeLayout(False)
        Me.grpFilters.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
