' Brings a database to schema version 1.4.5, but only when the stored version is older, and
' returns an empty string on success or the first error message on failure. On SQL Server it drops
' the foreign keys, then the primary keys, then the unique constraints that the SYSOBJECTS queries
' return for tables whose names start with tableNamePrefix. On Jet it instead rebuilds each table
' through RecreateTable. Both paths then run one shared sequence: re-add primary keys, the
' ComputerName unique constraint and foreign keys, clear invalid tableTask references, add the new
' columns, and finally write the new version to tableVersion. Every step stores its result in
' strError and jumps to the cleanup label on the first non-empty value, so the steps run strictly
' in order and stop at the first failure.
Partial Public Class DBClass

#Region " UpdateTimePortraitDB1_4_5 "

    ''' <summary>
    ''' Returns an empty string when the update is skipped or succeeds, and otherwise the message of
    ''' the step that failed. The add callback creates a progress entry only once the version check
    ''' passes, and the update callback later marks that same entry as success or failure.
    ''' </summary>
    Private Function UpdateTimePortraitDB1_4_5( _
        ByVal theAddProgressItemCallBack As GeneralFuncs.AddProgressItemCallBack, _
        ByVal theUpdateProgressItemCallBack As GeneralFuncs.UpdateProgressItemCallBack) As String

        ' Holds the outcome of the latest step and doubles as a progress marker: after each
        ' success it is overwritten with an "Unknown Error ... after ..." text naming the step
        ' just finished. Calls such as GetDataTableFromDatabase receive it as an argument, so the
        ' check right after them relies on those calls leaving it empty when they succeed.
        Dim strError As String = "Unknown Error in UpdateTimePortraitDB1_4_5 method"
        Dim progItem As ProgressItem

        ' The target version, used both in the check below and as the value written to
        ' tableVersion by the final step.
        Dim strVersionNumber As String = "1.4.5"
        ' Runs only if 1.4.5 is newer than the stored DatabaseVersion: a stored 1.4.4 gives Newer
        ' and the update proceeds, while a stored 1.4.5 or 1.5.0 returns an empty string at once,
        ' with no progress entry. Because the version is written only at the very end, a database
        ' whose update stopped part way still reads as older and comes through here again.
        If GeneralFuncs.IsNewerVersion(strVersionNumber, DatabaseVersion) <> IsNewerVersionType.Newer Then Return ""

        'Tell the user we are checking the version
        progItem = theAddProgressItemCallBack.Invoke(String.Format("      Performing {0} Update", strVersionNumber), ProgressItem.ProgressStatus.Working)

        'clear the cached culture information in case the user changed system date formats
        System.Globalization.CultureInfo.CurrentCulture.ClearCachedData()

        'Calculate UTCOffSet when we run the update
        Dim intUTCOffSet As Integer = Convert.ToInt16(TimeZone.CurrentTimeZone.GetUtcOffset(Date.Now).TotalMinutes)

        ' SQL Server path: existing constraints on this program's tables are removed so the shared
        ' steps after the If block can add them again under fixed names. Foreign keys go first,
        ' since SQL Server refuses to drop a primary key or unique constraint that a foreign key
        ' still references. A connection type that is neither MSSqlDB nor JetDB skips both
        ' branches and goes straight to the shared steps.
        If SelectedDBConnectionType = DBConnectionType.MSSqlDB Then

            'All Foreign Keys
            'Get a DataTable with all of the Foreign Keys
            Dim dataTableAllForeignKeys As DataTable = GetDataTableFromDatabase( _
                "SELECT name, type, parent_obj " & _
                "FROM SYSOBJECTS " & _
                "WHERE OBJECTPROPERTY(id, N'IsForeignKey') = 1 AND uid = 1 AND status > -1", _
                strError, "")
            ' A failure of this first catalogue query ends the update before anything has been
            ' dropped.
            If strError <> "" Then GoTo cleanup

            ' From here each row rewrites this message, so a later failure names the constraint
            ' that was being handled.
            strError = "Unknown Error in UpdateTimePortraitDB1_4_5 method after get all foreign keys query"

            'Loop through all Foreign Keys
            Dim foreignKeyRow As DataRow
            ' Each row carries the constraint name in column 0 and, in column 2, parent_obj, the
            ' object id of the table that owns it. For example, a row named fk_WorkItem_Task with
            ' parent_obj 1234 leads to a lookup of object id 1234. With no rows the loop does
            ' nothing.
            For Each foreignKeyRow In dataTableAllForeignKeys.Rows

                'Get a DataTable with the rows in the table that this Foreign Key will be attached to
                Dim dataTableParentTableName As DataTable = GetDataTableFromDatabase( _
                    String.Format("SELECT name " & _
                        "FROM SYSOBJECTS " & _
                        "WHERE id = {0}", foreignKeyRow.Item(2)), _
                    strError, "")
                ' Checked before the row count, so a failed lookup reports the database error
                ' rather than a count of zero.
                If strError <> "" Then GoTo cleanup

                ' Names the key and its parent id; this text is what the next lookup or the drop
                ' below starts from.
                strError = String.Format("Unknown Error in UpdateTimePortraitDB1_4_5 method after get parents for foreign key {0} (Parent_Obj={1})", foreignKeyRow.Item(0), foreignKeyRow.Item(2))

                'All Foreign Keys must be attached to exactly one table
                If dataTableParentTableName.Rows.Count <> 1 Then
                    ' Zero rows means parent_obj matched no object, and more than one would make
                    ' the owner ambiguous. Either way the update aborts with a message such as "0
                    ' table names were found for foreign key X (Parent_Obj=1234)." rather than
                    ' picking a table.
                    strError = String.Format("{0} table names were found for foreign key {1} (Parent_Obj={2}).", dataTableParentTableName.Rows.Count, foreignKeyRow.Item(0), foreignKeyRow.Item(2))
                    GoTo cleanup
                End If

                'Drop the foreign key if it meets our criteria for being a TimePortrait Foreign Key
                If CStr(dataTableParentTableName.Rows(0).Item(0)).StartsWith(tableNamePrefix) Then
                    ' Only constraints on tables whose name begins with tableNamePrefix are
                    ' dropped; StartsWith compares case-sensitively, so other tables keep theirs.
                    ' Both names come straight from SYSOBJECTS and go into the statement without
                    ' brackets.
                    strError = ExecuteNonQueryOnDatabase(String.Format("ALTER TABLE {0} DROP CONSTRAINT {1}", dataTableParentTableName.Rows(0).Item(0), foreignKeyRow.Item(0)), "", -4, -1)
                    ' A failed drop stops the update with the database's message; constraints
                    ' dropped in earlier iterations stay dropped.
                    If strError <> "" Then GoTo cleanup

                    strError = String.Format("Unknown Error in UpdateTimePortraitDB1_4_5 method after drop foreign key {0} (Parent_Obj={1})", foreignKeyRow.Item(0), foreignKeyRow.Item(2))
                End If

            Next

            'All Primary Keys
            'Get a DataTable with all of the Primary Keys
            Dim dataTableAllPrimaryKeys As DataTable = GetDataTableFromDatabase( _
                "SELECT name, type, parent_obj " & _
                "FROM SYSOBJECTS " & _
                "WHERE OBJECTPROPERTY(id, N'IsPrimaryKey') = 1 AND uid = 1 AND status > -1", _
                strError, "")
            ' By now the matching foreign keys are already gone, so a failure here leaves those
            ' tables without them until the update runs again.
            If strError <> "" Then GoTo cleanup

            strError = "Unknown Error in UpdateTimePortraitDB1_4_5 method after get all primary keys query"

            'Loop through all Primary Keys
            Dim primaryKeyRow As DataRow
            ' Same lookup, row-count check and drop as the foreign key loop, applied to primary
            ' keys. These can be dropped now because the foreign keys removed above no longer
            ' reference them.
            For Each primaryKeyRow In dataTableAllPrimaryKeys.Rows

                'Get a DataTable with the rows in the table that this Primary Key will be attached to
                Dim dataTableParentTableName As DataTable = GetDataTableFromDatabase( _
                    String.Format("SELECT name " & _
                        "FROM SYSOBJECTS " & _
                        "WHERE id = {0}", primaryKeyRow.Item(2)), _
                    strError, "")
                If strError <> "" Then GoTo cleanup

                strError = String.Format("Unknown Error in UpdateTimePortraitDB1_4_5 method after get parents for primary key {0} (Parent_Obj={1})", primaryKeyRow.Item(0), primaryKeyRow.Item(2))

                'All Primary Keys must be attached to exactly one table
                If dataTableParentTableName.Rows.Count <> 1 Then
                    strError = String.Format("{0} table names were found for primary key {1} (Parent_Obj={2}).", dataTableParentTableName.Rows.Count, primaryKeyRow.Item(0), primaryKeyRow.Item(2))
                    GoTo cleanup
                End If

                'Drop the primary key if it meets our criteria for being a TimePortrait Primary Key
                If CStr(dataTableParentTableName.Rows(0).Item(0)).StartsWith(tableNamePrefix) Then
                    ' Only the constraint is removed; rows and columns stay. The shared steps add
                    ' it back with a fixed name such as pk_Task.
                    strError = ExecuteNonQueryOnDatabase(String.Format("ALTER TABLE {0} DROP CONSTRAINT {1}", dataTableParentTableName.Rows(0).Item(0), primaryKeyRow.Item(0)), "", -4, -1)
                    If strError <> "" Then GoTo cleanup

                    strError = String.Format("Unknown Error in UpdateTimePortraitDB1_4_5 method after drop primary key {0} (Parent_Obj={1})", primaryKeyRow.Item(0), primaryKeyRow.Item(2))
                End If

            Next

            'All Unique Constraints
            'Get a DataTable with all of the Unique Constraints
            Dim dataTableAllUniqueConstraints As DataTable = GetDataTableFromDatabase( _
                "SELECT name, type, parent_obj " & _
                "FROM SYSOBJECTS " & _
                "WHERE OBJECTPROPERTY(id, N'IsUniqueCnst') = 1 AND uid = 1 AND status > -1", _
                strError, "")
            ' A failure here leaves the prefixed tables with neither foreign nor primary keys.
            If strError <> "" Then GoTo cleanup

            strError = "Unknown Error in UpdateTimePortraitDB1_4_5 method after get all unique constraints query"

            'Loop through all Unique Constraints
            Dim uniqueConstraintRow As DataRow
            ' Unique constraints are handled the same way; tableBOSComputers.ComputerName regains
            ' its uniqueness as uq_ComputerName in the shared steps.
            For Each uniqueConstraintRow In dataTableAllUniqueConstraints.Rows

                'Get a DataTable with the rows in the table that this Unique Constraint will be attached to
                Dim dataTableParentTableName As DataTable = GetDataTableFromDatabase( _
                    String.Format("SELECT name " & _
                        "FROM SYSOBJECTS " & _
                        "WHERE id = {0}", uniqueConstraintRow.Item(2)), _
                    strError, "")
                If strError <> "" Then GoTo cleanup

                strError = String.Format("Unknown Error in UpdateTimePortraitDB1_4_5 method after get parents for unique constraint {0} (Parent_Obj={1})", uniqueConstraintRow.Item(0), uniqueConstraintRow.Item(2))

                'All Unique Constraints must be attached to exactly one table
                If dataTableParentTableName.Rows.Count <> 1 Then
                    strError = String.Format("{0} table names were found for unique constraint {1} (Parent_Obj={2}).", dataTableParentTableName.Rows.Count, uniqueConstraintRow.Item(0), uniqueConstraintRow.Item(2))
                    GoTo cleanup
                End If

                'Drop the unique constraint if it meets our criteria for being a TimePortrait Unique Constraint
                If CStr(dataTableParentTableName.Rows(0).Item(0)).StartsWith(tableNamePrefix) Then
                    strError = ExecuteNonQueryOnDatabase(String.Format("ALTER TABLE {0} DROP CONSTRAINT {1}", dataTableParentTableName.Rows(0).Item(0), uniqueConstraintRow.Item(0)), "", -4, -1)
                    If strError <> "" Then GoTo cleanup

                    strError = String.Format("Unknown Error in UpdateTimePortraitDB1_4_5 method after drop unique constraint {0} (Parent_Obj={1})", uniqueConstraintRow.Item(0), uniqueConstraintRow.Item(2))
                End If

            Next

        ElseIf SelectedDBConnectionType = DBConnectionType.JetDB Then

            'Drop all of the tables that we will be adding columns to
            strError = RecreateTable(TableNameGroup_AssignedGlobal_Role, False, _
                "[Group_ID] int  NOT NULL, " & _
                "[Role_ID] int  NOT NULL")
            ' Jet path: instead of querying a catalogue, each table is given a fresh definition
            ' through RecreateTable, which receives the table name, a flag and the full column
            ' list. The flag is False for every link table made only of NOT NULL int columns, and
            ' True for every table whose list starts with an IDENTITY(1,1) key. No primary or
            ' foreign key appears in these lists; keys come from the shared steps after the If
            ' block.
            If strError <> "" Then GoTo cleanup

            strError = RecreateTable(TableNameGroupGroup, False, _
                "[Group_ID] int not null," & _
                "[AssignedGroup_ID] int not null")
            If strError <> "" Then GoTo cleanup

            strError = RecreateTable(TableNameGroup_AssignedGroup_RoleName, False, _
                "[Group_ID] int  NOT NULL, " & _
                "[AssignedGroup_ID] int NOT NULL, " & _
                "[Role_ID] int  NOT NULL")
            If strError <> "" Then GoTo cleanup

            strError = RecreateTable(TableNameGroupPerson, False, _
                "[Group_ID] int not null," & _
                "[AssignedPerson_ID] int not null")
            If strError <> "" Then GoTo cleanup

            strError = RecreateTable(TableNameGroup_AssignedPerson_RoleName, False, _
                "[Group_ID] int  NOT NULL, " & _
                "[AssignedPerson_ID] int NOT NULL, " & _
                "[Role_ID] int  NOT NULL")
            If strError <> "" Then GoTo cleanup

            strError = RecreateTable(TableNameGroup_AssignedTask_Role, False, _
                "[Group_ID] int NOT NULL, " & _
                "[AssignedTask_ID] int NOT NULL, " & _
                "[Role_ID] int NOT NULL")
            If strError <> "" Then GoTo cleanup

            strError = RecreateTable(TableNameGroup_WorkRule, False, _
                "[Group_ID] int NOT NULL, " & _
                "[WorkRule_ID] int NOT NULL")
            If strError <> "" Then GoTo cleanup

            strError = RecreateTable(TableNamePerson_AssignedGlobal_Role, False, _
                "[Person_ID] int NOT NULL, " & _
                "[Role_ID] int NOT NULL")
            If strError <> "" Then GoTo cleanup

            strError = RecreateTable(TableNamePerson_AssignedGroup_Role, False, _
                "[Person_ID] int NOT NULL, " & _
                "[AssignedGroup_ID] int NOT NULL, " & _
                "[Role_ID] int NOT NULL")
            If strError <> "" Then GoTo cleanup

            strError = RecreateTable(TableNamePerson_WinID, False, _
                "[Person_ID] int not null, " & _
                "[WinIdentity_ID] int not null")
            If strError <> "" Then GoTo cleanup

            strError = RecreateTable(TableNamePerson_AssignedPerson_Role, False, _
                "[Person_ID] int NOT NULL, " & _
                "[AssignedPerson_ID] int NOT NULL, " & _
                "[Role_ID] int NOT NULL")
            If strError <> "" Then GoTo cleanup

            strError = RecreateTable(TableNamePerson_AssignedTask_Role, False, _
                "[Person_ID] int NOT NULL, " & _
                "[AssignedTask_ID] int NOT NULL, " & _
                "[Role_ID] int NOT NULL")
            If strError <> "" Then GoTo cleanup

            strError = RecreateTable(TableNamePerson_WorkRule, False, _
                "[Person_ID] int NOT NULL, " & _
                "[WorkRule_ID] int NOT NULL")
            If strError <> "" Then GoTo cleanup

            ' tableWorkItem is rebuilt without UTCOffset. The shared steps add that column, fill
            ' it and only then make it NOT NULL.
            strError = RecreateTable(TableNameWorkItem, True, _
                "[Work_ID] int IDENTITY(1,1) NOT NULL, " & _
                "[Person_ID] int NOT NULL, " & _
                "[Task_ID] int NOT NULL, " & _
                "[StartDateTime] smalldatetime NOT NULL, " & _
                "[EndDateTime] smalldatetime NOT NULL, " & _
                "[WorkComment] nvarchar (255) NULL")
            If strError <> "" Then GoTo cleanup

            'Reconstruct the tableTask Table and add 2 new fields to it
            strError = RecreateTable(TableNameTask, True, _
                "[Task_ID] int IDENTITY(1,1) NOT NULL, " & _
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
                "[ParentTask] int NULL, " & _
                "[SequenceNumber] int NULL, " & _
                "[TreeIndexLT] int NULL, " & _
                "[TreeIndexRT] int NULL, " & _
                "[LegacyKey] float NULL, " & _
                "[LegacyHierarchy] nvarchar (255) NULL, " & _
                "[Manager] int NULL, " & _
                "[Module_ID] int NULL, " & _
                "[TeamTrack_ID] nvarchar (50) NULL, " & _
                "[TaskType_ID] int NULL, " & _
                "[AccountCode] int NULL, " & _
                "[Active] bit NOT NULL")
            ' The rebuilt tableTask has no StartDate yet; it is added later the same way as
            ' UTCOffset. Its TaskType_ID, ParentTask and AccountCode columns are nullable, which
            ' lets the cleanup steps set invalid references to NULL before the foreign keys go on.
            If strError <> "" Then GoTo cleanup

            ' Named by a literal rather than a TableName constant; it is the same literal the
            ' shared steps use for pk_AccountCodes and fk_Task_AccountCode.
            strError = RecreateTable("tableAccountCodes", True, _
                "[AccountCode_ID] int IDENTITY(1,1) NOT NULL, " & _
                "[AccountCode_Code] nvarchar (50) NULL, " & _
                "[AccountCode_Name] nvarchar (50) NULL")
            If strError <> "" Then GoTo cleanup

            strError = RecreateTable(TableNameBOSComputers, True, _
                "[BOSComputer_ID] int IDENTITY(1,1) NOT NULL, " & _
                "[ComputerName] nvarchar (255) NOT NULL, " & _
                "[FirstCommunication] datetime NULL, " & _
                "[LastCommunication] datetime NULL, " & _
                "[CheckSum] nvarchar (255) NULL, " & _
                "[Active] bit NOT NULL")
            If strError <> "" Then GoTo cleanup

            strError = RecreateTable(TableNameGroup, True, _
                "[Group_ID] int IDENTITY(1,1) NOT NULL, " & _
                "[GroupName] nvarchar (255) NULL," & _
                "[Active] bit NOT NULL")
            If strError <> "" Then GoTo cleanup

            strError = RecreateTable(TableNamePerson, True, _
                "[Person_ID] int IDENTITY(1,1) NOT NULL, " & _
                "[FirstName] nvarchar (255) NULL, " & _
                "[SecondName] nvarchar (255) NULL, " & _
                "[UserName] nvarchar (255) NULL, " & _
                "[Password] nvarchar (255) NULL, " & _
                "[EmailAddress] nvarchar (50) NULL, " & _
                "[Phone] nvarchar (255) NULL, " & _
                "[Office] nvarchar (50) NULL, " & _
                "[Active] bit NOT NULL")
            If strError <> "" Then GoTo cleanup

            ' Each Role_Is... flag has a default of 0 and is NOT NULL, so a role inserted without
            ' them starts with all four flags false.
            strError = RecreateTable(TableNameRole, True, _
                "[Role_ID] int IDENTITY(1,1) NOT NULL, " & _
                "[Role_Code] nvarchar (50) NOT NULL, " & _
                "[RoleName] nvarchar (50) NULL, " & _
                "[Role_IsGlobalLevel] bit default 0 NOT NULL, " & _
                "[Role_IsTaskLevel] bit default 0 NOT NULL, " & _
                "[Role_IsPersonLevel] bit default 0 NOT NULL, " & _
                "[Role_IsGroupLevel] bit default 0 NOT NULL")
            If strError <> "" Then GoTo cleanup

            strError = RecreateTable(TableNameTaskType, True, _
                "[TaskType_ID] int IDENTITY(1,1) NOT NULL, " & _
                "[TaskTypeName] nvarchar (50) NULL")
            If strError <> "" Then GoTo cleanup

            strError = RecreateTable(TableNameWinIdentity, True, _
                "[WinIdentity_ID] int IDENTITY(1,1) NOT NULL, " & _
                "[UserName] nvarchar (63) NULL, " & _
                "[DomainName] nvarchar (63) NULL")
            If strError <> "" Then GoTo cleanup

            strError = RecreateTable(TableNameWorkRule, True, _
                "[WorkRule_ID] int IDENTITY(1,1) NOT NULL, " & _
                "[WorkRuleType_ID] int NOT NULL, " & _
                "[Value] int NOT NULL")
            If strError <> "" Then GoTo cleanup

        End If

        ' Shared by both back ends. Primary keys come first because a foreign key can only
        ' reference columns covered by a primary key or unique constraint, so every REFERENCES
        ' target below needs its pk_ constraint already in place. Tables are named by literal
        ' here, so on Jet these statements reach the rebuilt tables only where the TableName
        ' constants hold these same names. Link tables get composite keys, so a pair such as
        ' Group_ID 3 with Role_ID 7 may appear once; an existing duplicate makes this step fail
        ' and stops the update.
        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableGroupGlobRole ADD CONSTRAINT pk_GroupGlobRole PRIMARY KEY ([Group_ID], [Role_ID])", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableGroupGroup ADD CONSTRAINT pk_GroupGroup PRIMARY KEY ([Group_ID], [AssignedGroup_ID])", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableGroupPerson ADD CONSTRAINT pk_GroupPerson PRIMARY KEY ([Group_ID], [AssignedPerson_ID])", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tablePersonWinID ADD CONSTRAINT pk_PersonWinID PRIMARY KEY ([Person_ID], [WinIdentity_ID])", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        ' Task_ID needs this key before fk_WorkItem_Task, fk_GroupTaskRole_AssignedTask,
        ' fk_PersTaskRole_AssignedTask and the self-referencing fk_Task_ParentTask can be created.
        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableTask ADD CONSTRAINT pk_Task PRIMARY KEY (Task_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableWorkItem ADD CONSTRAINT pk_WorkItem PRIMARY KEY (Work_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableAccountCodes ADD  CONSTRAINT pk_AccountCodes PRIMARY KEY (AccountCode_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableBOSComputers ADD CONSTRAINT pk_BOSComputers PRIMARY KEY (BOSComputer_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        ' Besides its primary key, tableBOSComputers allows each ComputerName only once; duplicate
        ' names already stored would make this step fail.
        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableBOSComputers ADD CONSTRAINT uq_ComputerName UNIQUE (ComputerName)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableGroup ADD CONSTRAINT pk_Group PRIMARY KEY (Group_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tablePerson ADD CONSTRAINT pk_Person PRIMARY KEY (Person_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableRole ADD CONSTRAINT pk_Role PRIMARY KEY (Role_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableTaskType ADD CONSTRAINT pk_TaskType PRIMARY KEY (TaskType_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableWinIdentity ADD CONSTRAINT pk_WinIdentity PRIMARY KEY (WinIdentity_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableWorkRule ADD CONSTRAINT pk_WorkRule PRIMARY KEY (WorkRule_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        ' Foreign keys follow. Each one requires every existing non-null value in the child column
        ' to match a row in the referenced table; otherwise the statement fails and the update
        ' stops.
        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableGroupGlobRole ADD CONSTRAINT fk_GroupGlobRole_Group FOREIGN KEY (Group_ID) REFERENCES tableGroup (Group_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableGroupGlobRole ADD CONSTRAINT fk_GroupGlobRole_Role FOREIGN KEY (Role_ID) REFERENCES tableRole (Role_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableGroupGroup ADD CONSTRAINT fk_GroupGroup_Group FOREIGN KEY (Group_ID) REFERENCES tableGroup (Group_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        ' tableGroupGroup references tableGroup twice: once for the owning group and once for the
        ' assigned group.
        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableGroupGroup ADD CONSTRAINT fk_GroupGroup_AssignedGroup FOREIGN KEY (AssignedGroup_ID) REFERENCES tableGroup (Group_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableGroupGroupRole ADD CONSTRAINT fk_GroupGroupRole_Group FOREIGN KEY (Group_ID) REFERENCES tableGroup (Group_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableGroupGroupRole ADD CONSTRAINT fk_GroupGroupRole_AssignedGroup FOREIGN KEY (AssignedGroup_ID) REFERENCES tableGroup (Group_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableGroupGroupRole ADD CONSTRAINT fk_GroupGroupRole_Role FOREIGN KEY (Role_ID) REFERENCES tableRole (Role_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableGroupPerson ADD CONSTRAINT fk_GroupPerson_Group FOREIGN KEY (Group_ID) REFERENCES tableGroup (Group_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableGroupPerson ADD CONSTRAINT fk_GroupPerson_AssignedPerson FOREIGN KEY (AssignedPerson_ID) REFERENCES tablePerson (Person_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableGroupPersRole ADD CONSTRAINT fk_GroupPersRole_Group FOREIGN KEY (Group_ID) REFERENCES tableGroup (Group_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableGroupPersRole ADD CONSTRAINT fk_GroupPersRole_AssignedPerson FOREIGN KEY (AssignedPerson_ID) REFERENCES tablePerson (Person_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableGroupPersRole ADD CONSTRAINT fk_GroupPersRole_Role FOREIGN KEY (Role_ID) REFERENCES tableRole (Role_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableGroupTaskRole ADD CONSTRAINT fk_GroupTaskRole_Group FOREIGN KEY (Group_ID) REFERENCES tableGroup (Group_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableGroupTaskRole ADD CONSTRAINT fk_GroupTaskRole_AssignedTask FOREIGN KEY (AssignedTask_ID) REFERENCES tableTask (Task_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableGroupTaskRole ADD CONSTRAINT fk_GroupTaskRole_Role FOREIGN KEY (Role_ID) REFERENCES tableRole (Role_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableGroupWrkRule ADD CONSTRAINT fk_GroupWrkRule_Group FOREIGN KEY (Group_ID) REFERENCES tableGroup (Group_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableGroupWrkRule ADD CONSTRAINT fk_GroupWrkRule_WorkRule FOREIGN KEY (WorkRule_ID) REFERENCES tableWorkRule (WorkRule_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tablePersGlobRole ADD CONSTRAINT fk_PersGlobRole_Person FOREIGN KEY (Person_ID) REFERENCES tablePerson (Person_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tablePersGlobRole ADD CONSTRAINT fk_PersGlobRole_Role FOREIGN KEY (Role_ID) REFERENCES tableRole (Role_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tablePersGroupRole ADD CONSTRAINT fk_PersGroupRole_Person FOREIGN KEY (Person_ID) REFERENCES tablePerson (Person_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tablePersGroupRole ADD CONSTRAINT fk_PersGroupRole_AssignedGroup FOREIGN KEY (AssignedGroup_ID) REFERENCES tableGroup (Group_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tablePersGroupRole ADD CONSTRAINT fk_PersGroupRole_Role FOREIGN KEY (Role_ID) REFERENCES tableRole (Role_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tablePersonWinID ADD CONSTRAINT fk_PersonWinID_Person FOREIGN KEY (Person_ID) REFERENCES tablePerson (Person_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tablePersonWinID ADD CONSTRAINT fk_PersonWinID_WinIdentity FOREIGN KEY (WinIdentity_ID) REFERENCES tableWinIdentity (WinIdentity_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tablePersPersRole ADD CONSTRAINT fk_PersPersRole_Person FOREIGN KEY (Person_ID) REFERENCES tablePerson (Person_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        ' tablePersPersRole links two people, so both Person_ID and AssignedPerson_ID point at
        ' tablePerson.
        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tablePersPersRole ADD CONSTRAINT fk_PersPersRole_AssignedPerson FOREIGN KEY (AssignedPerson_ID) REFERENCES tablePerson (Person_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tablePersPersRole ADD CONSTRAINT fk_PersPersRole_Role FOREIGN KEY (Role_ID) REFERENCES tableRole (Role_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tablePersTaskRole ADD CONSTRAINT fk_PersTaskRole_Person FOREIGN KEY (Person_ID) REFERENCES tablePerson (Person_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tablePersTaskRole ADD CONSTRAINT fk_PersTaskRole_AssignedTask FOREIGN KEY (AssignedTask_ID) REFERENCES tableTask (Task_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tablePersTaskRole ADD CONSTRAINT fk_PersTaskRole_Role FOREIGN KEY (Role_ID) REFERENCES tableRole (Role_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tablePersWrkRule ADD CONSTRAINT fk_PersWrkRule_Person FOREIGN KEY (Person_ID) REFERENCES tablePerson (Person_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tablePersWrkRule ADD CONSTRAINT fk_PersWrkRule_WorkRule FOREIGN KEY (WorkRule_ID) REFERENCES tableWorkRule (WorkRule_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        ' tableWorkItem's keys rely on pk_Person and pk_Task, which were added earlier in this
        ' sequence.
        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableWorkItem ADD CONSTRAINT fk_WorkItem_Person FOREIGN KEY (Person_ID) REFERENCES tablePerson (Person_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableWorkItem ADD CONSTRAINT fk_WorkItem_Task FOREIGN KEY (Task_ID) REFERENCES tableTask (Task_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        'Cleanup any bad data in the new tableTask fields
        strError = ExecuteNonQueryOnDatabase("UPDATE tableTask SET TaskType_ID = NULL WHERE (TaskType_ID < 1)", "", -4, -1)
        ' Ids generated by IDENTITY(1,1) start at 1, so a value below 1, such as 0 or -1, can
        ' never match a row. Such values become NULL, which a foreign key does not check. A task
        ' with TaskType_ID 0 ends up NULL, while one with TaskType_ID 5 is left as is and must
        ' match a tableTaskType row for the constraint step below to succeed.
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("UPDATE tableTask SET ParentTask = NULL WHERE (ParentTask < 1)", "", -4, -1)
        ' ParentTask gets the same treatment, so a top-level task stored with ParentTask 0 becomes
        ' NULL and passes the self-referencing key below.
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("UPDATE tableTask SET AccountCode = NULL WHERE (AccountCode < 1)", "", -4, -1)
        ' AccountCode likewise; all three cleanups run on both back ends.
        If strError <> "" Then GoTo cleanup

        'We have to define the foreign keys on tableTask after we cleanup any bad data
        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableTask ADD CONSTRAINT fk_Task_TaskType FOREIGN KEY (TaskType_ID) REFERENCES tableTaskType (TaskType_ID)", "", -4, -1)
        ' These three keys are added only after the UPDATEs above; created earlier, any stored 0
        ' would have made the statement fail.
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableTask ADD CONSTRAINT fk_Task_ParentTask FOREIGN KEY (ParentTask) REFERENCES tableTask (Task_ID)", "", -4, -1)
        ' A self-reference: ParentTask must name an existing Task_ID in the same table, or be
        ' NULL.
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE tableTask ADD CONSTRAINT fk_Task_AccountCode FOREIGN KEY (AccountCode) REFERENCES tableAccountCodes (AccountCode_ID)", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE [tablePerson] ADD [EmployeeCode] nvarchar (50) NULL", "", -4, -1)
        ' EmployeeCode is nullable, so existing people are left without a code and no fill step is
        ' needed.
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE [tableGroupPerson] ADD [IsPrimaryGroup] bit DEFAULT 0 NOT NULL", "", -4, -1)
        ' Because of DEFAULT 0, SQL Server fills existing rows with 0 as the NOT NULL column is
        ' added. Every current membership therefore starts as not primary, with no separate fill
        ' step.
        If strError <> "" Then GoTo cleanup

        'Add the field to hold the UTC Offset to each Work Item
        strError = ExecuteNonQueryOnDatabase("ALTER TABLE [tableWorkItem] ADD [UTCOffset] smallint NULL", "", -4, 90)
        ' UTCOffset follows a three-step pattern that StartDate repeats below: add the column as
        ' nullable, fill every row, then tighten it to NOT NULL. Adding it NOT NULL with no
        ' default would fail on a table that already holds rows. These column steps pass 90 rather
        ' than -1 as the last argument to ExecuteNonQueryOnDatabase.
        If strError <> "" Then GoTo cleanup

        'We can't make this field NotNull until after we update it with the UTC value from the initial run
        strError = ExecuteNonQueryOnDatabase("UPDATE tableWorkItem SET UTCOffset = " & intUTCOffSet.ToString, "", -4, 90)
        ' intUTCOffSet was taken once, before any change, as whole minutes from UTC on the machine
        ' running the update, including any daylight saving in effect at that moment. Every
        ' existing work item receives that one value: a clock at UTC-5 gives -300 and one at
        ' UTC+5:30 gives 330, both within smallint. The UPDATE has no WHERE clause and so covers
        ' all rows.
        If strError <> "" Then GoTo cleanup

        ' The column can become NOT NULL only after every row holds a value; a row left NULL would
        ' make this ALTER fail.
        strError = ExecuteNonQueryOnDatabase("ALTER TABLE [tableWorkItem] ALTER COLUMN [UTCOffset] smallint NOT NULL", "", -4, 90)
        If strError <> "" Then GoTo cleanup

        'Add the StartDate column to the tableTask
        strError = ExecuteNonQueryOnDatabase("ALTER TABLE [tableTask] ADD [StartDate] smalldatetime NULL", "", -4, 90)
        ' tableTask gains StartDate through the same add, fill and tighten steps as UTCOffset.
        If strError <> "" Then GoTo cleanup

        'We can't make this field NotNull until after we update it with an initial date
        strError = ExecuteNonQueryOnDatabase("UPDATE tableTask SET StartDate = '1/1/2000 00:00'", "", -4, 90)
        ' Every task gets 1/1/2000 at midnight. With day and month both 1, the literal reads the
        ' same whether the server parses it month first or day first.
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE [tableTask] ALTER COLUMN [StartDate] smalldatetime NOT NULL", "", -4, 90)
        If strError <> "" Then GoTo cleanup

        'Add the StartDate column to the tablePerson
        strError = ExecuteNonQueryOnDatabase("ALTER TABLE [tablePerson] ADD [StartDate] smalldatetime NULL", "", -4, 90)
        ' tablePerson, and then tableGroup, repeat the same three steps with the same initial
        ' date.
        If strError <> "" Then GoTo cleanup

        'We can't make this field NotNull until after we update it with an initial date
        strError = ExecuteNonQueryOnDatabase("UPDATE tablePerson SET StartDate = '1/1/2000 00:00'", "", -4, 90)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE [tablePerson] ALTER COLUMN [StartDate] smalldatetime NOT NULL", "", -4, 90)
        If strError <> "" Then GoTo cleanup

        'Add the StartDate column to the tableGroup
        strError = ExecuteNonQueryOnDatabase("ALTER TABLE [tableGroup] ADD [StartDate] smalldatetime NULL", "", -4, 90)
        If strError <> "" Then GoTo cleanup

        'We can't make this field NotNull until after we update it with an initial date
        strError = ExecuteNonQueryOnDatabase("UPDATE tableGroup SET StartDate = '1/1/2000 00:00'", "", -4, 90)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("ALTER TABLE [tableGroup] ALTER COLUMN [StartDate] smalldatetime NOT NULL", "", -4, 90)
        If strError <> "" Then GoTo cleanup

        strError = ExecuteNonQueryOnDatabase("UPDATE [tableVersion] SET [MinimumBOSVersion] = '1.0.33.0', [MinimumMSOIVersion] = '1.0.33.0', [LowestMinimumBOSVersion] = '1.0.33.0', [LowestMinimumMSOIVersion] = '1.0.33.0', [DatabaseVersion] = '" & strVersionNumber & "'", "", -4, -1)
        If strError <> "" Then GoTo cleanup

        ' strDatabaseVersion is emptied once tableVersion holds the new value.
        strDatabaseVersion = ""

        'Tell the user we were successful
        theUpdateProgressItemCallBack.Invoke(progItem, "$$$NOTSET$$$", ProgressItem.ProgressStatus.Success)

        ' Reached only when every step succeeded, so strError is empty here and the caller sees
        ' success.
        Return strError

' Every GoTo lands here with strError holding the failing step's message. All of them come after
' the progress entry was created, so progItem is set when the failure is reported.
cleanup:

        'Tell the user we failed
        theUpdateProgressItemCallBack.Invoke(progItem, "$$$NOTSET$$$", ProgressItem.ProgressStatus.Failure)

        'Error was encountered
        Return strError

    End Function

#End Region

End Class
