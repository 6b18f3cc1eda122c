' Stand-in for Microsoft SQL Server: a small TDS listener on 127.0.0.1 at the port given as the first
' argument. It answers PRELOGIN (no encryption), LOGIN7 and SQL batches, and runs each batch's text
' against an in-memory SQLite database made at start from a seed script (the second argument, or
' seed.sql beside this program). Rows come back as NVARCHAR columns with their names; a statement
' that SQLite rejects comes back as an ERROR token, so the client throws.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite

Module SqlServerStandIn
    Private Const ServerName As String = "SqlServerStandIn"
    Private db As SqliteConnection

    Sub Main(ByVal args As String())
        db = New SqliteConnection("Data Source=:memory:")
        db.Open()
        Dim seed As String = If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed.sql"))
        Using cmd As New SqliteCommand(File.ReadAllText(seed), db)
            cmd.ExecuteNonQuery()
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim payload As Byte() = ReadMessage(stream, type)
                    If payload Is Nothing Then Exit Do
                    Dim reply As New BinaryWriter(New MemoryStream())
                    Select Case type
                        Case &H12 : WritePrelogin(reply)
                        Case &H10 : WriteLoginAck(reply)
                        Case &H1 : RunBatch(payload, reply)
                        ' Any other message type gets only an empty DONE token here. That includes
                        ' the RPC requests SqlClient sends for stored procedures and parameterized
                        ' commands, which SQL Server would run and answer with results.
                        Case Else : WriteDone(reply, 0, 0, 0)
                    End Select
                    SendMessage(stream, CType(reply.BaseStream, MemoryStream).ToArray())
                Loop
            Catch ex As IOException
                ' The client went away.
            End Try
        End Using
    End Sub

    ''' <summary>Reads the packets of one message; Nothing when the client has closed.</summary>
    Private Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(stream, header) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFully(stream, body) Then Return Nothing
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Function ReadFully(ByVal stream As Stream, ByVal buffer As Byte()) As Boolean
        Dim done As Integer = 0
        While done < buffer.Length
            Dim n As Integer = stream.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ''' <summary>Sends data as type 0x04 packets of at most 4096 bytes, the last one marked.</summary>
    Private Sub SendMessage(ByVal stream As Stream, ByVal data As Byte())
        Dim offset As Integer = 0
        Dim packetId As Integer = 1
        Dim last As Boolean
        Do
            Dim size As Integer = Math.Min(4088, data.Length - offset)
            last = offset + size = data.Length
            Dim packet(size + 7) As Byte
            packet(0) = 4
            packet(1) = CByte(If(last, 1, 0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And 255)
            packet(6) = CByte(packetId And 255)
            Array.Copy(data, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
            packetId += 1
        Loop Until last
    End Sub

    Private Sub WritePrelogin(ByVal w As BinaryWriter)
        ' Each option is its token followed by its data: VERSION, ENCRYPTION (2 = not supported),
        ' INSTOPT, THREADID (empty) and MARS.
        Dim options As Byte()() = {New Byte() {0, 15, 0, 7, 208, 0, 0}, New Byte() {1, 2}, New Byte() {2, 0}, New Byte() {3}, New Byte() {4, 0}}
        Dim offset As Integer = options.Length * 5 + 1
        For Each opt As Byte() In options
            w.Write(New Byte() {opt(0), CByte(offset >> 8), CByte(offset And 255), 0, CByte(opt.Length - 1)})
            offset += opt.Length - 1
        Next
        w.Write(CByte(&HFF))
        For Each opt As Byte() In options
            w.Write(opt, 1, opt.Length - 1)
        Next
    End Sub

    ''' <summary>
    ''' The login is acknowledged without checking the user name or password in the LOGIN7 payload,
    ''' unlike SQL Server, which rejects bad credentials.
    ''' </summary>
    Private Sub WriteLoginAck(ByVal w As BinaryWriter)
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + ServerName.Length * 2 + 4))
        w.Write(CByte(1))
        w.Write(New Byte() {&H74, 0, 0, 4})
        WriteBVarChar(w, ServerName)
        w.Write(New Byte() {15, 0, 7, 208})
        WriteDone(w, 0, 0, 0)
    End Sub

    Private Sub RunBatch(ByVal payload As Byte(), ByVal w As BinaryWriter)
        ' ALL_HEADERS comes first, and its first uint32 is its own length.
        Dim headers As Integer = BitConverter.ToInt32(payload, 0)
        ' The batch text goes to SQLite as it is, so T-SQL syntax that SQL Server accepts but
        ' SQLite lacks is rejected here.
        Dim sql As String = Encoding.Unicode.GetString(payload, headers, payload.Length - headers)
        Dim result As New BinaryWriter(New MemoryStream())
        SyncLock db
            Try
                Using cmd As New SqliteCommand(sql, db), reader As SqliteDataReader = cmd.ExecuteReader()
                    If reader.FieldCount = 0 Then
                        WriteDone(result, &H10, 0, Math.Max(reader.RecordsAffected, 0))
                    Else
                        result.Write(CByte(&H81))
                        result.Write(CUShort(reader.FieldCount))
                        For i As Integer = 0 To reader.FieldCount - 1
                            ' User type 0, nullable, NVARCHAR(4000) with a fixed collation.
                            result.Write(0)
                            result.Write(CUShort(1))
                            result.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
                            WriteBVarChar(result, reader.GetName(i))
                        Next
                        Dim rows As Long = 0
                        While reader.Read()
                            result.Write(CByte(&HD1))
                            For i As Integer = 0 To reader.FieldCount - 1
                                If reader.IsDBNull(i) Then
                                    result.Write(UShort.MaxValue)
                                Else
                                    Dim value As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(reader.GetValue(i), CultureInfo.InvariantCulture))
                                    result.Write(CUShort(value.Length))
                                    result.Write(value)
                                End If
                            Next
                            rows += 1
                        End While
                        WriteDone(result, &H10, &HC1, rows)
                    End If
                End Using
            Catch ex As SqliteException
                result = New BinaryWriter(New MemoryStream())
                Dim message As Byte() = Encoding.Unicode.GetBytes(ex.Message)
                result.Write(CByte(&HAA))
                result.Write(CUShort(4 + 1 + 1 + 2 + message.Length + 1 + ServerName.Length * 2 + 1 + 4))
                ' Every failure is sent as error 50000, state 1, class 16 with SQLite's message,
                ' whatever the cause, whereas SQL Server sends the number of the specific error.
                result.Write(50000)
                result.Write(CByte(1))
                result.Write(CByte(16))
                result.Write(CUShort(message.Length \ 2))
                result.Write(message)
                WriteBVarChar(result, ServerName)
                WriteBVarChar(result, "")
                result.Write(1)
                WriteDone(result, 2, 0, 0)
            End Try
        End SyncLock
        w.Write(CType(result.BaseStream, MemoryStream).ToArray())
    End Sub

    Private Sub WriteBVarChar(ByVal w As BinaryWriter, ByVal text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Sub WriteDone(ByVal w As BinaryWriter, ByVal status As UShort, ByVal command As UShort, ByVal count As Long)
        w.Write(CByte(&HFD))
        w.Write(status)
        w.Write(command)
        w.Write(count)
    End Sub
End Module
