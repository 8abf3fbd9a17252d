' SQL Server stand-in: one client connection. Reads TDS messages, answers pre-login and login, runs
' transaction requests on the connection's own MariaDB session and answers attention.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports MySqlConnector

Partial Public Class TdsSession
    Private Const PacketSqlBatch As Byte = 1
    Private Const PacketRpc As Byte = 3
    Private Const PacketReply As Byte = 4
    Private Const PacketAttention As Byte = 6
    Private Const PacketTransaction As Byte = 14
    Private Const PacketLogin7 As Byte = 16
    Private Const PacketPreLogin As Byte = 18
    Private Const StatusEndOfMessage As Byte = &H1
    Private Const StatusResetConnection As Byte = &H8
    Private Const StatusResetConnectionKeepTransaction As Byte = &H10

    Private Const TokenDone As Byte = &HFD
    Private Const TokenDoneProc As Byte = &HFE
    Private Const TokenDoneInProc As Byte = &HFF
    Private Const DoneFinal As Integer = &H0
    Private Const DoneMore As Integer = &H1
    Private Const DoneError As Integer = &H2
    Private Const DoneCount As Integer = &H10
    Private Const DoneAttention As Integer = &H20

    Private Shared lastProcessId As Integer = 50
    Private Shared lastTransactionId As Long

    Private ReadOnly client As TcpClient
    Private ReadOnly network As NetworkStream
    Private ReadOnly mariaDbConnectionString As String
    Private ReadOnly processId As Integer
    Private ReadOnly output As New TdsBuffer
    Private mariaDb As MySqlConnection
    Private packetSize As Integer = 4096
    Private packetNumber As Byte
    Private transactionId As Long

    Public Sub New(ByVal client As TcpClient, ByVal mariaDbConnectionString As String)
        Me.client = client
        Me.mariaDbConnectionString = mariaDbConnectionString
        network = client.GetStream()
        processId = Interlocked.Increment(lastProcessId)
    End Sub

    Public Sub Run()
        Try
            Dim messageType As Byte
            Dim messageStatus As Byte
            Dim payload As Byte() = ReadMessage(messageType, messageStatus)
            Do While payload IsNot Nothing
                HandleMessage(messageType, messageStatus, payload)
                payload = ReadMessage(messageType, messageStatus)
            Loop
        Catch ex As IOException
            ' The client went away in the middle of a packet.
        Catch ex As Exception
            Console.WriteLine("Connection {0} closed: {1}", processId, ex.Message)
        Finally
            If mariaDb IsNot Nothing Then mariaDb.Dispose()
            client.Dispose()
        End Try
    End Sub

    ''' <summary>Joins the packets of one message up to the end-of-message bit; Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByRef messageType As Byte, ByRef messageStatus As Byte) As Byte()
        Dim message As New List(Of Byte)
        Dim header(7) As Byte
        Dim packetStatus As Byte = 0
        Dim isFirstPacket As Boolean = True
        Do
            Try
                network.ReadExactly(header, 0, 8)
            Catch ex As EndOfStreamException
                Return Nothing
            End Try
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            network.ReadExactly(body, 0, body.Length)
            message.AddRange(body)
            packetStatus = header(1)
            If isFirstPacket Then
                messageType = header(0)
                messageStatus = packetStatus
                isFirstPacket = False
            End If
        Loop Until (packetStatus And StatusEndOfMessage) <> 0
        Return message.ToArray()
    End Function

    Private Sub HandleMessage(ByVal messageType As Byte, ByVal messageStatus As Byte, ByVal payload As Byte())
        Select Case messageType
            Case PacketPreLogin
                WritePreLoginResponse()
            Case PacketLogin7
                Login(payload)
                Return
            Case PacketRpc
                ResetWhenAsked(messageStatus)
                RunProcedureCall(payload)
            Case PacketTransaction
                ResetWhenAsked(messageStatus)
                RunTransactionRequest(payload)
            Case PacketSqlBatch
                ResetWhenAsked(messageStatus)
                WriteError(0, "The SQL Server stand-in runs stored procedure calls only, not SQL batches.")
                WriteDone(TokenDone, DoneError, 0, 0)
            Case PacketAttention
                ' Requests run one at a time on this thread, so an attention is read only after
                ' the previous reply has gone out. Nothing is cancelled, whereas SQL Server stops
                ' the running request.
                WriteDone(TokenDone, DoneAttention, 0, 0)
            Case Else
                Throw New NotSupportedException(String.Format("TDS message type {0} is not supported.", messageType))
        End Select
        Flush(True)
    End Sub

    ''' <summary>Sends whole packets while more than one is buffered; with final, the rest as the last packet.</summary>
    Private Sub Flush(ByVal final As Boolean)
        Dim payloadSize As Integer = packetSize - 8
        Do While output.Length > payloadSize
            SendPacket(output.Take(payloadSize), False)
        Loop
        If final Then SendPacket(output.Take(output.Length), True)
    End Sub

    Private Sub SendPacket(ByVal payload As Byte(), ByVal isLast As Boolean)
        Dim packet As New TdsBuffer
        With packet
            .WriteByte(PacketReply)
            .WriteByte(If(isLast, StatusEndOfMessage, 0))
            .WriteUInt16BigEndian(payload.Length + 8)
            .WriteUInt16BigEndian(processId)
            .WriteByte(packetNumber)
            .WriteByte(0)
            .WriteBytes(payload)
        End With
        packetNumber = CByte((packetNumber + 1) Mod 256)
        Dim packetBytes As Byte() = packet.ToArray()
        network.Write(packetBytes, 0, packetBytes.Length)
    End Sub

    ''' <summary>Options VERSION, ENCRYPTION (not supported, so the client goes on in clear text),
    ''' INSTOPT and MARS (off): each a token, big-endian offset and length, then the data.</summary>
    Private Sub WritePreLoginResponse()
        Dim optionTokens As Byte() = {0, 1, 2, 4}
        ' Encryption is always answered as not supported and no TLS handshake follows. A client
        ' that requires encryption therefore cannot connect, where SQL Server would negotiate TLS.
        Dim optionValues As Byte()() = {New Byte() {16, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim offset As Integer = optionTokens.Length * 5 + 1
        For index As Integer = 0 To optionTokens.Length - 1
            output.WriteByte(optionTokens(index))
            output.WriteUInt16BigEndian(offset)
            output.WriteUInt16BigEndian(optionValues(index).Length)
            offset += optionValues(index).Length
        Next
        output.WriteByte(&HFF)
        For Each optionValue As Byte() In optionValues
            output.WriteBytes(optionValue)
        Next
    End Sub

    ''' <summary>Takes the login as sent: only the packet size and the database are read from it.</summary>
    Private Sub Login(ByVal payload As Byte())
        Dim reader As New TdsReader(payload)
        reader.Position = 8
        ' User name and password are never read, so any login succeeds while MariaDB can be
        ' reached. SQL Server checks them and answers error 18456 on failure.
        Dim requestedPacketSize As Integer = reader.ReadInt32()
        If requestedPacketSize = 0 Then requestedPacketSize = packetSize
        requestedPacketSize = Math.Min(Math.Max(requestedPacketSize, 512), 32767)
        reader.Position = 68
        Dim databaseOffset As Integer = reader.ReadUInt16()
        Dim databaseLength As Integer = reader.ReadUInt16()
        Dim databaseName As String = Encoding.Unicode.GetString(payload, databaseOffset, databaseLength * 2)
        ' The name is only echoed in the database ENVCHANGE. The MariaDB session stays on the
        ' database of its own connection string, whereas SQL Server switches to the one asked for.
        If databaseName = String.Empty Then databaseName = New MySqlConnectionStringBuilder(mariaDbConnectionString).Database

        Try
            OpenMariaDb()
        Catch ex As Exception
            WriteError(18456, "Login failed: the stand-in cannot reach MariaDB: " & ex.Message, 14)
            WriteDone(TokenDone, DoneError, 0, 0)
            Flush(True)
            Return
        End Try

        WriteEnvChange(1, Encoding.Unicode.GetBytes(databaseName), Encoding.Unicode.GetBytes("master"), True)
        WriteEnvChange(7, TdsType.DefaultCollation, New Byte() {}, False)
        Dim loginAck As New TdsBuffer
        With loginAck
            .WriteByte(1)
            .WriteBytes(New Byte() {&H74, 0, 0, 4})
            .WriteBVarChar("SQL Server stand-in")
            .WriteBytes(New Byte() {16, 0, 0, 0})
        End With
        output.WriteByte(&HAD)
        output.WriteUInt16(loginAck.Length)
        output.WriteBytes(loginAck.ToArray())
        WriteEnvChange(4, Encoding.Unicode.GetBytes(requestedPacketSize.ToString()), Encoding.Unicode.GetBytes(packetSize.ToString()), True)
        WriteDone(TokenDone, DoneFinal, 0, 0)
        Flush(True)
        packetSize = requestedPacketSize
    End Sub

    Private Sub OpenMariaDb()
        If mariaDb IsNot Nothing AndAlso mariaDb.State = System.Data.ConnectionState.Open Then Return
        If mariaDb IsNot Nothing Then mariaDb.Dispose()
        transactionId = 0
        mariaDb = New MySqlConnection(mariaDbConnectionString)
        mariaDb.Open()
    End Sub

    Private Sub ExecuteOnMariaDb(ByVal sql As String)
        OpenMariaDb()
        Using command As New MySqlCommand(sql, mariaDb)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>A pooled connection taken again: whatever it left open on the MariaDB session is rolled back.</summary>
    Private Sub ResetWhenAsked(ByVal messageStatus As Byte)
        ' SQL Server also resets session state such as SET options and temporary tables, and with
        ' the keep-transaction bit it keeps the open transaction. Here that bit alone changes
        ' nothing on the MariaDB session.
        If (messageStatus And (StatusResetConnection Or StatusResetConnectionKeepTransaction)) = 0 Then Return
        If (messageStatus And StatusResetConnection) <> 0 Then
            Try
                ExecuteOnMariaDb("ROLLBACK")
            Catch ex As Exception
                Console.WriteLine("Connection {0}: rollback on reset failed: {1}", processId, ex.Message)
            End Try
            transactionId = 0
        End If
        WriteEnvChange(18, New Byte() {}, New Byte() {}, False)
    End Sub

    ''' <summary>Begin (5), commit (7) and rollback (8) after ALL_HEADERS, answered with the
    ''' transaction ENVCHANGE that carries the 8-byte descriptor.</summary>
    Private Sub RunTransactionRequest(ByVal payload As Byte())
        Dim reader As New TdsReader(payload)
        reader.Position = reader.ReadInt32()
        Dim requestType As Integer = reader.ReadUInt16()
        Try
            Select Case requestType
                Case 5
                    Dim isolationLevel As Byte = reader.ReadByte()
                    Dim isolationNames As String() = {"", "READ UNCOMMITTED", "READ COMMITTED", "REPEATABLE READ", "SERIALIZABLE"}
                    ' Snapshot (5) is not mapped, so such a transaction starts at the session's
                    ' current level, where SQL Server would use snapshot isolation.
                    If isolationLevel >= 1 AndAlso isolationLevel <= 4 Then
                        ExecuteOnMariaDb("SET TRANSACTION ISOLATION LEVEL " & isolationNames(isolationLevel))
                    End If
                    ExecuteOnMariaDb("START TRANSACTION")
                    transactionId = Interlocked.Increment(lastTransactionId)
                    WriteEnvChange(8, BitConverter.GetBytes(transactionId), New Byte() {}, False)
                Case 7, 8
                    ExecuteOnMariaDb(If(requestType = 7, "COMMIT", "ROLLBACK"))
                    WriteEnvChange(If(requestType = 7, 9, 10), New Byte() {}, BitConverter.GetBytes(transactionId), False)
                    transactionId = 0
                Case Else
                    Throw New NotSupportedException(String.Format("Transaction manager request {0} is not supported.", requestType))
            End Select
            WriteDone(TokenDone, DoneFinal, 0, 0)
        Catch ex As Exception
            WriteError(ex)
            WriteDone(TokenDone, DoneError, 0, 0)
        End Try
    End Sub

    ''' <summary>Values of types 1, 2 and 4 are B_VARCHAR (a character count); the others B_VARBYTE.</summary>
    Private Sub WriteEnvChange(ByVal changeType As Byte, ByVal newValue As Byte(), ByVal oldValue As Byte(), ByVal isText As Boolean)
        Dim divisor As Integer = If(isText, 2, 1)
        output.WriteByte(&HE3)
        output.WriteUInt16(3 + newValue.Length + oldValue.Length)
        output.WriteByte(changeType)
        output.WriteByte(newValue.Length \ divisor)
        output.WriteBytes(newValue)
        output.WriteByte(oldValue.Length \ divisor)
        output.WriteBytes(oldValue)
    End Sub

    Private Sub WriteDone(ByVal token As Byte, ByVal status As Integer, ByVal currentCommand As Integer, ByVal rowCount As Long)
        output.WriteByte(token)
        output.WriteUInt16(status)
        output.WriteUInt16(currentCommand)
        output.WriteUInt64(CULng(rowCount))
    End Sub

    Private Sub WriteError(ByVal ex As Exception)
        Dim mariaDbError As MySqlException = TryCast(ex, MySqlException)
        ' MariaDB error numbers are passed on as they are, so SqlException.Number carries
        ' MariaDB's code rather than SQL Server's for the same kind of failure.
        WriteError(If(mariaDbError Is Nothing, 50000, mariaDbError.Number), ex.Message)
    End Sub

    ''' <summary>ERROR token: number, state, class, message, server name, procedure name, line.</summary>
    Private Sub WriteError(ByVal number As Integer, ByVal message As String, Optional ByVal errorClass As Byte = 16)
        Dim body As New TdsBuffer
        With body
            .WriteInt32(number)
            .WriteByte(1)
            .WriteByte(errorClass)
            .WriteUsVarChar(message)
            .WriteBVarChar(String.Empty)
            .WriteBVarChar(String.Empty)
            .WriteInt32(0)
        End With
        output.WriteByte(&HAA)
        output.WriteUInt16(body.Length)
        output.WriteBytes(body.ToArray())
    End Sub
End Class
