' Stand-in for System.Data.OleDb.OleDbCommand with the Jet provider, which Mono does not have: the
' Jet SQL is run on the SQLite file of its OleDbConnection, rewritten by JetSql. Compiled into the
' wizard off Windows.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbCommand
        Inherits Common.DbCommand

        Private theConnection As OleDbConnection
        Private ReadOnly Inner As New SqliteCommand

        Public Overrides Property CommandText() As String
        Public Overrides Property CommandTimeout() As Integer = 30
        Public Overrides Property CommandType() As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible() As Boolean
        Public Overrides Property UpdatedRowSource() As UpdateRowSource

        Protected Overrides Property DbConnection() As Common.DbConnection
            Get
                Return theConnection
            End Get
            Set(ByVal value As Common.DbConnection)
                theConnection = CType(value, OleDbConnection)
            End Set
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection() As Common.DbParameterCollection
            Get
                Return Inner.Parameters
            End Get
        End Property

        Protected Overrides Property DbTransaction() As Common.DbTransaction

        Public Overrides Function ExecuteNonQuery() As Integer
            ' Only CommandText reaches JetSql.Execute, so parameters added to this command are not
            ' used, unlike OleDbCommand, which binds them to its ? placeholders.
            Return JetSql.Execute(theConnection.Inner, CommandText)
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Return Prepared().ExecuteScalar()
        End Function

        Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As Common.DbDataReader
            Return Prepared().ExecuteReader(behavior)
        End Function

        Private Function Prepared() As SqliteCommand
            Inner.Connection = theConnection.Inner
            Inner.CommandText = JetSql.Translate(theConnection.Inner, CommandText)
            Return Inner
        End Function

        Public Overrides Sub Cancel()
            Inner.Cancel()
        End Sub

        ''' <summary>
        ''' This does nothing in the stub, whereas OleDbCommand.Prepare asks the provider to prepare
        ''' the statement.
        ''' </summary>
        Public Overrides Sub Prepare()
        End Sub

        Protected Overrides Function CreateDbParameter() As Common.DbParameter
            Return Inner.CreateParameter()
        End Function

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then Inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
