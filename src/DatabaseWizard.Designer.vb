Partial Public Class DatabaseWizard
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(DatabaseWizard))
        Me.btnNext = New System.Windows.Forms.Button
        Me.btnBack = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.HelpProvider1 = New System.Windows.Forms.HelpProvider
        Me.cmb1 = New System.Windows.Forms.ComboBox
        Me.lblHeading = New System.Windows.Forms.Label
        Me.pnlBottom = New System.Windows.Forms.Panel
        Me.lblBottomLine = New System.Windows.Forms.Label
        Me.pnlTop = New System.Windows.Forms.Panel
        Me.lblStep = New System.Windows.Forms.Label
        Me.lblTopLine = New System.Windows.Forms.Label
        Me.rad1 = New System.Windows.Forms.RadioButton
        Me.rad2 = New System.Windows.Forms.RadioButton
        Me.txt1 = New System.Windows.Forms.TextBox
        Me.lbl1 = New System.Windows.Forms.Label
        Me.btn1 = New System.Windows.Forms.Button
        Me.lbl2 = New System.Windows.Forms.Label
        Me.txt2 = New System.Windows.Forms.TextBox
        Me.cmb2 = New System.Windows.Forms.ComboBox
        Me.ErrorProvider1 = New System.Windows.Forms.ErrorProvider
        Me.radAuthWinUser = New System.Windows.Forms.RadioButton
        Me.radAuthSQLUser = New System.Windows.Forms.RadioButton
        Me.lblAuthUIDUser = New System.Windows.Forms.Label
        Me.lblAuthPWDUser = New System.Windows.Forms.Label
        Me.txtAuthUIDUser = New System.Windows.Forms.TextBox
        Me.txtAuthPWDUser = New System.Windows.Forms.TextBox
        Me.grpAuthUser = New System.Windows.Forms.GroupBox
        Me.grpAuthDBA = New System.Windows.Forms.GroupBox
        Me.lblAuthPWDDBA = New System.Windows.Forms.Label
        Me.txtAuthUIDDBA = New System.Windows.Forms.TextBox
        Me.txtAuthPWDDBA = New System.Windows.Forms.TextBox
        Me.radAuthWinDBA = New System.Windows.Forms.RadioButton
        Me.radAuthSQLDBA = New System.Windows.Forms.RadioButton
        Me.lblAuthUIDDBA = New System.Windows.Forms.Label
        Me.chkSameAuth = New System.Windows.Forms.CheckBox
        Me.tabAuth = New System.Windows.Forms.TabControl
        Me.tabAuthUser = New System.Windows.Forms.TabPage
        Me.tabAuthDBA = New System.Windows.Forms.TabPage
        Me.grpAuth = New System.Windows.Forms.GroupBox
        Me.pnlStep301 = New System.Windows.Forms.Panel
        Me.radDBBakOverwrite = New System.Windows.Forms.RadioButton
        Me.grpDBBak = New System.Windows.Forms.GroupBox
        Me.txtDBBak = New System.Windows.Forms.TextBox
        Me.lblDBBak = New System.Windows.Forms.Label
        Me.btnDBBak = New System.Windows.Forms.Button
        Me.radDBBakUpdate = New System.Windows.Forms.RadioButton
        Me.lblBakActionPlaceHolder = New System.Windows.Forms.Label
        Me.lblRadPlaceHolder = New System.Windows.Forms.Label
        Me.btnInstallClient = New System.Windows.Forms.Button
        Me.btnInstallBOS = New System.Windows.Forms.Button
        Me.lbProgress = New System.Windows.Forms.ListBox
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.lblDetails = New System.Windows.Forms.Label
        Me.txt3 = New System.Windows.Forms.TextBox
        Me.lbl3 = New System.Windows.Forms.Label
        Me.pnlBottom.SuspendLayout()
        Me.pnlTop.SuspendLayout()
        Me.grpAuthUser.SuspendLayout()
        Me.grpAuthDBA.SuspendLayout()
        Me.tabAuth.SuspendLayout()
        Me.tabAuthUser.SuspendLayout()
        Me.tabAuthDBA.SuspendLayout()
        Me.grpAuth.SuspendLayout()
        Me.pnlStep301.SuspendLayout()
        Me.grpDBBak.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnNext
        '
        Me.btnNext.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right)
        Me.btnNext.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.HelpProvider1.SetHelpKeyword(Me.btnNext, "")
        Me.btnNext.Location = New System.Drawing.Point(400, 8)
        Me.btnNext.Name = "btnNext"
        Me.HelpProvider1.SetShowHelp(Me.btnNext, True)
        Me.btnNext.Size = New System.Drawing.Size(87, 24)
        Me.btnNext.TabIndex = 102
        Me.btnNext.Text = "&Next >"
        '
        'btnBack
        '
        Me.btnBack.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right)
        Me.btnBack.CausesValidation = False
        Me.btnBack.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnBack.Location = New System.Drawing.Point(304, 8)
        Me.btnBack.Name = "btnBack"
        Me.btnBack.Size = New System.Drawing.Size(87, 24)
        Me.btnBack.TabIndex = 101
        Me.btnBack.Text = "< &Back"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right)
        Me.btnCancel.CausesValidation = False
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.HelpProvider1.SetHelpKeyword(Me.btnCancel, "")
        Me.btnCancel.Location = New System.Drawing.Point(208, 8)
        Me.btnCancel.Name = "btnCancel"
        Me.HelpProvider1.SetShowHelp(Me.btnCancel, True)
        Me.btnCancel.Size = New System.Drawing.Size(87, 24)
        Me.btnCancel.TabIndex = 100
        Me.btnCancel.Text = "Cancel"
        '
        'HelpProvider1
        '
        Me.HelpProvider1.HelpNamespace = "SeltaZo.chm"
        '
        'cmb1
        '
        Me.cmb1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.HelpProvider1.SetHelpKeyword(Me.cmb1, "")
        Me.cmb1.Location = New System.Drawing.Point(192, 144)
        Me.cmb1.Name = "cmb1"
        Me.HelpProvider1.SetShowHelp(Me.cmb1, True)
        Me.cmb1.Size = New System.Drawing.Size(248, 21)
        Me.cmb1.TabIndex = 15
        Me.cmb1.Text = "cmb1"
        '
        'lblHeading
        '
        Me.lblHeading.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.lblHeading.AutoSize = True
        Me.lblHeading.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeading.Location = New System.Drawing.Point(8, 8)
        Me.lblHeading.Name = "lblHeading"
        Me.lblHeading.Size = New System.Drawing.Size(95, 23)
        Me.lblHeading.TabIndex = 0
        Me.lblHeading.Text = "lblHeading"
        '
        'pnlBottom
        '
        Me.pnlBottom.Controls.Add(Me.btnBack)
        Me.pnlBottom.Controls.Add(Me.btnNext)
        Me.pnlBottom.Controls.Add(Me.btnCancel)
        Me.pnlBottom.Controls.Add(Me.lblBottomLine)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 430)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(496, 40)
        Me.pnlBottom.TabIndex = 5
        '
        'lblBottomLine
        '
        Me.lblBottomLine.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblBottomLine.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblBottomLine.Location = New System.Drawing.Point(0, 0)
        Me.lblBottomLine.Name = "lblBottomLine"
        Me.lblBottomLine.Size = New System.Drawing.Size(496, 3)
        Me.lblBottomLine.TabIndex = 6
        '
        'pnlTop
        '
        Me.pnlTop.BackColor = System.Drawing.Color.White
        Me.pnlTop.Controls.Add(Me.lblStep)
        Me.pnlTop.Controls.Add(Me.lblHeading)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(496, 72)
        Me.pnlTop.TabIndex = 6
        '
        'lblStep
        '
        Me.lblStep.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.lblStep.Location = New System.Drawing.Point(16, 48)
        Me.lblStep.Name = "lblStep"
        Me.lblStep.Size = New System.Drawing.Size(464, 16)
        Me.lblStep.TabIndex = 1
        Me.lblStep.Text = "lblStep"
        Me.lblStep.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblTopLine
        '
        Me.lblTopLine.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblTopLine.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblTopLine.Location = New System.Drawing.Point(0, 72)
        Me.lblTopLine.Name = "lblTopLine"
        Me.lblTopLine.Size = New System.Drawing.Size(496, 3)
        Me.lblTopLine.TabIndex = 7
        '
        'rad1
        '
        Me.rad1.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.rad1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rad1.Location = New System.Drawing.Point(16, 216)
        Me.rad1.Name = "rad1"
        Me.rad1.Size = New System.Drawing.Size(464, 24)
        Me.rad1.TabIndex = 8
        Me.rad1.Text = "rad1"
        '
        'rad2
        '
        Me.rad2.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.rad2.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rad2.Location = New System.Drawing.Point(16, 248)
        Me.rad2.Name = "rad2"
        Me.rad2.Size = New System.Drawing.Size(464, 24)
        Me.rad2.TabIndex = 9
        Me.rad2.Text = "rad2"
        '
        'txt1
        '
        Me.txt1.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.txt1.Location = New System.Drawing.Point(192, 224)
        Me.txt1.Name = "txt1"
        Me.txt1.Size = New System.Drawing.Size(248, 20)
        Me.txt1.TabIndex = 10
        Me.txt1.Text = "txt1"
        '
        'lbl1
        '
        Me.lbl1.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left)
        Me.lbl1.Location = New System.Drawing.Point(24, 224)
        Me.lbl1.Name = "lbl1"
        Me.lbl1.Size = New System.Drawing.Size(160, 16)
        Me.lbl1.TabIndex = 11
        Me.lbl1.Text = "lbl1"
        '
        'btn1
        '
        Me.btn1.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right)
        Me.btn1.CausesValidation = False
        Me.btn1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btn1.Location = New System.Drawing.Point(448, 224)
        Me.btn1.Name = "btn1"
        Me.btn1.Size = New System.Drawing.Size(24, 23)
        Me.btn1.TabIndex = 12
        Me.btn1.Text = "..."
        '
        'lbl2
        '
        Me.lbl2.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left)
        Me.lbl2.Location = New System.Drawing.Point(24, 256)
        Me.lbl2.Name = "lbl2"
        Me.lbl2.Size = New System.Drawing.Size(160, 16)
        Me.lbl2.TabIndex = 13
        Me.lbl2.Text = "lbl2"
        '
        'txt2
        '
        Me.txt2.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.txt2.Location = New System.Drawing.Point(192, 256)
        Me.txt2.Name = "txt2"
        Me.txt2.Size = New System.Drawing.Size(248, 20)
        Me.txt2.TabIndex = 14
        Me.txt2.Text = "txt2"
        '
        'cmb2
        '
        Me.cmb2.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.cmb2.Location = New System.Drawing.Point(192, 176)
        Me.cmb2.Name = "cmb2"
        Me.cmb2.Size = New System.Drawing.Size(248, 21)
        Me.cmb2.TabIndex = 16
        Me.cmb2.Text = "cmb2"
        '
        'ErrorProvider1
        '
        Me.ErrorProvider1.ContainerControl = Me
        '
        'radAuthWinUser
        '
        Me.radAuthWinUser.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.radAuthWinUser.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.radAuthWinUser.Location = New System.Drawing.Point(8, 16)
        Me.radAuthWinUser.Name = "radAuthWinUser"
        Me.radAuthWinUser.Size = New System.Drawing.Size(208, 24)
        Me.radAuthWinUser.TabIndex = 17
        Me.radAuthWinUser.Text = "Windows Authentication"
        '
        'radAuthSQLUser
        '
        Me.radAuthSQLUser.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.radAuthSQLUser.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.radAuthSQLUser.Location = New System.Drawing.Point(8, 40)
        Me.radAuthSQLUser.Name = "radAuthSQLUser"
        Me.radAuthSQLUser.Size = New System.Drawing.Size(208, 16)
        Me.radAuthSQLUser.TabIndex = 18
        Me.radAuthSQLUser.Text = "SQL Server Authentication"
        '
        'lblAuthUIDUser
        '
        Me.lblAuthUIDUser.Location = New System.Drawing.Point(8, 67)
        Me.lblAuthUIDUser.Name = "lblAuthUIDUser"
        Me.lblAuthUIDUser.Size = New System.Drawing.Size(72, 23)
        Me.lblAuthUIDUser.TabIndex = 19
        Me.lblAuthUIDUser.Text = "User ID:"
        '
        'lblAuthPWDUser
        '
        Me.lblAuthPWDUser.Location = New System.Drawing.Point(8, 91)
        Me.lblAuthPWDUser.Name = "lblAuthPWDUser"
        Me.lblAuthPWDUser.Size = New System.Drawing.Size(72, 23)
        Me.lblAuthPWDUser.TabIndex = 20
        Me.lblAuthPWDUser.Text = "Password:"
        '
        'txtAuthUIDUser
        '
        Me.txtAuthUIDUser.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.txtAuthUIDUser.Location = New System.Drawing.Point(80, 64)
        Me.txtAuthUIDUser.Name = "txtAuthUIDUser"
        Me.txtAuthUIDUser.Size = New System.Drawing.Size(144, 20)
        Me.txtAuthUIDUser.TabIndex = 21
        Me.txtAuthUIDUser.Text = ""
        '
        'txtAuthPWDUser
        '
        Me.txtAuthPWDUser.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.txtAuthPWDUser.Location = New System.Drawing.Point(80, 88)
        Me.txtAuthPWDUser.Name = "txtAuthPWDUser"
        Me.txtAuthPWDUser.Size = New System.Drawing.Size(144, 20)
        Me.txtAuthPWDUser.TabIndex = 22
        Me.txtAuthPWDUser.Text = ""
        '
        'grpAuthUser
        '
        Me.grpAuthUser.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.grpAuthUser.Controls.Add(Me.lblAuthPWDUser)
        Me.grpAuthUser.Controls.Add(Me.txtAuthUIDUser)
        Me.grpAuthUser.Controls.Add(Me.txtAuthPWDUser)
        Me.grpAuthUser.Controls.Add(Me.radAuthWinUser)
        Me.grpAuthUser.Controls.Add(Me.radAuthSQLUser)
        Me.grpAuthUser.Controls.Add(Me.lblAuthUIDUser)
        Me.grpAuthUser.Location = New System.Drawing.Point(8, 8)
        Me.grpAuthUser.Name = "grpAuthUser"
        Me.grpAuthUser.Size = New System.Drawing.Size(240, 120)
        Me.grpAuthUser.TabIndex = 23
        Me.grpAuthUser.TabStop = False
        Me.grpAuthUser.Text = "Authentication for SeltaZo users"
        '
        'grpAuthDBA
        '
        Me.grpAuthDBA.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.grpAuthDBA.Controls.Add(Me.lblAuthPWDDBA)
        Me.grpAuthDBA.Controls.Add(Me.txtAuthUIDDBA)
        Me.grpAuthDBA.Controls.Add(Me.txtAuthPWDDBA)
        Me.grpAuthDBA.Controls.Add(Me.radAuthWinDBA)
        Me.grpAuthDBA.Controls.Add(Me.radAuthSQLDBA)
        Me.grpAuthDBA.Controls.Add(Me.lblAuthUIDDBA)
        Me.grpAuthDBA.Location = New System.Drawing.Point(8, 8)
        Me.grpAuthDBA.Name = "grpAuthDBA"
        Me.grpAuthDBA.Size = New System.Drawing.Size(240, 120)
        Me.grpAuthDBA.TabIndex = 24
        Me.grpAuthDBA.TabStop = False
        Me.grpAuthDBA.Text = "Authentication for database creation"
        '
        'lblAuthPWDDBA
        '
        Me.lblAuthPWDDBA.Location = New System.Drawing.Point(8, 91)
        Me.lblAuthPWDDBA.Name = "lblAuthPWDDBA"
        Me.lblAuthPWDDBA.Size = New System.Drawing.Size(72, 23)
        Me.lblAuthPWDDBA.TabIndex = 20
        Me.lblAuthPWDDBA.Text = "Password:"
        '
        'txtAuthUIDDBA
        '
        Me.txtAuthUIDDBA.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.txtAuthUIDDBA.Location = New System.Drawing.Point(80, 64)
        Me.txtAuthUIDDBA.Name = "txtAuthUIDDBA"
        Me.txtAuthUIDDBA.Size = New System.Drawing.Size(144, 20)
        Me.txtAuthUIDDBA.TabIndex = 21
        Me.txtAuthUIDDBA.Text = ""
        '
        'txtAuthPWDDBA
        '
        Me.txtAuthPWDDBA.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.txtAuthPWDDBA.Location = New System.Drawing.Point(80, 88)
        Me.txtAuthPWDDBA.Name = "txtAuthPWDDBA"
        Me.txtAuthPWDDBA.Size = New System.Drawing.Size(144, 20)
        Me.txtAuthPWDDBA.TabIndex = 22
        Me.txtAuthPWDDBA.Text = ""
        '
        'radAuthWinDBA
        '
        Me.radAuthWinDBA.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.radAuthWinDBA.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.radAuthWinDBA.Location = New System.Drawing.Point(8, 16)
        Me.radAuthWinDBA.Name = "radAuthWinDBA"
        Me.radAuthWinDBA.Size = New System.Drawing.Size(208, 24)
        Me.radAuthWinDBA.TabIndex = 17
        Me.radAuthWinDBA.Text = "Windows Authentication"
        '
        'radAuthSQLDBA
        '
        Me.radAuthSQLDBA.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.radAuthSQLDBA.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.radAuthSQLDBA.Location = New System.Drawing.Point(8, 40)
        Me.radAuthSQLDBA.Name = "radAuthSQLDBA"
        Me.radAuthSQLDBA.Size = New System.Drawing.Size(208, 16)
        Me.radAuthSQLDBA.TabIndex = 18
        Me.radAuthSQLDBA.Text = "SQL Server Authentication"
        '
        'lblAuthUIDDBA
        '
        Me.lblAuthUIDDBA.Location = New System.Drawing.Point(8, 67)
        Me.lblAuthUIDDBA.Name = "lblAuthUIDDBA"
        Me.lblAuthUIDDBA.Size = New System.Drawing.Size(72, 23)
        Me.lblAuthUIDDBA.TabIndex = 19
        Me.lblAuthUIDDBA.Text = "User ID:"
        '
        'chkSameAuth
        '
        Me.chkSameAuth.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.chkSameAuth.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkSameAuth.Location = New System.Drawing.Point(8, 16)
        Me.chkSameAuth.Name = "chkSameAuth"
        Me.chkSameAuth.Size = New System.Drawing.Size(264, 24)
        Me.chkSameAuth.TabIndex = 23
        Me.chkSameAuth.Text = "Use the same authentication method for DBA"
        '
        'tabAuth
        '
        Me.tabAuth.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.tabAuth.Controls.Add(Me.tabAuthUser)
        Me.tabAuth.Controls.Add(Me.tabAuthDBA)
        Me.tabAuth.Location = New System.Drawing.Point(8, 48)
        Me.tabAuth.Name = "tabAuth"
        Me.tabAuth.SelectedIndex = 0
        Me.tabAuth.Size = New System.Drawing.Size(264, 160)
        Me.tabAuth.TabIndex = 25
        '
        'tabAuthUser
        '
        Me.tabAuthUser.Controls.Add(Me.grpAuthUser)
        Me.tabAuthUser.Location = New System.Drawing.Point(4, 22)
        Me.tabAuthUser.Name = "tabAuthUser"
        Me.tabAuthUser.Size = New System.Drawing.Size(256, 134)
        Me.tabAuthUser.TabIndex = 0
        Me.tabAuthUser.Text = "User Authentication"
        '
        'tabAuthDBA
        '
        Me.tabAuthDBA.Controls.Add(Me.grpAuthDBA)
        Me.tabAuthDBA.Location = New System.Drawing.Point(4, 22)
        Me.tabAuthDBA.Name = "tabAuthDBA"
        Me.tabAuthDBA.Size = New System.Drawing.Size(256, 134)
        Me.tabAuthDBA.TabIndex = 1
        Me.tabAuthDBA.Text = "DBA Authentication"
        '
        'grpAuth
        '
        Me.grpAuth.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.grpAuth.Controls.Add(Me.tabAuth)
        Me.grpAuth.Controls.Add(Me.chkSameAuth)
        Me.grpAuth.Location = New System.Drawing.Point(160, 208)
        Me.grpAuth.Name = "grpAuth"
        Me.grpAuth.Size = New System.Drawing.Size(280, 216)
        Me.grpAuth.TabIndex = 26
        Me.grpAuth.TabStop = False
        Me.grpAuth.Text = "Authentication"
        '
        'pnlStep301
        '
        Me.pnlStep301.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.pnlStep301.Controls.Add(Me.radDBBakOverwrite)
        Me.pnlStep301.Controls.Add(Me.grpDBBak)
        Me.pnlStep301.Controls.Add(Me.radDBBakUpdate)
        Me.pnlStep301.Controls.Add(Me.lblBakActionPlaceHolder)
        Me.pnlStep301.Location = New System.Drawing.Point(8, 168)
        Me.pnlStep301.Name = "pnlStep301"
        Me.pnlStep301.Size = New System.Drawing.Size(480, 152)
        Me.pnlStep301.TabIndex = 0
        '
        'radDBBakOverwrite
        '
        Me.radDBBakOverwrite.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.radDBBakOverwrite.Location = New System.Drawing.Point(16, 40)
        Me.radDBBakOverwrite.Name = "radDBBakOverwrite"
        Me.radDBBakOverwrite.Size = New System.Drawing.Size(456, 24)
        Me.radDBBakOverwrite.TabIndex = 1
        Me.radDBBakOverwrite.TabStop = True
        Me.radDBBakOverwrite.Text = "Overwrite and create a new version (lose data)"
        '
        'grpDBBak
        '
        Me.grpDBBak.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.grpDBBak.Controls.Add(Me.txtDBBak)
        Me.grpDBBak.Controls.Add(Me.lblDBBak)
        Me.grpDBBak.Controls.Add(Me.btnDBBak)
        Me.grpDBBak.Location = New System.Drawing.Point(16, 72)
        Me.grpDBBak.Name = "grpDBBak"
        Me.grpDBBak.Size = New System.Drawing.Size(456, 64)
        Me.grpDBBak.TabIndex = 2
        Me.grpDBBak.TabStop = False
        Me.grpDBBak.Text = "Backup existing database"
        '
        'txtDBBak
        '
        Me.txtDBBak.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.txtDBBak.Location = New System.Drawing.Point(152, 24)
        Me.txtDBBak.Name = "txtDBBak"
        Me.txtDBBak.Size = New System.Drawing.Size(264, 20)
        Me.txtDBBak.TabIndex = 1
        Me.txtDBBak.Text = ""
        '
        'lblDBBak
        '
        Me.lblDBBak.Location = New System.Drawing.Point(8, 26)
        Me.lblDBBak.Name = "lblDBBak"
        Me.lblDBBak.Size = New System.Drawing.Size(144, 16)
        Me.lblDBBak.TabIndex = 0
        Me.lblDBBak.Text = "Database Backup Location:"
        '
        'btnDBBak
        '
        Me.btnDBBak.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        Me.btnDBBak.CausesValidation = False
        Me.btnDBBak.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnDBBak.Location = New System.Drawing.Point(424, 23)
        Me.btnDBBak.Name = "btnDBBak"
        Me.btnDBBak.Size = New System.Drawing.Size(24, 23)
        Me.btnDBBak.TabIndex = 2
        Me.btnDBBak.Text = "..."
        '
        'radDBBakUpdate
        '
        Me.radDBBakUpdate.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.radDBBakUpdate.Location = New System.Drawing.Point(16, 16)
        Me.radDBBakUpdate.Name = "radDBBakUpdate"
        Me.radDBBakUpdate.Size = New System.Drawing.Size(456, 24)
        Me.radDBBakUpdate.TabIndex = 0
        Me.radDBBakUpdate.TabStop = True
        Me.radDBBakUpdate.Text = "Update to the latest version (retain data)"
        '
        'lblBakActionPlaceHolder
        '
        Me.lblBakActionPlaceHolder.Location = New System.Drawing.Point(18, 27)
        Me.lblBakActionPlaceHolder.Name = "lblBakActionPlaceHolder"
        Me.lblBakActionPlaceHolder.TabIndex = 27
        Me.lblBakActionPlaceHolder.Text = "Label1"
        '
        'lblRadPlaceHolder
        '
        Me.lblRadPlaceHolder.Location = New System.Drawing.Point(24, 232)
        Me.lblRadPlaceHolder.Name = "lblRadPlaceHolder"
        Me.lblRadPlaceHolder.TabIndex = 28
        '
        'btnInstallClient
        '
        Me.btnInstallClient.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.btnInstallClient.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnInstallClient.Location = New System.Drawing.Point(56, 376)
        Me.btnInstallClient.Name = "btnInstallClient"
        Me.btnInstallClient.Size = New System.Drawing.Size(384, 32)
        Me.btnInstallClient.TabIndex = 30
        Me.btnInstallClient.Text = "Install SeltaZo Client Now"
        '
        'btnInstallBOS
        '
        Me.btnInstallBOS.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.btnInstallBOS.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnInstallBOS.Location = New System.Drawing.Point(56, 328)
        Me.btnInstallBOS.Name = "btnInstallBOS"
        Me.btnInstallBOS.Size = New System.Drawing.Size(384, 32)
        Me.btnInstallBOS.TabIndex = 29
        Me.btnInstallBOS.Text = "Install SeltaZo BOS Now"
        '
        'lbProgress
        '
        Me.lbProgress.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.lbProgress.BackColor = System.Drawing.SystemColors.Control
        Me.lbProgress.CausesValidation = False
        Me.lbProgress.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.lbProgress.HorizontalExtent = 1000
        Me.lbProgress.HorizontalScrollbar = True
        Me.lbProgress.Location = New System.Drawing.Point(16, 160)
        Me.lbProgress.Name = "lbProgress"
        Me.lbProgress.SelectionMode = System.Windows.Forms.SelectionMode.None
        Me.lbProgress.Size = New System.Drawing.Size(464, 160)
        Me.lbProgress.TabIndex = 36
        '
        'ImageList1
        '
        Me.ImageList1.ImageSize = New System.Drawing.Size(32, 32)
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        '
        'lblDetails
        '
        Me.lblDetails.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.lblDetails.Location = New System.Drawing.Point(16, 80)
        Me.lblDetails.Name = "lblDetails"
        Me.lblDetails.Size = New System.Drawing.Size(464, 80)
        Me.lblDetails.TabIndex = 5
        Me.lblDetails.Text = "lblDetails"
        '
        'txt3
        '
        Me.txt3.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.txt3.Location = New System.Drawing.Point(192, 288)
        Me.txt3.Name = "txt3"
        Me.txt3.Size = New System.Drawing.Size(248, 20)
        Me.txt3.TabIndex = 38
        Me.txt3.Text = "txt3"
        '
        'lbl3
        '
        Me.lbl3.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left)
        Me.lbl3.Location = New System.Drawing.Point(24, 288)
        Me.lbl3.Name = "lbl3"
        Me.lbl3.Size = New System.Drawing.Size(160, 16)
        Me.lbl3.TabIndex = 37
        Me.lbl3.Text = "lbl3"
        '
        'DatabaseWizard
        '
        Me.AcceptButton = Me.btnNext
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.AutoScroll = True
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(496, 470)
        Me.Controls.Add(Me.lbProgress)
        Me.Controls.Add(Me.txt3)
        Me.Controls.Add(Me.lbl3)
        Me.Controls.Add(Me.btnInstallBOS)
        Me.Controls.Add(Me.btnInstallClient)
        Me.Controls.Add(Me.txt2)
        Me.Controls.Add(Me.txt1)
        Me.Controls.Add(Me.lbl2)
        Me.Controls.Add(Me.btn1)
        Me.Controls.Add(Me.lblTopLine)
        Me.Controls.Add(Me.pnlTop)
        Me.Controls.Add(Me.pnlBottom)
        Me.Controls.Add(Me.lbl1)
        Me.Controls.Add(Me.rad1)
        Me.Controls.Add(Me.rad2)
        Me.Controls.Add(Me.cmb1)
        Me.Controls.Add(Me.cmb2)
        Me.Controls.Add(Me.pnlStep301)
        Me.Controls.Add(Me.lblRadPlaceHolder)
        Me.Controls.Add(Me.grpAuth)
        Me.Controls.Add(Me.lblDetails)
        Me.HelpProvider1.SetHelpKeyword(Me, "html/Installation.htm")
        Me.HelpProvider1.SetHelpNavigator(Me, System.Windows.Forms.HelpNavigator.Topic)
        Me.HelpProvider1.SetHelpString(Me, "")
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(504, 504)
        Me.Name = "DatabaseWizard"
        Me.HelpProvider1.SetShowHelp(Me, True)
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Database Wizard"
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlTop.ResumeLayout(False)
        Me.grpAuthUser.ResumeLayout(False)
        Me.grpAuthDBA.ResumeLayout(False)
        Me.tabAuth.ResumeLayout(False)
        Me.tabAuthUser.ResumeLayout(False)
        Me.tabAuthDBA.ResumeLayout(False)
        Me.grpAuth.ResumeLayout(False)
        Me.pnlStep301.ResumeLayout(False)
        Me.grpDBBak.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

#End Region
End Class
