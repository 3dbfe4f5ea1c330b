' Builds a complete schema at database version 1.4.5 and seeds it with the fixed rows the rest of
' the program relies on, running one SQL statement per step through ExecuteNonQueryOnDatabase.
' Tables are created in dependency order: standalone lookup and entity tables first, then
' tableTask and tableWorkItem, then the link tables whose foreign keys point back at them. Seeding
' then follows: the version row, five task types, six roles, one person given the Administrator
' global role, and the settings row. Each step's returned text is checked, and the first non-empty
' text ends the run and becomes the method's result.
Option Strict On
Option Explicit On 

Partial Public Class DBClass

    ''' <summary>
    ''' Takes the first person's names and user name plus the domain and SMTP settings. It returns
    ''' an empty string when every statement ran, or else the first non-empty text from
    ''' ExecuteNonQueryOnDatabase. It expects a database without these tables, because no CREATE
    ''' TABLE carries an existence guard. The later literal IDs also assume that every identity
    ''' column still starts at 1.
    ''' </summary>
    Private Function CreateTimePortraitDB1_4_5(ByVal BOSUserFirstName As String, ByVal BOSUserLastName As String, ByVal BOSUserUserName As String, ByVal DefaultWindowsDomain As String, ByVal DefaultEmailDomain As String, ByVal DefaultSMTPServer As String) As String
        ' Local variable(s)
        Dim resultOrErrorText As String = ""

        ' Create the database

        ' Create table tableAccountCodes
        resultOrErrorText = ExecuteNonQueryOnDatabase("CREATE TABLE [tableAccountCodes] " & _
                                                         "([AccountCode_ID] int IDENTITY(1,1) CONSTRAINT pk_AccountCodes PRIMARY KEY, " & _
                                                         "[AccountCode_Code] nvarchar (50) NULL, " & _
                                                         "[AccountCode_Name] nvarchar (50) NULL)", "", -4, -1)
        ' Every step follows this pattern. A non-empty result returns here, so no statement after
        ' the failing one runs, and the caller receives that text unchanged.
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Create table tableBOSComputers
        resultOrErrorText = ExecuteNonQueryOnDatabase("CREATE TABLE [tableBOSComputers] " & _
                                                         "([BOSComputer_ID] int IDENTITY(1,1) CONSTRAINT pk_BOSComputers PRIMARY KEY, " & _
                                                         "[ComputerName] nvarchar (255) NOT NULL CONSTRAINT uq_ComputerName UNIQUE, " & _
                                                         "[FirstCommunication] datetime NULL, " & _
                                                         "[LastCommunication] datetime NULL, " & _
                                                         "[CheckSum] nvarchar (255) NULL, " & _
                                                         "[Active] bit NOT NULL)", "", -4, -1)
        ' ComputerName is NOT NULL and UNIQUE, so the database rejects a second row with the same
        ' computer name. Active has no default and must be supplied on every insert.
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Create table tableGroup
        resultOrErrorText = ExecuteNonQueryOnDatabase("CREATE TABLE [tableGroup] " & _
                                                         "([Group_ID] int IDENTITY(1,1) CONSTRAINT pk_Group PRIMARY KEY, " & _
                                                         "[GroupName] nvarchar (255) NULL, " & _
                                                         "[StartDate] smalldatetime NOT NULL, " & _
                                                         "[Active] bit NOT NULL)", "", -4, -1)
        ' In tableGroup, tablePerson and tableTask, StartDate and Active are NOT NULL with no
        ' default. Every insert into these tables must therefore give both, as the seed insert
        ' into tablePerson below does.
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Create table tablePerson
        resultOrErrorText = ExecuteNonQueryOnDatabase("CREATE TABLE [tablePerson] " & _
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
                                                         "[Active] bit NOT NULL)", "", -4, -1)
        ' tablePerson has to exist before tableWorkItem and every link table with a Person_ID or
        ' AssignedPerson_ID column, since those foreign keys reference it.
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Create the table tableRole
        resultOrErrorText = ExecuteNonQueryOnDatabase("CREATE TABLE [tableRole] " & _
                                                 "([Role_ID] int IDENTITY(1,1) CONSTRAINT pk_Role PRIMARY KEY, " & _
                                                 "[Role_Code] nvarchar (50) NOT NULL, " & _
                                                 "[RoleName] nvarchar (50) NULL, " & _
                                                 "[Role_IsGlobalLevel] bit default 0 NOT NULL, " & _
                                                 "[Role_IsTaskLevel] bit default 0 NOT NULL, " & _
                                                 "[Role_IsPersonLevel] bit default 0 NOT NULL, " & _
                                                 "[Role_IsGroupLevel] bit default 0 NOT NULL)", "", -4, -1)
        ' The four level flags default to 0, so a role has a level only when its insert sets that
        ' flag to 1. Role_ID comes from the identity column and is separate from Role_Code; the
        ' seed inserts below supply the code and flags.
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Create the table tableSettings (single row)
        resultOrErrorText = ExecuteNonQueryOnDatabase("CREATE TABLE [tableSettings] " & _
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
                                                      "[SMTPAuthentication] smallint NULL)", "", -4, -1)
        ' tableSettings has no key and no identity column. The only row this method writes is the
        ' one inserted at the end, and every column that insert does not name stays NULL.
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Create the table tableStatistics
        Dim createStatisticsSql As String = "CREATE TABLE [tableStatistics] "
        ' The UserStatistics column type depends on the connection type. MSSqlDB gets
        ' nvarchar(1023); any other connection type gets LongText.
        If SelectedDBConnectionType = DBConnectionType.MSSqlDB Then
            ' On this branch, UserStatistics holds at most 1023 characters.
            createStatisticsSql += "([UserStatistics] nvarchar (1023) NULL)"
        Else
            createStatisticsSql += "([UserStatistics] LongText NULL)"
        End If
        ' The statement is built in createStatisticsSql so that both branches share one call and
        ' one result check.
        resultOrErrorText = ExecuteNonQueryOnDatabase(createStatisticsSql, "", -4, -1)
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Create the table tableTaskType
        resultOrErrorText = ExecuteNonQueryOnDatabase("CREATE TABLE [tableTaskType] " & _
                                                   "([TaskType_ID] int IDENTITY(1,1) CONSTRAINT pk_TaskType PRIMARY KEY, " & _
                                                   "[TaskTypeName] nvarchar (50) NULL)", "", -4, -1)
        ' tableTaskType must be created before tableTask, because tableTask.TaskType_ID references
        ' it. The same applies to tableAccountCodes and tableTask.AccountCode.
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Create table tableVersion
        resultOrErrorText = ExecuteNonQueryOnDatabase("CREATE TABLE [tableVersion] " & _
                                                "([MinimumBOSVersion] nvarchar (32) NULL, " & _
                                                "[MinimumMSOIVersion] nvarchar (32) NULL, " & _
                                                "[LowestMinimumBOSVersion] nvarchar (32) NULL, " & _
                                                "[LowestMinimumMSOIVersion] nvarchar (32) NULL, " & _
                                                "[DatabaseVersion] nvarchar (32) NULL)", "", -4, -1)
        ' tableVersion has no key. It receives one row further down, and that row's
        ' DatabaseVersion matches the 1_4_5 suffix of this method.
        If resultOrErrorText <> "" Then Return resultOrErrorText

        'Create the table tableWinIdentity 
        resultOrErrorText = ExecuteNonQueryOnDatabase("CREATE TABLE [tableWinIdentity] " & _
                                                  "([WinIdentity_ID] int IDENTITY(1,1) CONSTRAINT pk_WinIdentity PRIMARY KEY, " & _
                                                  "[UserName] nvarchar (63) NULL, " & _
                                                  "[DomainName] nvarchar (63) NULL)", "", -4, -1)
        ' tableWinIdentity must come before tablePersonWinID, which references WinIdentity_ID.
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Create the table tableWorkRule
        resultOrErrorText = ExecuteNonQueryOnDatabase("CREATE TABLE [tableWorkRule] " & _
                                                  "([WorkRule_ID] int IDENTITY(1,1) CONSTRAINT pk_WorkRule PRIMARY KEY, " & _
                                                  "[WorkRuleType_ID] int NOT NULL, " & _
                                                  "[Value] int NOT NULL)", "", -4, -1)
        ' tableWorkRule must come before tableGroupWrkRule and tablePersWrkRule. WorkRuleType_ID
        ' has no foreign key, so its values are not checked against any table.
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Create the table tableTask
        resultOrErrorText = ExecuteNonQueryOnDatabase("CREATE TABLE [tableTask] " & _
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
                                                  "[AccountCode] int NULL CONSTRAINT fk_Task_AccountCode REFERENCES tableAccountCodes (AccountCode_ID), " & _
                                                  "[StartDate] smalldatetime NOT NULL, " & _
                                                  "[Active] bit NOT NULL)", "", -4, -1)
        ' ParentTask references tableTask itself, so a non-NULL parent must already exist when a
        ' child row is written. Because NULL is allowed, top-level tasks can be inserted first and
        ' children added after them. Manager and Module_ID have no foreign key, so the database
        ' does not check their values.
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Create the table tableWorkItem
        resultOrErrorText = ExecuteNonQueryOnDatabase("CREATE TABLE [tableWorkItem] " & _
                                                  "([Work_ID] int IDENTITY(1,1) CONSTRAINT pk_WorkItem PRIMARY KEY, " & _
                                                  "[Person_ID] int NOT NULL CONSTRAINT fk_WorkItem_Person REFERENCES tablePerson (Person_ID), " & _
                                                  "[Task_ID] int NOT NULL CONSTRAINT fk_WorkItem_Task REFERENCES tableTask (Task_ID), " & _
                                                  "[StartDateTime] smalldatetime NOT NULL, " & _
                                                  "[EndDateTime] smalldatetime NOT NULL, " & _
                                                  "[UTCOffset] smallint NOT NULL, " & _
                                                  "[WorkComment] nvarchar (255) NULL)", "", -4, -1)
        ' Each work item needs an existing person and an existing task, which is why this create
        ' follows both tablePerson and tableTask. StartDateTime, EndDateTime and UTCOffset are all
        ' required.
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Create the table tableGroupGlobRole
        resultOrErrorText = ExecuteNonQueryOnDatabase("CREATE TABLE [tableGroupGlobRole] " & _
                                                   "([Group_ID] int  NOT NULL CONSTRAINT fk_GroupGlobRole_Group REFERENCES tableGroup (Group_ID), " & _
                                                   "[Role_ID] int  NOT NULL CONSTRAINT fk_GroupGlobRole_Role REFERENCES tableRole (Role_ID), " & _
                                                   "CONSTRAINT pk_GroupGlobRole PRIMARY KEY ([Group_ID], [Role_ID]))", "", -4, -1)
        ' The composite primary key on (Group_ID, Role_ID) stores each group-role pair at most
        ' once.
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Create the table tableGroupGroup
        resultOrErrorText = ExecuteNonQueryOnDatabase("CREATE TABLE [tableGroupGroup] " & _
                                             "([Group_ID] int not null CONSTRAINT fk_GroupGroup_Group REFERENCES tableGroup (Group_ID)," & _
                                             "[AssignedGroup_ID] int not null CONSTRAINT fk_GroupGroup_AssignedGroup REFERENCES tableGroup (Group_ID)," & _
                                             "CONSTRAINT pk_GroupGroup PRIMARY KEY ([Group_ID], [AssignedGroup_ID]))", "", -4, -1)
        ' Both columns reference tableGroup, so each row links one group to another. The composite
        ' key blocks a repeat of the same ordered pair, but (a, b) and (b, a) are two distinct
        ' rows.
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Create the table tableGroupGroupRole
        resultOrErrorText = ExecuteNonQueryOnDatabase("CREATE TABLE [tableGroupGroupRole] " & _
                                                "([Group_ID] int  NOT NULL CONSTRAINT fk_GroupGroupRole_Group REFERENCES tableGroup (Group_ID), " & _
                                                "[AssignedGroup_ID] int NOT NULL CONSTRAINT fk_GroupGroupRole_AssignedGroup  REFERENCES tableGroup (Group_ID), " & _
                                                "[Role_ID] int  NOT NULL CONSTRAINT fk_GroupGroupRole_Role REFERENCES tableRole (Role_ID))", "", -4, -1)
        ' Unlike tableGroupGlobRole, this table and the other three-column role link tables
        ' declare no primary key. The database therefore accepts a repeated row with the same
        ' three IDs.
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Create the table tableGroupPerson
        resultOrErrorText = ExecuteNonQueryOnDatabase("CREATE TABLE [tableGroupPerson] " & _
                                                    "([Group_ID] int not null CONSTRAINT fk_GroupPerson_Group REFERENCES tableGroup (Group_ID)," & _
                                                    "[AssignedPerson_ID] int not null CONSTRAINT fk_GroupPerson_AssignedPerson REFERENCES tablePerson (Person_ID)," & _
                                                    "[IsPrimaryGroup] bit DEFAULT 0 NOT NULL, " & _
                                                    "CONSTRAINT pk_GroupPerson PRIMARY KEY ([Group_ID], [AssignedPerson_ID]))", "", -4, -1)
        ' IsPrimaryGroup defaults to 0, so a membership inserted without that column is not marked
        ' as primary.
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Create the table tableGroupPersRole
        resultOrErrorText = ExecuteNonQueryOnDatabase("CREATE TABLE [tableGroupPersRole] " & _
                                                   "([Group_ID] int  NOT NULL CONSTRAINT fk_GroupPersRole_Group REFERENCES tableGroup (Group_ID), " & _
                                                   "[AssignedPerson_ID] int NOT NULL CONSTRAINT fk_GroupPersRole_AssignedPerson REFERENCES tablePerson (Person_ID), " & _
                                                   "[Role_ID] int  NOT NULL CONSTRAINT fk_GroupPersRole_Role REFERENCES tableRole (Role_ID))", "", -4, -1)
        ' This table references three parent tables. All of them must already exist, and the
        ' creation order above ensures that.
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Create the table tableGroupTaskRole
        resultOrErrorText = ExecuteNonQueryOnDatabase("CREATE TABLE [tableGroupTaskRole] " & _
                                                   "([Group_ID] int NOT NULL CONSTRAINT fk_GroupTaskRole_Group REFERENCES tableGroup (Group_ID), " & _
                                                   "[AssignedTask_ID] int NOT NULL CONSTRAINT fk_GroupTaskRole_AssignedTask REFERENCES tableTask (Task_ID), " & _
                                                   "[Role_ID] int NOT NULL CONSTRAINT fk_GroupTaskRole_Role REFERENCES tableRole (Role_ID))", "", -4, -1)
        ' AssignedTask_ID references tableTask, so this create must come after tableTask.
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Create the table tableGroupWrkRule
        resultOrErrorText = ExecuteNonQueryOnDatabase("CREATE TABLE [tableGroupWrkRule] " & _
                                                   "([Group_ID] int NOT NULL CONSTRAINT fk_GroupWrkRule_Group REFERENCES tableGroup (Group_ID), " & _
                                                   "[WorkRule_ID] int NOT NULL CONSTRAINT fk_GroupWrkRule_WorkRule REFERENCES tableWorkRule (WorkRule_ID))", "", -4, -1)
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Create the table tablePersGlobRole
        resultOrErrorText = ExecuteNonQueryOnDatabase("CREATE TABLE [tablePersGlobRole] " & _
                                                   "([Person_ID] int NOT NULL CONSTRAINT fk_PersGlobRole_Person REFERENCES tablePerson (Person_ID), " & _
                                                   "[Role_ID] int NOT NULL CONSTRAINT fk_PersGlobRole_Role REFERENCES tableRole (Role_ID))", "", -4, -1)
        ' The seed step below writes (1, 1) into this table, which gives the first person the
        ' first role.
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Create the table tablePersGroupRole
        resultOrErrorText = ExecuteNonQueryOnDatabase("CREATE TABLE [tablePersGroupRole] " & _
                                                   "([Person_ID] int NOT NULL CONSTRAINT fk_PersGroupRole_Person REFERENCES tablePerson (Person_ID), " & _
                                                   "[AssignedGroup_ID] int NOT NULL CONSTRAINT fk_PersGroupRole_AssignedGroup REFERENCES tableGroup (Group_ID), " & _
                                                   "[Role_ID] int NOT NULL CONSTRAINT fk_PersGroupRole_Role REFERENCES tableRole (Role_ID))", "", -4, -1)
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Create the table tablePersonWinID
        resultOrErrorText = ExecuteNonQueryOnDatabase("CREATE TABLE [tablePersonWinID] " & _
                                                     "([Person_ID] int not null CONSTRAINT fk_PersonWinID_Person REFERENCES tablePerson (Person_ID), " & _
                                                     "[WinIdentity_ID] int not null CONSTRAINT fk_PersonWinID_WinIdentity REFERENCES tableWinIdentity (WinIdentity_ID), " & _
                                                     "CONSTRAINT pk_PersonWinID PRIMARY KEY ([Person_ID], [WinIdentity_ID]))", "", -4, -1)
        ' One person may be linked to several Windows identities, and one identity to several
        ' persons. The composite key allows each pair only once.
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Create the table tablePersPersRole
        resultOrErrorText = ExecuteNonQueryOnDatabase("CREATE TABLE [tablePersPersRole] " & _
                                                        "([Person_ID] int NOT NULL CONSTRAINT fk_PersPersRole_Person REFERENCES tablePerson (Person_ID), " & _
                                                        "[AssignedPerson_ID] int NOT NULL CONSTRAINT fk_PersPersRole_AssignedPerson REFERENCES tablePerson (Person_ID), " & _
                                                        "[Role_ID] int NOT NULL CONSTRAINT fk_PersPersRole_Role REFERENCES tableRole (Role_ID))", "", -4, -1)
        ' Both person columns reference tablePerson, so each row links one person to another under
        ' a role.
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Create the table tablePersTaskRole
        resultOrErrorText = ExecuteNonQueryOnDatabase("CREATE TABLE [tablePersTaskRole] " & _
                                                     "([Person_ID] int NOT NULL CONSTRAINT fk_PersTaskRole_Person REFERENCES tablePerson (Person_ID), " & _
                                                     "[AssignedTask_ID] int NOT NULL CONSTRAINT fk_PersTaskRole_AssignedTask REFERENCES tableTask (Task_ID), " & _
                                                     "[Role_ID] int NOT NULL CONSTRAINT fk_PersTaskRole_Role REFERENCES tableRole (Role_ID))", "", -4, -1)
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Create the table tablePersWrkRule
        resultOrErrorText = ExecuteNonQueryOnDatabase("CREATE TABLE [tablePersWrkRule] " & _
                                                  "([Person_ID] int NOT NULL CONSTRAINT fk_PersWrkRule_Person REFERENCES tablePerson (Person_ID), " & _
                                                  "[WorkRule_ID] int NOT NULL CONSTRAINT fk_PersWrkRule_WorkRule REFERENCES tableWorkRule (WorkRule_ID))", "", -4, -1)
        ' Past this check every table exists. The remaining steps only insert rows, and their
        ' order fixes the identity values that later literals depend on.
        If resultOrErrorText <> "" Then Return resultOrErrorText

        'Set the inital version of the DB
        resultOrErrorText = ExecuteNonQueryOnDatabase("INSERT INTO [tableVersion] (MinimumBOSVersion, MinimumMSOIVersion, LowestMinimumBOSVersion, LowestMinimumMSOIVersion, DatabaseVersion)" & _
                                                   "VALUES ('1.0.33.0', '1.0.33.0', '1.0.33.0', '1.0.33.0', '1.4.5')", "", -4, -1)
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Create task type entires
        resultOrErrorText = ExecuteNonQueryOnDatabase("INSERT INTO [tableTaskType] (TaskTypeName)" & _
                                                    "VALUES ('Project')", "", -4, -1)
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Task types go in one statement each, so identity values follow statement order: Project
        ' has just taken TaskType_ID 1, then WBSItem gets 2, WBSTask 3, Organisation 4 and Product
        ' 5. Moving a statement changes these IDs.
        resultOrErrorText = ExecuteNonQueryOnDatabase("INSERT INTO [tableTaskType] (TaskTypeName)" & _
                                                    "VALUES ('WBSItem')", "", -4, -1)
        If resultOrErrorText <> "" Then Return resultOrErrorText

        resultOrErrorText = ExecuteNonQueryOnDatabase("INSERT INTO [tableTaskType] (TaskTypeName)" & _
                                                    "VALUES ('WBSTask')", "", -4, -1)
        If resultOrErrorText <> "" Then Return resultOrErrorText

        resultOrErrorText = ExecuteNonQueryOnDatabase("INSERT INTO [tableTaskType] (TaskTypeName)" & _
                                                    "VALUES ('Organisation')", "", -4, -1)
        If resultOrErrorText <> "" Then Return resultOrErrorText

        resultOrErrorText = ExecuteNonQueryOnDatabase("INSERT INTO [tableTaskType] (TaskTypeName)" & _
                                                    "VALUES ('Product')", "", -4, -1)
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Create role entries
        resultOrErrorText = ExecuteNonQueryOnDatabase("INSERT INTO [tableRole] (Role_Code, RoleName, Role_IsGlobalLevel, Role_IsTaskLevel, Role_IsPersonLevel, Role_IsGroupLevel)" & _
                                                      "VALUES (3, 'Administrator', 1, 0, 0, 0)", "", -4, -1)
        ' Role_ID follows insert order, but Role_Code does not. Administrator gets Role_ID 1 with
        ' code 3, Manager 2 with code 4, Actor 3 with code 6, Owner 4 with code 5, User Master 5
        ' with code 1, and Finance Officer 6 with code 2. The link tables reference Role_ID, not
        ' Role_Code.
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Among the seed roles, only Manager has the task, person and group flags all set.
        ' Administrator, User Master and Finance Officer are global only, and Actor and Owner are
        ' task level only.
        resultOrErrorText = ExecuteNonQueryOnDatabase("INSERT INTO [tableRole] (Role_Code, RoleName, Role_IsGlobalLevel, Role_IsTaskLevel, Role_IsPersonLevel, Role_IsGroupLevel)" & _
                                                      "VALUES (4, 'Manager', 0, 1, 1, 1)", "", -4, -1)
        If resultOrErrorText <> "" Then Return resultOrErrorText

        resultOrErrorText = ExecuteNonQueryOnDatabase("INSERT INTO [tableRole] (Role_Code, RoleName, Role_IsGlobalLevel, Role_IsTaskLevel, Role_IsPersonLevel, Role_IsGroupLevel)" & _
                                                      "VALUES (6, 'Actor', 0, 1, 0, 0)", "", -4, -1)
        If resultOrErrorText <> "" Then Return resultOrErrorText

        resultOrErrorText = ExecuteNonQueryOnDatabase("INSERT INTO [tableRole] (Role_Code, RoleName, Role_IsGlobalLevel, Role_IsTaskLevel, Role_IsPersonLevel, Role_IsGroupLevel)" & _
                                                      "VALUES (5, 'Owner', 0, 1, 0, 0)", "", -4, -1)
        If resultOrErrorText <> "" Then Return resultOrErrorText

        resultOrErrorText = ExecuteNonQueryOnDatabase("INSERT INTO [tableRole] (Role_Code, RoleName, Role_IsGlobalLevel, Role_IsTaskLevel, Role_IsPersonLevel, Role_IsGroupLevel)" & _
                                                      "VALUES (1, 'User Master', 1, 0, 0, 0)", "", -4, -1)
        If resultOrErrorText <> "" Then Return resultOrErrorText

        resultOrErrorText = ExecuteNonQueryOnDatabase("INSERT INTO [tableRole] (Role_Code, RoleName, Role_IsGlobalLevel, Role_IsTaskLevel, Role_IsPersonLevel, Role_IsGroupLevel)" & _
                                                      "VALUES (2, 'Finance Officer', 1, 0, 0, 0)", "", -4, -1)
        If resultOrErrorText <> "" Then Return resultOrErrorText

        'Insert the default person BOS User
        resultOrErrorText = ExecuteNonQueryOnDatabase("INSERT INTO [tablePerson] (FirstName,SecondName,UserName,StartDate,Active)" & _
                                                   "VALUES ('" _
                                                     & Replace(BOSUserFirstName, "'", "''") _
                                                     & "','" _
                                                     & Replace(BOSUserLastName, "'", "''") _
                                                     & "','" _
                                                     & Replace(BOSUserUserName, "'", "''") _
                                                     & "'," _
                                                     & FormatDateTimeForSQL(System.DateTime.UtcNow, True) _
                                                     & ", 1)", "", -4, -1)
        ' Each name goes in as a quoted literal, with single quotes doubled by Replace; for
        ' example, a'b becomes 'a''b' and cannot end the literal early. The value from
        ' FormatDateTimeForSQL is concatenated with no quotes around it, so it must be a complete
        ' SQL literal on its own. StartDate is the current UTC time and Active is 1. Because
        ' tablePerson is new and its identity starts at 1, this person gets Person_ID 1.
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Assign the BOS User the Administrator global role
        resultOrErrorText = ExecuteNonQueryOnDatabase("INSERT INTO [tablePersGlobRole] (Person_ID, Role_ID)" & _
                                                   "VALUES (1, 1)", "", -4, -1)
        ' The literal (1, 1) depends on the earlier steps. Person_ID 1 is the person just
        ' inserted, and Role_ID 1 is Administrator, the first role inserted. Reordering the role
        ' inserts, or inserting another person first, would give this global role to a different
        ' row.
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Set the default settings
        resultOrErrorText = ExecuteNonQueryOnDatabase("INSERT INTO [tableSettings] (DefaultWindowsDomain, DefaultEmailDomain, SMTPServer, SupportEmailSendTo)" & _
                                                    "VALUES ('" _
                                                     & Replace(DefaultWindowsDomain, "'", "''") _
                                                     & "', '" _
                                                     & Replace(DefaultEmailDomain, "'", "''") _
                                                     & "', '" _
                                                     & Replace(DefaultSMTPServer, "'", "''") _
                                                     & "', '" _
                                                     & "support@timesheets.example" _
                                                     & "')", "", -4, -1)
        ' The settings row takes three values from the parameters, with quotes doubled, plus a
        ' fixed support address in SupportEmailSendTo. The ValidEntry columns, TimeQuantumMinutes,
        ' the TimePeriod columns, TSAdminEmail, SMTPServerPort and SMTPAuthentication stay NULL.
        ' Past this check the variable holds an empty string, which the method returns as success.
        If resultOrErrorText <> "" Then Return resultOrErrorText

        ' Return a zero length string on success
        Return resultOrErrorText
    End Function

End Class
