Imports System.Reflection

''' <summary>
''' Reaches DBClass's own private query and create methods, so that tests read and change a
''' database the way DBClass does.
''' </summary>
Friend Module DBClassAccess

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

    Private Function CallPrivate(ByVal db As DBClass, ByVal name As String, ByVal args() As Object) As Object
        Return GetType(DBClass).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(db, args)
    End Function

    Friend Function Query(ByVal db As DBClass, ByVal sql As String) As DataTable
        Dim args() As Object = {sql, "", ""}
        Dim result As DataTable = CType(CallPrivate(db, "GetDataTableFromDatabase", args), DataTable)
        If CStr(args(1)) <> "" Then Throw New Exception(CStr(args(1)))
        Return result
    End Function

    Friend Sub Execute(ByVal db As DBClass, ByVal sql As String)
        Dim result As String = CStr(CallPrivate(db, "ExecuteNonQueryOnDatabase", New Object() {sql, "", -4, -1}))
        If result <> "" Then Throw New Exception(result)
    End Sub

    ''' <summary>
    ''' A 1.4.5 database, as CreateTimePortraitDB1_4_5 makes it, holding a task with an account code.
    ''' </summary>
    Friend Sub CreateVersion1_4_5(ByVal db As DBClass)
        Assert.Equal("", db.SQLCreateDatabase(AddItem, UpdateItem, True))
        Assert.Equal("", CStr(CallPrivate(db, "CreateTimePortraitDB1_4_5", New Object() {"Ada", "Admin", "ADA", "DOMAIN", "example.org", "smtp.example.org"})))
        Execute(db, "INSERT INTO tableAccountCodes (AccountCode_Code, AccountCode_Name) VALUES ('AC7', 'Account seven')")
        Execute(db, "INSERT INTO tableTask (TaskName, AccountCode, StartDate, Active) VALUES ('Task one', 1, '1/1/2020 00:00', 1)")
    End Sub

    Friend Function State(ByVal db As DBClass, Optional ByRef errorDescription As String = "") As DatabaseStateType
        Dim populatedTable As Integer
        Return db.DatabaseState(ApplicationNameType.SeltaZoDatabaseWizard, "1.0.42.0", populatedTable, errorDescription)
    End Function

End Module
