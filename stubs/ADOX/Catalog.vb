' Stand-in for the ADOX COM library (Microsoft ADO Ext. for DDL and Security), which exists only on
' Windows. Only the member that DBClass calls is here. The Access file it makes is an SQLite file,
' which the Jet OLE DB stand-in (stubs/JetOleDb) opens; a database password is kept as a hash in
' its table MSysDBPassword.
Imports System.Data.OleDb
Imports Mono.Data.Sqlite

Namespace ADOX

    Public Class Catalog

        ''' <summary>
        ''' Makes a new, empty database file at the Data Source of the connection string, with the
        ''' Jet OLEDB:Database Password where one is given.
        ''' </summary>
        Public Function Create(ByVal ConnectString As String) As Object
            Dim fileName As String = JetSql.ConnectionStringValue(ConnectString, "Data Source")
            Dim password As String = JetSql.ConnectionStringValue(ConnectString, "Jet OLEDB:Database Password")
            If IO.File.Exists(fileName) Then Throw New InvalidOperationException("Database already exists.")
            SqliteConnection.CreateFile(fileName)
            If password <> "" Then
                Using connection As New SqliteConnection("Data Source=" & fileName & ";Version=3")
                    connection.Open()
                    Using command As New SqliteCommand("CREATE TABLE MSysDBPassword (Hash TEXT NOT NULL); INSERT INTO MSysDBPassword (Hash) VALUES (@hash)", connection)
                        command.Parameters.AddWithValue("@hash", JetSql.PasswordHash(password))
                        command.ExecuteNonQuery()
                    End Using
                End Using
            End If
            Return Nothing
        End Function

    End Class

End Namespace
