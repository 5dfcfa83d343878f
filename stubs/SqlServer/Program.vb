' Stand-in for SQL Server, which can't be had here: a TDS listener on 127.0.0.1 that speaks the part
' of the protocol Mono's SqlClient uses and hands every batch on to MariaDB through ODBC, in the
' database and as the user that the login names. A three-part name db.dbo.table is read as
' db.table; sysobjects comes from stubs/catalog.sql.
' Usage: mono SqlServer.exe LISTEN-PORT MARIADB-SERVER MARIADB-PORT
Imports System.Data.Odbc
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

Module Program
    Private MariaDB As String

    Sub Main(args As String())
        MariaDB = "Driver={MariaDB Unicode};Server=" & args(1) & ";Port=" & args(2) & ";"
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Do
            Dim client As New Threading.Thread(AddressOf Serve)
            client.IsBackground = True
            client.Start(listener.AcceptTcpClient())
        Loop
    End Sub

    Private Sub Serve(client As Object)
        Dim stream = DirectCast(client, TcpClient).GetStream()
        Dim db As OdbcConnection = Nothing
        Dim packetSize = 4096
        Try
            Do
                Dim type As Byte
                Dim msg = ReadMessage(stream, type)
                If msg Is Nothing Then Exit Do
                Dim reply As New MemoryStream
                Dim w As New BinaryWriter(reply)
                Select Case type
                    Case &H12 ' PRELOGIN: version 11.0, encryption not supported
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2})
                    Case &H10 ' LOGIN7
                        packetSize = BitConverter.ToInt32(msg, 8)
                        Dim password = LoginField(msg, 2)
                        For i = 0 To password.Length - 1
                            password(i) = password(i) Xor &HA5
                            password(i) = CByte(((password(i) And 15) << 4) Or (password(i) >> 4))
                        Next
                        Dim database = Encoding.Unicode.GetString(LoginField(msg, 8))
                        db = New OdbcConnection(MariaDB & "Database=" & database & ";User=" & Encoding.Unicode.GetString(LoginField(msg, 1)) & ";Password=" & Encoding.Unicode.GetString(password) & ";")
                        Try
                            db.Open()
                            Token(w, &HAD, Sub(b)
                                               b.Write(New Byte() {1, &H74, 0, 0, 4})
                                               BVarChar(b, "MariaDB")
                                               b.Write(New Byte() {10, 11, 0, 0})
                                           End Sub)
                            Token(w, &HE3, Sub(b)
                                               b.Write(CByte(1))
                                               BVarChar(b, database)
                                               BVarChar(b, "")
                                           End Sub)
                            w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0})
                            Done(w, 0, 0)
                        Catch ex As OdbcException
                            ErrorDone(w, ex)
                        End Try
                    Case 1 ' SQL batch, after its header block
                        Dim text = Encoding.Unicode.GetString(msg, BitConverter.ToInt32(msg, 0), msg.Length - BitConverter.ToInt32(msg, 0))
                        Try
                            Using cmd As New OdbcCommand(Regex.Replace(text, "\.dbo\.", ".", RegexOptions.IgnoreCase), db), r = cmd.ExecuteReader()
                                Dim more As Boolean
                                Do
                                    Dim count As Long = If(r.FieldCount > 0, Results(w, r), Math.Max(r.RecordsAffected, 0))
                                    more = r.NextResult()
                                    Done(w, If(more, &H11S, &H10S), count)
                                Loop While more
                            End Using
                        Catch ex As OdbcException
                            ErrorDone(w, ex)
                        End Try
                    Case Else
                        ' Any other message type, such as an RPC request, an attention signal or a
                        ' transaction manager request, gets no reply at all, where SQL Server
                        ' answers each of them.
                        Continue Do
                End Select
                Send(stream, reply.ToArray(), packetSize)
            Loop
        Catch ex As IOException
        Finally
            If db IsNot Nothing Then db.Dispose()
            DirectCast(client, TcpClient).Close()
        End Try
    End Sub

    ' LOGIN7 holds (offset, length in characters) pairs at 36 + 4 * index: 1 user, 2 password, 8 database.
    Private Function LoginField(msg As Byte(), index As Integer) As Byte()
        Dim field(BitConverter.ToUInt16(msg, 38 + 4 * index) * 2 - 1) As Byte
        Array.Copy(msg, BitConverter.ToUInt16(msg, 36 + 4 * index), field, 0, field.Length)
        Return field
    End Function

    ' COLMETADATA and a ROW a row: integers as INTN(8), everything else as NVARCHAR(4000).
    Private Function Results(w As BinaryWriter, r As OdbcDataReader) As Long
        Dim isInteger(r.FieldCount - 1) As Boolean
        w.Write(CByte(&H81))
        w.Write(CShort(r.FieldCount))
        For i = 0 To r.FieldCount - 1
            Dim code = Type.GetTypeCode(r.GetFieldType(i))
            isInteger(i) = code >= TypeCode.SByte AndAlso code <= TypeCode.UInt64
            w.Write(0)
            w.Write(1S)
            ' Dates, decimals and floats all reach SqlClient as text here, so SqlDataReader
            ' returns strings where SQL Server would return typed values.
            w.Write(If(isInteger(i), New Byte() {&H26, 8}, New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34}))
            BVarChar(w, r.GetName(i))
        Next
        Dim rows As Long = 0
        While r.Read()
            w.Write(CByte(&HD1))
            For i = 0 To r.FieldCount - 1
                If r.IsDBNull(i) Then
                    If isInteger(i) Then w.Write(CByte(0)) Else w.Write(&HFFFFUS)
                ElseIf isInteger(i) Then
                    w.Write(CByte(8))
                    w.Write(Convert.ToInt64(r.GetValue(i)))
                Else
                    Dim value = Encoding.Unicode.GetBytes(Convert.ToString(r.GetValue(i), Globalization.CultureInfo.InvariantCulture))
                    w.Write(CUShort(value.Length))
                    w.Write(value)
                End If
            Next
            rows += 1
        End While
        Return rows
    End Function

    Private Sub ErrorDone(w As BinaryWriter, ex As OdbcException)
        Token(w, &HAA, Sub(b)
                           b.Write(ex.Errors(0).NativeError)
                           b.Write(New Byte() {1, 16})
                           b.Write(CUShort(ex.Errors(0).Message.Length))
                           b.Write(Encoding.Unicode.GetBytes(ex.Errors(0).Message))
                           BVarChar(b, "MariaDB")
                           BVarChar(b, "")
                           b.Write(1)
                       End Sub)
        Done(w, 2, 0)
    End Sub

    Private Sub Done(w As BinaryWriter, status As Short, rows As Long)
        w.Write(CByte(&HFD))
        w.Write(status)
        w.Write(0S)
        w.Write(rows)
    End Sub

    ' A token whose body follows its u16 length.
    Private Sub Token(w As BinaryWriter, type As Byte, body As Action(Of BinaryWriter))
        Dim m As New MemoryStream
        body(New BinaryWriter(m))
        w.Write(type)
        w.Write(CUShort(m.Length))
        w.Write(m.ToArray())
    End Sub

    Private Sub BVarChar(w As BinaryWriter, s As String)
        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    ' A message is one or more packets, each with an 8-byte header; status bit 1 ends it.
    Private Function ReadMessage(s As Stream, ByRef type As Byte) As Byte()
        Dim m As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFull(s, header) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFull(s, body) Then Return Nothing
            m.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return m.ToArray()
    End Function

    Private Function ReadFull(s As Stream, buffer As Byte()) As Boolean
        Dim got = 0
        While got < buffer.Length
            Dim n = s.Read(buffer, got, buffer.Length - got)
            If n = 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ' Replies go in tabular-result packets (type 4) no larger than the packet size from LOGIN7.
    Private Sub Send(s As Stream, data As Byte(), packetSize As Integer)
        Dim pos = 0
        Dim id = 1
        Do
            Dim n = Math.Min(packetSize - 8, data.Length - pos)
            ' The SPID and window bytes of each header stay 0, where SQL Server puts the session's
            ' SPID in bytes 4 and 5.
            s.Write(New Byte() {4, If(pos + n = data.Length, 1, 0), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, CByte(id And 255), 0}, 0, 8)
            s.Write(data, pos, n)
            pos += n
            id += 1
        Loop Until pos = data.Length
    End Sub
End Module
