Imports System.IO

''' <summary>
''' DBClass's SQL Server branch, on the SQL Server stand-in (PostgreSQL behind it), with SQL Server
''' Authentication as the login "wizard".
''' </summary>
Public Class SqlServerDatabaseTests

    <Fact>
    Public Sub CreateDatabaseIsAlmostEmptyUntilWorkIsRecorded()
        ' A fresh random name means the database cannot exist yet, so DatabaseExists starts out
        ' False.
        Dim db As DBClass = SqlDB(NewDatabaseName())
        Assert.False(db.DatabaseExists())
        CreateNew(db)
        Assert.True(db.DatabaseExists())
        Assert.Equal(DatabaseStateType.DatabaseAlmostEmpty, State(db))
        Assert.Equal("1.4.6", db.DatabaseVersion)
        Execute(db, "INSERT INTO tableTask (TaskName, StartDate, Active) VALUES ('Task one', '1/1/2020 00:00', 1)")
        ' One recorded work item, for person 1 on the task just inserted, turns the almost empty
        ' database into a populated one.
        Execute(db, "INSERT INTO tableWorkItem (Person_ID, Task_ID, StartDateTime, EndDateTime, UTCOffset) VALUES (1, 1, '1/2/2020 09:00', '1/2/2020 10:00', 0)")
        Assert.Equal(DatabaseStateType.DatabasePopulated, State(db))
        Assert.Equal("", db.SQLDropDatabase())
        Assert.False(db.DatabaseExists())
    End Sub

    <Fact>
    Public Sub RestoreBringsTheBackedUpRowsBack()
        Dim db As DBClass = SqlDB(NewDatabaseName())
        CreateNew(db)
        Dim backup As String = TempFile("sqlserver")
        Assert.Equal("", db.BackupDatabase(backup))
        ' The backup lands at the given path with .BAK appended.
        Assert.True(File.Exists(backup & ".BAK"))
        Execute(db, "UPDATE tableSettings SET SMTPServer = 'changed.example.org'")
        Assert.Equal("", db.RestoreDatabase(backup))
        Assert.Equal("smtp.example.org", Query(db, "SELECT SMTPServer FROM tableSettings").Rows(0)(0))
        Assert.Equal("", db.SQLDropDatabase())
    End Sub

    <Fact>
    Public Sub UpdateMovesAccountCodesIntoCategoryOne()
        Dim db As DBClass = SqlDB(NewDatabaseName())
        CreateVersion1_4_5(db)
        Assert.Equal(DatabaseStateType.DatabaseOutOfDate, State(db))
        Assert.Equal("", db.UpdateDatabase(AddItem, UpdateItem))
        AssertAccountCodesMoved(db)
        Assert.Equal("", db.SQLDropDatabase())
    End Sub

    <Fact>
    Public Sub RecreateTableKeepsTheIdsOfAnIdentityTable()
        Dim db As DBClass = SqlDB(NewDatabaseName())
        Assert.Equal("", db.SQLCreateDatabase(AddItem, UpdateItem, True))
        Const columns As String = "[Sample_ID] int IDENTITY(1,1) NOT NULL, [SampleName] nvarchar (50) NULL"
        Execute(db, "CREATE TABLE tableExample (" & columns & ")")
        Execute(db, "INSERT INTO tableExample (SampleName) VALUES ('one')")
        Execute(db, "INSERT INTO tableExample (SampleName) VALUES ('two')")
        ' Deleting row 1 leaves only ID 2. After RecreateTable rebuilds the table, that row must
        ' still have ID 2 rather than being renumbered to 1.
        Execute(db, "DELETE FROM tableExample WHERE Sample_ID = 1")
        Assert.Equal("", CallPrivate(db, "RecreateTable", New Object() {"tableExample", True, columns}))
        Dim rows As DataTable = Query(db, "SELECT Sample_ID, SampleName FROM tableExample")
        Assert.Equal(1, rows.Rows.Count)
        Assert.Equal(2, Convert.ToInt32(rows.Rows(0)(0)))
        Assert.Equal("", db.SQLDropDatabase())
    End Sub

    <Fact>
    Public Sub SameAuthenticationForTheDBAUsesTheUsersLogin()
        Dim db As New DBClass
        db.SelectedDBConnectionType = DBConnectionType.MSSqlDB
        db.MSSqlServer = "127.0.0.1"
        db.MSSqlDatabase = NewDatabaseName()
        db.MSSQLAuthenticationUser = MSSQLAuthenticationType.SQLServer
        db.MSSQLUserIDUser = "wizard"
        db.MSSQLPasswordUser = "wizard"
        ' No DBA login or password is set here, so DatabaseExists can only connect with the user's
        ' login, and it reports the new name missing.
        Assert.False(db.DatabaseExists())
    End Sub

    <Fact>
    Public Sub WrongPasswordIsAConnectionErrorWithTheServersMessage()
        Dim errorDescription As String = ""
        Assert.Equal(DatabaseStateType.DatabaseConnectionError, State(SqlDB("master", "wrong"), errorDescription))
        Assert.Contains("password authentication failed", errorDescription)
    End Sub

End Class
