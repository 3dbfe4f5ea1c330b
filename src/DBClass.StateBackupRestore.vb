' Classifies how far a database has been filled and checks its version, and backs up, restores and
' rebuilds tables on either a SQL Server or a Jet (MDB) backend. DatabaseState reads the version
' table first, then counts rows in a fixed list of tables through QueryTableHasRows. Backup and
' restore branch on SelectedDBConnectionType: SQL Server runs BACKUP or RESTORE against Master,
' while Jet copies the MDB file. On SQL Server, RestoreDatabase first ends other sessions with
' KillSleepingProcessesInSQLConnectionPool and then runs ReleaseKilledPooledConnections with the
' count that call returned. Most methods report failure as a message string and success as an
' empty string.
Option Strict On
Option Explicit On 

Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.IO
Imports System.Globalization

Partial Public Class DBClass

    ''' <summary>
    ''' Returns Empty, AlmostEmpty or Populated, or stops early with a version, connection or query
    ''' state. ErrorPopulatedTableNumber ends as -1 if no table counted as populated, 1000 if the
    ''' version table caused it, or otherwise the tableNames index of the first populated table.
    ''' </summary>
    Public Function DatabaseState(ByVal ApplicationName As ApplicationNameType, ByVal ApplicationVersion As String, ByRef ErrorPopulatedTableNumber As Integer, ByRef ErrorDescription As String) As DatabaseStateType
        Dim index As Integer
        Dim rowCount As Long
        Dim tableNames As ArrayList
        Dim hasRows As TableHasRowsType
        Dim state As DatabaseStateType = DatabaseStateType.DatabaseUnknownState

        ErrorPopulatedTableNumber = -1
        tableNames = New ArrayList
        tableNames.Add(TableNameBOSComputers)
        tableNames.Add(TableNameCatType)
        tableNames.Add(TableNameGroup)
        tableNames.Add(TableNameGroup_AssignedGlobal_Role)
        tableNames.Add(TableNameGroup_AssignedGroup_RoleName)
        tableNames.Add(TableNameGroup_AssignedPerson_RoleName)
        tableNames.Add(TableNameGroup_AssignedTask_Role)
        tableNames.Add(TableNameGroup_WorkRule)
        tableNames.Add(TableNameGroupGroup)
        tableNames.Add(TableNameGroupPerson)
        tableNames.Add(TableNamePerson)
        tableNames.Add(TableNamePerson_AssignedGlobal_Role)
        tableNames.Add(TableNamePerson_AssignedGroup_Role)
        tableNames.Add(TableNamePerson_AssignedPerson_Role)
        tableNames.Add(TableNamePerson_AssignedTask_Role)
        tableNames.Add(TableNamePerson_WinID)
        tableNames.Add(TableNamePerson_WorkRule)
        tableNames.Add(TableNameRole)
        tableNames.Add(TableNameSettings)
        tableNames.Add(TableNameStatistics)
        tableNames.Add(TableNameTask)
        tableNames.Add(TableNameTaskType)
        tableNames.Add(TableNameWinIdentity)
        tableNames.Add(TableNameWorkItem)
        tableNames.Add(TableNameWorkRule)
        ' Each category number adds three per-category table names. For example, MaxCategoryTypes
        ' = 3 adds nine names with suffixes 1 to 3.
        For index = 1 To MaxCategoryTypes
            tableNames.Add(TableNameCatPrefix & index.ToString())
            tableNames.Add(TableNameTaskCatPrefix & index.ToString())
            tableNames.Add(TableNameWorkItemCatPrefix & index.ToString())
        Next

        ' The version table is checked first. Exactly one row is what a freshly set-up database
        ' holds. If the table has no rows, control falls through with the state still unknown and
        ' every version check is skipped.
        hasRows = QueryTableHasRows(TableNameVersion, ErrorDescription, rowCount)
        Dim bosVersion As String
        Dim clientVersion As String
        Dim requiredVersion As String
        Select Case hasRows
            Case TableHasRowsType.Yes
                If rowCount = 1 Then
                    If state = DatabaseStateType.DatabaseUnknownState Then
                        state = DatabaseStateType.DatabaseAlmostEmpty
                    End If
                Else
                    ' 1000 lies outside the tableNames index range, so it marks the version table
                    ' as the cause.
                    ErrorPopulatedTableNumber = 1000
                    state = DatabaseStateType.DatabasePopulated
                End If
                ' Fills bosVersion, clientVersion and the strDatabaseVersion field. A non-empty
                ' ErrorDescription afterwards means the version data could not be read.
                GetDBVersionInfo(bosVersion, clientVersion, strDatabaseVersion, ErrorDescription)
                If ErrorDescription <> "" Then
                    Return DatabaseStateType.DatabaseInvalid
                End If
                ' The BOS and client applications compare against the minimum version stored in
                ' the database. The wizard compares against a fixed version instead.
                If ApplicationName = ApplicationNameType.SeltaZoBOS Then
                    requiredVersion = bosVersion
                ElseIf ApplicationName = ApplicationNameType.SeltaZoClient Then
                    requiredVersion = clientVersion
                ElseIf ApplicationName = ApplicationNameType.SeltaZoDatabaseWizard Then
                    requiredVersion = "1.4.6"
                End If
                ' An empty required version skips this check. If the application is 1.4.5 and the
                ' required version is 1.4.6, IsNewerVersion reports Older and the result is
                ' ApplicationOutOfDate.
                If requiredVersion.Trim().Length > 0 AndAlso GeneralFuncs.IsNewerVersion(ApplicationVersion.Trim(), requiredVersion.Trim()) = IsNewerVersionType.Older Then
                    Return DatabaseStateType.ApplicationOutOfDate
                End If
                ' A blank stored database version is treated the same as one older than
                ' MinimumDatabaseVersion.
                If strDatabaseVersion.Trim().Length > 0 Then
                    If GeneralFuncs.IsNewerVersion(strDatabaseVersion.Trim(), MinimumDatabaseVersion) = IsNewerVersionType.Older Then
                        Return DatabaseStateType.DatabaseOutOfDate
                    End If
                Else
                    Return DatabaseStateType.DatabaseOutOfDate
                End If
            Case TableHasRowsType.SQLConnectionError
                Return DatabaseStateType.DatabaseConnectionError
            Case TableHasRowsType.SQLQueryError
                Return DatabaseStateType.DatabaseInvalid
            Case TableHasRowsType.SQLDatabaseNotSet
                Return DatabaseStateType.DatabaseNotSet
        End Select

        ' Only seed content counts as almost empty: Person or Person_AssignedGlobal_Role with
        ' exactly one row, a category table with exactly two rows, or Settings, Role, Statistics
        ' and TaskType with any number of rows. Any other table with rows makes the database
        ' Populated.
        For index = 0 To tableNames.Count - 1
            hasRows = QueryTableHasRows(Convert.ToString(tableNames(index)), ErrorDescription, rowCount)
            Select Case hasRows
                Case TableHasRowsType.Yes
                    ' A category table matches only if its name is TableNameCatPrefix followed by
                    ' digits alone. For example, TableNameCatPrefix & "3" with two rows counts as
                    ' almost empty, but the same table with three rows counts as populated.
                    If (rowCount = 1 AndAlso (Convert.ToString(tableNames(index)) = TableNamePerson OrElse Convert.ToString(tableNames(index)) = TableNamePerson_AssignedGlobal_Role)) OrElse _
                       ((rowCount = 2 AndAlso Convert.ToString(tableNames(index)).StartsWith(TableNameCatPrefix) AndAlso GeneralFuncs.IsNumeric(Convert.ToString(tableNames(index)).Substring(TableNameCatPrefix.Length), NumberStyles.None)) OrElse _
                       (Convert.ToString(tableNames(index)) = TableNameSettings OrElse Convert.ToString(tableNames(index)) = TableNameRole OrElse Convert.ToString(tableNames(index)) = TableNameStatistics OrElse Convert.ToString(tableNames(index)) = TableNameTaskType)) Then
                        ' The state only moves up from unknown, so a Populated result from an
                        ' earlier table is never lowered.
                        If state = DatabaseStateType.DatabaseUnknownState Then
                            state = DatabaseStateType.DatabaseAlmostEmpty
                        End If
                    Else
                        state = DatabaseStateType.DatabasePopulated
                        ' Keeps the first cause found. A 1000 set by the version table is
                        ' non-negative, so it is never replaced.
                        If ErrorPopulatedTableNumber < 0 Then
                            ErrorPopulatedTableNumber = index
                        End If
                    End If
                Case TableHasRowsType.SQLConnectionError
                    Return DatabaseStateType.DatabaseConnectionError
                Case TableHasRowsType.SQLQueryError
                    Return DatabaseStateType.DatabaseInvalid
                Case TableHasRowsType.SQLDatabaseNotSet
                    Return DatabaseStateType.DatabaseNotSet
            End Select
        Next

        ' Reached with the state still unknown only when no checked table returned rows.
        If state = DatabaseStateType.DatabaseUnknownState Then
            state = DatabaseStateType.DatabaseEmpty
        End If
        Return state
    End Function

    ''' <summary>
    ''' Returns "" on success. On SQL Server ".BAK" is appended to DBBakLocation, but the Jet copy
    ''' uses DBBakLocation exactly as given.
    ''' </summary>
    Friend Function BackupDatabase(ByVal DBBakLocation As String) As String
        Dim result As String = "Unknown Error in BackupDatabase method"

        If SelectedDBConnectionType = DBConnectionType.MSSqlDB Then
            ' Brackets and quotes are doubled so the database name and path stay inside their
            ' delimiters in the SQL text.
            result = ExecuteNonQueryOnDatabase("BACKUP DATABASE [" & MSSqlDatabase.Replace("]", "]]") & "] TO DISK = '" & DBBakLocation.Replace("'", "''") & ".BAK'", "Master", -4, -1)
        ElseIf SelectedDBConnectionType = DBConnectionType.JetDB Then
            ' A Jet backup never overwrites an existing file.
            If File.Exists(DBBakLocation) Then
                result = String.Format("The filename chosen for the backup is already in use - {0}", DBBakLocation)
            ElseIf Not File.Exists(JetDBPath) Then
                result = String.Format("The database file was not found - {0}", JetDBPath)
            Else
                Try
                    File.Copy(JetDBPath, DBBakLocation)
                    ' The file's existence is checked again after the copy, so a silent copy
                    ' failure is still reported and logged.
                    If Not File.Exists(DBBakLocation) Then
                        result = String.Format("MDB File ({0}) copied without an error, but now it doesn't exist - {1}", JetDBPath, DBBakLocation)
                        GeneralFuncs.LogEvent(result, "")
                        Exit Try
                    End If
                    result = ""
                Catch ex As Exception
                    result = String.Format("Couldn't copy MDB file ({0}) to backup location ({1}) - {2}", JetDBPath, DBBakLocation, ex.Message)
                    GeneralFuncs.LogEvent(result, "")
                    GeneralFuncs.LogEvent(ex, False, "")
                End Try
            End If
        Else
            ' Any other connection type throws instead of returning a message.
            Throw New Exception(String.Format("Unexpected SelectedDBConnectionType in BackupDatabase.  {0}", Convert.ToInt32(SelectedDBConnectionType)))
        End If

        Return result
    End Function

    ''' <summary>
    ''' On SQL Server this kills every user session on the current database, whatever its status. It
    ''' sets connectionsKilled to the number of sessions found. On Jet it releases the OLE DB pool
    ''' and removes the lock file.
    ''' </summary>
    Friend Function KillSleepingProcessesInSQLConnectionPool(Optional ByRef connectionsKilled As Integer = 10) As String
        Dim result As String = "Unknown Error in KillSleepingProcessesInSQLConnectionPool method"
        Dim dt As DataTable
        Dim sql As String
        Dim rowIndex As Integer
        Dim promptTime As Integer
        Dim answer As DialogResult

        If SelectedDBConnectionType = DBConnectionType.MSSqlDB Then
            ' Session ids of 50 and below are SQL Server system sessions, so they are excluded.
            sql = String.Format("SELECT spid, uid=rtrim(loginame), Program_name=rtrim(Program_name), dbname=db_name(dbid), status=rtrim(status) FROM   master.dbo.sysprocesses WHERE db_name(master.dbo.sysprocesses.dbid) = '{0}' AND spid > 50", MSSqlDatabase.Replace("'", "''"))
            dt = GetDataTableFromDatabase(sql, result, "Master")
            GeneralFuncs.LogEvent(String.Format("KillSleepingProcessesInSQLConnectionPool - {0} Processes found for DB {1}", dt.Rows.Count, MSSqlDatabase), "")
            If result <> "" Then
                Return result
            End If

            ' The count is set before any kill happens. RestoreDatabase passes it on to
            ' ReleaseKilledPooledConnections to limit the number of probe queries.
            connectionsKilled = dt.Rows.Count
            result = "Unknown Error in KillSleepingProcessesInSQLConnectionPool method (2)"
            If dt.Rows.Count = 0 Then
                result = ""
            ElseIf dt.Rows.Count > 0 Then
                For rowIndex = 0 To dt.Rows.Count - 1
                    result = String.Format("Unknown Error in KillSleepingProcessesInSQLConnectionPool method (3-{0})", rowIndex)
                    sql = String.Format("kill {0};", dt.Rows(rowIndex)(0))
                    GeneralFuncs.LogEvent(String.Format("KillSleepingProcessesInSQLConnectionPool - Attempting to kill SPID {0} (User {1})", dt.Rows(rowIndex)(0), dt.Rows(rowIndex)(1)), "")
                    result = ExecuteNonQueryOnDatabase(sql, "Master", -4, -1)
                    ' Stops at the first failed kill. Sessions already killed stay killed.
                    If result <> "" Then
                        Return result
                    End If
                    GeneralFuncs.LogEvent(String.Format("KillSleepingProcessesInSQLConnectionPool - Killed SPID {0} (User {1})", dt.Rows(rowIndex)(0), dt.Rows(rowIndex)(1)), "")
                Next
            Else
                Throw New Exception("Negative row count returned in KillSleepingProcessesInSQLConnectionPool")
            End If
        ElseIf SelectedDBConnectionType = DBConnectionType.JetDB Then
            ' Releasing the OLE DB pool and collecting garbage lets this process's open handles
            ' close, so the lock file can be removed.
            System.Data.OleDb.OleDbConnection.ReleaseObjectPool()
            GC.Collect()
            ' The lock file path replaces the last four characters of the MDB path. For example,
            ' "db.mdb" becomes "db.ldb".
            If File.Exists(JetDBPath.Trim().Substring(0, JetDBPath.Trim().Length - 4) & ".ldb") Then
                Try
                    File.Delete(JetDBPath.Trim().Substring(0, JetDBPath.Trim().Length - 4) & ".ldb")
                    result = ""
                Catch ex As Exception
                    result = String.Format("MDB database ({0}) cannot be opened exclusively because another user has it open - {1}", JetDBPath, ex.Message)
                    ' promptTime starts 25 seconds ahead, so the check below first passes about 30
                    ' seconds after the failed delete. After each Retry it passes again every 5
                    ' seconds, while the loop polls every 800 ms. Cancel leaves the error message
                    ' as the result.
                    promptTime = Environment.TickCount + 25000
                    Do
                        If Not File.Exists(JetDBPath.Trim().Substring(0, JetDBPath.Trim().Length - 4) & ".ldb") Then
                            connectionsKilled = 0
                            result = ""
                            Exit Do
                        End If
                        If Environment.TickCount - promptTime >= 5000 Then
                            answer = MessageBox.Show(String.Format("{0}{1}{1}Would you like to retry?", result, Environment.NewLine), "TimePortrait", MessageBoxButtons.RetryCancel, MessageBoxIcon.Question)
                            If answer <> DialogResult.Retry Then
                                Exit Do
                            End If
                            promptTime = Environment.TickCount
                        End If
                        Threading.Thread.Sleep(800)
                    Loop
                End Try
            Else
                ' With no lock file present there is nothing to release, so no connections are
                ' reported.
                connectionsKilled = 0
                result = ""
            End If
        Else
            Throw New Exception("The KillSleepingProcessesInSQLConnectionPool method can only be called when connected to an SQL Server or MDB database")
        End If

        Return result
    End Function

    ''' <summary>
    ''' Sends up to connectionsToBekilled probe queries. It stops at the first probe that succeeds
    ''' or fails with a message other than the network error, and writes the number of network-error
    ''' failures back. For example, with 3 passed in, two failures followed by a success set it to
    ''' 2. If every probe fails, the value is left unchanged and nothing is logged.
    ''' </summary>
    Friend Sub ReleaseKilledPooledConnections(Optional ByRef connectionsToBekilled As Integer = 10)
        Dim result As String = "Unknown Error in ReleaseKilledPooledConnections method"
        Dim connectionIndex As Integer

        For connectionIndex = 0 To connectionsToBekilled - 1
            ' Passes an empty database argument rather than "Master".
            result = ExecuteNonQueryOnDatabase("SELECT id FROM sysObjects WHERE id=1", "", -4, -1)
            If result = "" OrElse Not result.EndsWith("General network error.  Check your network documentation.") Then
                connectionsToBekilled = connectionIndex
                GeneralFuncs.LogEvent(String.Format("Released {0} Killed Pooled Connections", connectionsToBekilled), "")
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' The SQL Server branch ends other sessions, restores from DBBakLocation with ".BAK" appended,
    ''' and then releases the dead pooled connections. The Jet branch overwrites the MDB file with
    ''' DBBakLocation exactly as given, without clearing its lock file first.
    ''' </summary>
    Friend Function RestoreDatabase(ByVal DBBakLocation As String) As String
        Dim connectionsKilled As Integer
        Dim result As String = "Unknown Error in RestoreDatabase method"

        If SelectedDBConnectionType = DBConnectionType.MSSqlDB Then
            result = KillSleepingProcessesInSQLConnectionPool(connectionsKilled)
            If result <> "" Then
                Return result
            End If
            ' A placeholder that is replaced straight away by the result of the RESTORE.
            result = "Unknown Error in RestoreDatabase method (2)"
            result = ExecuteNonQueryOnDatabase("RESTORE DATABASE [" & MSSqlDatabase.Replace("]", "]]") & "] FROM DISK = '" & DBBakLocation.Replace("'", "''") & ".BAK'", "Master", -4, -1)
            If result <> "" Then
                Return result
            End If
            ' Runs only after a successful restore, using the session count returned by the kill
            ' step.
            ReleaseKilledPooledConnections(connectionsKilled)
            result = ""
        ElseIf SelectedDBConnectionType = DBConnectionType.JetDB Then
            If Not File.Exists(DBBakLocation) Then
                result = String.Format("The backup file was not found - {0}", DBBakLocation)
            Else
                Try
                    File.Copy(DBBakLocation, JetDBPath, True)
                    If Not File.Exists(JetDBPath) Then
                        result = String.Format("MDB File copied without an error, but now it doesn't exist - {0}", JetDBPath)
                        GeneralFuncs.LogEvent(result, "")
                        Exit Try
                    End If
                    result = ""
                Catch ex As Exception
                    result = "Couldn't copy MDB file from backup location - " & ex.Message
                    GeneralFuncs.LogEvent(result, "")
                    GeneralFuncs.LogEvent(ex, False, "")
                End Try
            End If
        Else
            Throw New Exception(String.Format("Unexpected SelectedDBConnectionType in RestoreDatabase.  {0}", Convert.ToInt32(SelectedDBConnectionType)))
        End If

        Return result
    End Function

    ''' <summary>
    ''' Rebuilds tableName with the column definition in tableColumns by copying its rows out to a
    ''' holding table named with a trailing "2" and back again. Both SELECT * copies need the old
    ''' and new tables to have matching column order and count. A failure partway through returns
    ''' the error and leaves the steps already done in place. After the drop, for example, the rows
    ''' exist only in the holding table.
    ''' </summary>
    Private Function RecreateTable(ByVal tableName As String, ByVal IdentityInsert As Boolean, ByVal tableColumns As String) As String
        Dim result As String = ""
        Dim insertSql As String

        ' The holding table has no identity column, so the existing id values are copied into it
        ' unchanged.
        result = ExecuteNonQueryOnDatabase(String.Format("CREATE TABLE [{0}2] ({1})", tableName, tableColumns.Replace(" IDENTITY(1,1)", "")), "", -4, -1)
        If result <> "" Then
            Return result
        End If

        result = ExecuteNonQueryOnDatabase(String.Format("INSERT INTO {0}2 SELECT * FROM {0}", tableName), "", -4, -1)
        If result <> "" Then
            Return result
        End If

        result = ExecuteNonQueryOnDatabase(String.Format("DROP TABLE {0}", tableName), "", -4, -1)
        If result <> "" Then
            Return result
        End If

        result = ExecuteNonQueryOnDatabase(String.Format("CREATE TABLE [{0}] ({1})", tableName, tableColumns), "", -4, -1)
        If result <> "" Then
            Return result
        End If

        ' On Jet, or when IdentityInsert is False, the rows are copied back with a plain SELECT *.
        If Not (IdentityInsert And SelectedDBConnectionType = DBConnectionType.MSSqlDB) Then
            insertSql = String.Format("INSERT INTO {0} SELECT * FROM {0}2", tableName)
        Else
            ' SQL Server takes the ids back only with IDENTITY_INSERT on and the columns named.
            Dim columnNames As String = ""
            ' Each bracketed name in tableColumns becomes one column in the list. For example,
            ' "[Id] int IDENTITY(1,1), [Name] nvarchar(50)" gives "[Id], [Name]". A column written
            ' without brackets would be left out of the list.
            For Each columnName As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(tableColumns, "\[[^\]]+\]")
                If columnNames <> "" Then columnNames &= ", "
                columnNames &= columnName.Value
            Next
            insertSql = String.Format("SET IDENTITY_INSERT {0} ON; INSERT INTO {0} ({1}) SELECT {1} FROM {0}2; SET IDENTITY_INSERT {0} OFF", tableName, columnNames)
        End If
        result = ExecuteNonQueryOnDatabase(insertSql, "", -4, -1)
        If result <> "" Then
            Return result
        End If

        ' The holding table is dropped only after the copy back has succeeded, so the rows stay in
        ' it until then.
        result = ExecuteNonQueryOnDatabase(String.Format("DROP TABLE {0}2", tableName), "", -4, -1)
        If result <> "" Then
            Return result
        End If

        Return result
    End Function

End Class
