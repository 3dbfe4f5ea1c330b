' Stand-in for the ADOX COM library (Microsoft ADO Ext. for DDL and Security), which exists only on
' Windows. Only the member that DBClass calls is here. The Access file it makes is an SQLite file,
' which the Jet OLE DB stand-in (stubs/JetOleDb) opens; a database password is kept as a hash in
' its table MSysDBPassword.
Imports Mono.Data.Sqlite

Namespace ADOX

    Public Class Catalog

        ''' <summary>
        ''' Makes a new, empty database file at the Data Source of the connection string, with the
        ''' Jet OLEDB:Database Password where one is given.
        ''' </summary>
        Public Function Create(ByVal ConnectString As String) As Object
            Dim fileName As String = ""
            Dim password As String = ""
            For Each part As String In ConnectString.Split(";"c)
                Dim equals As Integer = part.IndexOf("="c)
                If equals < 0 Then Continue For
                Select Case part.Substring(0, equals).Trim.ToLowerInvariant
                    Case "data source"
                        fileName = part.Substring(equals + 1).Trim
                    Case "jet oledb:database password"
                        password = part.Substring(equals + 1).Trim
                End Select
            Next
            If IO.File.Exists(fileName) Then Throw New InvalidOperationException("Database already exists.")
            SqliteConnection.CreateFile(fileName)
            If password <> "" Then
                Using connection As New SqliteConnection("Data Source=" & fileName & ";Version=3")
                    connection.Open()
                    Using command As New SqliteCommand("CREATE TABLE MSysDBPassword (Hash TEXT NOT NULL); INSERT INTO MSysDBPassword (Hash) VALUES (@hash)", connection)
                        Using sha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()
                            command.Parameters.AddWithValue("@hash", BitConverter.ToString(sha.ComputeHash(Text.Encoding.UTF8.GetBytes(password))))
                        End Using
                        command.ExecuteNonQuery()
                    End Using
                End Using
            End If
            Return Nothing
        End Function

    End Class

End Namespace
