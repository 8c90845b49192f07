' SQL Server stand-in: a small TDS 7.4 server on 127.0.0.1 that stores its data in a SQLite file
' (Microsoft.Data.Sqlite). It serves what the project's SqlClient calls need: PRELOGIN without
' encryption, LOGIN7, SQL batches, RPC sp_executesql with parameters, typed result sets, row counts
' and errors. The T-SQL forms that the project's SQL uses are rewritten for SQLite (SqlRewriter.vb).
' Usage: SqlServer <port> <database file> [script.sql ...]
' The scripts are loaded only when the database file is new.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Microsoft.Data.Sqlite

Module Program
    Private ReadOnly DbLock As New Object
    Private Db As SqliteConnection
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Const PacketSize As Integer = 4096

    Function Main(ByVal args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: SqlServer <port> <database file> [script.sql ...]")
            Return 2
        End If
        Dim isNew = Not File.Exists(args(1))
        Db = New SqliteConnection("Data Source=" & args(1))
        Db.Open()
        If isNew Then
            For i = 2 To args.Length - 1
                RunScript(File.ReadAllText(args(i)))
            Next
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client))
            t.IsBackground = True
            t.Start()
        Loop
    End Function

    Private Sub RunScript(ByVal script As String)
        Using cmd = Db.CreateCommand()
            cmd.CommandText = SqlRewriter.RewriteScript(script)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' ---- packets ----
    Private Function ReadMessage(ByVal s As Stream, ByRef type As Byte) As Byte()
        Dim ms As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFull(s, header, 8) Then Return Nothing
            type = header(0)
            Dim len = header(2) * 256 + header(3) - 8
            Dim body(len - 1) As Byte
            If len > 0 AndAlso Not ReadFull(s, body, len) Then Return Nothing
            ms.Write(body, 0, len)
            If (header(1) And 1) = 1 Then Return ms.ToArray()
        Loop
    End Function

    Private Function ReadFull(ByVal s As Stream, ByVal buf As Byte(), ByVal count As Integer) As Boolean
        Dim got = 0
        While got < count
            Dim n = s.Read(buf, got, count - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    Private Sub SendMessage(ByVal s As Stream, ByVal payload As Byte())
        Dim pos = 0, id As Byte = 1
        Do
            Dim n = Math.Min(PacketSize - 8, payload.Length - pos)
            Dim last = pos + n >= payload.Length
            Dim total = n + 8
            Dim header() As Byte = {4, If(last, CByte(1), CByte(0)), CByte(total >> 8), CByte(total And 255), 0, 0, id, 0}
            s.Write(header, 0, 8)
            s.Write(payload, pos, n)
            pos += n
            id = CByte((id + 1) And 255)
            If last Then Exit Do
        Loop
        s.Flush()
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Try
            Using client
                Dim s = client.GetStream()
                Dim type As Byte
                Do
                    Dim msg = ReadMessage(s, type)
                    If msg Is Nothing Then Exit Do
                    Dim w As New TdsWriter
                    Select Case type
                        Case &H12 : Prelogin(w)
                        ' Any LOGIN7 is accepted without checking its user or password, and the
                        ' session always reports master as its database, whatever database the
                        ' client asked for; SQL Server checks both.
                        Case &H10 : LoginAck(w)
                        Case &H1 : Batch(w, msg)
                        Case &H3 : Rpc(w, msg)
                        Case &H6 : w.Done(&H20, 0, 0, &HFD)
                        Case Else
                            w.ErrorToken(50000, "Request type " & type & " is not served by the stand-in")
                            w.Done(2, 0, 0, &HFD)
                    End Select
                    SendMessage(s, w.ToArray())
                Loop
            End Using
        Catch ex As IOException
        End Try
    End Sub

    Private Sub Prelogin(ByVal w As TdsWriter)
        ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS
        Dim data()() As Byte = {New Byte() {11, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim offset = data.Length * 5 + 1
        For i = 0 To data.Length - 1
            w.B(CByte(i)) : w.UShortBE(offset) : w.UShortBE(data(i).Length)
            offset += data(i).Length
        Next
        w.B(&HFF)
        For Each d In data
            w.Bytes(d)
        Next
    End Sub

    Private Sub LoginAck(ByVal w As TdsWriter)
        w.EnvChange(1, "master", "master")
        w.B(&HE3) : w.UInt16(3 + Collation.Length) : w.B(7) : w.B(CByte(Collation.Length)) : w.Bytes(Collation) : w.B(0)
        ' The packet size is fixed at 4096 here, while SQL Server settles it from the size the
        ' client asks for.
        w.EnvChange(4, PacketSize.ToString(), PacketSize.ToString())
        Dim prog = "Microsoft SQL Server"
        w.B(&HAD) : w.UInt16(1 + 4 + 1 + prog.Length * 2 + 4)
        w.B(1) : w.Bytes(New Byte() {&H74, 0, 0, 4})
        w.BVarChar(prog)
        w.Bytes(New Byte() {11, 0, 0, 0})
        w.Done(0, 0, 0, &HFD)
    End Sub

    ' ---- requests ----
    Private Function SkipHeaders(ByVal msg As Byte()) As Integer
        If msg.Length < 4 Then Return 0
        Dim total = BitConverter.ToInt32(msg, 0)
        Return If(total >= 4 AndAlso total <= msg.Length, total, 0)
    End Function

    Private Sub Batch(ByVal w As TdsWriter, ByVal msg As Byte())
        Dim start = SkipHeaders(msg)
        Execute(w, Encoding.Unicode.GetString(msg, start, msg.Length - start), Nothing, False)
    End Sub

    Private Sub Rpc(ByVal w As TdsWriter, ByVal msg As Byte())
        Dim r As New TdsReader(msg, SkipHeaders(msg))
        Dim nameLen = r.UInt16()
        Dim proc As String
        If nameLen = &HFFFF Then
            proc = If(r.UInt16() = 10, "sp_executesql", "procedure")
        Else
            proc = r.Chars(nameLen)
        End If
        r.UInt16() ' option flags
        Dim pars As New List(Of KeyValuePair(Of String, Object))
        While r.Position < msg.Length
            Dim name = r.Chars(r.B())
            r.B() ' status flags
            pars.Add(New KeyValuePair(Of String, Object)(name, r.TypedValue()))
        End While
        ' Only sp_executesql is run; any other stored procedure fails with error 2812 here, even
        ' where SQL Server has it.
        If Not proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse pars.Count = 0 Then
            w.ErrorToken(2812, "Could not find stored procedure '" & proc & "'.")
            w.Done(2, 0, 0, &HFE)
            Return
        End If
        Execute(w, CStr(pars(0).Value), pars.Skip(2).ToList(), True)
    End Sub

    Private Sub Execute(ByVal w As TdsWriter, ByVal sql As String, ByVal pars As List(Of KeyValuePair(Of String, Object)), ByVal isRpc As Boolean)
        Dim doneToken As Byte = If(isRpc, CByte(&HFF), CByte(&HFD))
        Dim failed = False
        Dim affected = -1
        Try
            ' One lock over the single SQLite connection runs the requests of all clients one at a
            ' time, unlike SQL Server.
            SyncLock DbLock
                Using cmd = Db.CreateCommand()
                    cmd.CommandText = SqlRewriter.Rewrite(sql)
                    If pars IsNot Nothing Then
                        For Each p In pars
                            cmd.Parameters.AddWithValue(If(p.Key.StartsWith("@"), p.Key, "@" & p.Key), If(p.Value, DBNull.Value))
                        Next
                    End If
                    If cmd.CommandText.Trim() <> "" Then
                        Using reader = cmd.ExecuteReader()
                            Do
                                If reader.FieldCount > 0 Then WriteResult(w, reader, doneToken)
                            Loop While reader.NextResult()
                            affected = reader.RecordsAffected
                        End Using
                    End If
                End Using
            End SyncLock
        Catch ex As Exception
            failed = True
            ' Only a message containing UNIQUE maps to 2627; every other failure reports 50000
            ' with SQLite's text instead of SQL Server's own number.
            w.ErrorToken(If(ex.Message.Contains("UNIQUE"), 2627, 50000), ex.Message)
        End Try
        Dim status = If(failed, 2, 0) Or If(affected >= 0, &H10, 0)
        If isRpc Then
            w.Done(status Or 1, &HC3, Math.Max(affected, 0), &HFF)
            w.B(&H79) : w.Int(If(failed, 1, 0))
            w.Done(If(failed, 2, 0), 0, 0, &HFE)
        Else
            w.Done(status, &HC3, Math.Max(affected, 0), &HFD)
        End If
    End Sub

    ' A result set: rows are read first so that columns with no declared type take the type of their values.
    Private Sub WriteResult(ByVal w As TdsWriter, ByVal reader As SqliteDataReader, ByVal doneToken As Byte)
        Dim n = reader.FieldCount
        Dim rows As New List(Of Object())
        Dim declared(n - 1) As String
        For i = 0 To n - 1
            declared(i) = reader.GetDataTypeName(i)
        Next
        While reader.Read()
            Dim values(n - 1) As Object
            reader.GetValues(values)
            rows.Add(values)
        End While
        Dim cols(n - 1) As TdsColumn
        For i = 0 To n - 1
            Dim sample As Object = Nothing
            For Each row In rows
                If Not IsDBNull(row(i)) Then sample = row(i) : Exit For
            Next
            cols(i) = TdsColumn.FromDeclared(reader.GetName(i), declared(i), sample)
        Next
        w.B(&H81) : w.UInt16(n)
        For Each c In cols
            c.WriteMetadata(w, Collation)
        Next
        For Each row In rows
            w.B(&HD1)
            For i = 0 To n - 1
                cols(i).WriteValue(w, row(i))
            Next
        Next
        w.Done(&H1 Or &H10, &HC1, rows.Count, doneToken)
    End Sub
End Module
