' Stand-in for Microsoft SQL Server, for running the site here: it answers the part of TDS 7.4 that the
' site's SqlClient sends (pre-login without encryption, login, sp_executesql with string parameters) on
' 127.0.0.1:1433, and runs each statement on one in-memory SQLite database loaded from the SQL files named
' on its command line. Credentials are not checked.
Module Program
    Private ReadOnly Db As New SqliteConnection("Data Source=:memory:")
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub Main(args As String())
        Db.Open()
        For Each file In args
            Using cmd = Db.CreateCommand()
                cmd.CommandText = IO.File.ReadAllText(file)
                cmd.ExecuteNonQuery()
            End Using
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:1433")
        Do
            Dim client = listener.AcceptTcpClient()
            Dim serving As New Thread(Sub() Serve(client))
            serving.IsBackground = True
            serving.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim stream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim message = ReadMessage(stream, type)
                    If message Is Nothing Then Exit Do
                    Dim reply As New BinaryWriter(New MemoryStream())
                    ' Any other message type, a plain SQL batch among them, matches no case and
                    ' gets one empty packet back, where SQL Server would run the batch; only RPC
                    ' requests reach the database.
                    Select Case type
                        Case &H12 : PreLogin(reply)
                        Case &H10 : Login(reply)
                        Case &H3 : SyncLock Db : Rpc(New BinaryReader(New MemoryStream(message)), reply) : End SyncLock
                        Case &H6 : Done(reply, &H20, 0)
                    End Select
                    Send(stream, CType(reply.BaseStream, MemoryStream).ToArray())
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' Reads the packets of one message; returns its body, or Nothing when the client has gone.
    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim body As New MemoryStream()
        Dim header(7) As Byte
        Do
            If stream.ReadAtLeast(header, 8, False) < 8 Then Return Nothing
            type = header(0)
            Dim data(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(data)
            body.Write(data)
        Loop Until (header(1) And 1) = 1
        Return body.ToArray()
    End Function

    Private Sub Send(stream As Stream, reply As Byte())
        Dim offset = 0, packetId = 1
        Do
            ' Packets are always cut at 4096 bytes including the 8-byte header, whatever packet
            ' size the client asked for at login; a 10000-byte reply goes out as bodies of 4088,
            ' 4088 and 1824 bytes.
            Dim size = Math.Min(4088, reply.Length - offset)
            Dim last = offset + size = reply.Length
            Dim total = size + 8
            stream.Write({4, If(last, 1, 0), CByte(total \ 256), CByte(total Mod 256), 0, 0, CByte(packetId Mod 256), 0})
            stream.Write(reply, offset, size)
            offset += size
            packetId += 1
        Loop Until offset = reply.Length
    End Sub

    Private Sub PreLogin(w As BinaryWriter)
        ' option table: token, offset and length (big-endian), ended by &HFF; then VERSION, ENCRYPTION (not supported), INSTOPT, MARS
        w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                            16, 0, 0, 0, 0, 0, 2, 0, 0})
    End Sub

    Private Sub Login(w As BinaryWriter)
        Token(w, &HE3, Sub(t)
                           t.Write(CByte(7))
                           t.Write(CByte(5))
                           t.Write(Collation)
                           t.Write(CByte(0))
                       End Sub)
        Token(w, &HAD, Sub(t)
                           t.Write(CByte(1))
                           t.Write(New Byte() {&H74, 0, 0, 4})
                           WriteBVarChar(t, "SqlServer stand-in")
                           t.Write(New Byte() {16, 0, 0, 0})
                       End Sub)
        Done(w, 0, 0)
    End Sub

    ' sp_executesql: parameter 1 is the statement, parameter 2 its declarations, the rest the values.
    Private Sub Rpc(r As BinaryReader, w As BinaryWriter)
        ' The procedure named in the request is skipped unread and the declarations in parameter 2
        ' are never used, so every RPC runs as sp_executesql would, where SQL Server runs
        ' whichever procedure is named and checks the values against the declarations.
        r.BaseStream.Position = r.ReadUInt32()
        r.ReadBytes(6)
        Using cmd = Db.CreateCommand()
            Dim index = 0
            Do While r.BaseStream.Position < r.BaseStream.Length
                Dim name = Encoding.Unicode.GetString(r.ReadBytes(2 * r.ReadByte()))
                r.ReadByte()
                If r.ReadByte() <> &HE7 Then
                    ReportError(w, "Only nvarchar parameters are supported.")
                    Return
                End If
                Dim value = ReadNVarChar(r, r.ReadUInt16())
                index += 1
                If index = 1 Then
                    cmd.CommandText = value
                ElseIf index > 2 Then
                    cmd.Parameters.AddWithValue(name, If(value, CObj(DBNull.Value)))
                End If
            Loop
            Try
                Using rdr = cmd.ExecuteReader()
                    If rdr.FieldCount = 0 Then
                        Done(w, &H10, rdr.RecordsAffected)
                    Else
                        WriteResult(rdr, w)
                    End If
                End Using
            Catch ex As SqliteException
                ReportError(w, ex.Message)
            End Try
        End Using
    End Sub

    Private Function ReadNVarChar(r As BinaryReader, maxBytes As Integer) As String
        r.ReadBytes(5)
        If maxBytes <> &HFFFF Then
            Dim length = r.ReadUInt16()
            Return If(length = &HFFFF, Nothing, Encoding.Unicode.GetString(r.ReadBytes(length)))
        End If
        If r.ReadUInt64() = UInt64.MaxValue Then Return Nothing
        Dim text As New MemoryStream()
        Do
            Dim chunk = r.ReadUInt32()
            If chunk = 0 Then Return Encoding.Unicode.GetString(text.ToArray())
            text.Write(r.ReadBytes(CInt(chunk)))
        Loop
    End Function

    ' Bit columns go as BITN, all others as NVARCHAR.
    Private Sub WriteResult(rdr As SqliteDataReader, w As BinaryWriter)
        Dim isBit(rdr.FieldCount - 1) As Boolean
        w.Write(CByte(&H81))
        w.Write(CUShort(rdr.FieldCount))
        For i = 0 To rdr.FieldCount - 1
            isBit(i) = rdr.GetDataTypeName(i).ToUpperInvariant().StartsWith("BIT")
            w.Write(0UI)
            w.Write(CUShort(1))
            If isBit(i) Then
                w.Write(New Byte() {&H68, 1})
            Else
                w.Write(CByte(&HE7))
                w.Write(CUShort(8000))
                w.Write(Collation)
            End If
            WriteBVarChar(w, rdr.GetName(i))
        Next
        Dim rows = 0
        Do While rdr.Read()
            w.Write(CByte(&HD1))
            For i = 0 To rdr.FieldCount - 1
                If rdr.IsDBNull(i) Then
                    w.Write(If(isBit(i), New Byte() {0}, New Byte() {&HFF, &HFF}))
                ElseIf isBit(i) Then
                    w.Write(New Byte() {1, If(rdr.GetInt64(i) = 0, 0, 1)})
                Else
                    Dim text = Encoding.Unicode.GetBytes(rdr.GetString(i))
                    w.Write(CUShort(text.Length))
                    w.Write(text)
                End If
            Next
            rows += 1
        Loop
        Done(w, &H10, rows)
    End Sub

    Private Sub ReportError(w As BinaryWriter, message As String)
        Token(w, &HAA, Sub(t)
                           ' Every error goes out with the same number, state and class whatever
                           ' SQLite reported, where SQL Server gives each error its own number.
                           t.Write(50000)
                           t.Write(New Byte() {1, 16})
                           t.Write(CUShort(message.Length))
                           t.Write(Encoding.Unicode.GetBytes(message))
                           WriteBVarChar(t, "localhost")
                           WriteBVarChar(t, "")
                           t.Write(1)
                       End Sub)
        Done(w, 2, 0)
    End Sub

    Private Sub Done(w As BinaryWriter, status As UShort, rows As Long)
        w.Write(CByte(&HFD))
        w.Write(status)
        w.Write(CUShort(0))
        w.Write(CULng(Math.Max(rows, 0)))
    End Sub

    ' Writes a token whose body follows a USHORT length.
    Private Sub Token(w As BinaryWriter, type As Byte, fill As Action(Of BinaryWriter))
        Dim body As New BinaryWriter(New MemoryStream())
        fill(body)
        w.Write(type)
        w.Write(CUShort(body.BaseStream.Length))
        w.Write(CType(body.BaseStream, MemoryStream).ToArray())
    End Sub

    Private Sub WriteBVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub
End Module
