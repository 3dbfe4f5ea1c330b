Imports System.IO

''' <summary>
''' Step 7 of the wizard: the setups of the applications, and Finish.
''' </summary>
Public Class WizardFinishTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(SettingsFile)
    End Sub

    <Fact>
    Public Sub InstallClientStartsTheSetupBesideTheWizardAndFinishCloses()
        Dim fileName As String = TempFile("current.mdb")
        ' The database is created at the current version, so after ChooseAccess a single Next
        ' starts the work of step 6.
        CreateNew(JetDB(fileName))
        ' The setup writes this report into the program folder; deleting it first lets the test
        ' tell that the setup ran now.
        Dim report As String = Path.Combine(ProgramFolder, "ClientSetup.log")
        File.Delete(report)
        ' There is no Using block because Finish closes and disposes the form.
        Dim wizard As DatabaseWizard = OpenWizard()
        ChooseAccess(wizard, fileName, "")
        ClickNext(wizard)
        Assert.True(WaitForWork(wizard))
        Assert.Equal("Finish", wizard.btnNext.Text)
        Assert.False(wizard.btnBack.Visible)
        wizard.btnInstallClient.PerformClick()
        ' The wizard does not wait for the setup, so the test polls for its report for up to 30
        ' seconds.
        Dim deadline As DateTime = DateTime.Now.AddSeconds(30)
        While Not File.Exists(report) AndAlso DateTime.Now < deadline
            Threading.Thread.Sleep(100)
        End While
        Assert.Contains("ClientSetup ran", File.ReadAllText(report))
        ClickNext(wizard)
        Assert.True(wizard.IsDisposed)
    End Sub

End Class
