' Creates the whole application schema on an empty database and seeds it with starting rows. It
' sends one SQL statement at a time through ExecuteNonQueryOnDatabase and stops at the first call
' that returns a non-empty error string, which becomes the function's result. SQL text is built
' for either MS SQL or Jet, and SelectedDBConnectionType decides column types and
' default-constraint syntax. Tables are created in dependency order so that each REFERENCES clause
' names a table that already exists. MaxCategoryTypes sets of category tables are then built in a
' loop, followed by lookup rows, the first person with a global role and the settings row.
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Public Class DBClass

#Region "Database Creation, Upgrade and Verification"

    'function that creates the database for TimePortrait version 1.4.6

    Private Function CreateTimePortraitDB1_4_6(ByVal BOSUserFirstName As String, ByVal BOSUserLastName As String, ByVal BOSUserUserName As String, _
    ByVal DefaultWindowsDomain As String, ByVal DefaultEmailDomain As String, ByVal DefaultSMTPServer As String) As String

        ' Holds the text returned by each ExecuteNonQueryOnDatabase call. An empty string means
        ' the statement succeeded, and anything else is passed straight back to the caller.
        Dim brError As String = ""
        ' Reused for the two statements whose text depends on the database type, tableRole and
        ' tableGroupPerson, which are built in pieces before being executed.
        Dim strSQLCode As String
        ' Category set number, running from 1 through MaxCategoryTypes. It is appended to table
        ' and constraint names so that each set gets distinct names.
        Dim i As Integer
        ' Column type for unbounded text. It is spliced into tableExtraSettings, tableStatistics
        ' and tableWorkItem so the same CREATE text works on both engines.
        Dim dbDataType As String

        ' Only MS SQL gets ntext; every other connection type falls through to the Jet spelling.
        If SelectedDBConnectionType = DBConnectionType.MSSqlDB Then
            dbDataType = "ntext"                        'data type for Text in MS SQL
        Else
            dbDataType = "longtext"                    'data type for Text in Jet DB (MS Access)
        End If

        'tableBOSComputers  ----------------------------------------------------------
        ' multiple computers are allowed for backwards compatibility

        brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tableBOSComputers] " & _
          "([BOSComputer_ID] int IDENTITY(1,1) CONSTRAINT pk_BOSComputers PRIMARY KEY, " & _
            "[ComputerName] nvarchar (255) NOT NULL CONSTRAINT uq_ComputerName UNIQUE, " & _
            "[FirstCommunication] datetime NULL, " & _
            "[LastCommunication] datetime NULL, " & _
            "[CheckSum] nvarchar (255) NULL, " & _
            "[Active] bit NOT NULL)", "")
        ' tableBOSComputers refuses a second row with the same ComputerName through its unique
        ' constraint. Every later step follows the same pattern: on a non-empty error the function
        ' returns at once, and tables created by earlier steps stay in place, since this function
        ' issues no drop for them.
        If brError <> "" Then
            Return brError
        End If

        'tableGroup  -------------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tableGroup] " & _
          "([Group_ID] int IDENTITY(1,1) CONSTRAINT pk_Group PRIMARY KEY, " & _
          "[GroupName] nvarchar (255) NULL, " & _
          "[StartDate] smalldatetime NOT NULL, " & _
          "[Active] bit NOT NULL)", "")
        ' tableGroup is created early because tableGroupGlobRole, tableGroupGroup and the other
        ' group join tables below reference Group_ID.
        If brError <> "" Then
            Return brError
        End If

        'tablePerson  -------------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tablePerson] " & _
          "([Person_ID] int IDENTITY(1,1) CONSTRAINT pk_Person PRIMARY KEY, " & _
          "[FirstName] nvarchar (255) NULL, " & _
          "[SecondName] nvarchar (255) NULL, " & _
          "[EmployeeCode] nvarchar (50) NULL, " & _
          "[UserName] nvarchar (255) NULL, " & _
          "[Password] nvarchar (255) NULL, " & _
          "[EmailAddress] nvarchar (50) NULL, " & _
          "[Phone] nvarchar (255) NULL, " & _
          "[Office] nvarchar (50) NULL, " & _
          "[StartDate] smalldatetime NOT NULL, " & _
          "[Active] bit NOT NULL)", "")
        ' tablePerson must exist before tableWorkItem and the person join tables, which all
        ' reference Person_ID. Its first inserted row later becomes Person_ID 1.
        If brError <> "" Then
            Return brError
        End If

        'tableRole --------------------------------------------------------------
        strSQLCode = "CREATE TABLE [tableRole] " & _
          "([Role_ID] int IDENTITY(1,1) CONSTRAINT pk_Role PRIMARY KEY, " & _
          "[Role_Code] nvarchar (50) NOT NULL, " & _
          "[RoleName] nvarchar (50) NULL, "

        ' MS SQL gets each default as a named constraint (df_...), while Jet gets a bare DEFAULT
        ' clause. Either branch ends the column list with the closing parenthesis.
        If SelectedDBConnectionType = DBConnectionType.MSSqlDB Then
            strSQLCode = strSQLCode & "[Role_IsGlobalLevel] bit NOT NULL CONSTRAINT df_Role_IsGlobalLevel DEFAULT 0, " & _
                    "[Role_IsTaskLevel] bit NOT NULL CONSTRAINT df_Role_IsTaskLevel DEFAULT 0, " & _
                    "[Role_IsPersonLevel] bit NOT NULL CONSTRAINT df_Role_IsPersonLevel DEFAULT 0, " & _
                    "[Role_IsGroupLevel] bit NOT NULL CONSTRAINT df_Role_IsGroupLevel DEFAULT 0)"
        ElseIf SelectedDBConnectionType = DBConnectionType.JetDB Then
            strSQLCode = strSQLCode & "[Role_IsGlobalLevel] bit NOT NULL DEFAULT 0, " & _
                    "[Role_IsTaskLevel] bit NOT NULL DEFAULT 0, " & _
                    "[Role_IsPersonLevel] bit NOT NULL DEFAULT 0, " & _
                    "[Role_IsGroupLevel] bit NOT NULL DEFAULT 0)"
        End If ' IF SelectedDBConnectionType

        ' The four level flags default to 0, so an insert that leaves them out creates a role with
        ' no level set.
        brError = Me.ExecuteNonQueryOnDatabase(strSQLCode, "")
        If brError <> "" Then
            Return brError
        End If

        'tableSettings -------------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tableSettings] " & _
          "([ValidEntryTime] smallint NULL, " & _
          "[ValidEntryDays] smallint NULL, " & _
          "[ValidEntryWeeks] smallint NULL, " & _
          "[ValidEntryDayOfWeek] smallint NULL, " & _
          "[TimeQuantumMinutes] int NULL, " & _
          "[TimePeriodUnit] int NULL, " & _
          "[TimePeriodStartDate] smalldatetime NULL, " & _
          "[TimePeriodLength] int NULL, " & _
          "[DefaultWindowsDomain] nvarchar (50) NULL, " & _
          "[DefaultEmailDomain] nvarchar (50) NULL, " & _
          "[TSAdminEmail] nvarchar (50) NULL, " & _
          "[SupportEmailSendTo] nvarchar (50) NULL, " & _
          "[SMTPServer] nvarchar (50) NULL, " & _
          "[SMTPServerPort] smallint NULL, " & _
          "[SMTPAuthentication] smallint NULL)", "")
        ' tableSettings has no key. The function fills it with exactly one row at the end, leaving
        ' every column it does not name as NULL.
        If brError <> "" Then
            Return brError
        End If

        'tableExtraSettings-----------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tableExtraSettings] " & _
          "([ID] int CONSTRAINT pk_ExtraSettings PRIMARY KEY, " & _
          "[Value] " & dbDataType & " NOT NULL)", "")
        ' tableExtraSettings uses a plain int key with no IDENTITY, so whoever inserts must supply
        ' the ID, and the primary key refuses a repeated ID.
        If brError <> "" Then
            Return brError
        End If

        'tableStatistics -----------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tableStatistics] " & _
          "([UserStatistics] " & dbDataType & " NULL)", "")
        ' tableStatistics holds a single unbounded text column and has no key.
        If brError <> "" Then
            Return brError
        End If

        'tableTaskType    ---------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tableTaskType] " & _
          "([TaskType_ID] int IDENTITY(1,1) CONSTRAINT pk_TaskType PRIMARY KEY, " & _
          "[TaskTypeName] nvarchar (50) NULL)", "")
        ' tableTaskType must come before tableTask, whose TaskType_ID column references it. Its
        ' five seed rows are inserted further down.
        If brError <> "" Then
            Return brError
        End If

        'tableVersion ---------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tableVersion] " & _
          "([MinimumBOSVersion] nvarchar (32) NULL, " & _
          "[MinimumMSOIVersion] nvarchar (32) NULL, " & _
          "[LowestMinimumBOSVersion] nvarchar (32) NULL, " & _
          "[LowestMinimumMSOIVersion] nvarchar (32) NULL, " & _
          "[DatabaseVersion] nvarchar (32) NULL)", "")
        ' tableVersion gets a single row near the end, and its DatabaseVersion matches the version
        ' in this function's name.
        If brError <> "" Then
            Return brError
        End If

        'tableWinIdentity  ----------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tableWinIdentity] " & _
          "([WinIdentity_ID] int IDENTITY(1,1) CONSTRAINT pk_WinIdentity PRIMARY KEY, " & _
          "[UserName] nvarchar (63) NULL, " & _
          "[DomainName] nvarchar (63) NULL)", "")
        ' tableWinIdentity rows are tied to people through tablePersonWinID, which is created
        ' later.
        If brError <> "" Then
            Return brError
        End If

        'tableWorkRule  --------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tableWorkRule] " & _
          "([WorkRule_ID] int IDENTITY(1,1) CONSTRAINT pk_WorkRule PRIMARY KEY, " & _
          "[WorkRuleType_ID] int NOT NULL, " & _
          "[Value] int NOT NULL)", "")
        ' tableWorkRule is referenced by tableGroupWrkRule and tablePersWrkRule, so it must exist
        ' before them.
        If brError <> "" Then
            Return brError
        End If

        '###tableTask
        brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tableTask] " & _
          "([Task_ID] int IDENTITY(1,1) CONSTRAINT pk_Task PRIMARY KEY, " & _
          "[TimeSheetCode] nvarchar (50) NULL, " & _
          "[WBSCode] nvarchar (50) NULL, " & _
          "[TaskNumber] int NULL, " & _
          "[TaskName] nvarchar (255) NULL, " & _
          "[TaskDescription] nvarchar (255) NULL, " & _
          "[EstimatedHours] float NULL, " & _
          "[RevisedHours] float NULL, " & _
          "[MyActualHours] float NULL, " & _
          "[ActualHours] float NULL, " & _
          "[HrsRemainingEstimate] float NULL, " & _
          "[EstimateDate] smalldatetime NULL, " & _
          "[PlannedStartDate] smalldatetime NULL, " & _
          "[PlannedFinishDate] smalldatetime NULL, " & _
          "[RevisedFinishDate] smalldatetime NULL, " & _
          "[RevisionDate] smalldatetime NULL, " & _
          "[ActualStartDate] smalldatetime NULL, " & _
          "[ActualFinishDate] smalldatetime NULL, " & _
          "[TreeLevel] smallint NULL, " & _
          "[ParentTask] int NULL CONSTRAINT fk_Task_ParentTask REFERENCES tableTask (Task_ID), " & _
          "[SequenceNumber] int NULL, " & _
          "[TreeIndexLT] int NULL, " & _
          "[TreeIndexRT] int NULL, " & _
          "[LegacyKey] float NULL, " & _
          "[LegacyHierarchy] nvarchar (255) NULL, " & _
          "[Manager] int NULL, " & _
          "[Module_ID] int NULL, " & _
          "[TeamTrack_ID] nvarchar (50) NULL, " & _
          "[TaskType_ID] int NULL CONSTRAINT fk_Task_TaskType REFERENCES tableTaskType (TaskType_ID), " & _
          "[HyperLink] nvarchar(50) NULL, " & _
          "[StartDate] smalldatetime NOT NULL, " & _
          "[Active] bit NOT NULL)", "")
        ' tableTask references itself through ParentTask, so a parent row must exist before a
        ' child that names it, while a NULL ParentTask passes the check. The table also needs
        ' tableTaskType, created above.
        If brError <> "" Then
            Return brError
        End If

        'tableWorkItem ------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tableWorkItem] " & _
          "([Work_ID] int IDENTITY(1,1) CONSTRAINT pk_WorkItem PRIMARY KEY, " & _
          "[Person_ID] int NOT NULL CONSTRAINT fk_WorkItem_Person REFERENCES tablePerson (Person_ID), " & _
          "[Task_ID] int NOT NULL CONSTRAINT fk_WorkItem_Task REFERENCES tableTask (Task_ID), " & _
          "[StartDateTime] smalldatetime NOT NULL, " & _
          "[EndDateTime] smalldatetime NOT NULL, " & _
          "[UTCOffset] smallint NOT NULL, " & _
          "[WorkComment] " & dbDataType & " NULL" & ")", "")
        ' tableWorkItem requires an existing person and an existing task for every row. It must
        ' exist before the per-category tableWorkItemCat tables.
        If brError <> "" Then
            Return brError
        End If

        ' sp_tableoption exists only on MS SQL, so Jet skips this step.
        If SelectedDBConnectionType = DBConnectionType.MSSqlDB Then
            'MS SQL does not save this field in the place like Jet DB does if rows are shorter than 8000 bytes
            'therefore we issue this statement to stick large text to be stored like Jet DB does (in same place as other fields) if possible
            'For more details see: SQL Server 2000 Language Reference / ntext, text and image (Transact-SQL) / Remarks
            brError = Me.ExecuteNonQueryOnDatabase("EXEC sp_tableoption 'tableWorkItem', 'text in row', '256'", "")
            ' With 'text in row' set to 256, WorkComment values up to 256 bytes are kept in the
            ' data row itself, and longer ones still go to separate text storage.
            If brError <> "" Then
                Return brError
            End If
        End If 'SelectedDBType = MS SQL

        'this table is being used for connecting Category Type of the Category and all other Cat tables
        'EXAMPLE:
        'if Work Item Category is fetched from first row of Category Type table,
        'that records foreign key CategoryIndex is used to look for Work Item Category name from the table Cat1
        'and Task Category is fetched from second row of Category Type table,
        'therefore CategoryIndex value is 2, which indicates table Cat2 for looking up Task Category name

        '---- tableCatType
        'LongName is specifying the Cat type name in singular and it is used as a caption for certain item of Category
        'LongNamePl is specifying the Cat type name in plural and it is used as a caption for the level of Category
        'IsJoinMany also specifies if one or many cat type can be assigned to one task or work item of that type
        'if it is not JoinMany then extra [..]ID field is added to task table for that level for join and
        'if it is JoinMany then extra join table is created to store many to many join between task/work item and cat type

        brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tableCatType] " & _
          "([CatType_ID] int IDENTITY(1,1) CONSTRAINT pk_CatType PRIMARY KEY, " & _
          "[ShortName] nvarchar (50) NOT NULL CONSTRAINT uq_CatType_ShortName UNIQUE, " & _
          "[ShortNamePl] nvarchar (50) NOT NULL CONSTRAINT uq_CatType_ShortNamePl UNIQUE, " & _
          "[LongName] nvarchar (50) NOT NULL CONSTRAINT uq_CatType_LongName UNIQUE, " & _
          "[LongNamePl] nvarchar (50) NOT NULL CONSTRAINT uq_CatType_LongNamePl UNIQUE, " & _
          "[CatTableName] nvarchar (50) NOT NULL CONSTRAINT uq_CatType_CatTableName UNIQUE, " & _
          "[TaskCatTableName] varchar (50) NOT NULL CONSTRAINT uq_CatType_TaskCatTableName UNIQUE, " & _
          "[WorkItemCatTableName] varchar (50) NOT NULL CONSTRAINT uq_CatType_WorkItemCatTableName UNIQUE, " & _
          "[JoinMany] bit NOT NULL, " & _
          "[Active] bit NOT NULL)", "")
        ' Every name column of tableCatType is unique, so two category types cannot share a short,
        ' long, plural or table name.
        If brError <> "" Then
            Return brError
        End If

        '---- tableCat
        ' create category type specific tables
        For i = 1 To MaxCategoryTypes
            'create a Category table
            brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tableCat" & i.ToString & "] " & _
              "(" & _
              "[Cat_ID] int IDENTITY(-1,1) CONSTRAINT pk_Cat" & i.ToString & " PRIMARY KEY, " & _
              "[ShortName] nvarchar (50) NOT NULL CONSTRAINT uq_Cat" & i.ToString & "_ShortName UNIQUE, " & _
              "[LongName] nvarchar (50) NOT NULL)", "")
            ' Category table i is created with IDENTITY(-1,1), so its first two rows receive keys
            ' -1 and 0. For i = 2 the names become tableCat2, pk_Cat2 and uq_Cat2_ShortName. The
            ' suffix keeps constraint names distinct, since on MS SQL they must be unique within
            ' the schema.
            If brError <> "" Then
                Return brError
            End If

            'add Inherited (to database) category to the index
            brError = Me.ExecuteNonQueryOnDatabase("INSERT INTO tableCat" & i.ToString & " (ShortName, LongName) VALUES ('##INHERITED##','##INHERITED##')", "")
            ' The ##INHERITED## row is the first insert into the fresh table, so it takes Cat_ID
            ' -1.
            If brError <> "" Then
                Return brError
            End If

            'add None category to the index
            brError = Me.ExecuteNonQueryOnDatabase("INSERT INTO tableCat" & i.ToString & " (ShortName, LongName) VALUES ('##NONE##','##NONE##')", "")
            ' The ##NONE## row comes second and takes Cat_ID 0, so ordinary rows inserted later
            ' start at 1.
            If brError <> "" Then
                Return brError
            End If

            ' create a Task table
            brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tableTaskCat" & i.ToString & "] " & _
            "(" & _
            "[Task_ID] int NOT NULL CONSTRAINT fk_TaskCat" & i.ToString & "_Task REFERENCES tableTask (Task_ID) ON DELETE CASCADE, " & _
            "[Cat_ID] int NOT NULL CONSTRAINT fk_TaskCat" & i.ToString & "_Cat REFERENCES tableCat" & i.ToString & " (Cat_ID), " & _
            "CONSTRAINT pk_TaskCat" & i.ToString & " PRIMARY KEY ([Task_ID], [Cat_ID])" & ")", "")
            ' tableTaskCat i links tasks to category i with a composite key, so a task can hold a
            ' given category only once. ON DELETE CASCADE removes the links when the task row is
            ' deleted, while deleting a category row still referenced here is refused.
            If brError <> "" Then
                Return brError
            End If

            ' create a Work Item table
            brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tableWorkItemCat" & i.ToString & "] " & _
              "(" & _
              "[Work_ID] int NOT NULL CONSTRAINT fk_WorkItemCat" & i.ToString & "_WorkItem REFERENCES tableWorkItem (Work_ID) ON DELETE CASCADE, " & _
              "[Cat_ID] int NOT NULL CONSTRAINT fk_WorkItemCat" & i.ToString & "_Cat REFERENCES tableCat" & i.ToString & " (Cat_ID), " & _
              "CONSTRAINT pk_WorkItemCat" & i.ToString & " PRIMARY KEY ([Work_ID], [Cat_ID])" & ")", "")
            ' tableWorkItemCat i does the same for work items, so tableWorkItem and tableCat i
            ' must already exist. If MaxCategoryTypes is 0 or less, the loop body never runs and
            ' none of these per-category tables are created.
            If brError <> "" Then
                Return brError
            End If
        Next
        'table tableGroupsGlobalRole-------------------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tableGroupGlobRole] " & _
         "([Group_ID] int  NOT NULL CONSTRAINT fk_GroupGlobRole_Group REFERENCES tableGroup (Group_ID), " & _
          "[Role_ID] int  NOT NULL CONSTRAINT fk_GroupGlobRole_Role REFERENCES tableRole (Role_ID), " & _
          "CONSTRAINT pk_GroupGlobRole PRIMARY KEY ([Group_ID], [Role_ID]))", "")
        ' The composite key on tableGroupGlobRole lets a group hold each global role only once.
        If brError <> "" Then
            Return brError
        End If

        'table tableGroupGroup-------------------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tableGroupGroup] " & _
          "([Group_ID] int not null CONSTRAINT fk_GroupGroup_Group REFERENCES tableGroup (Group_ID)," & _
         "[AssignedGroup_ID] int not null CONSTRAINT fk_GroupGroup_AssignedGroup REFERENCES tableGroup (Group_ID)," & _
          "CONSTRAINT pk_GroupGroup PRIMARY KEY ([Group_ID], [AssignedGroup_ID]))", "")
        ' Both columns of tableGroupGroup point at tableGroup, and the composite key stops the
        ' same group pair from being stored twice.
        If brError <> "" Then
            Return brError
        End If

        'table tableGroupGroupRole -------------------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tableGroupGroupRole] " & _
          "([Group_ID] int  NOT NULL CONSTRAINT fk_GroupGroupRole_Group REFERENCES tableGroup (Group_ID), " & _
          "[AssignedGroup_ID] int NOT NULL CONSTRAINT fk_GroupGroupRole_AssignedGroup  REFERENCES tableGroup (Group_ID), " & _
          "[Role_ID] int  NOT NULL CONSTRAINT fk_GroupGroupRole_Role REFERENCES tableRole (Role_ID))", "")
        ' tableGroupGroupRole has no primary key, so the same group, assigned group and role
        ' triple can be inserted more than once. The same holds for the other role tables below
        ' that lack a PRIMARY KEY clause.
        If brError <> "" Then
            Return brError
        End If

        'table tableGroupPerson-------------------------------------------------------------------
        strSQLCode = "CREATE TABLE [tableGroupPerson] " & _
          "([Group_ID] int not null CONSTRAINT fk_GroupPerson_Group REFERENCES tableGroup (Group_ID)," & _
         "[AssignedPerson_ID] int not null CONSTRAINT fk_GroupPerson_AssignedPerson REFERENCES tablePerson (Person_ID),"

        ' As with tableRole, the IsPrimaryGroup default is named on MS SQL and bare on Jet.
        If SelectedDBConnectionType = DBConnectionType.MSSqlDB Then
            strSQLCode = strSQLCode & "[IsPrimaryGroup] bit NOT NULL CONSTRAINT df_GroupPerson_IsPrimaryGroup DEFAULT 0, "
        ElseIf SelectedDBConnectionType = DBConnectionType.JetDB Then
            strSQLCode = strSQLCode & "[IsPrimaryGroup] bit NOT NULL DEFAULT 0, "
        End If

        ' The key clause is appended after the branch so both engines get the same composite key
        ' on group and person.
        strSQLCode = strSQLCode & "CONSTRAINT pk_GroupPerson PRIMARY KEY ([Group_ID], [AssignedPerson_ID]))"

        brError = Me.ExecuteNonQueryOnDatabase(strSQLCode, "")

        ' Because of the composite key, a person can appear in a given group only once.
        If brError <> "" Then
            Return brError
        End If

        'table tableGroupPersonRole -------------------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tableGroupPersRole] " & _
           "([Group_ID] int  NOT NULL CONSTRAINT fk_GroupPersRole_Group REFERENCES tableGroup (Group_ID), " & _
          "[AssignedPerson_ID] int NOT NULL CONSTRAINT fk_GroupPersRole_AssignedPerson REFERENCES tablePerson (Person_ID), " & _
          "[Role_ID] int  NOT NULL CONSTRAINT fk_GroupPersRole_Role REFERENCES tableRole (Role_ID))", "")
        ' tableGroupPersRole, like the task and person role tables that follow, needs tableRole
        ' plus each table named in its REFERENCES clauses to exist first.
        If brError <> "" Then
            Return brError
        End If

        'table tableGroupTsksRole -------------------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tableGroupTaskRole] " & _
          "([Group_ID] int NOT NULL CONSTRAINT fk_GroupTaskRole_Group REFERENCES tableGroup (Group_ID), " & _
          "[AssignedTask_ID] int NOT NULL CONSTRAINT fk_GroupTaskRole_AssignedTask REFERENCES tableTask (Task_ID), " & _
          "[Role_ID] int NOT NULL CONSTRAINT fk_GroupTaskRole_Role REFERENCES tableRole (Role_ID))", "")
        ' AssignedTask_ID must name an existing task row.
        If brError <> "" Then
            Return brError
        End If

        'table tableGroupWrkRule --------------------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tableGroupWrkRule] " & _
          "([Group_ID] int NOT NULL CONSTRAINT fk_GroupWrkRule_Group REFERENCES tableGroup (Group_ID), " & _
          "[WorkRule_ID] int NOT NULL CONSTRAINT fk_GroupWrkRule_WorkRule REFERENCES tableWorkRule (WorkRule_ID))", "")
        ' tableGroupWrkRule has no key, so repeated group and rule pairs are accepted.
        If brError <> "" Then
            Return brError
        End If

        'table tablePersonGlobRole ------------------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tablePersGlobRole] " & _
          "([Person_ID] int NOT NULL CONSTRAINT fk_PersGlobRole_Person REFERENCES tablePerson (Person_ID), " & _
          "[Role_ID] int NOT NULL CONSTRAINT fk_PersGlobRole_Role REFERENCES tableRole (Role_ID))", "")
        ' tablePersGlobRole receives the first person's link to Role_ID 1 at the end of the
        ' function.
        If brError <> "" Then
            Return brError
        End If

        'table tablePersonGroupRole -----------------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tablePersGroupRole] " & _
           "([Person_ID] int NOT NULL CONSTRAINT fk_PersGroupRole_Person REFERENCES tablePerson (Person_ID), " & _
          "[AssignedGroup_ID] int NOT NULL CONSTRAINT fk_PersGroupRole_AssignedGroup REFERENCES tableGroup (Group_ID), " & _
          "[Role_ID] int NOT NULL CONSTRAINT fk_PersGroupRole_Role REFERENCES tableRole (Role_ID))", "")
        If brError <> "" Then
            Return brError
        End If

        'table tablePersonWinID ---------------------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tablePersonWinID] " & _
          "([Person_ID] int not null CONSTRAINT fk_PersonWinID_Person REFERENCES tablePerson (Person_ID), " & _
          "[WinIdentity_ID] int not null CONSTRAINT fk_PersonWinID_WinIdentity REFERENCES tableWinIdentity (WinIdentity_ID), " & _
          "CONSTRAINT pk_PersonWinID PRIMARY KEY ([Person_ID], [WinIdentity_ID]))", "")
        ' The composite key on tablePersonWinID keeps one link per person and Windows identity
        ' pair, while a person may still hold several identities.
        If brError <> "" Then
            Return brError
        End If

        'table tablePersPersRole --------------------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tablePersPersRole] " & _
         "([Person_ID] int NOT NULL CONSTRAINT fk_PersPersRole_Person REFERENCES tablePerson (Person_ID), " & _
          "[AssignedPerson_ID] int NOT NULL CONSTRAINT fk_PersPersRole_AssignedPerson REFERENCES tablePerson (Person_ID), " & _
          "[Role_ID] int NOT NULL CONSTRAINT fk_PersPersRole_Role REFERENCES tableRole (Role_ID))", "")
        ' Both Person_ID and AssignedPerson_ID must name existing rows in tablePerson.
        If brError <> "" Then
            Return brError
        End If

        'table tablePersonTaskRole ------------------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tablePersTaskRole] " & _
         "([Person_ID] int NOT NULL CONSTRAINT fk_PersTaskRole_Person REFERENCES tablePerson (Person_ID), " & _
          "[AssignedTask_ID] int NOT NULL CONSTRAINT fk_PersTaskRole_AssignedTask REFERENCES tableTask (Task_ID), " & _
          "[Role_ID] int NOT NULL CONSTRAINT fk_PersTaskRole_Role REFERENCES tableRole (Role_ID))", "")
        If brError <> "" Then
            Return brError
        End If

        'table tablePersonWrkRule  ------------------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("CREATE TABLE [tablePersWrkRule] " & _
          "([Person_ID] int NOT NULL CONSTRAINT fk_PersWrkRule_Person REFERENCES tablePerson (Person_ID), " & _
          "[WorkRule_ID] int NOT NULL CONSTRAINT fk_PersWrkRule_WorkRule REFERENCES tableWorkRule (WorkRule_ID))", "")
        ' tablePersWrkRule is the last table created; from here on only seed rows are inserted.
        If brError <> "" Then
            Return brError
        End If

        'insert in tableVersion ---------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("INSERT INTO [tableVersion] " & _
          "(MinimumBOSVersion, MinimumMSOIVersion, LowestMinimumBOSVersion, LowestMinimumMSOIVersion, DatabaseVersion)" & _
          "VALUES ('1.0.42.0', '1.0.42.0', '1.0.42.0', '1.0.42.0', '1.4.6')", "")

        ' tableVersion now holds its only row. The four minimum-version columns all get the same
        ' value, and DatabaseVersion gets this schema's version.
        If brError <> "" Then
            Return brError
        End If

        'insert in tableTaskType  ---------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("INSERT INTO [tableTaskType] (TaskTypeName)" & _
          "VALUES ('Project')", "")
        ' Task types are inserted one per statement into a fresh identity, so Project gets
        ' TaskType_ID 1, WBSItem 2, WBSTask 3, Organisation 4 and Product 5. Reordering these
        ' inserts changes those IDs.
        If brError <> "" Then
            Return brError
        End If

        'insert in tableTaskType  ---------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("INSERT INTO [tableTaskType] (TaskTypeName)" & _
          "VALUES ('WBSItem')", "")
        If brError <> "" Then
            Return brError
        End If

        'insert in tableTaskType  ---------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("INSERT INTO [tableTaskType] (TaskTypeName)" & _
          "VALUES ('WBSTask')", "")
        If brError <> "" Then
            Return brError
        End If

        'insert in tableTaskType  ---------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("INSERT INTO [tableTaskType] (TaskTypeName)" & _
          "VALUES ('Organisation')", "")
        If brError <> "" Then
            Return brError
        End If

        'insert in tableTaskType  ---------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("INSERT INTO [tableTaskType] (TaskTypeName)" & _
          "VALUES ('Product')", "")
        If brError <> "" Then
            Return brError
        End If


        'insert in tableRole --------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("INSERT INTO [tableRole] (Role_Code, RoleName, Role_IsGlobalLevel, Role_IsTaskLevel, Role_IsPersonLevel, Role_IsGroupLevel)" & _
            "VALUES (3, 'Administrator', 1, 0, 0, 0)", "")
        ' Role_ID comes from insertion order, not from Role_Code. Administrator, inserted first
        ' with code 3, gets Role_ID 1, and the later roles follow as Manager 2, Actor 3, Owner 4,
        ' User Master 5 and Finance Officer 6.
        If brError <> "" Then
            Return brError
        End If

        'insert in tableRole --------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("INSERT INTO [tableRole] (Role_Code, RoleName, Role_IsGlobalLevel, Role_IsTaskLevel, Role_IsPersonLevel, Role_IsGroupLevel)" & _
            "VALUES (4, 'Manager', 0, 1, 1, 1)", "")
        ' Manager is the only seeded role flagged at task, person and group level together.
        If brError <> "" Then
            Return brError
        End If


        'insert in tableRole --------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("INSERT INTO [tableRole] (Role_Code, RoleName, Role_IsGlobalLevel, Role_IsTaskLevel, Role_IsPersonLevel, Role_IsGroupLevel)" & _
            "VALUES (6, 'Actor', 0, 1, 0, 0)", "")
        ' Actor (code 6) is inserted before Owner (code 5), so Actor gets Role_ID 3 and Owner gets
        ' Role_ID 4.
        If brError <> "" Then
            Return brError
        End If

        'insert in tableRole --------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("INSERT INTO [tableRole] (Role_Code, RoleName, Role_IsGlobalLevel, Role_IsTaskLevel, Role_IsPersonLevel, Role_IsGroupLevel)" & _
            "VALUES (5, 'Owner', 0, 1, 0, 0)", "")
        If brError <> "" Then
            Return brError
        End If

        'insert in tableRole --------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("INSERT INTO [tableRole] (Role_Code, RoleName, Role_IsGlobalLevel, Role_IsTaskLevel, Role_IsPersonLevel, Role_IsGroupLevel)" & _
            "VALUES (1, 'User Master', 1, 0, 0, 0)", "")
        ' User Master, like Administrator and the Finance Officer row that follows, is flagged at
        ' global level only.
        If brError <> "" Then
            Return brError
        End If


        'insert in tableRole --------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("INSERT INTO [tableRole] (Role_Code, RoleName, Role_IsGlobalLevel, Role_IsTaskLevel, Role_IsPersonLevel, Role_IsGroupLevel)" & _
            "VALUES (2, 'Finance Officer', 1, 0, 0, 0)", "")
        If brError <> "" Then
            Return brError
        End If

        'insert in tablePerson ------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("INSERT INTO [tablePerson] (FirstName,SecondName,UserName,StartDate,Active)" & _
          "VALUES ('" & Replace(BOSUserFirstName, "'", "''") & "','" & Replace(BOSUserLastName, "'", "''") & "','" & Replace(BOSUserUserName, "'", "''") & "'," & Me.FormatDateTimeForSQL(DateTime.UtcNow, True) & ", 1)", "")

        ' Doubling each single quote stops a value such as ab'cd from ending the SQL string early:
        ' it is sent as ab''cd and stored as ab'cd. StartDate is the current UTC time formatted by
        ' FormatDateTimeForSQL, and on the fresh identity this row becomes Person_ID 1.
        If brError <> "" Then
            Return brError
        End If

        'insert in tablePersonGlobRol
        brError = Me.ExecuteNonQueryOnDatabase("INSERT INTO [tablePersGlobRole] (Person_ID, Role_ID)" & "VALUES (1, 1)", "")
        ' The literal pair (1, 1) depends on the inserts above: Person_ID 1 is the person just
        ' created and Role_ID 1 is Administrator, so the first user gets the Administrator global
        ' role. Changing the order of the role or person inserts would grant a different role
        ' without any error.
        If brError <> "" Then
            Return brError
        End If

        'insert in tableSettings ------------------------------------------------------
        brError = Me.ExecuteNonQueryOnDatabase("INSERT INTO [tableSettings] (DefaultWindowsDomain, DefaultEmailDomain, SMTPServer, SupportEmailSendTo)" & _
          "VALUES ('" & Replace(DefaultWindowsDomain, "'", "''") & "', '" & Replace(DefaultEmailDomain, "'", "''") & "', '" & Replace(DefaultSMTPServer, "'", "''") & "', 'Support@timesheet.example')", "")

        ' The three caller-supplied values are quote-doubled the same way. The support address is
        ' a fixed literal, and every other settings column stays NULL.
        If brError <> "" Then
            Return brError
        End If

        ' Reaching this line means every step returned an empty string, so the empty result tells
        ' the caller the database was built.
        Return brError

    End Function

#End Region
End Class
