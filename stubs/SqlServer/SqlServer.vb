'***************************************************
'Stand-in for SQL Server, for the tests and the example only: it is not SQL Server.
'It answers the part of TDS 7.4 that Mono's SqlClient uses (login, SQL batch,
'transaction begin/commit/rollback) and hands every statement to SQLite.
'Usage: mono SqlServer.exe PORT DATABASE-FILE [SQL-SCRIPT]
'  listens on 127.0.0.1, accepts any login; the script, if given, is run once before listening
'***************************************************
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>
''' Serves each accepted connection on its own background thread with its own SQLite connection to
''' one database file, and answers every request in a single reply message. Unlike SQL Server, a
''' result column's type comes only from the values it holds, never from its declared type, so an
''' int column comes back as bigint, and only the first result set of a batch is returned.
''' </summary>
Public Module SqlServer
    Private ReadOnly PreLogin() As Byte = {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                                           14, 0, 0, 0, 0, 0, 2, 0, 0}
    Private Const INTN As Byte = &H26, FLTN As Byte = &H6D, NVARCHAR As Byte = &HE7

    Public Sub Main(ByVal args() As String)
        If args.Length > 2 Then
            Using db As New SqliteConnection("Data Source=" & args(1)), cmd As New SqliteCommand(File.ReadAllText(args(2)), db)
                db.Open()
                cmd.ExecuteNonQuery()
            End Using
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1," & args(0) & ", database " & args(1))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Threading.Thread(Sub() Serve(client, args(1)))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    ' One socket, one SQLite connection to the shared file, so each client has its own transaction.
    Private Sub Serve(ByVal client As TcpClient, ByVal dbFile As String)
        Try
            Using db As New SqliteConnection("Data Source=" & dbFile), stream As NetworkStream = client.GetStream()
                db.Open()
                Dim type As Byte
                Dim payload() As Byte = ReadMessage(stream, type)
                Do While payload IsNot Nothing
                    Dim reply As New MemoryStream()
                    Dim w As New BinaryWriter(reply)
                    Select Case type
                        Case &H12 : w.Write(PreLogin)
                        Case &H10 : LoginAck(w)
                        Case &H1 : Batch(db, Encoding.Unicode.GetString(payload, BitConverter.ToInt32(payload, 0), payload.Length - BitConverter.ToInt32(payload, 0)), w)
                        Case &HE : Transaction(db, BitConverter.ToUInt16(payload, BitConverter.ToInt32(payload, 0)), w)
                        ' Packet types other than these four get an error here, whereas SQL Server
                        ' also serves RPC requests, which SqlClient sends for commands that have
                        ' parameters.
                        Case Else : Fail(w, "packet type " & type & " is not served")
                    End Select
                    Send(stream, reply.ToArray())
                    payload = ReadMessage(stream, type)
                Loop
            End Using
        Catch ex As IOException
        Finally
            client.Close()
        End Try
    End Sub

    Private Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFull(stream, header) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFull(stream, body) Then Return Nothing
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Function ReadFull(ByVal stream As Stream, ByVal buffer() As Byte) As Boolean
        Dim done As Integer = 0
        Do While done < buffer.Length
            Dim n As Integer = stream.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Return False
            done += n
        Loop
        Return True
    End Function

    ' Replies go out as type 0x04 packets of at most 4096 bytes.
    Private Sub Send(ByVal stream As Stream, ByVal data() As Byte)
        Dim offset As Integer = 0
        Dim id As Integer = 1
        Do
            Dim size As Integer = Math.Min(4088, data.Length - offset)
            Dim last As Integer = If(offset + size = data.Length, 1, 0)
            Dim header() As Byte = {4, last, (size + 8) >> 8, (size + 8) And 255, 0, 0, id And 255, 0}
            stream.Write(header, 0, 8)
            stream.Write(data, offset, size)
            offset += size
            id += 1
        Loop Until offset = data.Length
    End Sub

    Private Sub LoginAck(ByVal w As BinaryWriter)
        Dim name() As Byte = Encoding.Unicode.GetBytes("SqlServer stand-in")
        w.Write(CByte(&HAD))
        w.Write(CShort(10 + name.Length))
        w.Write(New Byte() {1, &H74, 0, 0, 4, name.Length \ 2})
        w.Write(name)
        w.Write(New Byte() {1, 0, 0, 0})
        Done(w, 0, 0, 0)
    End Sub

    Private Sub Done(ByVal w As BinaryWriter, ByVal status As Short, ByVal command As Short, ByVal count As Long)
        w.Write(CByte(&HFD))
        w.Write(status)
        w.Write(command)
        w.Write(count)
    End Sub

    Private Sub BVarChar(ByVal w As BinaryWriter, ByVal text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Sub Fail(ByVal w As BinaryWriter, ByVal message As String)
        Dim text() As Byte = Encoding.Unicode.GetBytes(message)
        w.Write(CByte(&HAA))
        w.Write(CShort(14 + text.Length))
        ' Every error carries number 50000 with state 1 and class 16, unlike SQL Server, which
        ' gives each error its own number and class.
        w.Write(50000)
        w.Write(New Byte() {1, 16})
        w.Write(CShort(message.Length))
        w.Write(text)
        BVarChar(w, "")
        BVarChar(w, "")
        w.Write(0)
        Done(w, 2, 0, 0)
    End Sub

    ' SQLite writes T-SQL's SELECT TOP n ... as SELECT ... LIMIT n.
    Private Sub Batch(ByVal db As SqliteConnection, ByVal sql As String, ByVal w As BinaryWriter)
        sql = Regex.Replace(sql, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*?)[\s;]*$", "SELECT $2 LIMIT $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Try
            Using cmd As New SqliteCommand(sql, db), reader As SqliteDataReader = cmd.ExecuteReader()
                If reader.FieldCount > 0 Then
                    ResultSet(reader, w)
                ElseIf reader.RecordsAffected >= 0 Then
                    Done(w, &H10, &HC3, reader.RecordsAffected)
                Else
                    Done(w, 0, 0, 0)
                End If
            End Using
        Catch ex As Exception
            Fail(w, ex.Message)
        End Try
    End Sub

    ' A column is bigint while all its values are integers, float while they are numbers, else nvarchar.
    Private Function KindOf(ByVal value As Object) As Byte
        Select Case Convert.GetTypeCode(value)
            Case TypeCode.DBNull : Return 0
            Case TypeCode.Boolean, TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64 : Return INTN
            Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal : Return FLTN
            Case Else : Return NVARCHAR
        End Select
    End Function

    Private Sub ResultSet(ByVal reader As SqliteDataReader, ByVal w As BinaryWriter)
        Dim rows As New List(Of Object())
        Do While reader.Read()
            Dim row(reader.FieldCount - 1) As Object
            reader.GetValues(row)
            rows.Add(row)
        Loop
        Dim kinds(reader.FieldCount - 1) As Byte
        w.Write(CByte(&H81))
        w.Write(CShort(reader.FieldCount))
        For c As Integer = 0 To reader.FieldCount - 1
            For Each row As Object() In rows
                kinds(c) = Math.Max(kinds(c), KindOf(row(c)))
            Next
            If kinds(c) = 0 Then kinds(c) = NVARCHAR
            w.Write(0)
            w.Write(CShort(1))
            w.Write(kinds(c))
            If kinds(c) = NVARCHAR Then w.Write(New Byte() {&H40, &H1F, 9, 4, &HD0, 0, &H34}) Else w.Write(CByte(8))
            BVarChar(w, reader.GetName(c))
        Next
        For Each row As Object() In rows
            w.Write(CByte(&HD1))
            For c As Integer = 0 To row.Length - 1
                If kinds(c) = NVARCHAR Then
                    Dim text() As Byte = Encoding.Unicode.GetBytes(Convert.ToString(row(c), CultureInfo.InvariantCulture))
                    w.Write(CShort(If(IsDBNull(row(c)), -1, text.Length)))
                    If Not IsDBNull(row(c)) Then w.Write(text)
                ElseIf IsDBNull(row(c)) Then
                    w.Write(CByte(0))
                Else
                    w.Write(CByte(8))
                    If kinds(c) = INTN Then w.Write(Convert.ToInt64(row(c))) Else w.Write(Convert.ToDouble(row(c)))
                End If
            Next
        Next
        Done(w, &H10, &HC1, rows.Count)
    End Sub

    ' Request 5 begins, 7 commits, 8 rolls back; each is answered with its ENVCHANGE.
    Private Sub Transaction(ByVal db As SqliteConnection, ByVal request As Integer, ByVal w As BinaryWriter)
        ' The same descriptor is sent for every transaction, and the isolation level in the
        ' request is not read, unlike SQL Server.
        Dim descriptor() As Byte = {8, 1, 0, 0, 0, 0, 0, 0, 0}
        Try
            Using cmd As New SqliteCommand(If(request = 5, "BEGIN", If(request = 7, "COMMIT", "ROLLBACK")), db)
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Fail(w, ex.Message)
            Return
        End Try
        w.Write(CByte(&HE3))
        w.Write(CShort(11))
        w.Write(CByte(If(request = 5, 8, If(request = 7, 9, 10))))
        If request <> 5 Then w.Write(CByte(0))
        w.Write(descriptor)
        If request = 5 Then w.Write(CByte(0))
        Done(w, 0, 0, 0)
    End Sub
End Module
