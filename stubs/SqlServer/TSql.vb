' Part of the SQL Server stand-in (see Program.vb): runs one T-SQL statement on PostgreSQL. What
' PostgreSQL lacks is rewritten or done here: [bracketed] names, IDENTITY(seed,step), SQL Server's
' types, sysdatabases, sysobjects and OBJECTPROPERTY, master.dbo.sysprocesses and kill, sp_rename,
' SET IDENTITY_INSERT, named DEFAULT constraints, ALTER COLUMN, CREATE / DROP DATABASE, and
' BACKUP / RESTORE DATABASE with pg_dump and pg_restore. Dates are read month first.
Imports System.IO
Imports Npgsql

Friend NotInheritable Class TSql

    Private Const Options As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Private Const Name As String = "(\[(?:[^\]]|\]\])+\]|[\w.]+)"
    Private Const Literal As String = "N?'((?:[^']|'')*)'"

    ''' <summary>
    ''' Here sid is 1 for templates and the postgres database and 2 for every other database; in SQL
    ''' Server, sid is the security identifier of the database owner.
    ''' </summary>
    Private Const SysDatabases As String = "(SELECT CASE WHEN lower(shobj_description(oid, 'pg_database')) = datname THEN shobj_description(oid, 'pg_database') ELSE datname::text END AS name, oid::int AS dbid, " & _
        "CASE WHEN datistemplate OR datname = 'postgres' THEN 1 ELSE 2 END AS sid FROM pg_database) AS sysdatabases"

    Private Const SysObjects As String = "(SELECT c.oid::int AS id, c.conname::text AS name, " & _
        "CASE c.contype WHEN 'f' THEN 'F' WHEN 'p' THEN 'PK' WHEN 'u' THEN 'UQ' ELSE 'C' END AS type, c.conrelid::int AS parent_obj, 1 AS uid, 0 AS status, " & _
        "CASE c.contype WHEN 'f' THEN 1 ELSE 0 END AS isforeignkey, CASE c.contype WHEN 'p' THEN 1 ELSE 0 END AS isprimarykey, " & _
        "CASE c.contype WHEN 'u' THEN 1 ELSE 0 END AS isuniquecnst, 0 AS isdefaultcnst FROM pg_constraint c WHERE c.connamespace = 'public'::regnamespace " & _
        "UNION ALL SELECT t.oid::int, t.relname::text, 'U', 0, 1, 0, 0, 0, 0, 0 FROM pg_class t WHERE t.relnamespace = 'public'::regnamespace AND t.relkind = 'r' " & _
        "UNION ALL SELECT d.oid::int, coalesce(col_description(d.adrelid, d.adnum), 'DF_' || t.relname || '_' || a.attname), 'D', d.adrelid::int, 1, 0, 0, 0, 0, 1 " & _
        "FROM pg_attrdef d JOIN pg_class t ON t.oid = d.adrelid JOIN pg_attribute a ON a.attrelid = d.adrelid AND a.attnum = d.adnum " & _
        "WHERE t.relnamespace = 'public'::regnamespace) AS sysobjects"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Master is PostgreSQL's own database; any other name is folded to lower case.
    ''' </summary>
    Friend Shared Function PostgresName(ByVal databaseName As String) As String
        If String.Equals(databaseName, "master", StringComparison.OrdinalIgnoreCase) Then Return "postgres"
        Return databaseName.ToLowerInvariant()
    End Function

    Private Shared Function Unquote(ByVal value As String) As String
        If value.StartsWith("[") Then Return value.Substring(1, value.Length - 2).Replace("]]", "]")
        Return value
    End Function

    Private Shared Function Identifier(ByVal value As String) As String
        Return """" & Unquote(value).ToLowerInvariant().Replace("""", """""") & """"
    End Function

    Private Shared Function Text(ByVal value As String) As String
        Return "'" & value.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' The statements of a batch, split at the semicolons outside quotes and brackets.
    ''' </summary>
    Friend Shared Function SplitBatch(ByVal sql As String) As List(Of String)
        Dim statements As New List(Of String)
        Dim closing As Char = Nothing
        Dim start As Integer = 0
        For index As Integer = 0 To sql.Length
            If index = sql.Length OrElse (closing = Nothing AndAlso sql.Chars(index) = ";"c) Then
                If sql.Substring(start, index - start).Trim <> "" Then statements.Add(sql.Substring(start, index - start).Trim)
                start = index + 1
            ElseIf closing <> Nothing Then
                If sql.Chars(index) = closing Then closing = Nothing
            ElseIf sql.Chars(index) = "'"c Then
                closing = "'"c
            ElseIf sql.Chars(index) = "["c Then
                closing = "]"c
            End If
        Next
        Return statements
    End Function

    Private Shared Function Run(ByVal session As TdsSession, ByVal sql As String) As Integer
        Using command As New NpgsqlCommand(sql, session.Database())
            Return command.ExecuteNonQuery()
        End Using
    End Function

    Private Shared Function Scalar(ByVal session As TdsSession, ByVal sql As String) As Object
        Using command As New NpgsqlCommand(sql, session.Database())
            Return command.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Runs one statement and writes its results and row count to the reply.
    ''' </summary>
    Friend Shared Sub Execute(ByVal session As TdsSession, ByVal statement As String, ByVal reply As TokenWriter)
        Dim m As Match
        Dim defaultColumnName As String = Nothing
        ' Storage options, DBCC commands and log backups are accepted here and have no effect,
        ' whereas SQL Server carries them out.
        If Regex.IsMatch(statement, "^(EXEC(UTE)?\s+)?sp_tableoption\b|^DBCC\s|^BACKUP\s+LOG\s", Options) Then
            ' Storage and log maintenance: nothing to do on PostgreSQL.
        ElseIf Regex.IsMatch(statement, "\bmaster\.dbo\.sysprocesses\b", Options) Then
            SysProcesses(statement, reply)
            Return
        ElseIf Check(statement, "^kill\s+(\d+)$", m) Then
            ' SQL Server's KILL ends the named session. Here Program.Kill only makes that session
            ' let go of its PostgreSQL connection, and the session stays open.
            Program.Kill(CInt(m.Groups(1).Value))
        ElseIf Check(statement, "^CREATE\s+DATABASE\s+" & Name & "$", m) Then
            CreateDatabase(session, Unquote(m.Groups(1).Value))
        ElseIf Check(statement, "^DROP\s+DATABASE\s+" & Name & "$", m) Then
            Run(session, "DROP DATABASE " & Identifier(PostgresName(Unquote(m.Groups(1).Value))))
        ElseIf Check(statement, "^BACKUP\s+DATABASE\s+" & Name & "\s+TO\s+DISK\s*=\s*" & Literal & "$", m) Then
            Tool(session, "pg_dump", "--format=custom --file=" & Argument(m.Groups(2).Value.Replace("''", "'")) & " " & Argument(PostgresName(Unquote(m.Groups(1).Value))))
        ElseIf Check(statement, "^RESTORE\s+DATABASE\s+" & Name & "\s+FROM\s+DISK\s*=\s*" & Literal & "$", m) Then
            RestoreDatabase(session, Unquote(m.Groups(1).Value), m.Groups(2).Value.Replace("''", "'"))
        ElseIf Check(statement, "^(?:EXEC(?:UTE)?\s+)?sp_rename\s+" & Literal & "\s*,\s*" & Literal & "(?:\s*,\s*" & Literal & ")?$", m) Then
            Rename(session, m.Groups(1).Value.Replace("''", "'"), m.Groups(2).Value.Replace("''", "'"))
        ElseIf Check(statement, "^SET\s+IDENTITY_INSERT\s+" & Name & "\s+(ON|OFF)$", m) Then
            ' ON is accepted and has no effect. SQL Server rejects explicit values for an identity
            ' column until the option is ON, but the GENERATED BY DEFAULT columns made by
            ' Translate accept them either way. OFF moves the sequence past the largest value in
            ' the column.
            If m.Groups(2).Value.ToUpper = "OFF" Then Reseed(session, Identifier(m.Groups(1).Value))
        ElseIf Check(statement, "^ALTER\s+TABLE\s+" & Name & "\s+ADD\s+CONSTRAINT\s+" & Name & "\s+DEFAULT\s+(.+?)\s+FOR\s+" & Name & "$", m) Then
            Dim table As String = Identifier(m.Groups(1).Value)
            Dim column As String = Identifier(m.Groups(4).Value)
            Run(session, String.Format("ALTER TABLE {0} ALTER COLUMN {1} SET DEFAULT {2}", table, column, Translate(m.Groups(3).Value)))
            Run(session, String.Format("COMMENT ON COLUMN {0}.{1} IS {2}", table, column, Text(Unquote(m.Groups(2).Value))))
        ElseIf Check(statement, "^ALTER\s+TABLE\s+" & Name & "\s+DROP\s+CONSTRAINT\s+" & Name & "$", m) AndAlso DefaultColumn(session, m.Groups(1).Value, Unquote(m.Groups(2).Value), defaultColumnName) Then
            Run(session, String.Format("ALTER TABLE {0} ALTER COLUMN {1} DROP DEFAULT", Identifier(m.Groups(1).Value), Identifier(defaultColumnName)))
            Run(session, String.Format("COMMENT ON COLUMN {0}.{1} IS NULL", Identifier(m.Groups(1).Value), Identifier(defaultColumnName)))
        ElseIf Check(statement, "^ALTER\s+TABLE\s+" & Name & "\s+ALTER\s+COLUMN\s+" & Name & "\s+(.+?)\s+(NOT\s+NULL|NULL)$", m) Then
            Dim column As String = Identifier(m.Groups(2).Value)
            Dim columnType As String = Translate(m.Groups(3).Value)
            Run(session, String.Format("ALTER TABLE {0} ALTER COLUMN {1} TYPE {2} USING {1}::{2}, ALTER COLUMN {1} {3} NOT NULL", _
                Identifier(m.Groups(1).Value), column, columnType, If(m.Groups(4).Value.ToUpper.StartsWith("NOT"), "SET", "DROP")))
        Else
            Using command As New NpgsqlCommand(Translate(statement), session.Database())
                Using reader As NpgsqlDataReader = command.ExecuteReader()
                    If reader.FieldCount > 0 Then
                        reply.ResultSet(reader)
                    ElseIf reader.RecordsAffected >= 0 Then
                        reply.Done(TdsSession.DoneCount Or TdsSession.DoneMore, reader.RecordsAffected)
                    Else
                        reply.Done(TdsSession.DoneMore, 0)
                    End If
                End Using
            End Using
            Return
        End If
        reply.Done(TdsSession.DoneMore, 0)
    End Sub

    Private Shared Function Check(ByVal statement As String, ByVal pattern As String, ByRef m As Match) As Boolean
        m = Regex.Match(statement.Trim, pattern, Options)
        Return m.Success
    End Function

    ''' <summary>
    ''' Rewrites what PostgreSQL lacks; string literals stay as they are.
    ''' </summary>
    Friend Shared Function Translate(ByVal sql As String) As String
        Dim literals As New List(Of String)
        sql = Regex.Replace(sql, "N?'(?:[^']|'')*'", Function(found As Match)
                                                         literals.Add(found.Value.TrimStart("N"c, "n"c))
                                                         Return ChrW(1) & (literals.Count - 1).ToString() & ChrW(2)
                                                     End Function)
        sql = Regex.Replace(sql, "\[(?:[^\]]|\]\])+\]", Function(found As Match) Identifier(found.Value))
        sql = Regex.Replace(sql, "\b0x([0-9a-f]+)\b", Function(found As Match) Convert.ToInt64(found.Groups(1).Value, 16).ToString(), RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bIDENTITY\s*\(\s*(-?\d+)\s*,\s*(-?\d+)\s*\)", Function(found As Match) String.Format("GENERATED BY DEFAULT AS IDENTITY (START WITH {0} INCREMENT BY {1} MINVALUE {2})", _
            found.Groups(1).Value, found.Groups(2).Value, Math.Min(CLng(found.Groups(1).Value), 1)), RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bnvarchar\b", "varchar", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bntext\b", "text", RegexOptions.IgnoreCase)
        ' SQL Server's smalldatetime rounds to the minute and datetime to steps of about three
        ' milliseconds. timestamp(0) and timestamp(3) keep whole seconds and milliseconds, so
        ' stored values can differ from SQL Server's.
        sql = Regex.Replace(sql, "\bsmalldatetime\b", "timestamp(0)", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bdatetime\b", "timestamp(3)", RegexOptions.IgnoreCase)
        ' SQL Server stores any nonzero value given to a bit as 1, but a smallint column keeps the
        ' value as it is given.
        sql = Regex.Replace(sql, "\bbit\b", "smallint", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bOBJECTPROPERTY\s*\(\s*id\s*,\s*\x01(\d+)\x02\s*\)", Function(found As Match) literals(CInt(found.Groups(1).Value)).Trim("'"c).ToLowerInvariant(), RegexOptions.IgnoreCase)
        If Regex.IsMatch(sql, "\bsysdatabases\b", RegexOptions.IgnoreCase) Then
            sql = Regex.Replace(sql, "\bname\s*=\s*(\x01\d+\x02)", "lower(name) = lower($1)", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bsysdatabases\b", SysDatabases, RegexOptions.IgnoreCase)
        End If
        sql = Regex.Replace(sql, "\bsysobjects\b", SysObjects, RegexOptions.IgnoreCase)
        Return Regex.Replace(sql, "\x01(\d+)\x02", Function(found As Match) literals(CInt(found.Groups(1).Value)))
    End Function

    ''' <summary>
    ''' The column whose default constraint has this name: a name given by ADD CONSTRAINT ... FOR,
    ''' or the name that sysobjects shows for an unnamed default.
    ''' </summary>
    Private Shared Function DefaultColumn(ByVal session As TdsSession, ByVal table As String, ByVal constraint As String, ByRef column As String) As Boolean
        Using command As New NpgsqlCommand("SELECT a.attname::text FROM pg_attrdef d JOIN pg_class t ON t.oid = d.adrelid JOIN pg_attribute a ON a.attrelid = d.adrelid AND a.attnum = d.adnum " & _
            "WHERE t.relname = @table AND lower(coalesce(col_description(d.adrelid, d.adnum), 'DF_' || t.relname || '_' || a.attname)) = lower(@constraint)", session.Database())
            command.Parameters.AddWithValue("table", Unquote(table).ToLowerInvariant())
            command.Parameters.AddWithValue("constraint", constraint)
            column = CStr(command.ExecuteScalar())
            Return column IsNot Nothing
        End Using
    End Function

    ''' <summary>
    ''' After explicit values went into an identity column, the next value follows the largest.
    ''' </summary>
    Private Shared Sub Reseed(ByVal session As TdsSession, ByVal table As String)
        Dim column As Object = Scalar(session, String.Format("SELECT attname::text FROM pg_attribute WHERE attrelid = '{0}'::regclass AND attidentity <> ''", table.Replace("'", "''")))
        If column Is Nothing Then Return
        Dim quoted As String = """" & CStr(column) & """"
        Run(session, String.Format("SELECT setval(pg_get_serial_sequence('{0}', '{1}'), m) FROM (SELECT max({2}) AS m FROM {3}) AS x WHERE m IS NOT NULL", _
            table.Replace("'", "''"), CStr(column), quoted, table))
    End Sub

    ''' <summary>
    ''' sp_rename: a constraint (found by its name) or a table.
    ''' </summary>
    Private Shared Sub Rename(ByVal session As TdsSession, ByVal oldName As String, ByVal newName As String)
        Using command As New NpgsqlCommand("SELECT conrelid::regclass::text FROM pg_constraint WHERE conname = @name AND connamespace = 'public'::regnamespace", session.Database())
            command.Parameters.AddWithValue("name", oldName.ToLowerInvariant())
            Dim table As Object = command.ExecuteScalar()
            If table IsNot Nothing Then
                Run(session, String.Format("ALTER TABLE {0} RENAME CONSTRAINT {1} TO {2}", table, Identifier(oldName), Identifier(newName)))
            Else
                Run(session, String.Format("ALTER TABLE {0} RENAME TO {1}", Identifier(oldName), Identifier(newName)))
            End If
        End Using
    End Sub

    Private Shared Sub CreateDatabase(ByVal session As TdsSession, ByVal databaseName As String)
        Run(session, "CREATE DATABASE " & Identifier(PostgresName(databaseName)))
        Run(session, "COMMENT ON DATABASE " & Identifier(PostgresName(databaseName)) & " IS " & Text(databaseName))
    End Sub

    ''' <summary>
    ''' RESTORE DATABASE: the database is made anew from the backup file.
    ''' </summary>
    Private Shared Sub RestoreDatabase(ByVal session As TdsSession, ByVal databaseName As String, ByVal fileName As String)
        If Not File.Exists(fileName) Then Throw New TdsException(3201, String.Format("Cannot open backup device '{0}'. Operating system error 2(The system cannot find the file specified.).", fileName))
        Using command As New NpgsqlCommand("SELECT count(*) FROM pg_database WHERE datname = @name", session.Database())
            command.Parameters.AddWithValue("name", PostgresName(databaseName))
            If CLng(command.ExecuteScalar()) > 0 Then Run(session, "DROP DATABASE " & Identifier(PostgresName(databaseName)))
        End Using
        CreateDatabase(session, databaseName)
        Tool(session, "pg_restore", "--no-owner --exit-on-error --dbname=" & Argument(PostgresName(databaseName)) & " " & Argument(fileName))
    End Sub

    Private Shared Function Argument(ByVal value As String) As String
        Return """" & value.Replace("\", "\\").Replace("""", "\""") & """"
    End Function

    Private Shared Sub Tool(ByVal session As TdsSession, ByVal program As String, ByVal arguments As String)
        Dim startInfo As New ProcessStartInfo(program, arguments)
        startInfo.UseShellExecute = False
        startInfo.RedirectStandardError = True
        session.SetToolEnvironment(startInfo)
        Using tool As Process = Process.Start(startInfo)
            Dim errors As String = tool.StandardError.ReadToEnd()
            tool.WaitForExit()
            If tool.ExitCode <> 0 Then Throw New TdsException(3013, String.Format("{0} failed - {1}", program, errors.Trim))
        End Using
    End Sub

    ''' <summary>
    ''' master.dbo.sysprocesses: this server's sessions, filtered by the database that
    ''' db_name(dbid) is compared with and by spid &gt; n where the statement says so.
    ''' </summary>
    Private Shared Sub SysProcesses(ByVal statement As String, ByVal reply As TokenWriter)
        Dim table As New Data.DataTable
        For Each column As String In New String() {"spid", "uid", "Program_name", "dbname", "status"}
            table.Columns.Add(column, If(column = "spid", GetType(Integer), GetType(String)))
        Next
        ' Only a db_name(...) = '...' test and a spid > n test are read from the statement. Any
        ' other condition and the selected columns are ignored, and just five columns come back.
        ' SQL Server, by contrast, runs the full query against its sysprocesses view.
        Dim database As Match = Regex.Match(statement, "db_name\s*\([^)]*\)\s*=\s*" & Literal, Options)
        Dim lowest As Match = Regex.Match(statement, "\bspid\s*>\s*(\d+)", Options)
        For Each session As TdsSession In Program.AllSessions()
            If database.Success AndAlso Not String.Equals(session.DatabaseName, database.Groups(1).Value.Replace("''", "'"), StringComparison.OrdinalIgnoreCase) Then Continue For
            If lowest.Success AndAlso session.Spid <= CInt(lowest.Groups(1).Value) Then Continue For
            table.Rows.Add(session.Spid, session.Login, session.ProgramName, session.DatabaseName, session.Status)
        Next
        reply.ResultSet(table.CreateDataReader())
    End Sub

End Class
