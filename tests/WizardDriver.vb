Imports System.IO
Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Opens the wizard as the program does and drives it through its own buttons.
''' </summary>
Friend Module WizardDriver

    Friend ReadOnly Property ProgramFolder() As String
        Get
            Return Path.GetDirectoryName(GetType(DatabaseWizard).Assembly.Location)
        End Get
    End Property

    Friend ReadOnly Property SettingsFile() As String
        Get
            Return Path.Combine(ProgramFolder, GeneralFuncs.ProductName & ".xml")
        End Get
    End Property

    Friend Function OpenWizard(Optional ByVal keepSettings As Boolean = False) As DatabaseWizard
        If Not keepSettings Then File.Delete(SettingsFile)
        Dim wizard As New DatabaseWizard
        wizard.Show()
        Application.DoEvents()
        Return wizard
    End Function

    Friend Sub ClickNext(ByVal wizard As DatabaseWizard)
        wizard.btnNext.PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Step 1 and step 2a: an Access file.
    ''' </summary>
    Friend Sub ChooseAccess(ByVal wizard As DatabaseWizard, ByVal fileName As String, ByVal password As String)
        wizard.rad1.Checked = True
        ClickNext(wizard)
        wizard.txt1.Text = fileName
        wizard.txt2.Text = password
        ClickNext(wizard)
    End Sub

    ''' <summary>
    ''' Step 1 and step 2b: a SQL Server database with SQL Server Authentication.
    ''' </summary>
    Friend Sub ChooseSQLServer(ByVal wizard As DatabaseWizard, ByVal server As String, ByVal database As String, ByVal user As String, ByVal password As String)
        wizard.rad2.Checked = True
        ClickNext(wizard)
        wizard.cmb1.Text = server
        wizard.cmb2.Text = database
        wizard.radAuthSQLUser.Checked = True
        wizard.txtAuthUIDUser.Text = user
        wizard.txtAuthPWDUser.Text = password
        ClickNext(wizard)
    End Sub

    ''' <summary>
    ''' Waits while the work of step 6 runs; True where the wizard went on to step 7.
    ''' </summary>
    Friend Function WaitForWork(ByVal wizard As DatabaseWizard) As Boolean
        Dim deadline As DateTime = DateTime.Now.AddMinutes(2)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop Until wizard.lblDetails.Text <> "The database is being set up." OrElse DateTime.Now > deadline
        Application.DoEvents()
        Return wizard.btnInstallBOS.Visible
    End Function

    ''' <summary>
    ''' Closes the message box that ModelessMessageBox opened on its own thread, and gives its text.
    ''' </summary>
    Friend Function CloseMessageBox() As String
        Dim deadline As DateTime = DateTime.Now.AddSeconds(20)
        Do
            For Each openForm As Form In Application.OpenForms
                If openForm.GetType.Name.Contains("MessageBox") Then
                    Dim shown As Form = openForm
                    Dim text As String = ""
                    shown.Invoke(New MethodInvoker(Sub()
                                                       text = shown.Text
                                                       shown.Close()
                                                   End Sub))
                    Return text
                End If
            Next
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop Until DateTime.Now > deadline
        Return Nothing
    End Function

    Friend Function TempFile(ByVal name As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "wizardtests-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Return Path.Combine(folder, name)
    End Function

End Module
