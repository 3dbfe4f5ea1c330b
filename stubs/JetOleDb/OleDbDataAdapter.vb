' Stand-in for System.Data.OleDb.OleDbDataAdapter with the Jet provider, which Mono does not have:
' fills through the stand-in OleDbCommand. Compiled into the wizard off Windows.
Namespace Global.System.Data.OleDb

    Public Class OleDbDataAdapter
        Inherits Common.DbDataAdapter

        Public Shadows Property SelectCommand() As OleDbCommand
            Get
                Return CType(MyBase.SelectCommand, OleDbCommand)
            End Get
            Set(ByVal value As OleDbCommand)
                MyBase.SelectCommand = value
            End Set
        End Property

    End Class

End Namespace
