Partial Public Class DatabaseWizard
	Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

	End Sub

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

End Class
