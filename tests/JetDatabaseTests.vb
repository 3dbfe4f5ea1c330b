Imports System.IO

''' <summary>
''' DBClass's Access (Jet) branch, on the Jet stand-in, with a file in a temporary folder.
''' </summary>
Public Class JetDatabaseTests

    <Fact>
    Public Sub CreateDatabaseMakesAnAlmostEmptyFileThatOnlyItsPasswordOpens()
        Dim fileName As String = TempFile("created.mdb")
        Dim db As DBClass = JetDB(fileName, "pw")
        CreateNew(db)
        Assert.True(File.Exists(fileName))
        Assert.Equal(DatabaseStateType.DatabaseAlmostEmpty, State(db))
        Assert.Equal("1.4.6", db.DatabaseVersion)
        Dim categories As DataTable = Query(db, "SELECT Cat_ID, ShortName FROM tableCat1 ORDER BY Cat_ID")
        Assert.Equal(2, categories.Rows.Count)
        ' A new database holds just the two fixed categories, -1 and 0, in tableCat1, ordered by
        ' Cat_ID here.
        Assert.Equal(-1, Convert.ToInt32(categories.Rows(0)(0)))
        Assert.Equal("##INHERITED##", categories.Rows(0)(1))
        Assert.Equal(0, Convert.ToInt32(categories.Rows(1)(0)))
        Assert.Equal("##NONE##", categories.Rows(1)(1))

        Dim errorDescription As String = ""
        ' Both a wrong password and no password fail as a connection error; State hands back the
        ' error text through its ByRef argument.
        Assert.Equal(DatabaseStateType.DatabaseConnectionError, State(JetDB(fileName, "wrong"), errorDescription))
        Assert.Contains("Not a valid password", errorDescription)
        Assert.Equal(DatabaseStateType.DatabaseConnectionError, State(JetDB(fileName)))
    End Sub

    <Fact>
    Public Sub DatabaseCreatedWithNoPasswordSetOpensWithoutOne()
        Dim fileName As String = TempFile("nopassword.mdb")
        Dim db As New DBClass
        db.SelectedDBConnectionType = DBConnectionType.JetDB
        db.JetDBPath = fileName
        CreateNew(db)
        Assert.Equal(DatabaseStateType.DatabaseAlmostEmpty, State(JetDB(fileName)))
    End Sub

    <Fact>
    Public Sub OnlyTheWizardNeedsAVersionAsNewAsTheDatabase()
        Dim db As DBClass = JetDB(TempFile("versions.mdb"))
        CreateNew(db)
        Dim populatedTable As Integer
        ' A wizard at 1.4.5 sees the 1.4.6 database as newer than itself, while a client at the
        ' same version still opens it, so only the wizard needs the newer version.
        Assert.Equal(DatabaseStateType.ApplicationOutOfDate, db.DatabaseState(ApplicationNameType.SeltaZoDatabaseWizard, "1.4.5", populatedTable, ""))
        Assert.Equal(DatabaseStateType.DatabaseAlmostEmpty, db.DatabaseState(ApplicationNameType.SeltaZoClient, "1.4.5", populatedTable, ""))
    End Sub

    <Fact>
    Public Sub BackupRestoreAndDrop()
        Dim fileName As String = TempFile("backedup.mdb")
        Dim db As DBClass = JetDB(fileName)
        CreateNew(db)
        Dim backup As String = fileName & ".bak"
        ' An existing file at the backup path makes BackupDatabase refuse with an in-use message;
        ' the backup only succeeds once that file is deleted.
        File.WriteAllText(backup, "in use")
        Assert.Contains("already in use", db.BackupDatabase(backup))
        File.Delete(backup)
        Assert.Equal("", db.BackupDatabase(backup))

        ' The change made after the backup must vanish on restore, bringing back the value
        ' CreateNew wrote.
        Execute(db, "UPDATE tableSettings SET SMTPServer = 'changed.example.org'")
        Assert.Equal("", db.RestoreDatabase(backup))
        Assert.Equal("smtp.example.org", Query(db, "SELECT SMTPServer FROM tableSettings").Rows(0)(0))

        Assert.Equal("", db.SQLDropDatabase())
        ' For Jet, dropping the database deletes its file.
        Assert.False(File.Exists(fileName))
    End Sub

    <Fact>
    Public Sub UpdateMovesAccountCodesIntoCategoryOne()
        Dim db As DBClass = JetDB(TempFile("old.mdb"))
        CreateVersion1_4_5(db)
        ' The 1.4.5 schema reads as out of date for the wizard before UpdateDatabase brings it to
        ' 1.4.6.
        Assert.Equal(DatabaseStateType.DatabaseOutOfDate, State(db))
        Assert.Equal("", db.UpdateDatabase(AddItem, UpdateItem))
        AssertAccountCodesMoved(db)
    End Sub

End Class
