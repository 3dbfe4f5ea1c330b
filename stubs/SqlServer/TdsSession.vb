' Part of the SQL Server stand-in (see Program.vb): one client connection, speaking TDS 7.4 as
' System.Data.SqlClient does: PRELOGIN without encryption, LOGIN7 with SQL Server authentication,
' SQL batches answered with result sets, row counts and errors.
Imports System.IO
Imports System.Net.Sockets
Imports Npgsql

Friend Class TdsSession

    Private Const PacketPrelogin As Byte = &H12
    Private Const PacketLogin7 As Byte = &H10
    Private Const PacketSqlBatch As Byte = &H1
    Private Const PacketAttention As Byte = &H6
    Private Const PacketReply As Byte = &H4

    Friend Const DoneMore As Short = &H1
    Friend Const DoneError As Short = &H2
    Friend Const DoneCount As Short = &H10
    Private Const DoneAttention As Short = &H20

    Private Shared ReadOnly Collation() As Byte = {&H9, &H4, &HD0, &H0, &H34}

    Friend ReadOnly Spid As Integer
    Private ReadOnly client As TcpClient
    Private stream As NetworkStream
    Private packetSize As Integer = 4096
    Private password As String = ""
    Private postgres As NpgsqlConnection
    Private ReadOnly gate As New Object

    Friend Login As String = ""
    Friend DatabaseName As String = ""
    Friend ProgramName As String = ""
    Friend Status As String = "sleeping"

    Friend Sub New(ByVal spid As Integer, ByVal client As TcpClient)
        Me.Spid = spid
        Me.client = client
    End Sub

    Friend Sub Run()
        Try
            stream = client.GetStream()
            Do
                Dim packetType As Byte
                Dim message() As Byte = ReadMessage(packetType)
                If message Is Nothing Then Exit Do
                Select Case packetType
                    Case PacketPrelogin
                        Send(Prelogin())
                    Case PacketLogin7
                        If Not DoLogin(message) Then Exit Do
                    Case PacketSqlBatch
                        Dim headersLength As Integer = BitConverter.ToInt32(message, 0)
                        Send(RunBatch(Encoding.Unicode.GetString(message, headersLength, message.Length - headersLength)))
                    ' SQL Server stops the running batch on an attention. Here a batch always runs
                    ' to its end before the next message is read, so an attention only gets the
                    ' acknowledging DONE.
                    Case PacketAttention
                        Dim reply As New TokenWriter
                        reply.Done(DoneAttention, 0)
                        Send(reply)
                    ' SQL Server also runs RPC requests and other message types; this stub answers
                    ' every type other than these four with an error.
                    Case Else
                        Dim reply As New TokenWriter
                        reply.Error(0, "This stand-in takes SQL batches only.")
                        reply.Done(DoneError, 0)
                        Send(reply)
                End Select
            Loop
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        Finally
            ReleaseDatabase()
            client.Close()
            Program.EndSession(Me)
        End Try
    End Sub

    ''' <summary>
    ''' One message: its packets up to the one marked end of message. Nothing when the client has
    ''' gone.
    ''' </summary>
    Private Function ReadMessage(ByRef packetType As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadExactly(header) Then Return Nothing
            packetType = header(0)
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadExactly(body) Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(ByVal buffer() As Byte) As Boolean
        Dim done As Integer = 0
        While done < buffer.Length
            Dim count As Integer = stream.Read(buffer, done, buffer.Length - done)
            If count = 0 Then Return False
            done += count
        End While
        Return True
    End Function

    Private Sub Send(ByVal reply As TokenWriter)
        Dim data() As Byte = reply.ToArray()
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim length As Integer = Math.Min(packetSize - 8, data.Length - offset)
            Dim last As Boolean = (offset + length = data.Length)
            Dim header() As Byte = {PacketReply, CByte(If(last, 1, 0)), CByte((length + 8) \ 256), CByte((length + 8) Mod 256), CByte(Spid \ 256), CByte(Spid Mod 256), packetId, 0}
            stream.Write(header, 0, 8)
            stream.Write(data, offset, length)
            offset += length
            packetId = CByte((packetId + 1) Mod 256)
            If last Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' Version 11.0, no encryption, no instance name check, no MARS.
    ''' </summary>
    Private Function Prelogin() As TokenWriter
        Dim reply As New TokenWriter
        reply.Bytes(New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF})
        reply.Bytes(New Byte() {11, 0, 8, 52, 0, 0, 2, 0, 0})
        Return reply
    End Function

    Private Shared Function LoginString(ByVal loginMessage() As Byte, ByVal field As Integer) As String
        Dim offset As Integer = BitConverter.ToUInt16(loginMessage, field)
        Dim length As Integer = BitConverter.ToUInt16(loginMessage, field + 2)
        Return Encoding.Unicode.GetString(loginMessage, offset, length * 2)
    End Function

    ''' <summary>
    ''' LOGIN7: the login and its password open the database at PostgreSQL, which checks them.
    ''' </summary>
    Private Function DoLogin(ByVal loginMessage() As Byte) As Boolean
        Dim reply As New TokenWriter
        packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(loginMessage, 8)))
        Login = LoginString(loginMessage, 40)
        Dim passwordBytes() As Byte = Encoding.Unicode.GetBytes(LoginString(loginMessage, 44))
        For index As Integer = 0 To passwordBytes.Length - 1
            Dim b As Integer = passwordBytes(index) Xor &HA5
            passwordBytes(index) = CByte(((b << 4) Or (b >> 4)) And &HFF)
        Next
        password = Encoding.Unicode.GetString(passwordBytes)
        ProgramName = LoginString(loginMessage, 48)
        DatabaseName = LoginString(loginMessage, 68)
        If DatabaseName = "" Then DatabaseName = "master"
        Try
            If BitConverter.ToUInt16(loginMessage, 80) > 0 Then Throw New TdsException(18452, "Login failed. This stand-in takes SQL Server Authentication only.")
            OpenDatabase()
        Catch ex As Exception
            reply.Error(18456, String.Format("Login failed for user '{0}'. {1}", Login, MessageOf(ex)), 14)
            reply.Done(DoneError, 0)
            Send(reply)
            Return False
        End Try
        reply.EnvChange(1, DatabaseName, "master")
        reply.Byte(&HE3)
        reply.UShort(8)
        reply.Byte(7)
        reply.Byte(5)
        reply.Bytes(Collation)
        reply.Byte(0)
        Dim server As String = "Microsoft SQL Server"
        reply.Byte(&HAD)
        reply.UShort(CUShort(10 + server.Length * 2))
        reply.Byte(1)
        reply.Bytes(New Byte() {&H74, 0, 0, 4})
        reply.BVarChar(server)
        reply.Bytes(New Byte() {11, 0, 8, 52})
        reply.EnvChange(4, packetSize.ToString(), "4096")
        reply.Done(0, 0)
        Send(reply)
        Return True
    End Function

    Friend Shared Function MessageOf(ByVal ex As Exception) As String
        If TypeOf ex Is PostgresException Then Return DirectCast(ex, PostgresException).MessageText
        Return ex.Message
    End Function

    ''' <summary>
    ''' The PostgreSQL connection of this session's database, opened again after a kill.
    ''' </summary>
    Friend Function Database() As NpgsqlConnection
        SyncLock gate
            If postgres Is Nothing Then OpenDatabase()
            Return postgres
        End SyncLock
    End Function

    Private Sub OpenDatabase()
        Dim builder As New NpgsqlConnectionStringBuilder
        builder.Host = Program.PostgresHost
        builder.Port = Program.PostgresPort
        builder.Username = Login
        builder.Password = password
        builder.Database = TSql.PostgresName(DatabaseName)
        builder.Pooling = False
        builder.CommandTimeout = 0
        Dim connection As New NpgsqlConnection(builder.ConnectionString)
        connection.Open()
        Using command As New NpgsqlCommand("SET DateStyle = 'ISO, MDY'", connection)
            command.ExecuteNonQuery()
        End Using
        postgres = connection
    End Sub

    Friend Sub ReleaseDatabase()
        SyncLock gate
            If postgres IsNot Nothing Then postgres.Dispose()
            postgres = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' Environment for pg_dump and pg_restore, which log in as this session's login.
    ''' </summary>
    Friend Sub SetToolEnvironment(ByVal startInfo As ProcessStartInfo)
        startInfo.EnvironmentVariables("PGHOST") = Program.PostgresHost
        startInfo.EnvironmentVariables("PGPORT") = Program.PostgresPort.ToString()
        startInfo.EnvironmentVariables("PGUSER") = Login
        startInfo.EnvironmentVariables("PGPASSWORD") = password
    End Sub

    ''' <summary>
    ''' Runs the statements of a batch in order; the first error ends the batch.
    ''' </summary>
    Private Function RunBatch(ByVal sql As String) As TokenWriter
        Dim reply As New TokenWriter
        Status = "runnable"
        Try
            For Each statement As String In TSql.SplitBatch(sql)
                TSql.Execute(Me, statement, reply)
            Next
            reply.Done(0, 0)
        Catch ex As Exception
            ' Failures not raised as TdsException all get number 50000 here, where SQL Server
            ' reports the engine's own number for each error.
            Dim number As Integer = 50000
            If TypeOf ex Is TdsException Then number = DirectCast(ex, TdsException).Number
            reply.Error(number, MessageOf(ex))
            reply.Done(DoneError, 0)
        Finally
            Status = "sleeping"
        End Try
        Return reply
    End Function

End Class

''' <summary>
''' Builds the tokens of a reply: result sets, row counts, environment changes and errors.
''' </summary>
Friend Class TokenWriter

    Private ReadOnly data As New MemoryStream
    Private ReadOnly writer As New BinaryWriter(data, Encoding.Unicode)

    Friend Function ToArray() As Byte()
        writer.Flush()
        Return data.ToArray()
    End Function

    Friend Sub [Byte](ByVal value As Byte)
        writer.Write(value)
    End Sub

    Friend Sub Bytes(ByVal value() As Byte)
        writer.Write(value)
    End Sub

    Friend Sub [UShort](ByVal value As UShort)
        writer.Write(value)
    End Sub

    Friend Sub BVarChar(ByVal value As String)
        writer.Write(CByte(value.Length))
        writer.Write(Encoding.Unicode.GetBytes(value))
    End Sub

    Friend Sub EnvChange(ByVal changeType As Byte, ByVal newValue As String, ByVal oldValue As String)
        writer.Write(CByte(&HE3))
        writer.Write(CUShort(3 + (newValue.Length + oldValue.Length) * 2))
        writer.Write(changeType)
        BVarChar(newValue)
        BVarChar(oldValue)
    End Sub

    Friend Sub Done(ByVal status As Short, ByVal rowCount As Long)
        writer.Write(CByte(&HFD))
        writer.Write(status)
        writer.Write(CShort(0))
        writer.Write(rowCount)
    End Sub

    Friend Sub [Error](ByVal number As Integer, ByVal message As String, Optional ByVal severity As Byte = 16)
        ' The server name is fixed and the line number written last is always 1, where SQL Server
        ' reports its own name and the failing line of the batch.
        Dim server As String = "SQLSERVERSTANDIN"
        writer.Write(CByte(&HAA))
        writer.Write(CUShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4))
        writer.Write(number)
        writer.Write(CByte(1))
        writer.Write(severity)
        writer.Write(CUShort(message.Length))
        writer.Write(Encoding.Unicode.GetBytes(message))
        BVarChar(server)
        BVarChar("")
        writer.Write(1)
    End Sub

    ''' <summary>
    ''' A result set: integers, bits, floats and dates as such, anything else as nvarchar(max).
    ''' </summary>
    Friend Sub ResultSet(ByVal reader As Data.IDataReader)
        Dim types(reader.FieldCount - 1) As Type
        writer.Write(CByte(&H81))
        writer.Write(CUShort(reader.FieldCount))
        For index As Integer = 0 To reader.FieldCount - 1
            types(index) = reader.GetFieldType(index)
            writer.Write(0)
            writer.Write(CUShort(1))
            Select Case Type.GetTypeCode(types(index))
                Case TypeCode.Int16
                    writer.Write(New Byte() {&H26, 2})
                Case TypeCode.Int32
                    writer.Write(New Byte() {&H26, 4})
                Case TypeCode.Int64
                    writer.Write(New Byte() {&H26, 8})
                Case TypeCode.Boolean
                    writer.Write(New Byte() {&H68, 1})
                ' Real and decimal columns all go out as 8-byte float, so decimals lose their
                ' exact value. SQL Server sends real as a 4-byte float and decimal as decimal.
                Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    writer.Write(New Byte() {&H6D, 8})
                Case TypeCode.DateTime
                    writer.Write(New Byte() {&H6F, 8})
                Case Else
                    writer.Write(New Byte() {&HE7, &HFF, &HFF})
                    writer.Write(New Byte() {&H9, &H4, &HD0, &H0, &H34})
            End Select
            BVarChar(reader.GetName(index))
        Next
        Dim rows As Long = 0
        While reader.Read()
            rows += 1
            writer.Write(CByte(&HD1))
            For index As Integer = 0 To reader.FieldCount - 1
                Dim value As Object = reader.GetValue(index)
                Dim isNull As Boolean = (value Is Nothing OrElse value Is DBNull.Value)
                Select Case Type.GetTypeCode(types(index))
                    Case TypeCode.Int16
                        If isNull Then writer.Write(CByte(0)) Else writer.Write(CByte(2)) : writer.Write(CShort(value))
                    Case TypeCode.Int32
                        If isNull Then writer.Write(CByte(0)) Else writer.Write(CByte(4)) : writer.Write(CInt(value))
                    Case TypeCode.Int64
                        If isNull Then writer.Write(CByte(0)) Else writer.Write(CByte(8)) : writer.Write(CLng(value))
                    Case TypeCode.Boolean
                        If isNull Then writer.Write(CByte(0)) Else writer.Write(CByte(1)) : writer.Write(CByte(If(CBool(value), 1, 0)))
                    Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                        If isNull Then writer.Write(CByte(0)) Else writer.Write(CByte(8)) : writer.Write(CDbl(value))
                    Case TypeCode.DateTime
                        If isNull Then
                            writer.Write(CByte(0))
                        Else
                            Dim moment As DateTime = CDate(value)
                            writer.Write(CByte(8))
                            writer.Write(CInt((moment.Date - New DateTime(1900, 1, 1)).TotalDays))
                            writer.Write(CUInt(Math.Round(moment.TimeOfDay.TotalMilliseconds * 0.3)))
                        End If
                    Case Else
                        If isNull Then
                            writer.Write(ULong.MaxValue)
                        Else
                            Dim text() As Byte = Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                            writer.Write(CULng(text.Length))
                            If text.Length > 0 Then
                                writer.Write(text.Length)
                                writer.Write(text)
                            End If
                            writer.Write(0)
                        End If
                End Select
            Next
        End While
        Done(TdsSession.DoneCount Or TdsSession.DoneMore, rows)
    End Sub

End Class
