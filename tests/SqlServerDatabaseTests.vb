Imports System.IO

''' <summary>
''' DBClass's SQL Server branch, on the SQL Server stand-in (PostgreSQL behind it), with SQL Server
''' Authentication as the login "wizard".
''' </summary>
Public Class SqlServerDatabaseTests

    Friend Shared Function SqlDB(ByVal database As String, Optional ByVal password As String = "wizard") As DBClass
        Dim db As New DBClass
        db.SelectedDBConnectionType = DBConnectionType.MSSqlDB
        db.MSSqlServer = "127.0.0.1"
        db.MSSqlDatabase = database
        db.MSSQLAuthenticationDBASameAsUser = True
        For Each authentication As String In New String() {"User", "DBA"}
            GetType(DBClass).GetField("MSSQLAuthentication" & authentication, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(db, MSSQLAuthenticationType.SQLServer)
        Next
        db.MSSQLUserIDUser = "wizard"
        db.MSSQLUserIDDBA = "wizard"
        db.MSSQLPasswordUser = password
        db.MSSQLPasswordDBA = password
        Return db
    End Function

    Friend Shared Function NewName() As String
        Return "WizardTest" & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    <Fact>
    Public Sub CreateDatabaseIsAlmostEmptyUntilWorkIsRecorded()
        Dim db As DBClass = SqlDB(NewName())
        Assert.False(db.DatabaseExists())
        Assert.Equal("", db.CreateDatabase(AddItem, UpdateItem, "Ada", "Admin", "ADA", "DOMAIN", "example.org", "smtp.example.org"))
        Assert.True(db.DatabaseExists())
        Assert.Equal(DatabaseStateType.DatabaseAlmostEmpty, State(db))
        Assert.Equal("1.4.6", db.DatabaseVersion)
        Execute(db, "INSERT INTO tableTask (TaskName, StartDate, Active) VALUES ('Task one', '1/1/2020 00:00', 1)")
        Execute(db, "INSERT INTO tableWorkItem (Person_ID, Task_ID, StartDateTime, EndDateTime, UTCOffset) VALUES (1, 1, '1/2/2020 09:00', '1/2/2020 10:00', 0)")
        Assert.Equal(DatabaseStateType.DatabasePopulated, State(db))
        Assert.Equal("", db.SQLDropDatabase())
        Assert.False(db.DatabaseExists())
    End Sub

    <Fact>
    Public Sub RestoreBringsTheBackedUpRowsBack()
        Dim db As DBClass = SqlDB(NewName())
        Assert.Equal("", db.CreateDatabase(AddItem, UpdateItem, "Ada", "Admin", "ADA", "DOMAIN", "example.org", "smtp.example.org"))
        Dim backup As String = TempFile("sqlserver")
        Assert.Equal("", db.BackupDatabase(backup))
        Assert.True(File.Exists(backup & ".BAK"))
        Execute(db, "UPDATE tableSettings SET SMTPServer = 'changed.example.org'")
        Assert.Equal("", db.RestoreDatabase(backup))
        Assert.Equal("smtp.example.org", Query(db, "SELECT SMTPServer FROM tableSettings").Rows(0)(0))
        Assert.Equal("", db.SQLDropDatabase())
    End Sub

    <Fact>
    Public Sub UpdateMovesAccountCodesIntoCategoryOne()
        Dim db As DBClass = SqlDB(NewName())
        CreateVersion1_4_5(db)
        Assert.Equal(DatabaseStateType.DatabaseOutOfDate, State(db))
        Assert.Equal("", db.UpdateDatabase(AddItem, UpdateItem))
        Assert.Equal(DatabaseStateType.DatabasePopulated, State(db))
        Assert.Equal("1.4.6", db.DatabaseVersion)
        Dim category As DataTable = Query(db, "SELECT Cat_ID, ShortName FROM tableCat1 WHERE Cat_ID > 0")
        Assert.Equal(1, category.Rows.Count)
        Assert.Equal("AC7", category.Rows(0)("ShortName"))
        Dim link As DataTable = Query(db, "SELECT tableTask.TaskName, tableTaskCat1.Cat_ID FROM tableTask INNER JOIN tableTaskCat1 ON tableTask.Task_ID = tableTaskCat1.Task_ID")
        Assert.Equal("Task one", link.Rows(0)(0))
        Assert.Equal(1, Convert.ToInt32(link.Rows(0)(1)))
        Assert.Throws(Of Exception)(Function() Query(db, "SELECT count(*) FROM tableAccountCodes"))
        Assert.Equal("", db.SQLDropDatabase())
    End Sub

    <Fact>
    Public Sub WrongPasswordIsAConnectionErrorWithTheServersMessage()
        Dim errorDescription As String = ""
        Assert.Equal(DatabaseStateType.DatabaseConnectionError, State(SqlDB("master", "wrong"), errorDescription))
        Assert.Contains("password authentication failed", errorDescription)
    End Sub

End Class
