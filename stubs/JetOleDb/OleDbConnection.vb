' Stand-in for System.Data.OleDb.OleDbConnection with the Microsoft.Jet.OLEDB.4.0 provider, which
' Mono does not have. The Access (.mdb) file is an SQLite file, opened through Mono.Data.Sqlite;
' JetSql gives the Jet SQL its Jet meaning there. Compiled into the wizard off Windows.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Inherits Common.DbConnection

        Private strConnectionString As String = ""
        Friend ReadOnly Inner As New SqliteConnection

        Public Overrides Property ConnectionString() As String
            Get
                Return strConnectionString
            End Get
            Set(ByVal value As String)
                strConnectionString = value
            End Set
        End Property

        Public Overrides ReadOnly Property Database() As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource() As String
            Get
                Return JetSql.ConnectionStringValue(strConnectionString, "Data Source")
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion() As String
            Get
                Return "04.00.0000"
            End Get
        End Property

        Public Overrides ReadOnly Property State() As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        ''' <summary>
        ''' Opens an existing file only, and only with its database password where it has one.
        ''' </summary>
        Public Overrides Sub Open()
            Inner.ConnectionString = "Data Source=" & DataSource & ";Version=3;FailIfMissing=True"
            Inner.Open()
            Dim storedHash As Object = Nothing
            If JetSql.Scalar(Inner, "SELECT name FROM sqlite_master WHERE name = 'MSysDBPassword'") IsNot Nothing Then storedHash = JetSql.Scalar(Inner, "SELECT Hash FROM MSysDBPassword")
            If storedHash IsNot Nothing AndAlso Not String.Equals(storedHash, JetSql.PasswordHash(JetSql.ConnectionStringValue(strConnectionString, "Jet OLEDB:Database Password"))) Then
                Inner.Close()
                Throw New InvalidOperationException("Not a valid password.")
            End If
            JetSql.Scalar(Inner, "PRAGMA foreign_keys = ON")
        End Sub

        Public Overrides Sub Close()
            Inner.Close()
        End Sub

        Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
            Throw New NotSupportedException("ChangeDatabase")
        End Sub

        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As Common.DbTransaction
            Return Inner.BeginTransaction(isolationLevel)
        End Function

        Protected Overrides Function CreateDbCommand() As Common.DbCommand
            Dim command As New OleDbCommand
            command.Connection = Me
            Return command
        End Function

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then Inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' No connection is kept in a pool, so only SQLite's own pool is emptied.
        ''' </summary>
        Public Shared Sub ReleaseObjectPool()
            SqliteConnection.ClearAllPools()
        End Sub

    End Class

End Namespace
