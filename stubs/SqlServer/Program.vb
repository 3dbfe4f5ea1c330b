' Stand-in for Microsoft SQL Server, which can't be had here: a TDS server on this machine that
' takes the logins and SQL batches of System.Data.SqlClient and hands the SQL, rewritten by TSql,
' to PostgreSQL. A login is a PostgreSQL role, checked by PostgreSQL with its password; a database
' is a PostgreSQL database of the same name in lower case, Master being the server's own.
'
' Settings: --port N (or SQLSERVER_STANDIN_PORT) for the TDS port, 1433 unless named;
' PGHOST and PGPORT for PostgreSQL, 127.0.0.1 and 5432 unless named.
Imports System.Net
Imports System.Net.Sockets

Module Program

    Friend PostgresHost As String = "127.0.0.1"
    Friend PostgresPort As Integer = 5432

    Private ReadOnly Sessions As New Dictionary(Of Integer, TdsSession)
    Private nextSpid As Integer = 51

    Function Main(ByVal args() As String) As Integer
        Dim port As Integer = 1433
        If Environment.GetEnvironmentVariable("SQLSERVER_STANDIN_PORT") <> "" Then port = CInt(Environment.GetEnvironmentVariable("SQLSERVER_STANDIN_PORT"))
        If args.Length = 2 AndAlso args(0) = "--port" Then port = CInt(args(1))
        If Environment.GetEnvironmentVariable("PGHOST") <> "" Then PostgresHost = Environment.GetEnvironmentVariable("PGHOST")
        If Environment.GetEnvironmentVariable("PGPORT") <> "" Then PostgresPort = CInt(Environment.GetEnvironmentVariable("PGPORT"))

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:{0}, handing the SQL to PostgreSQL at {1}:{2}", port, PostgresHost, PostgresPort)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As TdsSession
            SyncLock Sessions
                session = New TdsSession(nextSpid, client)
                Sessions(nextSpid) = session
                nextSpid += 1
            End SyncLock
            Dim worker As New Threading.Thread(AddressOf session.Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Function

    Friend Sub EndSession(ByVal session As TdsSession)
        SyncLock Sessions
            Sessions.Remove(session.Spid)
        End SyncLock
    End Sub

    Friend Function AllSessions() As List(Of TdsSession)
        SyncLock Sessions
            Return New List(Of TdsSession)(Sessions.Values)
        End SyncLock
    End Function

    ''' <summary>
    ''' kill: the session lets go of its database (its PostgreSQL connection is closed); used again,
    ''' it opens its database anew.
    ''' </summary>
    Friend Sub Kill(ByVal spid As Integer)
        Dim session As TdsSession = Nothing
        SyncLock Sessions
            If Not Sessions.TryGetValue(spid, session) Then Throw New TdsException(6106, String.Format("Process ID {0} is not an active process ID.", spid))
        End SyncLock
        session.ReleaseDatabase()
    End Sub

End Module

''' <summary>
''' An error to send to the client as SQL Server's error number and message.
''' </summary>
Friend Class TdsException
    Inherits Exception

    Friend ReadOnly Number As Integer

    Friend Sub New(ByVal number As Integer, ByVal message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub

End Class
