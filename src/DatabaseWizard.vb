Partial Public Class DatabaseWizard
	Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

	''' <summary>
	''' InitializeComponent creates every WithEvents control below, so any code that touches those
	''' fields must run after it.
	''' </summary>
	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

	End Sub

	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		' The component container is disposed only on an explicit Dispose (disposing True), not
		' from finalization; the base form is disposed in both cases.
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	''' <summary>
	''' Declared WithEvents so event handlers can attach with Handles clauses, and reassigning a
	''' field moves those handlers to the new control. Renaming a field here breaks every Handles
	''' clause that names it at compile time.
	''' </summary>
	Friend WithEvents lblAuthUIDDBA As System.Windows.Forms.Label
	Friend WithEvents chkSameAuth As System.Windows.Forms.CheckBox
	Friend WithEvents tabAuth As System.Windows.Forms.TabControl
	Friend WithEvents tabAuthUser As System.Windows.Forms.TabPage
	Friend WithEvents tabAuthDBA As System.Windows.Forms.TabPage
	Friend WithEvents grpAuth As System.Windows.Forms.GroupBox
	Friend WithEvents radAuthSQLUser As System.Windows.Forms.RadioButton
	Friend WithEvents radAuthSQLDBA As System.Windows.Forms.RadioButton
	''' <summary>
	''' The whole existing-database step (backup box, browse button, update and overwrite choices)
	''' sits in this panel, so ShowStep shows or hides it as one control.
	''' </summary>
	Friend WithEvents pnlStep301 As System.Windows.Forms.Panel
	Friend WithEvents btnDBBak As System.Windows.Forms.Button
	Friend WithEvents txtDBBak As System.Windows.Forms.TextBox
	Friend WithEvents lblDBBak As System.Windows.Forms.Label
	Friend WithEvents radDBBakUpdate As System.Windows.Forms.RadioButton
	Friend WithEvents radDBBakOverwrite As System.Windows.Forms.RadioButton
	Friend WithEvents grpDBBak As System.Windows.Forms.GroupBox
	Friend WithEvents lblBakActionPlaceHolder As System.Windows.Forms.Label
	Friend WithEvents lblRadPlaceHolder As System.Windows.Forms.Label
	Friend WithEvents btnInstallClient As System.Windows.Forms.Button
	Friend WithEvents btnInstallBOS As System.Windows.Forms.Button
	''' <summary>
	''' Owner-drawn: each item is a ProgressItem that lbProgress_DrawItem paints as an ImageList1
	''' icon followed by text.
	''' </summary>
	Friend WithEvents lbProgress As System.Windows.Forms.ListBox
	Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
	Friend WithEvents lblDetails As System.Windows.Forms.Label
	Friend WithEvents txt3 As System.Windows.Forms.TextBox
	Friend WithEvents lbl3 As System.Windows.Forms.Label
	Friend WithEvents btnNext As System.Windows.Forms.Button
	Friend WithEvents btnBack As System.Windows.Forms.Button
	Friend WithEvents btnCancel As System.Windows.Forms.Button
	Friend WithEvents HelpProvider1 As System.Windows.Forms.HelpProvider
	Friend WithEvents ErrorProvider1 As System.Windows.Forms.ErrorProvider
	''' <summary>
	''' On the SQL Server step, cmb1 holds the server and cmb2 the database; cmb2's list depends on
	''' cmb1's text (see cmb2_DropDown).
	''' </summary>
	Friend WithEvents cmb1 As System.Windows.Forms.ComboBox
	Friend WithEvents cmb2 As System.Windows.Forms.ComboBox
	Friend WithEvents lblHeading As System.Windows.Forms.Label
	Friend WithEvents lblStep As System.Windows.Forms.Label
	Friend WithEvents pnlTop As System.Windows.Forms.Panel
	Friend WithEvents pnlBottom As System.Windows.Forms.Panel
	Friend WithEvents lblTopLine As System.Windows.Forms.Label
	Friend WithEvents lblBottomLine As System.Windows.Forms.Label
	Friend WithEvents rad1 As System.Windows.Forms.RadioButton
	Friend WithEvents rad2 As System.Windows.Forms.RadioButton
	Friend WithEvents lbl1 As System.Windows.Forms.Label
	Friend WithEvents lbl2 As System.Windows.Forms.Label
	''' <summary>
	''' txt1 to txt3, with lbl1 to lbl3, are shared by the Access, Administrator and Defaults steps.
	''' Between visits their values live in the str fields below: KeepStepValues saves them and
	''' ShowStep puts them back.
	''' </summary>
	Friend WithEvents txt1 As System.Windows.Forms.TextBox
	Friend WithEvents txt2 As System.Windows.Forms.TextBox
	Friend WithEvents btn1 As System.Windows.Forms.Button
	Friend WithEvents grpAuthUser As System.Windows.Forms.GroupBox
	Friend WithEvents grpAuthDBA As System.Windows.Forms.GroupBox
	Friend WithEvents radAuthWinUser As System.Windows.Forms.RadioButton
	Friend WithEvents radAuthWinDBA As System.Windows.Forms.RadioButton
	Friend WithEvents lblAuthUIDUser As System.Windows.Forms.Label
	Friend WithEvents lblAuthPWDUser As System.Windows.Forms.Label
	Friend WithEvents lblAuthPWDDBA As System.Windows.Forms.Label
	Friend WithEvents txtAuthUIDUser As System.Windows.Forms.TextBox
	Friend WithEvents txtAuthPWDUser As System.Windows.Forms.TextBox
	Friend WithEvents txtAuthUIDDBA As System.Windows.Forms.TextBox
	Friend WithEvents txtAuthPWDDBA As System.Windows.Forms.TextBox

#End Region

	''' <summary>
	''' The numbers are ordered as the steps appear. ShowStep derives the shown step number from
	''' them: values up to AccessDatabase show as themselves, and later ones show one lower. So
	''' SQLServerDatabase (3) shows as step 2, Administrator (5) as step 4 and Finish (8) as "Step 7
	''' of 7".
	''' </summary>
	Private Enum WizardStep
		DatabaseType = 1
		AccessDatabase = 2
		SQLServerDatabase = 3
		ExistingDatabase = 4
		Administrator = 5
		Defaults = 6
		Progress = 7
		Finish = 8
	End Enum

	''' <summary>
	''' Every key LoadSettings reads and SaveSettings writes lives under this one section of the
	''' settings file.
	''' </summary>
	Private Const SettingsSection As String = "Database"

	''' <summary>
	''' btnNext_Click copies each step's choices into this object. SaveSettings and DoWork then work
	''' from it, not from the controls.
	''' </summary>
	Friend theDBClass As New DBClass
	''' <summary>
	''' Stays Nothing when there is no readable settings file. SaveSettings then creates the file
	''' and keeps the object.
	''' </summary>
	Private theXMLSettings As XMLSettings
	Private theLogger As New Logger
	Private currentStep As WizardStep = WizardStep.DatabaseType
	''' <summary>
	''' Holds boxed WizardStep values. GoToStep pushes the step being left and btnBack_Click pops
	''' it, so Back retraces the path actually taken, for example skipping the Existing Database
	''' step when no database was found.
	''' </summary>
	Private previousSteps As New Stack
	''' <summary>
	''' NotSet means a new database is being created. StartWork takes a backup location only when
	''' this is set, and DoWork updates rather than creates only for Update.
	''' </summary>
	Private theExistingDBAction As ExistingDBAction = ExistingDBAction.NotSet
	''' <summary>
	''' Remembers which server cmb2's database list came from, so reopening the drop-down for the
	''' same server does not query again.
	''' </summary>
	Private strDBListServer As String = Nothing

	' What each step holds while its text boxes serve another step
	Private strJetPath As String = ""
	''' <summary>
	''' Starts at the default password so the Access step shows it when the settings file does not
	''' override it.
	''' </summary>
	Private strJetPassword As String = DefaultJetDBPassword
	Private strFirstName As String = ""
	Private strLastName As String = ""
	Private strUserName As String = ""
	Private strWindowsDomain As String = ""
	Private strEmailDomain As String = DefaultContactDomainName
	Private strSMTPServer As String = ""

	''' <summary>
	''' The folder of the running assembly. The settings file and both setup programs are looked up
	''' here.
	''' </summary>
	Private ReadOnly Property ProgramFolder() As String
		Get
			Return IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
		End Get
	End Property

	Private ReadOnly Property SettingsFileName() As String
		Get
			' With a ProductName of "X" the file is ProgramFolder\X.xml.
			Return IO.Path.Combine(ProgramFolder, GeneralFuncs.ProductName & ".xml")
		End Get
	End Property

#Region " Settings "

	''' <summary>
	''' Fills the steps from the settings file beside the program, or from GeneralFuncs' defaults
	''' where there is none.
	''' </summary>
	Private Sub LoadSettings()
		' The Windows domain and user name come from the current login. The settings file never
		' overrides them, so steps 4 and 5 always start from them.
		GetWindowsDomainAndUser(strWindowsDomain, strUserName)
		' These defaults stand unless the settings file exists and opens without error.
		Dim connectionType As DBConnectionType = DefaultConnectionType
		Dim authentication As MSSQLAuthenticationType = DefaultMSSQLAuthenticationType
		cmb1.Text = DefaultSQLServerName
		cmb2.Text = DefaultSQLDBName
		txtAuthUIDUser.Text = ""
		txtAuthPWDUser.Text = ""
		If IO.File.Exists(SettingsFileName) Then
			Dim ex As Exception
			' The constructor reports failure through the ByRef ex rather than by throwing, so ex
			' must be checked before theXMLSettings is used.
			theXMLSettings = New XMLSettings(SettingsFileName, False, ex)
			If ex Is Nothing Then
				' The connection type is stored as its integer value and cast back to the enum.
				connectionType = CType(theXMLSettings.GetSetting(SettingsSection, "SelectedDBConnectionType", CInt(DefaultConnectionType), Globalization.NumberStyles.Integer), DBConnectionType)
				strJetPath = theXMLSettings.GetSetting(SettingsSection, "JetDBPath", "")
				' Passwords are stored encrypted, each database kind with its own key seed. The
				' same seeds are used by SaveSettings, so changing one makes stored passwords
				' unreadable.
				strJetPassword = theXMLSettings.GetSettingEncrypted(SettingsSection, "JetDBPassword", DefaultJetDBPassword, theLogger, JetDBPasswordTDESKeySeed)
				cmb1.Text = theXMLSettings.GetSetting(SettingsSection, "MSSqlServer", DefaultSQLServerName)
				cmb2.Text = theXMLSettings.GetSetting(SettingsSection, "MSSqlDatabase", DefaultSQLDBName)
				authentication = CType(theXMLSettings.GetSetting(SettingsSection, "MSSQLAuthenticationUser", CInt(DefaultMSSQLAuthenticationType), Globalization.NumberStyles.Integer), MSSQLAuthenticationType)
				txtAuthUIDUser.Text = theXMLSettings.GetSetting(SettingsSection, "MSSQLUserIDUser", "")
				txtAuthPWDUser.Text = theXMLSettings.GetSettingEncrypted(SettingsSection, "MSSQLPasswordUser", "", theLogger, MSSQLDBPasswordTDESKeySeed)
			Else
				' A file that cannot be read is logged and dropped. The defaults above stay, and
				' SaveSettings later creates the file anew.
				theLogger.LogEvent(ex)
				theXMLSettings = Nothing
			End If
		End If
		' Only MSSqlDB selects rad2. Any other stored value, including a number outside the enum,
		' falls back to rad1.
		rad2.Checked = (connectionType = DBConnectionType.MSSqlDB)
		rad1.Checked = Not rad2.Checked
		' Likewise, only SQLServer selects SQL Server login for the user; every other value
		' selects Windows.
		radAuthSQLUser.Checked = (authentication = MSSQLAuthenticationType.SQLServer)
		radAuthWinUser.Checked = Not radAuthSQLUser.Checked
		' DBA credentials are never read from or written to the settings file, so the DBA side
		' always starts with Windows authentication.
		radAuthWinDBA.Checked = True
		chkSameAuth.Checked = theDBClass.MSSQLAuthenticationDBASameAsUser
	End Sub

	''' <summary>
	''' Saves the connection held by theDBClass. Returns "" on success, otherwise the error.
	''' </summary>
	Friend Function SaveSettings() As String
		' The one ByRef ex is shared by every call below. After a failure it holds that call's
		' exception, which becomes the returned message.
		Dim ex As Exception
		If theXMLSettings Is Nothing Then
			theXMLSettings = New XMLSettings(SettingsFileName, True, ex)
			If ex IsNot Nothing Then
				theXMLSettings = Nothing
				Return ex.Message
			End If
		End If
		' AndAlso stops at the first failed save, so later keys are not attempted. Only the keys
		' of the selected database kind are written; those of the other kind keep whatever the
		' file already had.
		Dim saved As Boolean = theXMLSettings.SaveSetting(SettingsSection, "SelectedDBConnectionType", CInt(theDBClass.SelectedDBConnectionType).ToString, True, ex)
		If theDBClass.SelectedDBConnectionType = DBConnectionType.JetDB Then
			saved = saved AndAlso theXMLSettings.SaveSetting(SettingsSection, "JetDBPath", theDBClass.JetDBPath, True, ex)
			saved = saved AndAlso theXMLSettings.SaveSettingEncrypted(SettingsSection, "JetDBPassword", theDBClass.JetDBPassword, True, ex, JetDBPasswordTDESKeySeed)
		Else
			saved = saved AndAlso theXMLSettings.SaveSetting(SettingsSection, "MSSqlServer", theDBClass.MSSqlServer, True, ex)
			saved = saved AndAlso theXMLSettings.SaveSetting(SettingsSection, "MSSqlDatabase", theDBClass.MSSqlDatabase, True, ex)
			saved = saved AndAlso theXMLSettings.SaveSetting(SettingsSection, "MSSQLAuthenticationUser", CInt(theDBClass.MSSQLAuthenticationUser).ToString, True, ex)
			saved = saved AndAlso theXMLSettings.SaveSetting(SettingsSection, "MSSQLUserIDUser", theDBClass.MSSQLUserIDUser, True, ex)
			saved = saved AndAlso theXMLSettings.SaveSettingEncrypted(SettingsSection, "MSSQLPasswordUser", theDBClass.MSSQLPasswordUser, True, ex, MSSQLDBPasswordTDESKeySeed)
		End If
		If saved Then Return ""
		' A save that returned False without an exception still needs a non-empty result, because
		' callers treat "" as success.
		If ex Is Nothing Then Return "The settings could not be saved to " & SettingsFileName
		Return ex.Message
	End Function

#End Region

#Region " Steps "

	''' <summary>
	''' LoadSettings runs before ShowStep, because ShowStep copies the str fields and combo texts it
	''' fills into the controls.
	''' </summary>
	Private Sub DatabaseWizard_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
		lblRadPlaceHolder.Visible = False
		lblBakActionPlaceHolder.Visible = False
		' Rows are two pixels taller than the icons, matching the one-pixel offset
		' lbProgress_DrawItem draws each icon at. For example, 16-pixel images give 18-pixel rows.
		lbProgress.ItemHeight = ImageList1.ImageSize.Height + 2
		txtAuthPWDUser.PasswordChar = "*"c
		txtAuthPWDDBA.PasswordChar = "*"c
		rad1.Text = DBOptionsTypeAccess
		rad2.Text = DBOptionsTypeMSSQL
		LoadSettings()
		ShowStep(WizardStep.DatabaseType)
	End Sub

	''' <summary>
	''' Shows the controls of one step and hides every other step's.
	''' </summary>
	Private Sub ShowStep(ByVal theStep As WizardStep)
		' currentStep is set first, because KeepStepValues and btnNext_Click decide what to do
		' from it.
		currentStep = theStep
		' Clears error icons left by a step being left, so they do not show on controls reused by
		' the next step.
		For Each flaggedControl As Control In New Control() {txt1, txt3, cmb1, cmb2, txtAuthUIDUser, txtAuthUIDDBA, txtDBBak}
			ErrorProvider1.SetError(flaggedControl, "")
		Next
		' Every control any step shows must be in this list; one missing would stay visible on
		' later steps.
		For Each stepControl As Control In New Control() {rad1, rad2, lbl1, lbl2, lbl3, txt1, txt2, txt3, btn1, cmb1, cmb2, grpAuth, pnlStep301, lbProgress, btnInstallBOS, btnInstallClient}
			stepControl.Visible = False
		Next
		' Labels return to the text-box rows; only the SQL Server step moves them to the combo
		' rows.
		lbl1.Top = txt1.Top
		lbl2.Top = txt2.Top
		' The password mask is removed by default and set again only by the Access step, so txt2
		' shows plain text on steps 4 and 5.
		txt2.PasswordChar = Nothing
		btnNext.Text = "&Next >"
		btnNext.Enabled = True
		btnBack.Visible = True
		' Back is enabled only when there is history, so it is off on the first step.
		btnBack.Enabled = (previousSteps.Count > 0)
		' Steps 2a and 2b are both step 2.
		lblStep.Text = String.Format("Step {0} of 7", If(theStep <= WizardStep.AccessDatabase, CInt(theStep), CInt(theStep) - 1))

		Select Case theStep
			Case WizardStep.DatabaseType
				lblHeading.Text = "Database Type"
				lblDetails.Text = "This wizard sets up the " & GeneralFuncs.ProductName & " database. Choose the kind of database to use."
				ShowControls(rad1, rad2)
			Case WizardStep.AccessDatabase
				lblHeading.Text = "Microsoft Access Database"
				lblDetails.Text = "Enter the database file, or browse for it, and its password if it has one. A file that does not exist yet is created."
				lbl1.Text = "Database file:"
				lbl2.Text = "Database password:"
				txt1.Text = strJetPath
				txt2.Text = strJetPassword
				txt2.PasswordChar = "*"c
				ShowControls(lbl1, txt1, btn1, lbl2, txt2)
			Case WizardStep.SQLServerDatabase
				lblHeading.Text = "Microsoft SQL Server Database"
				lblDetails.Text = "Enter the SQL Server and the database, and how to log in to them. A database that does not exist yet is created."
				lbl1.Text = "Server:"
				lbl2.Text = "Database:"
				lbl1.Top = cmb1.Top
				lbl2.Top = cmb2.Top
				ShowControls(lbl1, cmb1, lbl2, cmb2, grpAuth)
				' FillServerList queries only while the server list is empty.
				' UpdateAuthenticationControls then sets which credential fields are enabled for
				' the loaded choices.
				FillServerList()
				UpdateAuthenticationControls()
			Case WizardStep.ExistingDatabase
				lblHeading.Text = "Existing Database"
				' This step's lblDetails is not set here; CheckExistingDatabase sets it after
				' GoToStep, since it knows the database's state.
				ShowControls(pnlStep301)
			Case WizardStep.Administrator
				lblHeading.Text = "Administrator"
				lblDetails.Text = "Enter the administrator of the new database."
				ShowTextFields("First name:", strFirstName, "Last name:", strLastName, "User name:", strUserName)
			Case WizardStep.Defaults
				lblHeading.Text = "Defaults"
				lblDetails.Text = "Enter the defaults of the new database."
				ShowTextFields("Windows domain:", strWindowsDomain, "Email domain:", strEmailDomain, "SMTP server:", strSMTPServer)
			Case WizardStep.Progress
				lblHeading.Text = "Progress"
				lblDetails.Text = "The database is being set up."
				ShowControls(lbProgress)
			Case WizardStep.Finish
				lblHeading.Text = "Finished"
				lblDetails.Text = "The database is ready. You can now install the applications that use it."
				btnNext.Text = "Finish"
				' Finish hides Back, so once the work has succeeded the wizard cannot go back.
				btnBack.Visible = False
				ShowControls(btnInstallBOS, btnInstallClient)
		End Select
	End Sub

	''' <summary>
	''' Steps 4 and 5: three text boxes, each with its caption and value.
	''' </summary>
	Private Sub ShowTextFields(ByVal caption1 As String, ByVal value1 As String, ByVal caption2 As String, ByVal value2 As String, ByVal caption3 As String, ByVal value3 As String)
		lbl1.Text = caption1
		lbl2.Text = caption2
		lbl3.Text = caption3
		txt1.Text = value1
		txt2.Text = value2
		txt3.Text = value3
		ShowControls(lbl1, txt1, lbl2, txt2, lbl3, txt3)
	End Sub

	''' <summary>
	''' Only makes controls visible; hiding is done once for all steps in ShowStep.
	''' </summary>
	Private Sub ShowControls(ByVal ParamArray stepControls() As Control)
		For Each stepControl As Control In stepControls
			stepControl.Visible = True
		Next
	End Sub

	''' <summary>
	''' Keeps what the text boxes of the current step hold, so that the step shows it again.
	''' </summary>
	Private Sub KeepStepValues()
		' Only the steps that use the shared text boxes are kept. The SQL Server step's controls
		' are its own, so they keep their values without this. Passwords are kept untrimmed, all
		' other values trimmed.
		Select Case currentStep
			Case WizardStep.AccessDatabase
				strJetPath = txt1.Text.Trim
				strJetPassword = txt2.Text
			Case WizardStep.Administrator
				strFirstName = txt1.Text.Trim
				strLastName = txt2.Text.Trim
				strUserName = txt3.Text.Trim
			Case WizardStep.Defaults
				strWindowsDomain = txt1.Text.Trim
				strEmailDomain = txt2.Text.Trim
				strSMTPServer = txt3.Text.Trim
		End Select
	End Sub

	''' <summary>
	''' The step being left is pushed before ShowStep changes currentStep. Back calls ShowStep
	''' directly, so going back never pushes.
	''' </summary>
	Private Sub GoToStep(ByVal theStep As WizardStep)
		previousSteps.Push(currentStep)
		ShowStep(theStep)
	End Sub

	Private Sub btnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBack.Click
		If previousSteps.Count = 0 Then Return
		' Values are kept before leaving, so returning forward to this step shows what was typed.
		KeepStepValues()
		ShowStep(CType(previousSteps.Pop(), WizardStep))
	End Sub

	Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
		Me.Close()
	End Sub

	Private Sub btnNext_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNext.Click
		' Runs before the step checks, so strJetPath and the other str fields already hold the
		' trimmed text the checks and DBClass use.
		KeepStepValues()
		Select Case currentStep
			Case WizardStep.DatabaseType
				' The type goes first: the other DBClass setters look at it.
				If rad2.Checked Then
					theDBClass.SelectedDBConnectionType = DBConnectionType.MSSqlDB
					GoToStep(WizardStep.SQLServerDatabase)
				Else
					theDBClass.SelectedDBConnectionType = DBConnectionType.JetDB
					GoToStep(WizardStep.AccessDatabase)
				End If
			Case WizardStep.AccessDatabase
				If Not FlagIfEmpty(txt1, "Enter the database file.") Then Return
				Dim hostName As String
				Dim jetPath As String
				' Only the jetPath output is used here; hostName is not read afterwards.
				GetLocationFromJetPath(strJetPath, hostName, False, jetPath, True)
				theDBClass.JetDBPath = jetPath
				theDBClass.JetDBPassword = strJetPassword
				' CheckExistingDatabase decides the next step, or keeps the wizard on this one and
				' flags txt1 when the database cannot be checked.
				CheckExistingDatabase(txt1)
			Case WizardStep.SQLServerDatabase
				' Every empty required field is flagged before anything is copied into theDBClass.
				If Not SQLServerStepIsValid() Then Return
				theDBClass.MSSqlServer = cmb1.Text.Trim
				theDBClass.MSSqlDatabase = cmb2.Text.Trim
				theDBClass.MSSQLAuthenticationDBASameAsUser = chkSameAuth.Checked
				theDBClass.MSSQLAuthenticationUser = AuthenticationOf(radAuthSQLUser)
				theDBClass.MSSQLUserIDUser = txtAuthUIDUser.Text.Trim
				theDBClass.MSSQLPasswordUser = txtAuthPWDUser.Text
				' With chkSameAuth, DBClass connects with the user's credentials alone.
				If Not chkSameAuth.Checked Then
					' When chkSameAuth is checked, the DBA fields are not copied, so theDBClass
					' keeps whatever DBA values it had before.
					theDBClass.MSSQLAuthenticationDBA = AuthenticationOf(radAuthSQLDBA)
					theDBClass.MSSQLUserIDDBA = txtAuthUIDDBA.Text.Trim
					theDBClass.MSSQLPasswordDBA = txtAuthPWDDBA.Text
				End If
				CheckExistingDatabase(cmb2)
			Case WizardStep.ExistingDatabase
				' Checked again here because txtDBBak's Validated event may not have run before
				' Next was clicked.
				Dim backupError As String = BackupLocationError()
				ErrorProvider1.SetError(txtDBBak, backupError)
				If backupError <> "" Then Return
				' Overwriting builds a new database and so goes through the Administrator and
				' Defaults steps. Updating needs none of their values and goes straight to
				' Progress.
				If radDBBakOverwrite.Checked Then
					theExistingDBAction = ExistingDBAction.Overwrite
					GoToStep(WizardStep.Administrator)
				Else
					theExistingDBAction = ExistingDBAction.Update
					GoToStep(WizardStep.Progress)
					' StartWork comes after GoToStep because ShowStep re-enables btnNext and
					' btnBack, and StartWork must disable them for the work's duration.
					StartWork()
				End If
			Case WizardStep.Administrator
				' Only the user name is required; the name and default fields may stay empty.
				If Not FlagIfEmpty(txt3, "Enter the user name.") Then Return
				GoToStep(WizardStep.Defaults)
			Case WizardStep.Defaults
				GoToStep(WizardStep.Progress)
				StartWork()
			Case WizardStep.Finish
				Me.Close()
		End Select
	End Sub

#End Region

#Region " Step 2: the database "

	Private Sub btn1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn1.Click
		' CheckFileExists is off, so a file name that does not exist yet can be chosen for a new
		' database.
		Dim theDialog As New OpenFileDialog
		theDialog.CheckFileExists = False
		theDialog.Filter = "Microsoft Access databases (*.mdb)|*.mdb|All files (*.*)|*.*"
		theDialog.FileName = txt1.Text
		If theDialog.ShowDialog(Me) = DialogResult.OK Then txt1.Text = theDialog.FileName
	End Sub

	''' <summary>
	''' radSQL is the SQL Server choice of a user or DBA radio pair; when it is not checked, its
	''' Windows partner is.
	''' </summary>
	Private Function AuthenticationOf(ByVal radSQL As RadioButton) As MSSQLAuthenticationType
		If radSQL.Checked Then Return MSSQLAuthenticationType.SQLServer
		Return MSSQLAuthenticationType.Windows
	End Function

	Private Function SQLServerStepIsValid() As Boolean
		Dim valid As Boolean = FlagIfEmpty(cmb1, "Enter the SQL Server.")
		' The non-short-circuit And calls FlagIfEmpty for every field, so all empty fields get
		' their error icon at once. For example, with both server and database empty, both are
		' flagged, not just the server.
		valid = FlagIfEmpty(cmb2, "Enter the database.") And valid
		If radAuthSQLUser.Checked Then valid = FlagIfEmpty(txtAuthUIDUser, "Enter the user ID.") And valid
		' A DBA user ID is required only when the DBA has separate credentials and uses SQL Server
		' login.
		If Not chkSameAuth.Checked AndAlso radAuthSQLDBA.Checked Then valid = FlagIfEmpty(txtAuthUIDDBA, "Enter the user ID.") And valid
		Return valid
	End Function

	''' <summary>
	''' An empty field gets its error text on ErrorProvider1; a filled one loses it.
	''' </summary>
	Private Function FlagIfEmpty(ByVal theControl As Control, ByVal errorText As String) As Boolean
		' Text of only spaces counts as empty.
		If theControl.Text.Trim = "" Then
			ErrorProvider1.SetError(theControl, errorText)
			Return False
		End If
		ErrorProvider1.SetError(theControl, "")
		Return True
	End Function

	''' <summary>
	''' Windows lists the SQL Servers of the network; where it cannot, the user types the name.
	''' </summary>
	Private Sub FillServerList()
		' The network is queried at most until a list is obtained; after that the list is kept for
		' the life of the form, even across visits to this step.
		If cmb1.Items.Count > 0 Then Return
		Try
			Dim errorDescription As String = ""
			Dim servers() As String = GetSQLServerList(errorDescription)
			If servers IsNot Nothing Then cmb1.Items.AddRange(servers)
			' Failures are only logged; the combo stays editable so a server can still be typed.
			If errorDescription <> "" Then GeneralFuncs.LogEvent(errorDescription)
		Catch ex As Exception
			GeneralFuncs.LogEvent(ex, False)
		End Try
	End Sub

	Private Sub cmb2_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmb2.DropDown
		' No query without a server name, or when the list already belongs to this server.
		If cmb1.Text.Trim = "" OrElse cmb1.Text.Trim = strDBListServer Then Return
		' The server is remembered before the query, so a failed query is not retried until the
		' server text changes.
		strDBListServer = cmb1.Text.Trim
		' Cleared first so a failed query leaves an empty list rather than another server's
		' databases.
		cmb2.Items.Clear()
		Dim busy As New PointerBusy
		busy.SetPointer()
		Try
			Dim errorDescription As String = ""
			Dim databases() As String = GetSQLDatabaseList(strDBListServer, errorDescription)
			If databases IsNot Nothing Then cmb2.Items.AddRange(databases)
		Catch ex As Exception
			GeneralFuncs.LogEvent(ex, False)
		End Try
		' Reached whether or not the query fails, because the Try catches every exception.
		busy.RestorePointer()
	End Sub

	''' <summary>
	''' One handler for all five controls, so any change to a credential choice or to chkSameAuth
	''' re-applies the enabled states.
	''' </summary>
	Private Sub Authentication_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles radAuthSQLUser.CheckedChanged, radAuthWinUser.CheckedChanged, radAuthSQLDBA.CheckedChanged, radAuthWinDBA.CheckedChanged, chkSameAuth.CheckedChanged
		UpdateAuthenticationControls()
	End Sub

	''' <summary>
	''' A user ID and password are entered only for SQL Server Authentication; with chkSameAuth the
	''' DBA tab is off, as the DBA uses the user's method and credentials.
	''' </summary>
	Private Sub UpdateAuthenticationControls()
		' User ID and password are enabled only for SQL Server login.
		For Each userControl As Control In New Control() {txtAuthUIDUser, txtAuthPWDUser, lblAuthUIDUser, lblAuthPWDUser}
			userControl.Enabled = radAuthSQLUser.Checked
		Next
		For Each dbaControl As Control In New Control() {txtAuthUIDDBA, txtAuthPWDDBA, lblAuthUIDDBA, lblAuthPWDDBA}
			dbaControl.Enabled = radAuthSQLDBA.Checked
		Next
		' With chkSameAuth checked, both the DBA group and its tab are disabled.
		grpAuthDBA.Enabled = Not chkSameAuth.Checked
		tabAuthDBA.Enabled = Not chkSameAuth.Checked
	End Sub

#End Region

#Region " Step 3: an existing database "

	''' <summary>
	''' Asks DBClass whether the database exists and what it holds. An error is told in lblDetails
	''' and beside errorControl, and the wizard stays on step 2; a new database goes on to step 4.
	''' </summary>
	Private Sub CheckExistingDatabase(ByVal errorControl As Control)
		Dim busy As New PointerBusy
		busy.SetPointer()
		Dim errorText As String = ""
		Dim exists As Boolean
		Dim state As DatabaseStateType
		Try
			' When the database does not exist and no exception occurs, errorText stays "" and the
			' wizard goes on as for a new database.
			exists = theDBClass.DatabaseExists()
			If exists Then
				Dim populatedTable As Integer
				Dim errorDescription As String = ""
				' The wizard's assembly version is passed in, so the state can report a database
				' that needs a newer wizard. populatedTable is not read afterwards.
				state = theDBClass.DatabaseState(ApplicationNameType.SeltaZoDatabaseWizard, WizardVersion, populatedTable, errorDescription)
				Select Case state
					' Only these three states stop the wizard. Every other state, including
					' DatabaseInvalid, goes on to the Existing Database step.
					Case DatabaseStateType.DatabaseConnectionError, DatabaseStateType.DatabaseNotSet
						errorText = "The database could not be opened - " & errorDescription
					Case DatabaseStateType.ApplicationOutOfDate
						errorText = String.Format("The database {0} needs a newer version of this wizard than {1}.", theDBClass.DBName, WizardVersion)
				End Select
			End If
		Catch ex As Exception
			' Because errorText is tested before exists below, an exception wins even if exists
			' was already True.
			errorText = "The database could not be checked - " & ex.Message
		End Try
		busy.RestorePointer()

		If errorText <> "" Then
			ErrorProvider1.SetError(errorControl, errorText)
			lblDetails.Text = errorText
		ElseIf exists Then
			' GoToStep comes first because ShowStep sets no text for this step; the text set after
			' it would otherwise be left from step 2.
			GoToStep(WizardStep.ExistingDatabase)
			lblDetails.Text = String.Format("The database {0} already exists and {1}. Update it to this version, keeping its data, or overwrite it with a new database. It can be backed up first.", theDBClass.DBName, StateDescription(state))
			' For example, a DatabaseInvalid state disables and unchecks Update and checks
			' Overwrite. Any other state checks Update.
			radDBBakUpdate.Enabled = (state <> DatabaseStateType.DatabaseInvalid)
			radDBBakUpdate.Checked = radDBBakUpdate.Enabled
			radDBBakOverwrite.Checked = Not radDBBakUpdate.Enabled
		Else
			' For a new database the action goes back to NotSet and the backup box is emptied, so
			' a choice made earlier for an existing database is not carried into StartWork.
			theExistingDBAction = ExistingDBAction.NotSet
			txtDBBak.Text = ""
			GoToStep(WizardStep.Administrator)
		End If
	End Sub

	Private ReadOnly Property WizardVersion() As String
		Get
			' The four-part assembly version, as shown in error messages and passed to
			' DatabaseState.
			Return GetType(DatabaseWizard).Assembly.GetName().Version.ToString()
		End Get
	End Property

	Private Function StateDescription(ByVal state As DatabaseStateType) As String
		Dim version As String = ""
		' The version suffix is added when theDBClass reports a non-empty database version; an
		' empty database is described without it.
		If theDBClass.strDatabaseVersion <> "" Then version = " (version " & theDBClass.strDatabaseVersion & ")"
		Select Case state
			Case DatabaseStateType.DatabasePopulated
				Return "holds data" & version
			Case DatabaseStateType.DatabaseAlmostEmpty
				Return "holds only the default data" & version
			Case DatabaseStateType.DatabaseEmpty
				Return "is empty"
			Case DatabaseStateType.DatabaseOutOfDate
				Return "is of an older version" & version
			Case DatabaseStateType.DatabaseInvalid
				Return "is not a database of " & GeneralFuncs.ProductName & ", so it can only be overwritten"
			Case Else
				Return "is in an unknown state" & version
		End Select
	End Function

	''' <summary>
	''' The reason BackupDatabase would refuse the backup location, or "".
	''' </summary>
	Private Function BackupLocationError() As String
		' Only Access backups are checked, and only for a file that already exists. An empty
		' location is never an error, because it means no backup.
		Dim location As String = txtDBBak.Text.Trim
		If location <> "" AndAlso theDBClass.SelectedDBConnectionType = DBConnectionType.JetDB AndAlso IO.File.Exists(location) Then
			Return String.Format("The filename chosen for the backup is already in use - {0}", location)
		End If
		Return ""
	End Function

	Private Sub txtDBBak_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDBBak.Validated
		ErrorProvider1.SetError(txtDBBak, BackupLocationError())
	End Sub

	Private Sub btnDBBak_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDBBak.Click
		Dim theDialog As New SaveFileDialog
		' The overwrite prompt is off because an existing file is refused by BackupLocationError
		' instead.
		theDialog.OverwritePrompt = False
		theDialog.FileName = txtDBBak.Text
		If theDialog.ShowDialog(Me) = DialogResult.OK Then
			txtDBBak.Text = theDialog.FileName
			ErrorProvider1.SetError(txtDBBak, BackupLocationError())
		End If
	End Sub

#End Region

#Region " Step 4: the administrator "

	Private Sub txt3_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txt3.Validated
		' Checked only on the Administrator step, because on the Defaults step txt3 holds the SMTP
		' server, which may stay empty.
		If currentStep = WizardStep.Administrator Then FlagIfEmpty(txt3, "Enter the user name.")
	End Sub

#End Region

#Region " Step 6: the work "

	Private Delegate Sub WorkFinishedCallBack(ByVal result As String)

	''' <summary>
	''' Set on the UI thread by StartWork before the worker starts. DoWork clears it when the backup
	''' fails, which also stops any restore.
	''' </summary>
	Private strBackupLocation As String = ""

	''' <summary>
	''' Runs the work off the UI thread; the buttons wait until it is done.
	''' </summary>
	Private Sub StartWork()
		' Clears items from an earlier failed run, so a retry after Back starts with an empty
		' list.
		lbProgress.Items.Clear()
		strBackupLocation = ""
		' A new database has no backup, since its action is NotSet.
		If theExistingDBAction <> ExistingDBAction.NotSet Then strBackupLocation = txtDBBak.Text.Trim
		btnNext.Enabled = False
		btnBack.Enabled = False
		' Cancel is disabled too, so the form is not closed while the worker still uses it.
		' WorkFinished enables it again.
		btnCancel.Enabled = False
		Dim worker As New Threading.Thread(AddressOf DoWork)
		' A background thread does not keep the process running if the form's thread ends first.
		worker.IsBackground = True
		worker.Start()
	End Sub

	''' <summary>
	''' Backs up where a location was given, then creates or updates the database; where that
	''' fails after a backup, the backup is restored. On success the settings are saved.
	''' </summary>
	Private Sub DoWork()
		' These delegates go to theDBClass so it can add and update its own progress lines. Both
		' target methods move themselves to the UI thread through Invoke.
		Dim addItem As New AddProgressItemCallBack(AddressOf AddProgressItem)
		Dim updateItem As New UpdateProgressItemCallBack(AddressOf UpdateProgressItem)
		Dim result As String = ""
		Dim item As ProgressItem
		Try
			If strBackupLocation <> "" Then
				item = addItem("Backing up the database to " & strBackupLocation, ProgressItem.ProgressStatus.Working)
				result = theDBClass.BackupDatabase(strBackupLocation)
				' "$$$NOTSET$$$" keeps the item's text; only its status and icon change.
				updateItem(item, "$$$NOTSET$$$", StatusOf(result))
				' A failed backup leaves result non-empty, so creating or updating is skipped, and
				' no restore is attempted.
				If result <> "" Then strBackupLocation = ""
			End If
			If result = "" Then
				If theExistingDBAction = ExistingDBAction.Update Then
					item = addItem("Updating the database", ProgressItem.ProgressStatus.Working)
					result = theDBClass.UpdateDatabase(addItem, updateItem)
				Else
					item = addItem("Creating the database", ProgressItem.ProgressStatus.Working)
					result = theDBClass.CreateDatabase(addItem, updateItem, strFirstName, strLastName, strUserName, strWindowsDomain, strEmailDomain, strSMTPServer)
				End If
				updateItem(item, "$$$NOTSET$$$", StatusOf(result))
				' A restore runs only when a backup was made and the create or update failed.
				If result <> "" AndAlso strBackupLocation <> "" Then
					item = addItem("Restoring the database from the backup", ProgressItem.ProgressStatus.Working)
					Dim restoreResult As String = theDBClass.RestoreDatabase(strBackupLocation)
					updateItem(item, "$$$NOTSET$$$", StatusOf(restoreResult))
					' A failed restore is appended after a blank line to the original error, so
					' both messages are shown.
					If restoreResult <> "" Then result &= Environment.NewLine & Environment.NewLine & restoreResult
				End If
			End If
			' Settings are saved only after the whole run succeeded, so a failed setup leaves the
			' settings file as it was.
			If result = "" Then
				item = addItem("Saving the settings", ProgressItem.ProgressStatus.Working)
				result = SaveSettings()
				updateItem(item, "$$$NOTSET$$$", StatusOf(result))
			End If
		Catch ex As Exception
			GeneralFuncs.LogEvent(ex, False)
			result = ex.Message
		End Try
		' BeginInvoke hands the result to the UI thread without making the worker wait.
		Me.BeginInvoke(New WorkFinishedCallBack(AddressOf WorkFinished), New Object() {result})
	End Sub

	Private Function StatusOf(ByVal result As String) As ProgressItem.ProgressStatus
		If result = "" Then Return ProgressItem.ProgressStatus.Success
		Return ProgressItem.ProgressStatus.Failure
	End Function

	''' <summary>
	''' On success, GoToStep pushes Progress, but Finish hides Back. On failure, Next stays disabled
	''' and only Back or Cancel is offered.
	''' </summary>
	Private Sub WorkFinished(ByVal result As String)
		btnCancel.Enabled = True
		If result = "" Then
			GoToStep(WizardStep.Finish)
		Else
			lblDetails.Text = "The database could not be set up - " & result
			btnBack.Enabled = True
			ModelessMessageBox.Show(result, GeneralFuncs.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
		End If
	End Sub

	Private Function AddProgressItem(ByVal [text] As String, ByVal [success] As ProgressItem.ProgressStatus) As ProgressItem
		If lbProgress.InvokeRequired Then
			' Invoke runs this method again on the UI thread and waits for it, so the caller still
			' receives the new item.
			Return CType(lbProgress.Invoke(New AddProgressItemCallBack(AddressOf AddProgressItem), New Object() {[text], [success]}), ProgressItem)
		End If
		Dim item As New ProgressItem
		item.theText = [text]
		item.theSuccess = [success]
		' The status's numeric value indexes ImageList1, so its images must be in the enum's
		' order.
		item.theImage = ImageList1.Images(CInt([success]))
		lbProgress.Items.Add(item)
		' Scrolls so the newest line stays in view.
		lbProgress.TopIndex = lbProgress.Items.Count - 1
		Return item
	End Function

	''' <summary>
	''' The text "$$$NOTSET$$$" keeps the item's text.
	''' </summary>
	Private Sub UpdateProgressItem(ByVal theProgressItem As ProgressItem, ByVal [text] As String, ByVal [success] As ProgressItem.ProgressStatus)
		If lbProgress.InvokeRequired Then
			lbProgress.Invoke(New UpdateProgressItemCallBack(AddressOf UpdateProgressItem), New Object() {theProgressItem, [text], [success]})
			Return
		End If
		If [text] <> "$$$NOTSET$$$" Then theProgressItem.theText = [text]
		theProgressItem.theSuccess = [success]
		theProgressItem.theImage = ImageList1.Images(CInt([success]))
		' The item is changed in place, which the list box does not notice, so it is repainted
		' explicitly.
		lbProgress.Invalidate()
	End Sub

	Private Sub lbProgress_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles lbProgress.DrawItem
		' The event can come with index -1, for example for an empty list, so such indexes are
		' skipped.
		If e.Index < 0 OrElse e.Index >= lbProgress.Items.Count Then Return
		e.DrawBackground()
		Dim item As ProgressItem = CType(lbProgress.Items(e.Index), ProgressItem)
		If item.theImage IsNot Nothing Then e.Graphics.DrawImage(item.theImage, e.Bounds.Left + 1, e.Bounds.Top + 1, ImageList1.ImageSize.Width, ImageList1.ImageSize.Height)
		Dim textBrush As New SolidBrush(e.ForeColor)
		' Text starts six pixels past the icon and is centred vertically. For example, an 18-pixel
		' row with a 13-pixel font starts the text (18-13)\2 = 2 pixels down.
		e.Graphics.DrawString(item.theText, e.Font, textBrush, e.Bounds.Left + ImageList1.ImageSize.Width + 6, e.Bounds.Top + (e.Bounds.Height - e.Font.Height) \ 2)
		textBrush.Dispose()
	End Sub

#End Region

#Region " Step 7: finish "

	Private Sub btnInstallBOS_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnInstallBOS.Click
		StartSetup("BOSSetup.exe")
	End Sub

	Private Sub btnInstallClient_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnInstallClient.Click
		StartSetup("ClientSetup.exe")
	End Sub

	''' <summary>
	''' Starts an application's setup program, which ships beside the wizard.
	''' </summary>
	Private Sub StartSetup(ByVal setupFileName As String)
		' The setup programs are looked up only in the wizard's own folder.
		Dim setupPath As String = IO.Path.Combine(ProgramFolder, setupFileName)
		If Not IO.File.Exists(setupPath) Then
			MessageBox.Show("The setup program was not found - " & setupPath, GeneralFuncs.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
			Return
		End If
		Dim startInfo As New ProcessStartInfo(setupPath)
		startInfo.WorkingDirectory = ProgramFolder
		' The program is started directly, with the wizard's folder as its working directory, and
		' the wizard does not wait for it.
		startInfo.UseShellExecute = False
		Process.Start(startInfo)
	End Sub

#End Region

End Class
