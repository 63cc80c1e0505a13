' Stand-in for SQL Server, the host of CSecurity.SHA1CopyDBField; it is not SQL Server.
' It listens on 127.0.0.1, speaks only the part of TDS 7.4 that SqlClient uses to log in
' (no TLS), run a batch and run a parameterised command (sp_executesql with NVARCHAR
' values), and hands every statement to an in-memory SQLite database, which does the work.
' Every column comes back as NVARCHAR.  Start: mono SqlServerStandIn.exe PORT
Public Module SqlServerStandIn
    Private ReadOnly Db As New SqliteConnection("Data Source=:memory:")
    ' Latin1_General_CI_AS
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Sub Main(args As String())
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Serve(listener)
    End Sub

    ' accepts clients on the started listener, each on a thread of its own, for as long as the process runs
    Public Sub Serve(listener As TcpListener)
        If Db.State <> ConnectionState.Open Then Db.Open()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Talk(client))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    ' answers one client's messages until it goes; a failing statement ends its connection
    Private Sub Talk(client As TcpClient)
        Using client
            Try
                Dim net As NetworkStream = client.GetStream()
                Dim type As Integer
                Dim msg As Byte() = ReadMessage(net, type)
                While msg IsNot Nothing
                    Dim reply As New MemoryStream
                    Dim w As New BinaryWriter(reply, Encoding.Unicode)
                    Select Case type
                        Case &H12 ' PRELOGIN: VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS
                            w.Write(New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF,
                                                16, 0, 0, 0, 0, 0, 2, 0, 0, 0, 0, 0, 0})
                        Case &H10 ' LOGIN7
                            Dim name As Byte() = Encoding.Unicode.GetBytes("stand-in")
                            w.Write(CByte(&HAD))
                            w.Write(CShort(10 + name.Length))
                            w.Write(New Byte() {1, &H74, 0, 0, 4, CByte(name.Length \ 2)})
                            w.Write(name)
                            w.Write(New Byte() {16, 0, 0, 0})
                            w.Write(New Byte() {&HE3, 8, 0, 7, 5})
                            w.Write(Collation)
                            w.Write(CByte(0))
                            WriteDone(w, &HFD, 0, 0)
                        Case &H1 ' SQL batch: ALL_HEADERS, then the text
                            Dim skip As Integer = BitConverter.ToInt32(msg, 0)
                            Execute(w, Encoding.Unicode.GetString(msg, skip, msg.Length - skip), New List(Of SqliteParameter), &HFD)
                        Case &H3 ' RPC: sp_executesql with @stmt, @params and the values
                            Dim r As New BinaryReader(New MemoryStream(msg), Encoding.Unicode)
                            r.ReadBytes(r.ReadInt32() - 4 + 6)
                            Dim values As New List(Of SqliteParameter)
                            While r.BaseStream.Position < msg.Length
                                Dim pname As New String(r.ReadChars(r.ReadByte()))
                                r.ReadByte()
                                If r.ReadByte() <> &HE7 Then Throw New NotSupportedException("only NVARCHAR parameters")
                                r.ReadBytes(7)
                                Dim len As Integer = r.ReadUInt16()
                                values.Add(New SqliteParameter(pname, If(len = &HFFFF, CObj(DBNull.Value), New String(r.ReadChars(len \ 2)))))
                            End While
                            Dim sql As String = CStr(values(0).Value)
                            values.RemoveRange(0, 2)
                            Execute(w, sql, values, &HFF)
                            w.Write(New Byte() {&H79, 0, 0, 0, 0})
                            WriteDone(w, &HFE, 0, 0)
                    End Select
                    Send(net, reply.ToArray())
                    msg = ReadMessage(net, type)
                End While
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
            End Try
        End Using
    End Sub

    ' runs one statement; a result set goes back with every value as NVARCHAR
    Private Sub Execute(w As BinaryWriter, sql As String, values As List(Of SqliteParameter), doneToken As Byte)
        Dim count As Long = 0
        SyncLock Db
            Using cmd As New SqliteCommand(sql, Db)
                cmd.Parameters.AddRange(values.ToArray())
                Using rd As SqliteDataReader = cmd.ExecuteReader()
                    If rd.FieldCount > 0 Then
                        w.Write(CByte(&H81))
                        w.Write(CShort(rd.FieldCount))
                        For i As Integer = 0 To rd.FieldCount - 1
                            w.Write(New Byte() {0, 0, 0, 0, 1, 0, &HE7, &H40, &H1F})
                            w.Write(Collation)
                            w.Write(CByte(rd.GetName(i).Length))
                            w.Write(rd.GetName(i).ToCharArray())
                        Next
                        While rd.Read()
                            count += 1
                            w.Write(CByte(&HD1))
                            For i As Integer = 0 To rd.FieldCount - 1
                                If rd.IsDBNull(i) Then
                                    w.Write(UShort.MaxValue)
                                Else
                                    Dim text As String = Convert.ToString(rd.GetValue(i))
                                    w.Write(CShort(text.Length * 2))
                                    w.Write(text.ToCharArray())
                                End If
                            Next
                        End While
                    Else
                        count = Math.Max(rd.RecordsAffected, 0)
                    End If
                End Using
            End Using
        End SyncLock
        WriteDone(w, doneToken, &H10, count)
    End Sub

    Private Sub WriteDone(w As BinaryWriter, token As Byte, status As Short, count As Long)
        w.Write(token)
        w.Write(status)
        w.Write(CShort(0))
        w.Write(count)
    End Sub

    ' reads the packets of one message; Nothing when the client has gone
    Private Function ReadMessage(net As NetworkStream, ByRef type As Integer) As Byte()
        Dim msg As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFully(net, header) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFully(net, body) Then Return Nothing
            msg.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return msg.ToArray()
    End Function

    Private Function ReadFully(net As NetworkStream, buf As Byte()) As Boolean
        Dim got As Integer = 0
        While got < buf.Length
            Dim n As Integer = net.Read(buf, got, buf.Length - got)
            If n = 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ' sends a reply as TDS packets of at most 4096 bytes
    Private Sub Send(net As NetworkStream, data As Byte())
        Dim pos As Integer = 0
        Dim id As Byte = 1
        Do
            Dim size As Integer = Math.Min(4088, data.Length - pos)
            Dim last As Boolean = pos + size = data.Length
            Dim total As Integer = size + 8
            net.Write(New Byte() {4, CByte(If(last, 1, 0)), CByte(total \ 256), CByte(total And 255), 0, 0, id, 0}, 0, 8)
            net.Write(data, pos, size)
            pos += size
            id = CByte((id + 1) And 255)
        Loop Until pos = data.Length
    End Sub
End Module
