Partial Public Class DatabaseWizard
	Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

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

#End Region

End Class
