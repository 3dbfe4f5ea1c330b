' Applies the 1.4.6 schema upgrade to a Jet or SQL Server database and drives the chain of version
' steps around it. UpdateDatabase checks the connection type, runs the 1.4.5 step and then the
' 1.4.6 step, and on SQL Server then shrinks the data and log files. Each step compares its target
' against the cached strDatabaseVersion, reports progress through the two callbacks, and returns
' "" on success or an error text. Steps within the 1.4.6 method run in a fixed order, and every
' statement's result is checked before the next one runs.
Imports ADOX
Imports System.IO
Imports System.Data.SqlClient

Partial Public Class DBClass

    ''' <summary>
    ''' Returns "" when the database is already at 1.4.6 or newer, or when every statement succeeds.
    ''' Otherwise it returns the first error text. A failure jumps to UpdateFailed, which marks the
    ''' progress item as failed, so a failed update stops part way.
    ''' </summary>
    Private Function UpdateTimePortraitDB1_4_6(ByVal theAddProgressItemCallBack As GeneralFuncs.AddProgressItemCallBack, ByVal theUpdateProgressItemCallBack As GeneralFuncs.UpdateProgressItemCallBack) As String
        Dim strErrMsg As String = "Unknown Error in UpdateTimePortraitDB1_4_6 method"
        Const strUpdateToThisVersion As String = "1.4.6"
        ' Only a strictly newer target runs. A database already at 1.4.6 or higher returns before
        ' any progress item is added.
        If GeneralFuncs.IsNewerVersion(strUpdateToThisVersion, strDatabaseVersion) <> IsNewerVersionType.Newer Then
            'Already at this version or higher
            Return ""
        End If
        Dim theNewProgressItem As ProgressItem = theAddProgressItemCallBack.Invoke(String.Format("      Performing {0} Update", strUpdateToThisVersion), ProgressItem.ProgressStatus.Working)

        ' Picks the large text column type for each engine. It is used later for the Jet
        ' WorkComment change and for the Value column of tableExtraSettings.
        Dim typeNoteColumn As String
        If SelectedDBConnectionType = DBConnectionType.MSSqlDB Then
            typeNoteColumn = "ntext"
        Else
            typeNoteColumn = "longtext"
        End If

        If SelectedDBConnectionType = DBConnectionType.MSSqlDB Then
            'Remove all default constraints that existed when this was a Jet database
            Dim dtSysObjects As DataTable = GetDataTableFromDatabase("SELECT name, type, parent_obj FROM SYSOBJECTS WHERE OBJECTPROPERTY(id, N'IsDefaultCnst') = 1 AND uid = 1 AND status > -1", strErrMsg, "")
            If strErrMsg <> "" Then
                GoTo UpdateFailed
            End If
            ' strErrMsg is overwritten with a marker of progress before each stage. If a later
            ' call fails without giving its own text, the message still shows how far the update
            ' got.
            strErrMsg = "Unknown Error in UpdateTimePortraitDB1_4_6 method after get all default constraints query"
            For Each SysObjectsRow As DataRow In dtSysObjects.Rows
                Dim dtParents As DataTable = GetDataTableFromDatabase(String.Format("SELECT name FROM SYSOBJECTS WHERE id = {0}", SysObjectsRow(2)), strErrMsg, "")
                If strErrMsg <> "" Then
                    GoTo UpdateFailed
                End If
                strErrMsg = String.Format("Unknown Error in UpdateTimePortraitDB1_4_6 method after get parents for default constraint {0} (Parent_Obj={1})", SysObjectsRow(0), SysObjectsRow(2))
                ' Each constraint must resolve to exactly one owning table. Zero or several
                ' matches abort the update rather than guessing which table to alter.
                If dtParents.Rows.Count <> 1 Then
                    strErrMsg = String.Format("{0} table names were found for default constraint {1} (Parent_Obj={2}).", dtParents.Rows.Count, SysObjectsRow(0), SysObjectsRow(2))
                    GoTo UpdateFailed
                End If
                ' Only defaults on tables whose names start with tableNamePrefix are dropped.
                ' Constraints on any other table are left in place.
                If Not CType(dtParents.Rows(0)(0), String).StartsWith(tableNamePrefix) Then
                    'We don't care about this default constraint
                    Continue For
                End If
                strErrMsg = ExecuteNonQueryOnDatabase(String.Format("ALTER TABLE {0} DROP CONSTRAINT {1}", dtParents.Rows(0)(0), SysObjectsRow(0)), "", -4, -1)
                If strErrMsg <> "" Then
                    GoTo UpdateFailed
                End If
                strErrMsg = String.Format("Unknown Error in UpdateTimePortraitDB1_4_6 method after drop default constraint {0} (Parent_Obj={1})", SysObjectsRow(0), SysObjectsRow(2))
            Next
            ' The loop above removed the defaults on matching tables. These statements restore
            ' defaults of 0 on the role level flags and on IsPrimaryGroup, under fixed names.
            strErrMsg = ExecuteNonQueryOnDatabase("ALTER TABLE tableRole ADD CONSTRAINT df_Role_IsGlobalLevel DEFAULT 0 FOR Role_IsGlobalLevel", "", -4, -1)
            If strErrMsg <> "" Then
                GoTo UpdateFailed
            End If
            strErrMsg = ExecuteNonQueryOnDatabase("ALTER TABLE tableRole ADD CONSTRAINT df_Role_IsTaskLevel DEFAULT 0 FOR Role_IsTaskLevel", "", -4, -1)
            If strErrMsg <> "" Then
                GoTo UpdateFailed
            End If
            strErrMsg = ExecuteNonQueryOnDatabase("ALTER TABLE tableRole ADD CONSTRAINT df_Role_IsPersonLevel DEFAULT 0 FOR Role_IsPersonLevel", "", -4, -1)
            If strErrMsg <> "" Then
                GoTo UpdateFailed
            End If
            strErrMsg = ExecuteNonQueryOnDatabase("ALTER TABLE tableRole ADD CONSTRAINT df_Role_IsGroupLevel DEFAULT 0 FOR Role_IsGroupLevel", "", -4, -1)
            If strErrMsg <> "" Then
                GoTo UpdateFailed
            End If
            strErrMsg = ExecuteNonQueryOnDatabase("ALTER TABLE tableGroupPerson ADD CONSTRAINT df_GroupPerson_IsPrimaryGroup DEFAULT 0 FOR IsPrimaryGroup", "", -4, -1)
            If strErrMsg <> "" Then
                GoTo UpdateFailed
            End If
        End If

        If SelectedDBConnectionType = DBConnectionType.MSSqlDB Then
            strErrMsg = ExecuteNonQueryOnDatabase("ALTER TABLE [tableStatistics] ALTER COLUMN [UserStatistics] ntext NULL", "", -4, -1)
            If strErrMsg <> "" Then
                GoTo UpdateFailed
            End If
        End If

        If SelectedDBConnectionType = DBConnectionType.MSSqlDB Then
            'Rebuild tableWorkItem with an ntext WorkComment column
            strErrMsg = ExecuteNonQueryOnDatabase("EXEC sp_rename 'pk_WorkItem', 'pk_WorkItem2', 'OBJECT'", "", -4, -1)
            If strErrMsg <> "" Then
                GoTo UpdateFailed
            End If
            strErrMsg = ExecuteNonQueryOnDatabase("EXEC sp_rename 'fk_WorkItem_Person', 'fk_WorkItem2_Person', 'OBJECT'", "", -4, -1)
            If strErrMsg <> "" Then
                GoTo UpdateFailed
            End If
            strErrMsg = ExecuteNonQueryOnDatabase("EXEC sp_rename 'fk_WorkItem_Task', 'fk_WorkItem2_Task', 'OBJECT'", "", -4, -1)
            If strErrMsg <> "" Then
                GoTo UpdateFailed
            End If
            strErrMsg = ExecuteNonQueryOnDatabase("EXEC sp_rename 'tableWorkItem', 'tableWorkItem2'", "", -4, -1)
            If strErrMsg <> "" Then
                GoTo UpdateFailed
            End If
            ' The table is recreated with the same columns, but WorkComment is now ntext. The
            ' foreign keys point to the same tablePerson and tableTask keys as before.
            strErrMsg = ExecuteNonQueryOnDatabase("CREATE TABLE [tableWorkItem] ([Work_ID] int IDENTITY(1,1) CONSTRAINT pk_WorkItem PRIMARY KEY, [Person_ID] int NOT NULL CONSTRAINT fk_WorkItem_Person REFERENCES tablePerson (Person_ID), [Task_ID] int NOT NULL CONSTRAINT fk_WorkItem_Task REFERENCES tableTask (Task_ID), [StartDateTime] smalldatetime NOT NULL, [EndDateTime] smalldatetime NOT NULL, [UTCOffset] smallint NOT NULL, [WorkComment] ntext NULL)", "", -4, -1)
            If strErrMsg <> "" Then
                GoTo UpdateFailed
            End If
            ' Lets ntext values of up to 256 bytes be stored inside the data row instead of on
            ' separate text pages.
            strErrMsg = ExecuteNonQueryOnDatabase("EXEC sp_tableoption 'tableWorkItem', 'text in row', '256'", "", -4, -1)
            If strErrMsg <> "" Then
                GoTo UpdateFailed
            End If
            ' IDENTITY_INSERT keeps every existing Work_ID value, so rows that refer to work items
            ' by id still match. This copy is the only statement given 300 instead of -1 as its
            ' last argument.
            strErrMsg = ExecuteNonQueryOnDatabase("SET IDENTITY_INSERT tableWorkItem ON; INSERT INTO tableWorkItem(Work_ID, Person_ID, Task_ID, StartDateTime, EndDateTime, UTCOffset, WorkComment) SELECT Work_ID, Person_ID, Task_ID, StartDateTime, EndDateTime, UTCOffset, WorkComment FROM tableWorkItem2; SET IDENTITY_INSERT tableWorkItem OFF;", "", -4, 300)
            If strErrMsg <> "" Then
                GoTo UpdateFailed
            End If
            ' The old table is dropped only after the copy succeeds. An earlier failure leaves
            ' tableWorkItem2 with all of its data.
            strErrMsg = ExecuteNonQueryOnDatabase("DROP TABLE tableWorkItem2", "", -4, -1)
            If strErrMsg <> "" Then
                GoTo UpdateFailed
            End If
        Else
            ' On Jet the column type can be changed in place, so no rebuild is needed.
            strErrMsg = ExecuteNonQueryOnDatabase("ALTER TABLE [tableWorkItem] ALTER COLUMN [WorkComment] " & typeNoteColumn & " NULL", "", -4, -1)
            If strErrMsg <> "" Then
                GoTo UpdateFailed
            End If
        End If

        strErrMsg = ExecuteNonQueryOnDatabase("ALTER TABLE [tableTask] ADD [HyperLink] nvarchar(50) NULL", "", -4, -1)
        If strErrMsg <> "" Then
            GoTo UpdateFailed
        End If

        'Create tableExtraSettings table
        '  New Primary Key - ID
        '  Value
        Dim tableExtraSettingsSql As String = "CREATE TABLE [tableExtraSettings] ("
        tableExtraSettingsSql &= "[ID] int CONSTRAINT pk_ExtraSettings PRIMARY KEY, "
        ' Value uses the engine's large text type and cannot be null.
        tableExtraSettingsSql &= "[Value] " & typeNoteColumn & " NOT NULL)"
        strErrMsg = ExecuteNonQueryOnDatabase(tableExtraSettingsSql, "", -4, -1)
        If strErrMsg <> "" Then
            GoTo UpdateFailed
        End If

        'Create tableCatType table
        '  New Primary Key - CatType_ID
        '  ShortName (i.e. A/C)
        '  ShortNamePl (i.e. A/Cs)
        '  LongName (i.e. Account Code)
        '  LongNamePl (i.e. Account Codes)
        '  CatTableName (i.e. tableCat1)
        '  TaskCatTableName (i.e. tableTaskCat1)
        '  WorkItemCatTableName (i.e. tableWorkItemCat1)
        '  JoinMany
        '  Active (used to determine if the category type is in use)
        Dim tableCatTypeSql As String = "CREATE TABLE [tableCatType] ("
        ' Each name column has its own UNIQUE constraint, so no two category types can share a
        ' label or a table name.
        tableCatTypeSql &= "[CatType_ID] int IDENTITY(1,1) CONSTRAINT pk_CatType PRIMARY KEY, "
        tableCatTypeSql &= "[ShortName] nvarchar (50) NOT NULL CONSTRAINT uq_CatType_ShortName UNIQUE, "
        tableCatTypeSql &= "[ShortNamePl] nvarchar (50) NOT NULL CONSTRAINT uq_CatType_ShortNamePl UNIQUE, "
        tableCatTypeSql &= "[LongName] nvarchar (50) NOT NULL CONSTRAINT uq_CatType_LongName UNIQUE, "
        tableCatTypeSql &= "[LongNamePl] nvarchar (50) NOT NULL CONSTRAINT uq_CatType_LongNamePl UNIQUE, "
        tableCatTypeSql &= "[CatTableName] nvarchar (50) NOT NULL CONSTRAINT uq_CatType_CatTableName UNIQUE, "
        tableCatTypeSql &= "[TaskCatTableName] varchar (50) NOT NULL CONSTRAINT uq_CatType_TaskCatTableName UNIQUE, "
        tableCatTypeSql &= "[WorkItemCatTableName] varchar (50) NOT NULL CONSTRAINT uq_CatType_WorkItemCatTableName UNIQUE, "
        tableCatTypeSql &= "[JoinMany] bit NOT NULL, "
        tableCatTypeSql &= "[Active] bit NOT NULL)"
        strErrMsg = ExecuteNonQueryOnDatabase(tableCatTypeSql, "", -4, -1)
        If strErrMsg <> "" Then
            GoTo UpdateFailed
        End If

        Dim intLoop As Integer
        ' Builds one set of tables for each category type slot, from 1 to MaxCategoryTypes. Each
        ' set holds the category values, their links to tasks and their links to work items.
        For intLoop = 1 To MaxCategoryTypes
            ' IDENTITY(-1,1) starts numbering at -1. The two inserts that follow therefore get
            ' Cat_ID -1 for ##INHERITED## and Cat_ID 0 for ##NONE##, and any later value without
            ' an explicit id gets 1 or more.
            strErrMsg = ExecuteNonQueryOnDatabase("CREATE TABLE [tableCat" & intLoop.ToString & "] (" _
                    & "[Cat_ID] int IDENTITY(-1,1) CONSTRAINT pk_Cat" & intLoop.ToString & " PRIMARY KEY, " _
                    & "[ShortName] nvarchar (50) NOT NULL CONSTRAINT uq_Cat" & intLoop.ToString & "_ShortName UNIQUE, " _
                    & "[LongName] nvarchar (50) NOT NULL)", "", -4, -1)
            If strErrMsg <> "" Then
                GoTo UpdateFailed
            End If
            strErrMsg = ExecuteNonQueryOnDatabase("INSERT INTO tableCat" & intLoop.ToString & " (ShortName, LongName) VALUES ('##INHERITED##','##INHERITED##')", "", -4, -1)
            If strErrMsg <> "" Then
                GoTo UpdateFailed
            End If
            strErrMsg = ExecuteNonQueryOnDatabase("INSERT INTO tableCat" & intLoop.ToString & " (ShortName, LongName) VALUES ('##NONE##','##NONE##')", "", -4, -1)
            If strErrMsg <> "" Then
                GoTo UpdateFailed
            End If

            ' The composite key allows a task to link to a given category only once. ON DELETE
            ' CASCADE removes the links when the task is deleted, while the Cat_ID reference
            ' blocks deleting a category that is still in use.
            strErrMsg = ExecuteNonQueryOnDatabase("CREATE TABLE [tableTaskCat" & intLoop.ToString & "] (" _
                    & "[Task_ID] int NOT NULL CONSTRAINT fk_TaskCat" & intLoop.ToString & "_Task REFERENCES tableTask (Task_ID) ON DELETE CASCADE, " _
                    & "[Cat_ID] int NOT NULL CONSTRAINT fk_TaskCat" & intLoop.ToString & "_Cat REFERENCES tableCat" & intLoop.ToString & " (Cat_ID), " _
                    & "CONSTRAINT pk_TaskCat" & intLoop.ToString & " PRIMARY KEY ([Task_ID], [Cat_ID])" _
                    & ")", "", -4, -1)
            If strErrMsg <> "" Then
                GoTo UpdateFailed
            End If

            ' This table references tableWorkItem (Work_ID), so it depends on the table rebuilt
            ' above. Deleting a work item removes its category links.
            strErrMsg = ExecuteNonQueryOnDatabase("CREATE TABLE [tableWorkItemCat" & intLoop.ToString & "] (" _
                    & "[Work_ID] int NOT NULL CONSTRAINT fk_WorkItemCat" & intLoop.ToString & "_WorkItem REFERENCES tableWorkItem (Work_ID) ON DELETE CASCADE, " _
                    & "[Cat_ID] int NOT NULL CONSTRAINT fk_WorkItemCat" & intLoop.ToString & "_Cat REFERENCES tableCat" & intLoop.ToString & " (Cat_ID), " _
                    & "CONSTRAINT pk_WorkItemCat" & intLoop.ToString & " PRIMARY KEY ([Work_ID], [Cat_ID])" _
                    & ")", "", -4, -1)
            If strErrMsg <> "" Then
                GoTo UpdateFailed
            End If
        Next

        ' Registers account codes as the first category type, stored in tableCat1, with JoinMany 0
        ' and Active 1. As the first identity row in tableCatType it gets CatType_ID 1.
        strErrMsg = ExecuteNonQueryOnDatabase("INSERT INTO tableCatType (ShortName, ShortNamePl, LongName, LongNamePl, CatTableName, TaskCatTableName, WorkItemCatTableName, JoinMany, Active) VALUES ('A/C', 'A/Cs', 'Account Code', 'Account Codes', 'tableCat1', 'tableTaskCat1', 'tableWorkItemCat1', 0, 1)", "", -4, -1)
        If strErrMsg <> "" Then
            GoTo UpdateFailed
        End If
        ' Account codes keep their ids as Cat_ID values, so the old task references still match
        ' without remapping. SQL Server needs IDENTITY_INSERT for explicit identity values, while
        ' the Jet form runs unchanged.
        Dim strSql As String = "INSERT INTO tableCat1 (Cat_ID, ShortName, LongName) SELECT AccountCode_ID, AccountCode_Code, AccountCode_Name FROM tableAccountCodes"
        If SelectedDBConnectionType = DBConnectionType.MSSqlDB Then
            strSql = "SET IDENTITY_INSERT tableCat1 ON; " & strSql & "; SET IDENTITY_INSERT tableCat1 OFF"
        End If
        strErrMsg = ExecuteNonQueryOnDatabase(strSql, "", -4, -1)
        If strErrMsg <> "" Then
            GoTo UpdateFailed
        End If
        ' Tasks with no account code are skipped, so they get no row in tableTaskCat1. This copy
        ' has to run before the AccountCode column is dropped below.
        strErrMsg = ExecuteNonQueryOnDatabase("INSERT INTO tableTaskCat1 (Task_ID, Cat_ID) SELECT Task_ID, AccountCode FROM tableTask WHERE (NOT(AccountCode IS NULL))", "", -4, -1)
        If strErrMsg <> "" Then
            GoTo UpdateFailed
        End If

        ' The constraint is dropped before the column it sits on, so that the DROP COLUMN is not
        ' blocked. tableAccountCodes is dropped last, after its data has been copied.
        strErrMsg = ExecuteNonQueryOnDatabase("ALTER TABLE tableTask DROP CONSTRAINT fk_Task_AccountCode", "", -4, -1)
        If strErrMsg <> "" Then
            GoTo UpdateFailed
        End If
        strErrMsg = ExecuteNonQueryOnDatabase("ALTER TABLE tableTask DROP COLUMN AccountCode", "", -4, -1)
        If strErrMsg <> "" Then
            GoTo UpdateFailed
        End If
        strErrMsg = ExecuteNonQueryOnDatabase("DROP TABLE tableAccountCodes", "", -4, -1)
        If strErrMsg <> "" Then
            GoTo UpdateFailed
        End If

        ' The UPDATE has no WHERE clause, so it sets every row of tableVersion. This records 1.4.6
        ' together with the minimum client versions.
        strErrMsg = ExecuteNonQueryOnDatabase("UPDATE [tableVersion] SET [MinimumBOSVersion] = '1.0.42.0', [MinimumMSOIVersion] = '1.0.42.0', [LowestMinimumBOSVersion] = '1.0.42.0', [LowestMinimumMSOIVersion] = '1.0.42.0', [DatabaseVersion] = '1.4.6'", "", -4, -1)
        If strErrMsg <> "" Then
            GoTo UpdateFailed
        End If
        ' The stored version has just changed, so the cached value compared at the top of this
        ' method is cleared.
        strDatabaseVersion = ""

        theUpdateProgressItemCallBack.Invoke(theNewProgressItem, "$$$NOTSET$$$", ProgressItem.ProgressStatus.Success)
        ' At this point strErrMsg holds "" from the last successful statement.
        Return strErrMsg

UpdateFailed:
        theUpdateProgressItemCallBack.Invoke(theNewProgressItem, "$$$NOTSET$$$", ProgressItem.ProgressStatus.Failure)
        Return strErrMsg
    End Function

    ''' <summary>
    ''' Returns "" on success, or the first error text, or a message about a missing Jet file. An
    ''' unsupported connection type throws. The wait cursor is restored on every exit path.
    ''' </summary>
    Friend Function UpdateDatabase(ByVal theAddProgressItemCallBack As GeneralFuncs.AddProgressItemCallBack, ByVal theUpdateProgressItemCallBack As GeneralFuncs.UpdateProgressItemCallBack) As String
        Dim strErrMsg As String = "Unknown Error in UpdateDatabase method"
        Dim SavedPointer As New PointerBusy
        SavedPointer.SetPointer(Cursors.WaitCursor)

        ' A Jet database must exist on disk before any step runs. SQL Server passes this check,
        ' and any other connection type throws after restoring the cursor.
        If SelectedDBConnectionType = DBConnectionType.JetDB Then
            If Not (File.Exists(JetDBPath)) Then
                SavedPointer.RestorePointer()
                Return String.Format("The database file was not found - {0}", JetDBPath)
            End If
        ElseIf SelectedDBConnectionType <> DBConnectionType.MSSqlDB Then
            SavedPointer.RestorePointer()
            Throw New Exception(String.Format("Unexpected SelectedDBConnectionType in UpdateDatabase.  {0}", Convert.ToInt32(SelectedDBConnectionType)))
        End If

        ' The comparisons here are between fixed strings. Whether the database really needs each
        ' step is decided inside the step, against strDatabaseVersion.
        If GeneralFuncs.IsNewerVersion("1.4.5", "1.4.6") <> IsNewerVersionType.Newer Then
            ' Steps run from oldest to newest, so 1.4.6 always sees a database already brought to
            ' 1.4.5. Any error stops the chain.
            strErrMsg = UpdateTimePortraitDB1_4_5(theAddProgressItemCallBack, theUpdateProgressItemCallBack)
            If strErrMsg <> "" Then
                SavedPointer.RestorePointer()
                Return strErrMsg
            End If
        End If

        If GeneralFuncs.IsNewerVersion("1.4.6", "1.4.6") <> IsNewerVersionType.Newer Then
            ' This also returns "" when the database is already current, so the shrink below runs
            ' in that case too.
            strErrMsg = UpdateTimePortraitDB1_4_6(theAddProgressItemCallBack, theUpdateProgressItemCallBack)
            If strErrMsg <> "" Then
                SavedPointer.RestorePointer()
                Return strErrMsg
            End If

            'Now recover some drive space if we are using SQL Server
            If SelectedDBConnectionType = DBConnectionType.MSSqlDB Then
                '2 commands are found here
                '  http://www.mssqlcity.com/Tips/tipShrinkLog.htm
                '  http://support.microsoft.com/default.aspx?scid=kb;en-us;Q272318
                '  --Remove log
                '  DBCC SHRINKFILE(2)
                '  BACKUP LOG DB_NAME_HERE WITH TRUNCATE_ONLY
                '  --Remove temporary space in data
                '  DBCC SHRINKFILE(1)

                strErrMsg = ExecuteNonQueryOnDatabase("DBCC SHRINKFILE (1)", "", -4, -1)
                If strErrMsg <> "" Then
                    SavedPointer.RestorePointer()
                    Return strErrMsg
                End If

                ' The database name is enclosed in brackets, with any ] doubled so it stays a
                ' single identifier. A Nothing name becomes an empty string.
                strErrMsg = ExecuteNonQueryOnDatabase("BACKUP LOG [" & If(MSSqlDatabase, "").Replace("]", "]]") & "] WITH TRUNCATE_ONLY", "", -4, -1)
                If strErrMsg <> "" Then
                    SavedPointer.RestorePointer()
                    Return strErrMsg
                End If

                ' Shrinks file 2, which is normally the log file. This runs after the log
                ' truncation so that the freed space can be released.
                strErrMsg = ExecuteNonQueryOnDatabase("DBCC SHRINKFILE (2)", "", -4, -1)
                If strErrMsg <> "" Then
                    SavedPointer.RestorePointer()
                    Return strErrMsg
                End If
            End If
        End If

        SavedPointer.RestorePointer()
        ' Returns whatever the last executed step left in strErrMsg, which is "" when that step
        ' succeeded.
        Return strErrMsg
    End Function

End Class
