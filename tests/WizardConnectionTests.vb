Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Steps 1 and 2 of the wizard and the connection it saves.
''' </summary>
Public Class WizardConnectionTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test and disposes it afterwards, so every test ends
    ''' with no settings file; OpenWizard also deletes the file unless it is asked to keep it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(SettingsFile)
    End Sub

    <Fact>
    Public Sub AccessFileAndPasswordGoToDBClass()
        ' TempFile puts the name in a new, empty folder, so the database file does not exist yet.
        Dim fileName As String = TempFile("new.mdb")
        Using wizard As DatabaseWizard = OpenWizard()
            ' ChooseAccess clicks Next twice, so the asserts below see the wizard after it has
            ' accepted step 2a.
            ChooseAccess(wizard, fileName, "secret")
            Assert.Equal(DBConnectionType.JetDB, wizard.theDBClass.SelectedDBConnectionType)
            Assert.Equal(fileName, wizard.theDBClass.JetDBPath)
            Assert.Equal("secret", wizard.theDBClass.JetDBPassword)
            ' For an Access connection the database name is the full file path.
            Assert.Equal(fileName, wizard.theDBClass.DBName)
            ' No such file yet: the wizard goes on to the administrator of the new database.
            Assert.True(wizard.txt3.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub SQLServerAuthenticationGoesIntoTheConnectionString()
        Using wizard As DatabaseWizard = OpenWizard()
            ' Only the connection string is checked, so the database does not have to exist.
            ChooseSQLServer(wizard, "127.0.0.1", "WizardNoSuchDB", "wizarduser", "wizardpw")
            Assert.Equal(DBConnectionType.MSSqlDB, wizard.theDBClass.SelectedDBConnectionType)
            ' Contains rather than Equal, so the connection string may carry other parts before or
            ' after these.
            Assert.Contains("Data Source=127.0.0.1;Initial Catalog=WizardNoSuchDB;User Id=wizarduser;Password=wizardpw;", wizard.theDBClass.ConnectionString)
        End Using
    End Sub

    <Fact>
    Public Sub EmptyFieldsAreFlaggedAndTheWizardStays()
        Using wizard As DatabaseWizard = OpenWizard()
            ' With both fields empty, Next must not leave step 2a; btn1 still being visible shows
            ' the wizard stayed there.
            ChooseAccess(wizard, "", "")
            Assert.True(wizard.btn1.Visible)
            Assert.NotEqual("", wizard.ErrorProvider1.GetError(wizard.txt1))
            ' Back returns to step 1, so ChooseSQLServer can select rad2 and go to step 2b.
            wizard.btnBack.PerformClick()
            ChooseSQLServer(wizard, "127.0.0.1", "", "", "")
            Assert.True(wizard.grpAuth.Visible)
            Assert.NotEqual("", wizard.ErrorProvider1.GetError(wizard.cmb2))
            Assert.NotEqual("", wizard.ErrorProvider1.GetError(wizard.txtAuthUIDUser))
            ' The server is filled in and has no error, so only the empty fields are flagged.
            Assert.Equal("", wizard.ErrorProvider1.GetError(wizard.cmb1))
        End Using
    End Sub

    <Fact>
    Public Sub SavedConnectionFillsTheNextStartWithPasswordsEncrypted()
        Dim fileName As String = TempFile("saved.mdb")
        Using wizard As DatabaseWizard = OpenWizard()
            ChooseAccess(wizard, fileName, "topsecret")
            ' SaveSettings returns an empty string when it succeeds.
            Assert.Equal("", wizard.SaveSettings())
        End Using
        Assert.DoesNotContain("topsecret", File.ReadAllText(SettingsFile))
        ' True keeps the file just written, so the new wizard starts from the saved connection.
        Using wizard As DatabaseWizard = OpenWizard(True)
            Assert.True(wizard.rad1.Checked)
            ClickNext(wizard)
            Assert.Equal(fileName, wizard.txt1.Text)
            Assert.Equal("topsecret", wizard.txt2.Text)
        End Using
    End Sub

    <Fact>
    Public Sub UndecryptablePasswordIsDroppedAndLogged()
        ' The password value is not in encrypted form, so decrypting it at start has to fail; the
        ' connection type value leads Next to the Access page, as the asserts below show.
        File.WriteAllText(SettingsFile, "<?xml version=""1.0"" encoding=""UTF-8""?><ApplicationSettings><Section Name=""Database"">" & _
            "<Key Name=""SelectedDBConnectionType"" Value=""1"" /><Key Name=""JetDBPath"" Value=""/tmp/x.mdb"" /><Key Name=""JetDBPassword"" Value=""not encrypted"" />" & _
            "</Section></ApplicationSettings>")
        ' The log sits beside the program's assembly; deleting it first means the check below sees
        ' only this run.
        Dim logFile As String = GetType(DatabaseWizard).Assembly.Location & ".log"
        File.Delete(logFile)
        Using wizard As DatabaseWizard = OpenWizard(True)
            ClickNext(wizard)
            Assert.Equal("/tmp/x.mdb", wizard.txt1.Text)
            Assert.Equal("", wizard.txt2.Text)
        End Using
        ' The failed key is removed from the settings file, not just ignored.
        Assert.DoesNotContain("JetDBPassword", File.ReadAllText(SettingsFile))
        Assert.Contains("could not be decrypted", File.ReadAllText(logFile))
    End Sub

End Class
