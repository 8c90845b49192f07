' SQL Server stand-in: reading and writing the TDS tokens and values that the stand-in serves ([MS-TDS]).
Imports System.Globalization
Imports System.IO
Imports System.Numerics
Imports System.Text

Public Class TdsWriter
    Private ReadOnly ms As New MemoryStream

    Public Sub B(ByVal v As Byte)
        ms.WriteByte(v)
    End Sub
    Public Sub Bytes(ByVal v As Byte())
        ms.Write(v, 0, v.Length)
    End Sub
    Public Sub UInt16(ByVal v As Integer)
        Bytes(BitConverter.GetBytes(CUShort(v)))
    End Sub
    Public Sub UShortBE(ByVal v As Integer)
        B(CByte(v >> 8)) : B(CByte(v And 255))
    End Sub
    Public Sub Int(ByVal v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Public Sub ULong8(ByVal v As ULong)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Public Sub BVarChar(ByVal s As String)
        B(CByte(s.Length)) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub Done(ByVal status As Integer, ByVal curCmd As Integer, ByVal count As Long, ByVal token As Byte)
        B(token) : UInt16(status) : UInt16(curCmd) : ULong8(CULng(count))
    End Sub
    Public Sub EnvChange(ByVal type As Byte, ByVal newValue As String, ByVal oldValue As String)
        B(&HE3) : UInt16(3 + 2 * (newValue.Length + oldValue.Length))
        B(type) : BVarChar(newValue) : BVarChar(oldValue)
    End Sub
    Public Sub ErrorToken(ByVal number As Integer, ByVal message As String)
        If message.Length > 4000 Then message = message.Substring(0, 4000)
        Dim server = "BQSQL"
        ' The server name is fixed at "BQSQL", the class at 16 and the state and line at 1, and
        ' messages are cut to 4000 characters. SQL Server sends its own name and each error's real
        ' class, state and line.
        B(&HAA) : UInt16(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4)
        Int(number) : B(1) : B(16)
        UInt16(message.Length) : Bytes(Encoding.Unicode.GetBytes(message))
        BVarChar(server) : B(0) : Int(1)
    End Sub
    Public Sub Plp(ByVal data As Byte())
        If data Is Nothing Then ULong8(ULong.MaxValue) : Return
        ULong8(CULng(data.Length))
        If data.Length > 0 Then Int(data.Length) : Bytes(data)
        Int(0)
    End Sub
    Public Function ToArray() As Byte()
        Return ms.ToArray()
    End Function
End Class

Public Class TdsReader
    Private ReadOnly buf As Byte()
    Public Position As Integer

    Public Sub New(ByVal data As Byte(), ByVal start As Integer)
        buf = data : Position = start
    End Sub
    Public Function B() As Byte
        Position += 1
        Return buf(Position - 1)
    End Function
    Public Function Take(ByVal n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Array.Copy(buf, Position, r, 0, n)
        Position += n
        Return r
    End Function
    Public Function UInt16() As Integer
        Position += 2
        Return BitConverter.ToUInt16(buf, Position - 2)
    End Function
    Public Function Chars(ByVal count As Integer) As String
        Return Encoding.Unicode.GetString(Take(count * 2))
    End Function

    ' A parameter value of an RPC request: TYPE_INFO then the value, as a value SQLite stores.
    Public Function TypedValue() As Object
        Dim type = B()
        Select Case type
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24 ' INTN BITN FLTN MONEYN DATETIMN GUID
                B()
                Dim len = B()
                If len = 0 Then Return Nothing
                Dim d = Take(len)
                Select Case type
                    Case &H26
                        Return If(len = 1, CLng(d(0)), If(len = 2, CLng(BitConverter.ToInt16(d, 0)), If(len = 4, CLng(BitConverter.ToInt32(d, 0)), BitConverter.ToInt64(d, 0))))
                    Case &H68 : Return If(d(0) <> 0, 1L, 0L)
                    Case &H6D : Return If(len = 4, CDbl(BitConverter.ToSingle(d, 0)), BitConverter.ToDouble(d, 0))
                    Case &H6E
                        If len = 4 Then Return BitConverter.ToInt32(d, 0) / 10000.0
                        Return ((CLng(BitConverter.ToInt32(d, 0)) << 32) + BitConverter.ToUInt32(d, 4)) / 10000.0
                    Case &H6F
                        Dim dt As Date
                        If len = 4 Then
                            dt = New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(d, 0)).AddMinutes(BitConverter.ToUInt16(d, 2))
                        Else
                            dt = New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(d, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(d, 4) / 0.3))
                        End If
                        Return FormatDate(dt)
                    Case Else : Return New Guid(d).ToString("D").ToUpperInvariant()
                End Select
            Case &H6A, &H6C ' DECIMALN NUMERICN
                B()
                B()
                Dim scale = B()
                Dim len = B()
                If len = 0 Then Return Nothing
                Dim sign = B()
                Dim mag = New BigInteger(Take(len - 1).Concat(New Byte() {0}).ToArray())
                ' Decimal parameters become a Double here, so digits past a double's precision are
                ' lost, unlike SQL Server, which keeps the exact value.
                Dim v = CDbl(mag) / Math.Pow(10, scale)
                Return If(sign = 0, -v, v)
            Case &H28, &H2A ' DATEN DATETIME2N
                Dim scale = If(type = &H2A, B(), CByte(0))
                Dim len = B()
                If len = 0 Then Return Nothing
                Dim d = Take(len)
                Dim ticks As Long = 0
                For i = len - 4 To 0 Step -1
                    ticks = ticks * 256 + d(i)
                Next
                Dim days = d(len - 3) + d(len - 2) * 256 + d(len - 1) * 65536
                Dim dt = New Date(1, 1, 1).AddDays(days)
                If type = &H2A Then dt = dt.AddTicks(CLng(ticks * Math.Pow(10, 7 - scale)))
                Return FormatDate(dt)
            Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD ' NVARCHAR VARCHAR NCHAR CHAR VARBINARY BINARY
                Dim maxLen = UInt16()
                If type <> &HA5 AndAlso type <> &HAD Then Take(5)
                Dim data As Byte()
                If maxLen = &HFFFF Then
                    data = ReadPlp()
                Else
                    Dim len = UInt16()
                    data = If(len = &HFFFF, Nothing, Take(len))
                End If
                If data Is Nothing Then Return Nothing
                If type = &HA5 OrElse type = &HAD Then Return data
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(data), Encoding.Latin1.GetString(data))
            Case Else
                ' Other parameter types throw here, while SQL Server also reads TIME,
                ' DATETIMEOFFSET and similar types.
                Throw New NotSupportedException("The stand-in does not read parameters of TDS type " & type)
        End Select
    End Function

    Private Function ReadPlp() As Byte()
        Dim total = BitConverter.ToUInt64(Take(8), 0)
        If total = ULong.MaxValue Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim chunk = BitConverter.ToInt32(Take(4), 0)
            If chunk = 0 Then Exit Do
            ms.Write(Take(chunk), 0, chunk)
        Loop
        Return ms.ToArray()
    End Function

    Public Shared Function FormatDate(ByVal dt As Date) As String
        Return dt.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function
End Class

' One column of a result set, typed from the schema's declared type or else from its values.
Public Class TdsColumn
    Public Name As String
    Public Kind As String
    Public Size As Byte = 4
    Public Precision As Byte = 18
    Public Scale As Byte = 0

    Public Shared Function FromDeclared(ByVal name As String, ByVal declared As String, ByVal sample As Object) As TdsColumn
        Dim c As New TdsColumn With {.Name = name}
        Dim decl = If(declared, "")
        If decl = "INTEGER" OrElse decl = "REAL" OrElse decl = "TEXT" OrElse decl = "BLOB" Then decl = ""
        decl = decl.ToLowerInvariant()
        If decl.StartsWith("decimal") OrElse decl.StartsWith("numeric") Then
            Dim parts = decl.Split("_"c)
            c.Kind = "decimal"
            If parts.Length = 3 Then c.Precision = CByte(parts(1)) : c.Scale = CByte(parts(2))
            Return c
        End If
        Select Case decl
            Case "tinyint" : c.Kind = "int" : c.Size = 1
            Case "smallint" : c.Kind = "int" : c.Size = 2
            Case "int" : c.Kind = "int" : c.Size = 4
            Case "bigint" : c.Kind = "int" : c.Size = 8
            Case "bit" : c.Kind = "bit"
            Case "money", "smallmoney" : c.Kind = "money"
            Case "float", "real" : c.Kind = "float"
            Case "datetime", "smalldatetime", "date", "datetime2" : c.Kind = "datetime"
            Case "uniqueidentifier" : c.Kind = "guid"
            Case "varbinary", "binary", "image" : c.Kind = "binary"
            Case ""
                If TypeOf sample Is Long Then
                    c.Kind = "int"
                    c.Size = If(CLng(sample) > Integer.MaxValue OrElse CLng(sample) < Integer.MinValue, CByte(8), CByte(4))
                ElseIf TypeOf sample Is Double Then
                    c.Kind = "float"
                ElseIf TypeOf sample Is Byte() Then
                    c.Kind = "binary"
                Else
                    c.Kind = "string"
                End If
            Case Else : c.Kind = "string"
        End Select
        Return c
    End Function

    Public Sub WriteMetadata(ByVal w As TdsWriter, ByVal collation As Byte())
        ' Every column is declared nullable (flags 1) with user type 0, whatever the schema says,
        ' whereas SQL Server reports each column's real nullability.
        w.Int(0) : w.UInt16(1)
        Select Case Kind
            Case "int" : w.B(&H26) : w.B(Size)
            Case "bit" : w.B(&H68) : w.B(1)
            Case "decimal" : w.B(&H6A) : w.B(17) : w.B(Precision) : w.B(Scale)
            ' Smallmoney, real, smalldatetime, date and datetime2 columns all go out as 8-byte
            ' MONEYN, FLTN or DATETIMN. SQL Server sends each at its own type and width, such as
            ' smallmoney in 4 bytes or date as DATEN.
            Case "money" : w.B(&H6E) : w.B(8)
            Case "float" : w.B(&H6D) : w.B(8)
            Case "datetime" : w.B(&H6F) : w.B(8)
            Case "guid" : w.B(&H24) : w.B(16)
            Case "binary" : w.B(&HA5) : w.UInt16(&HFFFF)
            Case Else : w.B(&HE7) : w.UInt16(&HFFFF) : w.Bytes(collation)
        End Select
        w.BVarChar(Name)
    End Sub

    Public Sub WriteValue(ByVal w As TdsWriter, ByVal value As Object)
        Dim isNull = value Is Nothing OrElse IsDBNull(value)
        If isNull AndAlso (Kind = "string" OrElse Kind = "binary") Then w.Plp(Nothing) : Return
        If isNull Then w.B(0) : Return
        Select Case Kind
            Case "int"
                Dim v = CLng(value)
                w.B(Size)
                Dim bytes = BitConverter.GetBytes(v)
                w.Bytes(bytes.Take(Size).ToArray())
            Case "bit"
                w.B(1)
                w.B(If(TypeOf value Is String, If(CStr(value) = "0" OrElse CStr(value).ToLower = "false", CByte(0), CByte(1)), If(CDbl(value) <> 0, CByte(1), CByte(0))))
            Case "decimal"
                Dim d = Math.Round(ToDecimal(value), Scale)
                Dim mag = New BigInteger(Math.Abs(d) * CDec(Math.Pow(10, Scale)))
                Dim bytes = mag.ToByteArray()
                Dim fixed(15) As Byte
                Array.Copy(bytes, fixed, Math.Min(16, bytes.Length))
                w.B(17) : w.B(If(d < 0, CByte(0), CByte(1))) : w.Bytes(fixed)
            Case "money"
                Dim v = CLng(Math.Round(ToDecimal(value) * 10000D))
                w.B(8) : w.Int(CInt(v >> 32)) : w.Bytes(BitConverter.GetBytes(CUInt(v And &HFFFFFFFFL)))
            Case "float"
                w.B(8) : w.Bytes(BitConverter.GetBytes(CDbl(value)))
            Case "datetime"
                Dim dt = Date.Parse(CStr(value), CultureInfo.InvariantCulture)
                Dim ticks = CLng(Math.Round(dt.TimeOfDay.TotalMilliseconds * 0.3))
                w.B(8) : w.Int((dt.Date - New Date(1900, 1, 1)).Days) : w.Bytes(BitConverter.GetBytes(CUInt(ticks)))
            Case "guid"
                w.B(16) : w.Bytes(Guid.Parse(CStr(value).Trim("{"c, "}"c)).ToByteArray())
            Case "binary"
                w.Plp(CType(value, Byte()))
            Case Else
                Dim s = If(TypeOf value Is Double, CDbl(value).ToString(CultureInfo.InvariantCulture), CStr(value))
                w.Plp(Encoding.Unicode.GetBytes(s))
        End Select
    End Sub

    Private Shared Function ToDecimal(ByVal value As Object) As Decimal
        If TypeOf value Is String Then Return Decimal.Parse(CStr(value), CultureInfo.InvariantCulture)
        Return CDec(value)
    End Function
End Class
