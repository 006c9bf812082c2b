Partial Class SignSubmit
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents txtUsername As System.Windows.Forms.TextBox
    Friend WithEvents lblUsername As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents chkSavePassword As System.Windows.Forms.CheckBox
    Friend WithEvents btnSubmit As System.Windows.Forms.Button
    Friend WithEvents txtUser As System.Windows.Forms.TextBox
    Friend WithEvents lblFacilityId As System.Windows.Forms.Label
    Friend WithEvents statusText As System.Windows.Forms.TextBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents toolTip As System.Windows.Forms.ToolTip
    Friend WithEvents cbxFacility As Infragistics.Win.UltraWinGrid.UltraCombo

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DisplayLayoutAppearance As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim GroupByBoxAppearance As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim BandLabelAppearance As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim PromptAppearance As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim ActiveCellAppearance As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim ActiveRowAppearance As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim CardAreaAppearance As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim CellAppearance As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim GroupByRowAppearance As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim HeaderAppearance As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim RowAppearance As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim TemplateAddRowAppearance As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Me.lblUsername = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.chkSavePassword = New System.Windows.Forms.CheckBox()
        Me.btnSubmit = New System.Windows.Forms.Button()
        Me.txtUser = New System.Windows.Forms.TextBox()
        Me.lblFacilityId = New System.Windows.Forms.Label()
        Me.toolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnSave = New System.Windows.Forms.Button()
        Me.cbxFacility = New Infragistics.Win.UltraWinGrid.UltraCombo()
        Me.statusText = New System.Windows.Forms.TextBox()
        CType(Me.cbxFacility, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblUsername
        '
        Me.lblUsername.AutoSize = True
        Me.lblUsername.Location = New System.Drawing.Point(23, 11)
        Me.lblUsername.Name = "lblUsername"
        Me.lblUsername.Size = New System.Drawing.Size(63, 13)
        Me.lblUsername.TabIndex = 0
        Me.lblUsername.Text = "User Name:"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(89, 40)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(210, 21)
        Me.txtPassword.TabIndex = 2
        Me.toolTip.SetToolTip(Me.txtPassword, "Enter the password for the data submitter")
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(29, 43)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(57, 13)
        Me.lblPassword.TabIndex = 0
        Me.lblPassword.Text = "Password:"
        '
        'chkSavePassword
        '
        Me.chkSavePassword.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkSavePassword.Location = New System.Drawing.Point(26, 121)
        Me.chkSavePassword.Name = "chkSavePassword"
        Me.chkSavePassword.Size = New System.Drawing.Size(104, 23)
        Me.chkSavePassword.TabIndex = 6
        Me.chkSavePassword.Text = "Save Password"
        '
        'btnSubmit
        '
        Me.btnSubmit.Location = New System.Drawing.Point(224, 96)
        Me.btnSubmit.Name = "btnSubmit"
        Me.btnSubmit.Size = New System.Drawing.Size(75, 22)
        Me.btnSubmit.TabIndex = 8
        Me.btnSubmit.Text = "Submit"
        Me.btnSubmit.Visible = False
        '
        'txtUser
        '
        Me.txtUser.Location = New System.Drawing.Point(89, 8)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Size = New System.Drawing.Size(210, 21)
        Me.txtUser.TabIndex = 1
        Me.toolTip.SetToolTip(Me.txtUser, "Enter the username for the data submitter account")
        '
        'lblFacilityId
        '
        Me.lblFacilityId.AutoSize = True
        Me.lblFacilityId.Location = New System.Drawing.Point(28, 71)
        Me.lblFacilityId.Name = "lblFacilityId"
        Me.lblFacilityId.Size = New System.Drawing.Size(58, 13)
        Me.lblFacilityId.TabIndex = 0
        Me.lblFacilityId.Text = "Facility ID:"
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Location = New System.Drawing.Point(224, 120)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 22)
        Me.btnSave.TabIndex = 7
        Me.btnSave.Text = "Save"
        Me.toolTip.SetToolTip(Me.btnSave, "Click to save EDD as a file.")
        '
        'cbxFacility
        '
        Me.cbxFacility.CheckedListSettings.CheckStateMember = ""
        DisplayLayoutAppearance.BackColor = System.Drawing.SystemColors.Window
        DisplayLayoutAppearance.BorderColor = System.Drawing.SystemColors.InactiveCaption
        Me.cbxFacility.DisplayLayout.Appearance = DisplayLayoutAppearance
        Me.cbxFacility.DisplayLayout.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Me.cbxFacility.DisplayLayout.CaptionVisible = Infragistics.Win.DefaultableBoolean.[False]
        GroupByBoxAppearance.BackColor = System.Drawing.SystemColors.ActiveBorder
        GroupByBoxAppearance.BackColor2 = System.Drawing.SystemColors.ControlDark
        GroupByBoxAppearance.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
        GroupByBoxAppearance.BorderColor = System.Drawing.SystemColors.Window
        Me.cbxFacility.DisplayLayout.GroupByBox.Appearance = GroupByBoxAppearance
        BandLabelAppearance.ForeColor = System.Drawing.SystemColors.GrayText
        Me.cbxFacility.DisplayLayout.GroupByBox.BandLabelAppearance = BandLabelAppearance
        Me.cbxFacility.DisplayLayout.GroupByBox.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        PromptAppearance.BackColor = System.Drawing.SystemColors.ControlLightLight
        PromptAppearance.BackColor2 = System.Drawing.SystemColors.Control
        PromptAppearance.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        PromptAppearance.ForeColor = System.Drawing.SystemColors.GrayText
        Me.cbxFacility.DisplayLayout.GroupByBox.PromptAppearance = PromptAppearance
        Me.cbxFacility.DisplayLayout.MaxColScrollRegions = 1
        Me.cbxFacility.DisplayLayout.MaxRowScrollRegions = 1
        ActiveCellAppearance.BackColor = System.Drawing.SystemColors.Window
        ActiveCellAppearance.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbxFacility.DisplayLayout.Override.ActiveCellAppearance = ActiveCellAppearance
        ActiveRowAppearance.BackColor = System.Drawing.SystemColors.Highlight
        ActiveRowAppearance.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.cbxFacility.DisplayLayout.Override.ActiveRowAppearance = ActiveRowAppearance
        Me.cbxFacility.DisplayLayout.Override.BorderStyleCell = Infragistics.Win.UIElementBorderStyle.Dotted
        Me.cbxFacility.DisplayLayout.Override.BorderStyleRow = Infragistics.Win.UIElementBorderStyle.Dotted
        CardAreaAppearance.BackColor = System.Drawing.SystemColors.Window
        Me.cbxFacility.DisplayLayout.Override.CardAreaAppearance = CardAreaAppearance
        CellAppearance.BorderColor = System.Drawing.Color.Silver
        CellAppearance.TextTrimming = Infragistics.Win.TextTrimming.EllipsisCharacter
        Me.cbxFacility.DisplayLayout.Override.CellAppearance = CellAppearance
        Me.cbxFacility.DisplayLayout.Override.CellClickAction = Infragistics.Win.UltraWinGrid.CellClickAction.EditAndSelectText
        Me.cbxFacility.DisplayLayout.Override.CellPadding = 0
        GroupByRowAppearance.BackColor = System.Drawing.SystemColors.Control
        GroupByRowAppearance.BackColor2 = System.Drawing.SystemColors.ControlDark
        GroupByRowAppearance.BackGradientAlignment = Infragistics.Win.GradientAlignment.Element
        GroupByRowAppearance.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        GroupByRowAppearance.BorderColor = System.Drawing.SystemColors.Window
        Me.cbxFacility.DisplayLayout.Override.GroupByRowAppearance = GroupByRowAppearance
        HeaderAppearance.TextHAlignAsString = "Left"
        Me.cbxFacility.DisplayLayout.Override.HeaderAppearance = HeaderAppearance
        Me.cbxFacility.DisplayLayout.Override.HeaderClickAction = Infragistics.Win.UltraWinGrid.HeaderClickAction.SortSingle
        Me.cbxFacility.DisplayLayout.Override.HeaderStyle = Infragistics.Win.HeaderStyle.WindowsXPCommand
        RowAppearance.BackColor = System.Drawing.SystemColors.Window
        RowAppearance.BorderColor = System.Drawing.Color.Silver
        Me.cbxFacility.DisplayLayout.Override.RowAppearance = RowAppearance
        Me.cbxFacility.DisplayLayout.Override.RowSelectors = Infragistics.Win.DefaultableBoolean.[False]
        TemplateAddRowAppearance.BackColor = System.Drawing.SystemColors.ControlLight
        Me.cbxFacility.DisplayLayout.Override.TemplateAddRowAppearance = TemplateAddRowAppearance
        Me.cbxFacility.DisplayLayout.ScrollBounds = Infragistics.Win.UltraWinGrid.ScrollBounds.ScrollToFill
        Me.cbxFacility.DisplayLayout.ScrollStyle = Infragistics.Win.UltraWinGrid.ScrollStyle.Immediate
        Me.cbxFacility.DisplayLayout.ViewStyleBand = Infragistics.Win.UltraWinGrid.ViewStyleBand.OutlookGroupBy
        Me.cbxFacility.DropDownStyle = Infragistics.Win.UltraWinGrid.UltraComboStyle.DropDownList
        Me.cbxFacility.Location = New System.Drawing.Point(89, 67)
        Me.cbxFacility.Name = "cbxFacility"
        Me.cbxFacility.Size = New System.Drawing.Size(210, 23)
        Me.cbxFacility.TabIndex = 3
        Me.toolTip.SetToolTip(Me.cbxFacility, "Select a facility.")
        '
        'statusText
        '
        Me.statusText.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.statusText.BackColor = System.Drawing.SystemColors.Control
        Me.statusText.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.statusText.Location = New System.Drawing.Point(-2, 158)
        Me.statusText.Name = "statusText"
        Me.statusText.Size = New System.Drawing.Size(319, 21)
        Me.statusText.TabIndex = 0
        Me.statusText.TabStop = False
        '
        'SignSubmit
        '
        Me.AcceptButton = Me.btnSave
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(316, 178)
        Me.Controls.Add(Me.cbxFacility)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.statusText)
        Me.Controls.Add(Me.lblFacilityId)
        Me.Controls.Add(Me.btnSubmit)
        Me.Controls.Add(Me.chkSavePassword)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.lblUsername)
        Me.Controls.Add(Me.txtUser)
        Me.Controls.Add(Me.lblPassword)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SignSubmit"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Sign and Submit"
        CType(Me.cbxFacility, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
