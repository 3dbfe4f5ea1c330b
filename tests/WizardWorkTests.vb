Imports System.IO

''' <summary>
''' Steps 3 to 6 of the wizard, driven through its buttons, on the Jet and SQL Server stand-ins.
''' </summary>
Public Class WizardWorkTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(SettingsFile)
    End Sub

    ''' <summary>
    ''' A row in tableTask makes the database count as populated, so the wizard asks whether to
    ''' update or overwrite it.
    ''' </summary>
    Private Shared Sub CreateWithTask(ByVal db As DBClass)
        CreateNew(db)
        Execute(db, "INSERT INTO tableTask (TaskName, StartDate, Active) VALUES ('Old task', '1/1/2020 00:00', 1)")
    End Sub

    <Fact>
    Public Sub NewAccessDatabaseIsCreatedAndSaved()
        Dim fileName As String = TempFile("wizard.mdb")
        Using wizard As DatabaseWizard = OpenWizard()
            ChooseAccess(wizard, fileName, "")
            Assert.True(wizard.txt3.Visible)
            wizard.txt1.Text = "Grace"
            wizard.txt2.Text = "Hopper"
            wizard.txt3.Text = "GRACE"
            ' The administrator's details go into txt1 to txt3, which the next page reuses.
            ClickNext(wizard)
            ' On the next page txt2 starts filled with a default domain.
            Assert.Equal("contactdomain.example", wizard.txt2.Text)
            ClickNext(wizard)
            Assert.True(WaitForWork(wizard))
            Assert.True(wizard.lbProgress.Items.Count > 0)
        End Using
        ' After the work, the new database holds only what setup put in, which reads as
        ' DatabaseAlmostEmpty.
        Assert.Equal(DatabaseStateType.DatabaseAlmostEmpty, State(JetDB(fileName)))
        Assert.Contains(fileName, File.ReadAllText(SettingsFile))
    End Sub

    <Fact>
    Public Sub OldSQLServerDatabaseIsBackedUpAndUpdated()
        ' A fresh database name keeps this run apart from databases left by earlier runs.
        Dim name As String = NewDatabaseName()
        Dim db As DBClass = SqlDB(name)
        ' An older database version makes the wizard show step 3 with updating after a backup
        ' already chosen.
        CreateVersion1_4_5(db)
        Dim backup As String = TempFile("old")
        Using wizard As DatabaseWizard = OpenWizard()
            ChooseSQLServer(wizard, "127.0.0.1", name, "wizard", "wizard")
            Assert.True(wizard.pnlStep301.Visible)
            Assert.True(wizard.radDBBakUpdate.Checked)
            ' The path is given without an extension, and the backup gets ".BAK" added, as checked
            ' below.
            wizard.txtDBBak.Text = backup
            ClickNext(wizard)
            Assert.True(WaitForWork(wizard))
        End Using
        Assert.True(File.Exists(backup & ".BAK"))
        db = SqlDB(name)
        Assert.Equal("1.4.6", db.DatabaseVersion)
        ' The update keeps existing rows; the task created by CreateVersion1_4_5 is still there.
        Assert.Equal("Task one", Query(db, "SELECT TaskName FROM tableTask").Rows(0)(0))
        ' Dropping the database tidies the server; an empty string means the drop worked.
        Assert.Equal("", db.SQLDropDatabase())
    End Sub

    <Fact>
    Public Sub OverwriteReplacesAPopulatedDatabase()
        Dim fileName As String = TempFile("populated.mdb")
        CreateWithTask(JetDB(fileName))
        Using wizard As DatabaseWizard = OpenWizard()
            ChooseAccess(wizard, fileName, "")
            Assert.True(wizard.pnlStep301.Visible)
            wizard.radDBBakOverwrite.Checked = True
            ' Overwrite leads to the administrator page, then one more page, and the third Next
            ' starts the work.
            ClickNext(wizard)
            wizard.txt3.Text = "GRACE"
            ClickNext(wizard)
            ClickNext(wizard)
            Assert.True(WaitForWork(wizard))
        End Using
        Dim db As DBClass = JetDB(fileName)
        ' The old task is gone, and the only person left is the new administrator.
        Assert.Equal(0, Query(db, "SELECT * FROM tableTask").Rows.Count)
        Assert.Equal("GRACE", Query(db, "SELECT UserName FROM tablePerson").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub FailedUpdateRestoresTheBackup()
        Dim fileName As String = TempFile("mislabelled.mdb")
        Dim db As DBClass = JetDB(fileName)
        CreateWithTask(db)
        ' The schema is current but the label says 1.4.5, so the update steps run against tables
        ' that do not match, and the update fails.
        Execute(db, "UPDATE tableVersion SET DatabaseVersion = '1.4.5'")
        Dim backup As String = fileName & ".backup"
        Using wizard As DatabaseWizard = OpenWizard()
            ChooseAccess(wizard, fileName, "")
            wizard.txtDBBak.Text = backup
            ClickNext(wizard)
            ' False means the wizard did not reach step 7.
            Assert.False(WaitForWork(wizard))
            ' The error box runs on its own thread; CloseMessageBox returns its caption, which is
            ' the product name.
            Assert.Equal(GeneralFuncs.ProductName, CloseMessageBox())
            Assert.True(wizard.lbProgress.Visible)
            Assert.True(wizard.btnBack.Enabled)
        End Using
        ' Byte for byte equal to the backup shows the database was restored after the failure.
        Assert.Equal(File.ReadAllBytes(backup), File.ReadAllBytes(fileName))
        ' After a failed run no connection is saved.
        Assert.False(File.Exists(SettingsFile))
    End Sub

    <Fact>
    Public Sub BackupLocationAndUserNameAreFlaggedWhenLeft()
        Dim fileName As String = TempFile("flagged.mdb")
        CreateWithTask(JetDB(fileName))
        Using wizard As DatabaseWizard = OpenWizard()
            ChooseAccess(wizard, fileName, "")
            wizard.txtDBBak.Text = fileName
            ' ValidateChildren runs the controls' Validating handlers without moving focus, which
            ' is what sets the ErrorProvider messages.
            wizard.ValidateChildren()
            Assert.Contains("already in use", wizard.ErrorProvider1.GetError(wizard.txtDBBak))
            wizard.txtDBBak.Text = fileName & ".new"
            wizard.ValidateChildren()
            Assert.Equal("", wizard.ErrorProvider1.GetError(wizard.txtDBBak))

            wizard.radDBBakOverwrite.Checked = True
            ClickNext(wizard)
            wizard.txt3.Text = ""
            wizard.ValidateChildren()
            Assert.NotEqual("", wizard.ErrorProvider1.GetError(wizard.txt3))
            wizard.txt3.Text = "GRACE"
            wizard.ValidateChildren()
            Assert.Equal("", wizard.ErrorProvider1.GetError(wizard.txt3))
        End Using
    End Sub

End Class
