' Stands in for SQL Server, which can't run here: listens on 127.0.0.1, speaks the part of TDS that Mono's
' SqlClient uses (prelogin, login, SQL batches, sp_executesql calls, results, row counts, errors, transactions) and hands
' each statement, rewritten from T-SQL, to a SQLite database per catalog; a transaction has the database to itself.
' Use: SqlServerStandIn <port> <data folder> [DATABASE=script.sql ...]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Starts from an emptied data folder, opens a database for each NAME=script argument and runs its
''' script, and exits at the first failing statement. It then accepts loopback connections, each on
''' its own background thread. Each connection gets a Tds object that reads whole messages,
''' dispatches them by type, and answers with tokens from TokenWriter that Send splits into packets.
''' ParamReader decodes RPC parameters into a dictionary that goes to the database with the
''' statement. An open transaction is rolled back on disconnect or reset.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim port = Integer.Parse(args(0))
        Dim folder = args(1)
        ' Earlier data is wiped on every start, so nothing survives a restart, unlike SQL Server,
        ' whose databases persist.
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)
        Databases.Folder = folder
        For Each load In args.Skip(2)
            Dim parts = load.Split("="c, 2)
            Dim db = Databases.Open(parts(0))
            For Each failed In db.Run(File.ReadAllText(parts(1)), New Dictionary(Of String, Object)).Where(Function(r) r.ErrorMessage IsNot Nothing)
                Console.Error.WriteLine(parts(1) & ": " & failed.ErrorMessage)
                Environment.Exit(1)
            Next
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1," & port)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim stream = client.GetStream()
            Dim session As New Tds(stream)
            Try
                Do
                    Dim message = session.ReadMessage()
                    If message Is Nothing Then Exit Do
                    session.Handle(message.Item1, message.Item2)
                Loop
            Catch ex As IOException
            Catch ex As SocketException
            End Try
            session.Finish(False)
        End Using
    End Sub
End Module

''' <summary>One client connection: reads TDS messages and writes the replies.</summary>
Public Class Tds
    Private ReadOnly stream As Stream
    Private packetSize As Integer = 4096
    Private database As Database
    Private transaction As Boolean

    Public Sub New(stream As Stream)
        Me.stream = stream
    End Sub

    ''' <summary>Reads packets up to the one marked end-of-message; Nothing when the client has gone.</summary>
    Public Function ReadMessage() As Tuple(Of Byte, Byte())
        Dim body As New MemoryStream()
        Dim type As Byte
        Do
            Dim header = ReadExactly(8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            ' A pooled connection taken again comes with "reset": what it left open is rolled back.
            If (header(1) And 8) <> 0 Then Finish(False)
            Dim length = header(2) * 256 + header(3)
            Dim payload = ReadExactly(length - 8)
            If payload Is Nothing Then Return Nothing
            body.Write(payload, 0, payload.Length)
            If (header(1) And 1) <> 0 Then Exit Do
        Loop
        Return Tuple.Create(type, body.ToArray())
    End Function

    Private Function ReadExactly(count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done = 0
        While done < count
            Dim n = stream.Read(buffer, done, count - done)
            If n = 0 Then Return Nothing
            done += n
        End While
        Return buffer
    End Function

    Public Sub Handle(type As Byte, payload As Byte())
        Select Case type
            Case &H12
                ' Prelogin: version, and encryption not supported.
                Send(&H4, New Byte() {0, 0, &HB, 0, 6, 1, 0, &H11, 0, 1, &HFF, &HC, 0, &HF, &HA0, 0, 0, 2})
            Case &H10
                Login(payload)
            Case &H1
                Dim skip = BitConverter.ToInt32(payload, 0)
                Reply(Encoding.Unicode.GetString(payload, skip, payload.Length - skip), New Dictionary(Of String, Object))
            Case &H3
                Rpc(payload)
            Case &HE
                Transact(BitConverter.ToUInt16(payload, BitConverter.ToInt32(payload, 0)))
            Case &H6
                Dim w As New TokenWriter()
                w.Done(&H20, 0, 0)
                Send(&H4, w.ToArray())
            Case Else
                Dim w As New TokenWriter()
                w.Done(0, 0, 0)
                Send(&H4, w.ToArray())
        End Select
    End Sub

    ''' <summary>Transaction manager requests: 5 begins, 7 commits, 8 rolls back; the descriptor is always the same.</summary>
    Private Sub Transact(request As Integer)
        Dim w As New TokenWriter()
        If request = 5 Then
            If Not transaction Then database.Begin()
            transaction = True
            w.Bytes(&HE3, &HB, 0, 8, 8, 1, 0, 0, 0, 0, 0, 0, 0, 0)
        ElseIf request = 7 OrElse request = 8 Then
            Finish(request = 7)
            w.Bytes(&HE3, &HB, 0, CByte(If(request = 7, 9, 10)), 0, 8, 1, 0, 0, 0, 0, 0, 0, 0)
        End If
        w.Done(0, 0, 0)
        Send(&H4, w.ToArray())
    End Sub

    ''' <summary>Ends the open transaction, if any.</summary>
    Public Sub Finish(commit As Boolean)
        If transaction Then database.Finish(commit)
        transaction = False
    End Sub

    Private Sub Login(p As Byte())
        packetSize = BitConverter.ToInt32(p, 8)
        Dim offset = BitConverter.ToUInt16(p, 68)
        Dim length = BitConverter.ToUInt16(p, 70)
        Dim name = Encoding.Unicode.GetString(p, offset, length * 2)
        Dim w As New TokenWriter()
        ' The login's credentials are never checked, and an empty database name fails with error
        ' 4060, where SQL Server checks the password and uses the login's default database.
        If name = "" Then
            w.ErrorToken(4060, "Cannot open a database without a name.", 14)
            w.Done(2, 0, 0)
            Send(&H4, w.ToArray())
            Return
        End If
        database = Databases.Open(name)
        w.Bytes(&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0)
        w.EnvChange(1, name, "master")
        w.EnvChange(4, packetSize.ToString(), "4096")
        Dim ack As New TokenWriter()
        ack.Bytes(1, &H74, 0, 0, 4)
        ack.BVarChar("Microsoft SQL Server")
        ack.Bytes(&HC, 0, 7, &HD0)
        w.Bytes(&HAD)
        w.U16(ack.Length)
        w.Bytes(ack.ToArray())
        w.Done(0, 0, 0)
        Send(&H4, w.ToArray())
    End Sub

    ''' <summary>sp_executesql: the statement, its declarations, then one value per named parameter.</summary>
    Private Sub Rpc(p As Byte())
        Dim r As New ParamReader(p, BitConverter.ToInt32(p, 0))
        ' The procedure name or id is skipped, so any RPC runs as sp_executesql, unlike SQL
        ' Server, which calls the named procedure.
        r.SkipProcedure()
        Dim statement = CStr(r.Next().Item2)
        r.Next()
        Dim parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        While Not r.AtEnd
            Dim param = r.Next()
            parameters(param.Item1) = param.Item2
        End While
        Reply(statement, parameters)
    End Sub

    Private Sub Reply(sql As String, parameters As Dictionary(Of String, Object))
        Dim w As New TokenWriter()
        Dim results = database.Run(sql, parameters)
        For i = 0 To results.Count - 1
            Dim more As UShort = If(i < results.Count - 1, CUShort(1), CUShort(0))
            Dim result = results(i)
            If result.ErrorMessage IsNot Nothing Then
                ' Every failure goes out as error 50000 with severity 16, not as SQL Server's own
                ' number and severity for that error.
                w.ErrorToken(50000, result.ErrorMessage, 16)
                w.Done(CUShort(2 Or more), 0, 0)
            ElseIf result.Columns IsNot Nothing Then
                w.Rows(result)
                w.Done(CUShort(&H10 Or more), &HC1, result.Rows.Count)
            ElseIf result.Command <> 0 Then
                w.Done(CUShort(&H10 Or more), result.Command, result.Count)
            Else
                w.Done(more, 0, 0)
            End If
        Next
        If results.Count = 0 Then w.Done(0, 0, 0)
        Send(&H4, w.ToArray())
    End Sub

    ''' <summary>Splits a reply into packets of the negotiated size.</summary>
    Private Sub Send(type As Byte, data As Byte())
        Dim room = packetSize - 8
        Dim offset = 0
        Dim id As Byte = 1
        Do
            Dim n = Math.Min(room, data.Length - offset)
            Dim last = offset + n >= data.Length
            ' Every packet carries session id 51 on every connection, where SQL Server puts each
            ' session's own id.
            Dim header() As Byte = {type, If(last, CByte(1), CByte(0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 51, id, 0}
            stream.Write(header, 0, 8)
            stream.Write(data, offset, n)
            offset += n
            id = CByte((id + 1) Mod 256)
            If last Then Exit Do
        Loop
        stream.Flush()
    End Sub
End Class

''' <summary>Reads the parameters of an RPC request.</summary>
Public Class ParamReader
    Private ReadOnly p As Byte()
    Private pos As Integer

    Public Sub New(p As Byte(), start As Integer)
        Me.p = p
        pos = start
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return pos >= p.Length
        End Get
    End Property

    Public Sub SkipProcedure()
        Dim nameLength = BitConverter.ToUInt16(p, pos)
        pos += If(nameLength = &HFFFF, 4, 2 + nameLength * 2) + 2
    End Sub

    Private Function U16() As Integer
        pos += 2
        Return BitConverter.ToUInt16(p, pos - 2)
    End Function

    Private Function Text(byteCount As Integer, Optional wide As Boolean = True) As String
        pos += byteCount
        Return If(wide, Encoding.Unicode, Encoding.Latin1).GetString(p, pos - byteCount, byteCount)
    End Function

    ''' <summary>A value sent in chunks (nvarchar(max)); Nothing for NULL.</summary>
    Private Function Chunks(wide As Boolean) As String
        Dim total = BitConverter.ToUInt64(p, pos)
        pos += 8
        If total = UInt64.MaxValue Then Return Nothing
        Dim text As New StringBuilder()
        Do
            Dim n = BitConverter.ToInt32(p, pos)
            pos += 4
            If n = 0 Then Exit Do
            text.Append(Me.Text(n, wide))
        Loop
        Return text.ToString()
    End Function

    ''' <summary>One parameter: its name and its value (Nothing for NULL).</summary>
    Public Function [Next]() As Tuple(Of String, Object)
        Dim nameLength = p(pos)
        pos += 1
        Dim name = Text(nameLength * 2)
        pos += 1
        Dim type = p(pos)
        pos += 1
        Dim value As Object = Nothing
        Select Case type
            Case &HE7, &HA7
                Dim maxLength = U16()
                pos += 5
                If maxLength = &HFFFF Then
                    value = Chunks(type = &HE7)
                Else
                    Dim n = U16()
                    If n <> &HFFFF Then value = Text(n, type = &HE7)
                End If
            Case &H63
                pos += 4 + 5
                Dim n = BitConverter.ToInt32(p, pos)
                pos += 4
                If n >= 0 Then value = Text(n)
            Case &H26, &H6D, &H6F, &H68, &H24
                pos += 1
                Dim n = p(pos)
                pos += 1
                If n > 0 Then
                    Select Case type
                        Case &H26
                            value = If(n = 1, CLng(p(pos)), If(n = 2, CLng(BitConverter.ToInt16(p, pos)), If(n = 4, CLng(BitConverter.ToInt32(p, pos)), BitConverter.ToInt64(p, pos))))
                        Case &H6D
                            value = If(n = 4, CDbl(BitConverter.ToSingle(p, pos)), BitConverter.ToDouble(p, pos))
                        Case &H6F
                            value = New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(p, pos)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(p, pos + 4) * 10 / 3.0))
                        Case &H68
                            value = CLng(p(pos))
                        Case Else
                            value = New Guid(p.AsSpan(pos, 16)).ToString()
                    End Select
                    pos += n
                End If
            Case &H6C, &H6A
                Dim scale = p(pos + 2)
                pos += 3
                Dim n = p(pos)
                pos += 1
                If n > 0 Then
                    Dim magnitude As New System.Numerics.BigInteger(p.AsSpan(pos + 1, n - 1), isUnsigned:=True)
                    Dim number = CDec(magnitude) / CDec(Math.Pow(10, scale))
                    ' Decimal and numeric parameters become Double, so digits beyond its precision
                    ' are lost, unlike SQL Server, which keeps the exact value.
                    value = CDbl(If(p(pos) = 1, number, -number))
                    pos += n
                End If
            Case &HA5
                U16()
                Dim n = U16()
                If n <> &HFFFF Then
                    value = p.AsSpan(pos, n).ToArray()
                    pos += n
                End If
            Case Else
                Throw New NotSupportedException("Parameter type " & type)
        End Select
        Return Tuple.Create(name, value)
    End Function
End Class

''' <summary>Builds the tokens of a reply.</summary>
Public Class TokenWriter
    Private ReadOnly m As New MemoryStream()

    Public ReadOnly Property Length As Integer
        Get
            Return CInt(m.Length)
        End Get
    End Property

    Public Function ToArray() As Byte()
        Return m.ToArray()
    End Function

    Public Sub Bytes(ParamArray b() As Byte)
        m.Write(b, 0, b.Length)
    End Sub

    Public Sub U16(v As Integer)
        Bytes(BitConverter.GetBytes(CUShort(v)))
    End Sub

    Public Sub BVarChar(s As String)
        Bytes(CByte(s.Length))
        Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub EnvChange(type As Byte, value As String, old As String)
        Bytes(&HE3)
        U16(3 + 2 * (value.Length + old.Length))
        Bytes(type)
        BVarChar(value)
        BVarChar(old)
    End Sub

    Public Sub Done(status As UShort, command As UShort, count As Long)
        Bytes(&HFD)
        U16(status)
        U16(command)
        Bytes(BitConverter.GetBytes(count))
    End Sub

    Public Sub ErrorToken(number As Integer, message As String, severity As Byte)
        Bytes(&HAA)
        U16(4 + 1 + 1 + 2 + message.Length * 2 + 1 + 18 + 1 + 4)
        Bytes(BitConverter.GetBytes(number))
        Bytes(1, severity)
        U16(message.Length)
        Bytes(Encoding.Unicode.GetBytes(message))
        BVarChar("LOCALHOST")
        BVarChar("")
        Bytes(BitConverter.GetBytes(1))
    End Sub

    ''' <summary>COLMETADATA and one ROW a row, every column of a nullable type.</summary>
    Public Sub Rows(result As Result)
        Bytes(&H81)
        U16(result.Columns.Count)
        For Each column In result.Columns
            Bytes(0, 0, 0, 0, 9, 0)
            Select Case column.Kind
                Case ColumnKind.Int : Bytes(&H26, 4)
                Case ColumnKind.BigInt : Bytes(&H26, 8)
                Case ColumnKind.Float : Bytes(&H6D, 8)
                Case ColumnKind.DateTime : Bytes(&H6F, 8)
                ' Numeric columns are always described as precision 38, scale 0, and Value passes
                ' them through CLng, so fractions are rounded away, whereas SQL Server sends the
                ' column's declared precision and scale.
                Case ColumnKind.Numeric : Bytes(&H6C, &H11, &H26, 0)
                Case ColumnKind.NVarChar : Bytes(&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34)
                Case Else : Bytes(&HE7, &HFF, &HFF, 9, 4, &HD0, 0, &H34)
            End Select
            BVarChar(column.Name)
        Next
        For Each row In result.Rows
            Bytes(&HD1)
            For i = 0 To result.Columns.Count - 1
                Value(result.Columns(i).Kind, row(i))
            Next
        Next
    End Sub

    Private Sub Value(kind As ColumnKind, v As Object)
        If v Is Nothing Then
            Select Case kind
                Case ColumnKind.NVarChar : Bytes(&HFF, &HFF)
                Case ColumnKind.NVarCharMax : Bytes(&HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF)
                Case Else : Bytes(0)
            End Select
            Return
        End If
        Select Case kind
            Case ColumnKind.Int
                Bytes(4) : Bytes(BitConverter.GetBytes(CInt(v)))
            Case ColumnKind.BigInt
                Bytes(8) : Bytes(BitConverter.GetBytes(CLng(v)))
            Case ColumnKind.Float
                Bytes(8) : Bytes(BitConverter.GetBytes(CDbl(v)))
            Case ColumnKind.DateTime
                Dim d = CDate(v)
                Bytes(8)
                Bytes(BitConverter.GetBytes(CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)))
                Bytes(BitConverter.GetBytes(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))))
            Case ColumnKind.Numeric
                Dim magnitude(15) As Byte
                BitConverter.GetBytes(Math.Abs(CLng(v))).CopyTo(magnitude, 0)
                Bytes(&H11, If(CLng(v) < 0, CByte(0), CByte(1)))
                Bytes(magnitude)
            Case ColumnKind.NVarChar
                Dim b = Encoding.Unicode.GetBytes(CStr(v))
                U16(b.Length) : Bytes(b)
            Case Else
                Dim b = Encoding.Unicode.GetBytes(CStr(v))
                Bytes(BitConverter.GetBytes(CLng(b.Length)))
                If b.Length > 0 Then Bytes(BitConverter.GetBytes(b.Length)) : Bytes(b)
                Bytes(0, 0, 0, 0)
        End Select
    End Sub
End Class
