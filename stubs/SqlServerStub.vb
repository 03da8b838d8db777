' SQL Server stand-in: a plain TDS 7.4 server on a loopback port. It takes any login, without
' encryption, and answers the three stored procedures of src/Database.sql by name, with the same
' rules, over an in-memory table loaded from a text file of messages, one a line:
' priority,mobile number,text. Nothing else of SQL Server is there.
Public Class SqlServerStub
    Public Class Message
        Public Id As Integer
        Public MsgPriority, MobileNo, MSGText, Reason, IntSentDate As String
        Public MsgState As Integer?
        Public SentDate As Date?
    End Class

    Public ReadOnly Messages As New List(Of Message)
    Public ReadOnly Archive As New List(Of Message)
    Public ReadOnly Port As Integer
    Private ReadOnly Listener As Net.Sockets.TcpListener

    Public Sub New(ByVal Port As Integer, ByVal MessagesFile As String)
        For Each line As String In IO.File.ReadAllLines(MessagesFile)
            Dim fields() As String = line.Split(New Char() {","c}, 3)
            If fields.Length = 3 Then Messages.Add(New Message With {.Id = Messages.Count + 1, .MsgPriority = fields(0).Trim, .MobileNo = fields(1).Trim, .MSGText = fields(2)})
        Next
        Listener = New Net.Sockets.TcpListener(Net.IPAddress.Loopback, Port)
        Listener.Start()
        Me.Port = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Dim worker As New Threading.Thread(AddressOf Accept) With {.IsBackground = True}
        worker.Start()
    End Sub

    ' Each connection is served on a thread of its own.
    Private Sub Accept()
        Do
            Dim client As Net.Sockets.TcpClient = Listener.AcceptTcpClient()
            Dim worker As New Threading.Thread(Sub() Serve(client.GetStream())) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    ' Joins the packets of each client message and answers it, until the client closes.
    Private Sub Serve(ByVal stream As IO.Stream)
        Try
            Do
                Dim header(7) As Byte, request As New IO.MemoryStream
                Do
                    If Not ReadFully(stream, header) Then Return
                    Dim body(header(2) * 256 + header(3) - 9) As Byte
                    If Not ReadFully(stream, body) Then Return
                    request.Write(body, 0, body.Length)
                Loop Until (header(1) And 1) = 1
                Dim reply As New IO.MemoryStream, w As New IO.BinaryWriter(reply, Text.Encoding.Unicode)
                request.Position = 0
                Select Case header(0)
                    Case &H12 ' PRELOGIN: VERSION, and ENCRYPTION 2 (not supported)
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 9, 0, 0, 0, 0, 0, 2})
                    Case &H10 ' LOGIN7: ENVCHANGE collation, LOGINACK for TDS 7.4 as "Stub", DONE
                        w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0, &HAD, 18, 0, 1, &H74, 0, 0, 4, 4})
                        w.Write("Stub".ToCharArray())
                        w.Write(New Byte() {1, 0, 0, 0})
                        Done(w, &HFD, 0, 0)
                    Case 3
                        Rpc(New IO.BinaryReader(request, Text.Encoding.Unicode), w)
                    Case Else
                        ' SQL Server also takes SQL batches, attention signals and other message
                        ' types; here any other type throws, and the catch below drops the
                        ' connection.
                        Throw New NotSupportedException("TDS message type " & header(0))
                End Select
                Send(stream, reply.ToArray())
            Loop
        Catch ex As Exception
            Console.WriteLine("SQL Server stand-in: connection dropped, " & ex.Message)
        Finally
            stream.Close()
        End Try
    End Sub

    Private Sub Rpc(ByVal r As IO.BinaryReader, ByVal w As IO.BinaryWriter)
        r.ReadBytes(r.ReadInt32() - 4) ' ALL_HEADERS
        Dim name As New String(r.ReadChars(r.ReadUInt16()))
        r.ReadUInt16() ' option flags
        Dim values As New Dictionary(Of String, Object)
        While r.BaseStream.Position < r.BaseStream.Length
            Dim parameter As New String(r.ReadChars(r.ReadByte()))
            r.ReadByte() ' status
            values(parameter) = ReadValue(r)
        End While
        SyncLock Messages
            Select Case name
                Case "GetNotSentMessages"
                    Dim rows As List(Of Message) = Messages.Where(Function(m) m.MsgPriority = CStr(values("@MsgPriority")) AndAlso Not m.MsgState.HasValue).ToList()
                    Console.WriteLine("SQL Server stand-in: GetNotSentMessages '" & values("@MsgPriority") & "' gives " & rows.Count & " rows")
                    ' COLMETADATA: Id int, MSGText and MobileNo nvarchar(4000), all nullable
                    w.Write(New Byte() {&H81, 3, 0, 0, 0, 0, 0, 1, 0, &H26, 4, 2})
                    w.Write("Id".ToCharArray())
                    For Each column As String In {"MSGText", "MobileNo"}
                        w.Write(New Byte() {0, 0, 0, 0, 1, 0, &HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34, CByte(column.Length)})
                        w.Write(column.ToCharArray())
                    Next
                    For Each m As Message In rows
                        w.Write(New Byte() {&HD1, 4})
                        w.Write(m.Id)
                        For Each value As String In {m.MSGText, m.MobileNo}
                            w.Write(CUShort(value.Length * 2))
                            w.Write(value.ToCharArray())
                        Next
                    Next
                    ' For a procedure call SQL Server also sends DONEINPROC and RETURNSTATUS
                    ' tokens before DONEPROC; this stub sends only the DONEPROC with the row
                    ' count.
                    Done(w, &HFE, &H10, rows.Count)
                Case "UpdatePending"
                    Dim row As Message = Messages.FirstOrDefault(Function(m) m.Id = values("@Id"))
                    If row IsNot Nothing Then
                        row.Reason = values("@Reason")
                        row.MsgState = values("@MsgState")
                        row.SentDate = values("@SentDate")
                        row.IntSentDate = values("@IntSentDate")
                    End If
                    Console.WriteLine("SQL Server stand-in: UpdatePending Id " & values("@Id") & ", MsgState " & values("@MsgState") & ", IntSentDate " & values("@IntSentDate") & ", Reason " & values("@Reason"))
                    Done(w, &HFE, &H10, If(row Is Nothing, 0, 1))
                Case "MoveMessagesToArchive"
                    Dim moved As List(Of Message) = Messages.Where(Function(m) m.MsgState.HasValue).ToList()
                    Archive.AddRange(moved)
                    Messages.RemoveAll(Function(m) m.MsgState.HasValue)
                    Console.WriteLine("SQL Server stand-in: MoveMessagesToArchive moved " & moved.Count & " rows")
                    Done(w, &HFE, &H10, moved.Count)
                Case Else
                    ' SQL Server answers an unknown procedure name with an error token and keeps
                    ' the session open; here it throws, so the client only sees the connection
                    ' close.
                    Throw New NotSupportedException("no procedure " & name)
            End Select
        End SyncLock
    End Sub

    ' The parameter types that the service sends: int, datetime and nvarchar (short or PLP).
    Private Function ReadValue(ByVal r As IO.BinaryReader) As Object
        Select Case r.ReadByte()
            Case &H26 ' INTN
                r.ReadByte()
                If r.ReadByte() = 0 Then Return Nothing
                Return r.ReadInt32()
            Case &H6F ' DATETIMN: days since 1900-01-01, then 1/300 s
                r.ReadByte()
                If r.ReadByte() = 0 Then Return Nothing
                Return New Date(1900, 1, 1).AddDays(r.ReadInt32()).AddMilliseconds(r.ReadUInt32() * 10 / 3)
            Case &HE7 ' NVARCHAR
                Dim max As UShort = r.ReadUInt16()
                r.ReadBytes(5) ' collation
                If max <> &HFFFF Then
                    Dim size As UShort = r.ReadUInt16()
                    If size = &HFFFF Then Return Nothing
                    Return Text.Encoding.Unicode.GetString(r.ReadBytes(size))
                End If
                If r.ReadUInt64() = UInt64.MaxValue Then Return Nothing
                Dim plp As New IO.MemoryStream
                Dim chunk As Integer = r.ReadInt32()
                While chunk > 0
                    plp.Write(r.ReadBytes(chunk), 0, chunk)
                    chunk = r.ReadInt32()
                End While
                Return Text.Encoding.Unicode.GetString(plp.ToArray())
            Case Else
                Throw New NotSupportedException("parameter type")
        End Select
    End Function

    ' DONE or DONEPROC: status, current command, row count.
    Private Sub Done(ByVal w As IO.BinaryWriter, ByVal token As Byte, ByVal status As UShort, ByVal count As ULong)
        w.Write(token)
        w.Write(status)
        w.Write(CUShort(0))
        w.Write(count)
    End Sub

    ' Splits a reply into type 4 packets of at most 4096 bytes, the last one marked.
    Private Sub Send(ByVal stream As IO.Stream, ByVal data() As Byte)
        Dim offset As Integer = 0
        Do
            Dim size As Integer = Math.Min(4088, data.Length - offset)
            stream.Write(New Byte() {4, If(offset + size = data.Length, 1, 0), (size + 8) >> 8, (size + 8) And 255, 0, 0, 1, 0}, 0, 8)
            stream.Write(data, offset, size)
            offset += size
        Loop While offset < data.Length
    End Sub

    Private Function ReadFully(ByVal stream As IO.Stream, ByVal buffer() As Byte) As Boolean
        Dim done As Integer = 0
        While done < buffer.Length
            Dim count As Integer = stream.Read(buffer, done, buffer.Length - done)
            If count = 0 Then Return False
            done += count
        End While
        Return True
    End Function
End Class
