Imports System.Reflection

''' <summary>
''' Reaches DBClass's own private query and create methods, so that tests read and change a
''' database the way DBClass does.
''' </summary>
Friend Module DBClassAccess

    ''' <summary>
    ''' CreateDatabase and UpdateDatabase report progress through these. NewProgressItem builds an
    ''' item holding the text and status, and SetProgressItem records only the new status, leaving
    ''' the item's text as it was.
    ''' </summary>
    Friend ReadOnly AddItem As New AddProgressItemCallBack(AddressOf NewProgressItem)
    Friend ReadOnly UpdateItem As New UpdateProgressItemCallBack(AddressOf SetProgressItem)

    Private Function NewProgressItem(ByVal text As String, ByVal success As ProgressItem.ProgressStatus) As ProgressItem
        Dim item As New ProgressItem
        item.theText = text
        item.theSuccess = success
        Return item
    End Function

    Private Sub SetProgressItem(ByVal item As ProgressItem, ByVal text As String, ByVal success As ProgressItem.ProgressStatus)
        item.theSuccess = success
    End Sub

    ''' <summary>
    ''' Finds a non-public instance method of DBClass by its exact name and runs it on db. The name
    ''' must belong to a single such method, since overloads make GetMethod throw an
    ''' AmbiguousMatchException.
    ''' </summary>
    Friend Function CallPrivate(ByVal db As DBClass, ByVal name As String, ByVal args() As Object) As Object
        Return GetType(DBClass).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(db, args)
    End Function

    Friend Function Query(ByVal db As DBClass, ByVal sql As String) As DataTable
        ' Invoke copies ByRef results back into args, so an error text the method leaves in
        ' args(1) is read after the call and becomes an exception; an empty string there means
        ' success.
        Dim args() As Object = {sql, "", ""}
        Dim result As DataTable = CType(CallPrivate(db, "GetDataTableFromDatabase", args), DataTable)
        If CStr(args(1)) <> "" Then Throw New Exception(CStr(args(1)))
        Return result
    End Function

    Friend Sub Execute(ByVal db As DBClass, ByVal sql As String)
        ' The method's result is its error text, empty when the statement ran.
        Dim result As String = CStr(CallPrivate(db, "ExecuteNonQueryOnDatabase", New Object() {sql, "", -4, -1}))
        If result <> "" Then Throw New Exception(result)
    End Sub

    ''' <summary>
    ''' A new database, made by CreateDatabase as the wizard makes it.
    ''' </summary>
    Friend Sub CreateNew(ByVal db As DBClass)
        ' The sample values return in the tests: after a restore, tableSettings.SMTPServer must
        ' read smtp.example.org again.
        Assert.Equal("", db.CreateDatabase(AddItem, UpdateItem, "Ada", "Admin", "ADA", "DOMAIN", "example.org", "smtp.example.org"))
    End Sub

    ''' <summary>
    ''' A 1.4.5 database, as CreateTimePortraitDB1_4_5 makes it, holding a task with an account code.
    ''' </summary>
    Friend Sub CreateVersion1_4_5(ByVal db As DBClass)
        Assert.Equal("", db.SQLCreateDatabase(AddItem, UpdateItem, True))
        Assert.Equal("", CStr(CallPrivate(db, "CreateTimePortraitDB1_4_5", New Object() {"Ada", "Admin", "ADA", "DOMAIN", "example.org", "smtp.example.org"})))
        ' This is the first row of tableAccountCodes, and the task below refers to it as account
        ' code 1. AssertAccountCodesMoved later expects AC7 as category 1, linked to that task.
        Execute(db, "INSERT INTO tableAccountCodes (AccountCode_Code, AccountCode_Name) VALUES ('AC7', 'Account seven')")
        Execute(db, "INSERT INTO tableTask (TaskName, AccountCode, StartDate, Active) VALUES ('Task one', 1, '1/1/2020 00:00', 1)")
    End Sub

    Friend Function JetDB(ByVal fileName As String, Optional ByVal password As String = "") As DBClass
        Dim db As New DBClass
        db.SelectedDBConnectionType = DBConnectionType.JetDB
        db.JetDBPath = fileName
        db.JetDBPassword = password
        Return db
    End Function

    ''' <summary>
    ''' A SQL Server database on the stand-in, with SQL Server Authentication as the login "wizard".
    ''' </summary>
    Friend Function SqlDB(ByVal database As String, Optional ByVal password As String = "wizard") As DBClass
        Dim db As New DBClass
        db.SelectedDBConnectionType = DBConnectionType.MSSqlDB
        db.MSSqlServer = "127.0.0.1"
        db.MSSqlDatabase = database
        db.MSSQLAuthenticationDBASameAsUser = True
        db.MSSQLAuthenticationUser = MSSQLAuthenticationType.SQLServer
        db.MSSQLAuthenticationDBA = MSSQLAuthenticationType.SQLServer
        db.MSSQLUserIDUser = "wizard"
        db.MSSQLUserIDDBA = "wizard"
        db.MSSQLPasswordUser = password
        db.MSSQLPasswordDBA = password
        Return db
    End Function

    Friend Function NewDatabaseName() As String
        ' Format N gives 32 hex digits with no hyphens, so each call yields WizardTest followed by
        ' 8 hex digits, which keeps the databases of separate tests apart.
        Return "WizardTest" & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    ''' <summary>
    ''' After the 1.4.6 update of CreateVersion1_4_5's database: the account code is category 1 of
    ''' tableCat1, linked to its task in tableTaskCat1, and tableAccountCodes is gone.
    ''' </summary>
    Friend Sub AssertAccountCodesMoved(ByVal db As DBClass)
        Assert.Equal(DatabaseStateType.DatabasePopulated, State(db))
        Assert.Equal("1.4.6", db.DatabaseVersion)
        ' Cat_ID > 0 leaves out the fixed rows -1 and 0 that a new database holds in tableCat1, so
        ' only the moved account code remains.
        Dim category As DataTable = Query(db, "SELECT Cat_ID, ShortName FROM tableCat1 WHERE Cat_ID > 0")
        Assert.Equal(1, category.Rows.Count)
        Assert.Equal("AC7", category.Rows(0)("ShortName"))
        Dim link As DataTable = Query(db, "SELECT tableTask.TaskName, tableTaskCat1.Cat_ID FROM tableTask INNER JOIN tableTaskCat1 ON tableTask.Task_ID = tableTaskCat1.Task_ID")
        Assert.Equal("Task one", link.Rows(0)(0))
        Assert.Equal(1, Convert.ToInt32(link.Rows(0)(1)))
        Assert.Throws(Of Exception)(Function() Query(db, "SELECT count(*) FROM tableAccountCodes"))
    End Sub

    Friend Function State(ByVal db As DBClass, Optional ByRef errorDescription As String = "") As DatabaseStateType
        Dim populatedTable As Integer
        ' Passing the wizard assembly's own version means a database made by this build is not
        ' judged newer than the application; populatedTable is discarded.
        Return db.DatabaseState(ApplicationNameType.SeltaZoDatabaseWizard, GetType(DatabaseWizard).Assembly.GetName().Version.ToString(), populatedTable, errorDescription)
    End Function

End Module
