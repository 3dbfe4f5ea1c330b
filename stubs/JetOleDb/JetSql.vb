' Part of the stand-in for the Jet OLE DB provider (see OleDbConnection.vb): gives the Jet SQL that
' DBClass sends its Jet meaning on SQLite. SQLite takes [bracketed] names and the column and table
' constraints as they are; what it lacks is rewritten here: IDENTITY(seed,step), #date# literals,
' and ALTER TABLE ... ADD CONSTRAINT, DROP CONSTRAINT and ALTER COLUMN, which rebuild the table
' as SQLite's documentation describes (create the new table, copy the rows, drop, rename).
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Friend NotInheritable Class JetSql

        Private Const Options As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
        Private Const TableName As String = "(\[[^\]]+\]|\w+)"

        Private Sub New()
        End Sub

        Friend Shared Function ConnectionStringValue(ByVal connectionString As String, ByVal key As String) As String
            ' Each ';' splits the string, and quotes around a value stay in what comes back, so a
            ' value quoted to hold a ';' is cut short. OLE DB's own connection-string parser takes
            ' such quoted values whole and strips the quotes.
            For Each part As String In connectionString.Split(";"c)
                Dim equals As Integer = part.IndexOf("="c)
                If equals > 0 AndAlso String.Equals(part.Substring(0, equals).Trim, key, StringComparison.OrdinalIgnoreCase) Then Return part.Substring(equals + 1).Trim
            Next
            Return ""
        End Function

        Friend Shared Function PasswordHash(ByVal password As String) As String
            Using sha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()
                Return BitConverter.ToString(sha.ComputeHash(Text.Encoding.UTF8.GetBytes(password)))
            End Using
        End Function

        ''' <summary>
        ''' The first value of the first row, or Nothing where there is none.
        ''' </summary>
        Friend Shared Function Scalar(ByVal connection As SqliteConnection, ByVal sql As String) As Object
            Using command As New SqliteCommand(sql, connection)
                Dim value As Object = command.ExecuteScalar()
                If value Is DBNull.Value Then Return Nothing
                Return value
            End Using
        End Function

        Private Shared Function Run(ByVal connection As SqliteConnection, ByVal sql As String) As Integer
            Using command As New SqliteCommand(sql, connection)
                Return command.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' The CREATE TABLE statement that SQLite keeps for a table, or "" where there is none.
        ''' </summary>
        Private Shared Function TableSql(ByVal connection As SqliteConnection, ByVal table As String) As String
            Return CStr(Scalar(connection, "SELECT sql FROM sqlite_master WHERE type = 'table' AND name = '" & table.Replace("'", "''") & "' COLLATE NOCASE")) & ""
        End Function

        Private Shared Function Unbracket(ByVal name As String) As String
            Return name.Trim.TrimStart("["c).TrimEnd("]"c)
        End Function

        ''' <summary>
        ''' Runs a statement that returns no rows: the ALTER TABLE forms that SQLite lacks rebuild
        ''' the table; any other statement runs as Translate gives it.
        ''' </summary>
        Friend Shared Function Execute(ByVal connection As SqliteConnection, ByVal sql As String) As Integer
            Dim alter As Match = Regex.Match(sql, "^\s*ALTER\s+TABLE\s+" & TableName & "\s+(ADD|DROP|ALTER)\s+(CONSTRAINT|COLUMN)\s+" & TableName & "\s*(.*?)\s*$", Options)
            Dim form As String = alter.Groups(2).Value.ToUpper & " " & alter.Groups(3).Value.ToUpper
            If Not alter.Success OrElse Array.IndexOf(New String() {"ADD CONSTRAINT", "DROP CONSTRAINT", "ALTER COLUMN"}, form) < 0 Then
                Return Run(connection, Translate(connection, sql))
            End If
            Dim table As String = Unbracket(alter.Groups(1).Value)
            Dim name As String = Unbracket(alter.Groups(4).Value)
            Dim definition As String = alter.Groups(5).Value
            Dim create As Match = Regex.Match(TableSql(connection, table), "^\s*CREATE\s+TABLE\s+" & TableName & "\s*\((.*)\)\s*$", Options)
            If Not create.Success Then Throw New InvalidOperationException(String.Format("The table '{0}' does not exist.", table))
            table = Unbracket(create.Groups(1).Value)
            Dim items As List(Of String) = SplitTopLevel(create.Groups(2).Value)
            Select Case form
                Case "ADD CONSTRAINT"
                    AddConstraint(items, name, definition)
                Case "DROP CONSTRAINT"
                    DropConstraint(items, name)
                Case Else
                    Dim index As Integer = ColumnIndex(items, name)
                    If index < 0 Then Throw New InvalidOperationException(String.Format("The column '{0}' does not exist in '{1}'.", name, table))
                    items(index) = "[" & name & "] " & definition
            End Select
            Rebuild(connection, table, items)
            Return 0
        End Function

        ''' <summary>
        ''' Rewrites #date# literals, and IDENTITY columns: an INTEGER PRIMARY KEY AUTOINCREMENT that
        ''' keeps its seed and step in a comment; an INSERT that leaves out an identity column whose
        ''' seed is not 1 gets the next value from that seed.
        ''' </summary>
        Friend Shared Function Translate(ByVal connection As SqliteConnection, ByVal sql As String) As String
            ' Only m/d/yyyy with an optional 24-hour time is rewritten. Jet also reads other date
            ' literals, such as an AM/PM time, and these pass through here unchanged, where SQLite
            ' does not treat them as dates.
            sql = Regex.Replace(sql, "#(\d{1,2})/(\d{1,2})/(\d{4})(?:\s+(\d{1,2}):(\d{2})(?::(\d{2}))?)?#", AddressOf DateLiteral)
            Dim create As Match = Regex.Match(sql, "^\s*CREATE\s+TABLE\s+" & TableName & "\s*\((.*)\)\s*$", Options)
            If create.Success Then
                Dim items As List(Of String) = SplitTopLevel(create.Groups(2).Value)
                For index As Integer = 0 To items.Count - 1
                    ' Only the "int IDENTITY(seed,step)" spelling becomes a counter. Jet also
                    ' takes COUNTER(seed,step) and AUTOINCREMENT(seed,step), which are left as
                    ' they are here.
                    Dim identity As Match = Regex.Match(items(index), "\bint\s+IDENTITY\s*\(\s*(-?\d+)\s*,\s*(-?\d+)\s*\)", RegexOptions.IgnoreCase)
                    If Not identity.Success Then Continue For
                    Dim column As String = items(index).Remove(identity.Index, identity.Length).Insert(identity.Index, String.Format("INTEGER /*IDENTITY({0},{1})*/", identity.Groups(1).Value, identity.Groups(2).Value))
                    If Regex.IsMatch(column, "PRIMARY\s+KEY", RegexOptions.IgnoreCase) Then
                        items(index) = Regex.Replace(column, "PRIMARY\s+KEY", "PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
                    Else
                        items(index) = column.Replace("*/", "*/ PRIMARY KEY AUTOINCREMENT")
                    End If
                Next
                Return String.Format("CREATE TABLE {0} ({1})", create.Groups(1).Value, String.Join(", ", items.ToArray))
            End If
            Dim insert As Match = Regex.Match(sql, "^\s*INSERT\s+INTO\s+" & TableName & "\s*\(([^)]*)\)\s*VALUES\s*\(", Options)
            If insert.Success Then
                Dim identity As Match = Regex.Match(TableSql(connection, Unbracket(insert.Groups(1).Value)), "\[?(\w+)\]?\s+INTEGER\s+/\*IDENTITY\((-?\d+),(-?\d+)\)\*/", RegexOptions.IgnoreCase)
                ' Only an identity seed other than 1 gets a computed value here. With seed 1,
                ' SQLite's AUTOINCREMENT counts up by one whatever the step, whereas Jet applies
                ' the step. A computed value follows the largest value now in the table, so a
                ' deleted last row's number comes back, which a Jet counter does not reuse.
                If identity.Success AndAlso identity.Groups(2).Value <> "1" AndAlso ColumnIndex(New List(Of String)(insert.Groups(2).Value.Split(","c)), identity.Groups(1).Value) < 0 Then
                    Dim column As String = "[" & identity.Groups(1).Value & "]"
                    Return String.Format("INSERT INTO {0} ({1}, {2}) VALUES ((SELECT CASE WHEN MAX({1}) IS NULL THEN {3} ELSE MAX({1}) + {4} END FROM {0}), {5}", _
                        insert.Groups(1).Value, column, insert.Groups(2).Value, identity.Groups(2).Value, identity.Groups(3).Value, sql.Substring(insert.Length))
                End If
            End If
            Return sql
        End Function

        Private Shared Function DateLiteral(ByVal literal As Match) As String
            Dim value As New DateTime(CInt(literal.Groups(3).Value), CInt(literal.Groups(1).Value), CInt(literal.Groups(2).Value), _
                CInt("0" & literal.Groups(4).Value), CInt("0" & literal.Groups(5).Value), CInt("0" & literal.Groups(6).Value))
            Return "'" & value.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>
        ''' The comma-separated parts of a column list, commas inside brackets, quotes or parentheses
        ''' aside.
        ''' </summary>
        Private Shared Function SplitTopLevel(ByVal body As String) As List(Of String)
            Dim items As New List(Of String)
            Dim depth As Integer = 0
            Dim quote As Char = Nothing
            Dim start As Integer = 0
            For index As Integer = 0 To body.Length - 1
                Dim c As Char = body.Chars(index)
                If quote <> Nothing Then
                    If c = quote Then quote = Nothing
                ElseIf c = "'"c OrElse c = """"c Then
                    quote = c
                ElseIf c = "["c Then
                    quote = "]"c
                ElseIf c = "("c Then
                    depth += 1
                ElseIf c = ")"c Then
                    depth -= 1
                ElseIf c = ","c AndAlso depth = 0 Then
                    items.Add(body.Substring(start, index - start).Trim)
                    start = index + 1
                End If
            Next
            items.Add(body.Substring(start).Trim)
            Return items
        End Function

        Private Shared Function IsColumn(ByVal item As String) As Boolean
            Return Not Regex.IsMatch(item, "^(CONSTRAINT|PRIMARY|UNIQUE|FOREIGN|CHECK)\b", RegexOptions.IgnoreCase)
        End Function

        Private Shared Function ColumnName(ByVal item As String) As String
            Return Unbracket(Regex.Match(item.Trim, "^(\[[^\]]+\]|\S+)").Value)
        End Function

        Private Shared Function ColumnIndex(ByVal items As List(Of String), ByVal name As String) As Integer
            For index As Integer = 0 To items.Count - 1
                If IsColumn(items(index)) AndAlso String.Equals(ColumnName(items(index)), Unbracket(name), StringComparison.OrdinalIgnoreCase) Then Return index
            Next
            Return -1
        End Function

        ''' <summary>
        ''' A primary key on the identity column names that column's own key; any other constraint
        ''' is added as a table constraint.
        ''' </summary>
        Private Shared Sub AddConstraint(ByVal items As List(Of String), ByVal name As String, ByVal definition As String)
            Dim primaryKey As Match = Regex.Match(definition, "^PRIMARY\s+KEY\s*\(\s*(\[[^\]]+\]|\w+)\s*\)$", RegexOptions.IgnoreCase)
            If primaryKey.Success Then
                Dim index As Integer = ColumnIndex(items, primaryKey.Groups(1).Value)
                If index >= 0 AndAlso Regex.IsMatch(items(index), "PRIMARY\s+KEY", RegexOptions.IgnoreCase) Then
                    items(index) = Regex.Replace(items(index), "PRIMARY\s+KEY", "CONSTRAINT " & name & " PRIMARY KEY", RegexOptions.IgnoreCase)
                    Return
                End If
            End If
            items.Add("CONSTRAINT " & name & " " & definition)
        End Sub

        Private Shared Sub DropConstraint(ByVal items As List(Of String), ByVal name As String)
            Dim clause As String = "CONSTRAINT\s+\[?" & Regex.Escape(name) & "\]?\s+(REFERENCES\s+\S+\s*\([^)]*\)(\s+ON\s+(DELETE|UPDATE)\s+(CASCADE|SET\s+NULL|SET\s+DEFAULT|RESTRICT|NO\s+ACTION))*|PRIMARY\s+KEY(\s+AUTOINCREMENT)?|UNIQUE|NOT\s+NULL|DEFAULT\s+\S+|CHECK\s*\([^)]*\))"
            For index As Integer = 0 To items.Count - 1
                If Regex.IsMatch(items(index), "^CONSTRAINT\s+\[?" & Regex.Escape(name) & "\]?\s", RegexOptions.IgnoreCase) Then
                    items.RemoveAt(index)
                    Return
                End If
                If Regex.IsMatch(items(index), clause, RegexOptions.IgnoreCase) Then
                    items(index) = Regex.Replace(items(index), clause, "", RegexOptions.IgnoreCase)
                    Return
                End If
            Next
            Throw New InvalidOperationException(String.Format("CHECK constraint '{0}' does not exist.", name))
        End Sub

        ''' <summary>
        ''' Makes the table anew from items, keeping the rows of the columns that stay; the new
        ''' relationships must hold for those rows, as Jet requires.
        ''' </summary>
        Private Shared Sub Rebuild(ByVal connection As SqliteConnection, ByVal table As String, ByVal items As List(Of String))
            Dim oldColumns As New List(Of String)
            Using command As New SqliteCommand("PRAGMA table_info([" & table & "])", connection)
                Using reader As SqliteDataReader = command.ExecuteReader()
                    While reader.Read()
                        oldColumns.Add(reader.GetString(1))
                    End While
                End Using
            End Using
            Dim kept As New List(Of String)
            For Each item As String In items
                If IsColumn(item) AndAlso oldColumns.FindIndex(Function(c) String.Equals(c, ColumnName(item), StringComparison.OrdinalIgnoreCase)) >= 0 Then kept.Add("[" & ColumnName(item) & "]")
            Next
            Dim columns As String = String.Join(", ", kept.ToArray)
            Run(connection, "PRAGMA foreign_keys = OFF")
            Run(connection, "BEGIN")
            Try
                Run(connection, "CREATE TABLE [jet_rebuild] (" & String.Join(", ", items.ToArray) & ")")
                Run(connection, String.Format("INSERT INTO [jet_rebuild] ({0}) SELECT {0} FROM [{1}]", columns, table))
                Run(connection, "DROP TABLE [" & table & "]")
                Run(connection, "ALTER TABLE [jet_rebuild] RENAME TO [" & table & "]")
                If Scalar(connection, "PRAGMA foreign_key_check([" & table & "])") IsNot Nothing Then
                    Throw New InvalidOperationException(String.Format("The relationship can't be created: data in '{0}' violates it.", table))
                End If
                Run(connection, "COMMIT")
            Catch
                Run(connection, "ROLLBACK")
                Throw
            Finally
                Run(connection, "PRAGMA foreign_keys = ON")
            End Try
        End Sub

    End Class

End Namespace
