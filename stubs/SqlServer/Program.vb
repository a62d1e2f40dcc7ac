' Stand-in for Microsoft SQL Server: answers TDS (Mono's SqlClient, FreeTDS) on 127.0.0.1 and runs the T-SQL
' on SQLite (Sql.vb). Usage: mono SqlServer.exe <port> <dataFolder> <schemaFile>
Module Program
    Sub Main(args As String())
        Sql.DataFolder = args(1) : Sql.SchemaFile = args(2)
        Directory.CreateDirectory(args(1))
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("listening")
        Do
            Dim t As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
            t.Start(listener.AcceptTcpClient())
        Loop
    End Sub

    ' One client connection: a whole request in, the whole answer out.
    Sub Serve(client As Object)
        Dim catalog = "master", s = DirectCast(client, Net.Sockets.TcpClient).GetStream()
        Try
            Do
                Dim type As Byte, m = ReadMessage(s, type)
                If m Is Nothing Then Exit Do
                Dim w As New Tds
                Try
                    Select Case type
                        Case &H12 ' PRELOGIN: version 15.0.2000, encryption not supported, no instance, no MARS
                            w.Bytes({0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2, 0, 0})
                        Case &H10 : Login(m, w, catalog)
                        Case 1 ' SQL batch, after ALL_HEADERS
                            Dim h = BitConverter.ToInt32(m, 0)
                            Run(w, catalog, Encoding.Unicode.GetString(m, h, m.Length - h), Nothing, &HFD)
                        Case 3 : Rpc(m, w, catalog)
                        Case 6 : w.Done(&HFD, &H20, 0, 0) ' ATTENTION: the answer was already sent whole
                        ' A transaction manager request (type 0x0E) also lands here and only gets
                        ' a DONE, so no transaction is begun or ended, unlike on SQL Server.
                        Case Else : w.Done(&HFD, 0, 0, 0)
                    End Select
                Catch ex As Exception
                    w = New Tds : w.Err(ex.Message) : w.Done(&HFD, 2, 0, 0)
                End Try
                w.Send(s)
            Loop
        Catch ex As IOException
        Finally
            DirectCast(client, Net.Sockets.TcpClient).Close()
        End Try
    End Sub

    Function ReadMessage(s As Stream, ByRef type As Byte) As Byte()
        Dim ms As New MemoryStream, h(7) As Byte
        Do
            If Not Fill(s, h) Then Return Nothing
            type = h(0)
            Dim body(h(2) * 256 + h(3) - 9) As Byte
            If Not Fill(s, body) Then Return Nothing
            ms.Write(body, 0, body.Length)
        Loop Until (h(1) And 1) <> 0
        Return ms.ToArray()
    End Function

    Function Fill(s As Stream, b As Byte()) As Boolean
        Dim n = 0
        While n < b.Length
            Dim k = s.Read(b, n, b.Length - n)
            If k <= 0 Then Return False
            n += k
        End While
        Return True
    End Function

    ' LOGIN7: the catalog is the database named in it; user and password are not checked.
    Sub Login(m As Byte(), w As Tds, ByRef catalog As String)
        Dim n = BitConverter.ToUInt16(m, 70)
        If n > 0 Then catalog = Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, 68), n * 2)
        Sql.Open(catalog)
        w.Env(1, catalog, "master")
        w.Bytes({&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0}) ' collation SQL_Latin1_General_CP1_CI_AS
        Dim ver = BitConverter.GetBytes(BitConverter.ToUInt32(m, 4)), name = "Microsoft SQL Server"
        Array.Reverse(ver) ' LOGINACK gives the client's TDS version back, high byte first
        w.Bytes({&HAD}) : w.U16(10 + name.Length * 2) : w.Bytes({1}) : w.Bytes(ver) : w.BStr(name) : w.Bytes({15, 0, 7, &HD0})
        ' The packet size is always 4096, which Send's 4088 data bytes plus the 8-byte header
        ' fill, whatever size LOGIN7 asked for. SQL Server grants the client's requested size.
        w.Env(4, "4096", "4096")
        w.Done(&HFD, 0, 0, 0)
    End Sub

    ' RPC: sp_executesql (@stmt, @params, then the values by name).
    Sub Rpc(m As Byte(), w As Tds, ByRef catalog As String)
        Dim p = BitConverter.ToInt32(m, 0), nl As Integer = BitConverter.ToUInt16(m, p), proc As String
        If nl = &HFFFF Then proc = "#" & BitConverter.ToUInt16(m, p + 2) : p += 4 Else proc = Encoding.Unicode.GetString(m, p + 2, nl * 2) : p += 2 + nl * 2
        p += 2
        Dim names As New List(Of String), values As New List(Of Object)
        While p < m.Length AndAlso m(p) <> &HFF
            names.Add(Encoding.Unicode.GetString(m, p + 1, m(p) * 2)) : p += 2 + m(p) * 2
            values.Add(ReadValue(m, p))
        End While
        ' The message matches SQL Server's message for a missing procedure. Here, though, it comes
        ' for every procedure other than sp_executesql, built-in ones included.
        If proc <> "#10" AndAlso Not proc.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) Then Throw New Exception("Could not find stored procedure '" & proc & "'.")
        Dim args As New Dictionary(Of String, Object)
        For i = 2 To names.Count - 1 : args(names(i)) = values(i) : Next
        Run(w, catalog, CStr(values(0)), args, &HFF)
    End Sub

    ' Runs a batch and writes each statement's rows and DONE (DONEINPROC inside an RPC), then the error if one failed.
    Sub Run(w As Tds, ByRef catalog As String, text As String, args As Dictionary(Of String, Object), done As Byte)
        Dim err As String = Nothing, results = Sql.Execute(catalog, text, args, err)
        For Each r In results
            If r.Use IsNot Nothing Then w.Env(1, r.Use, "")
            If r.Names IsNot Nothing Then w.Table(r)
            Dim more = done = &HFF OrElse err IsNot Nothing OrElse r IsNot results.Last
            w.Done(done, If(r.Count >= 0, &H10, 0) Or If(more, 1, 0), If(r.Names IsNot Nothing, &HC1, 0), Math.Max(r.Count, 0))
        Next
        If err IsNot Nothing Then w.Err(err)
        If done = &HFF Then
            w.Bytes({&H79, 0, 0, 0, 0}) : w.Done(&HFE, If(err Is Nothing, 0, 2), 0, 0)
        ElseIf err IsNot Nothing OrElse results.Count = 0 Then
            w.Done(&HFD, If(err Is Nothing, 0, 2), 0, 0)
        End If
    End Sub

    ReadOnly FixedTypes As Byte() = {&H30, &H34, &H38, &H7F, &H32, &H3B, &H3E, &H3A, &H3D, &H7A, &H3C}
    ReadOnly FixedKinds As Byte() = {&H26, &H26, &H26, &H26, &H68, &H6D, &H6D, &H6F, &H6F, &H6E, &H6E}
    ReadOnly FixedLens As Integer() = {1, 2, 4, 8, 1, 4, 8, 4, 8, 4, 8}

    ' One RPC parameter: TYPE_INFO then the value.
    Function ReadValue(m As Byte(), ByRef p As Integer) As Object
        Dim t = m(p), n As Integer
        p += 1
        Select Case t
            Case &H26, &H68, &H6D, &H6F, &H6E ' INTN BITN FLTN DATETIMN MONEYN
                n = m(p + 1) : p += 2
                Return If(n = 0, DBNull.Value, Fixed(t, m, p, n))
            Case &H6A, &H6C ' DECIMALN NUMERICN
                Dim scale = m(p + 2)
                n = m(p + 3) : p += 4
                If n = 0 Then Return DBNull.Value
                Dim mag(15) As Byte
                Array.Copy(m, p + 1, mag, 0, Math.Min(n - 1, 12))
                p += n
                Return New Decimal(BitConverter.ToInt32(mag, 0), BitConverter.ToInt32(mag, 4), BitConverter.ToInt32(mag, 8), m(p - n) = 0, scale)
            Case &H28 ' DATE
                n = m(p) : p += 1 + n
                Return If(n = 0, DBNull.Value, New Date(1, 1, 1).AddDays(m(p - 3) + m(p - 2) * 256 + m(p - 1) * 65536))
            Case &H2A ' DATETIME2: time in 10^-scale seconds, then days
                Dim scale = m(p), tm As Long = 0
                n = m(p + 1) : p += 2 + n
                If n = 0 Then Return DBNull.Value
                For i = p - 4 To p - n Step -1 : tm = tm * 256 + m(i) : Next
                Return New Date(1, 1, 1).AddDays(m(p - 3) + m(p - 2) * 256 + m(p - 1) * 65536).AddTicks(tm * CLng(10 ^ (7 - scale)))
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' NVARCHAR NCHAR VARCHAR CHAR VARBINARY BINARY
                Dim max = BitConverter.ToUInt16(m, p), d As Byte()
                p += If(t = &HA5 OrElse t = &HAD, 2, 7)
                If max = &HFFFF Then
                    d = ReadPlp(m, p)
                Else
                    n = BitConverter.ToUInt16(m, p) : p += 2
                    If n = &HFFFF Then Return DBNull.Value
                    d = New Byte(n - 1) {} : Array.Copy(m, p, d, 0, n) : p += n
                End If
                Return Decode(t, d)
            Case &H23, &H63, &H22 ' TEXT NTEXT IMAGE
                p += If(t = &H22, 4, 9)
                n = BitConverter.ToInt32(m, p) : p += 4
                If n = -1 Then Return DBNull.Value
                Dim d(n - 1) As Byte
                Array.Copy(m, p, d, 0, n) : p += n
                Return Decode(t, d)
            Case &H24 ' GUID
                n = m(p + 1) : p += 2 + n
                Return If(n = 0, DBNull.Value, New Guid(m.Skip(p - n).Take(16).ToArray()))
        End Select
        Dim k = Array.IndexOf(FixedTypes, t)
        ' Parameter types not handled above, such as TIME (0x29) and DATETIMEOFFSET (0x2B), end
        ' here with an error, while SQL Server accepts them.
        If k < 0 Then Throw New NotSupportedException("parameter type " & t)
        Return Fixed(FixedKinds(k), m, p, FixedLens(k))
    End Function

    Function Fixed(kind As Byte, m As Byte(), ByRef p As Integer, n As Integer) As Object
        Dim at = p
        p += n
        Select Case kind
            Case &H68 : Return m(at) <> 0
            Case &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(m, at)), BitConverter.ToDouble(m, at))
            Case &H6F
                If n = 4 Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(m, at)).AddMinutes(BitConverter.ToUInt16(m, at + 2))
                Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(m, at)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(m, at + 4) / 0.3))
            Case &H6E
                If n = 4 Then Return BitConverter.ToInt32(m, at) / 10000D
                Return (CLng(BitConverter.ToInt32(m, at)) << 32 Or BitConverter.ToUInt32(m, at + 4)) / 10000D
        End Select
        Return If(n = 1, CLng(m(at)), If(n = 2, CLng(BitConverter.ToInt16(m, at)), If(n = 4, CLng(BitConverter.ToInt32(m, at)), BitConverter.ToInt64(m, at))))
    End Function

    Function ReadPlp(m As Byte(), ByRef p As Integer) As Byte()
        If BitConverter.ToInt64(m, p) = -1 Then p += 8 : Return Nothing
        Dim ms As New MemoryStream, n As Integer
        p += 8
        Do
            n = BitConverter.ToInt32(m, p) : ms.Write(m, p + 4, n) : p += 4 + n
        Loop While n > 0
        Return ms.ToArray()
    End Function

    Function Decode(t As Byte, d As Byte()) As Object
        If d Is Nothing Then Return DBNull.Value
        If t = &HE7 OrElse t = &HEF OrElse t = &H63 Then Return Encoding.Unicode.GetString(d)
        ' ReadValue skips the collation in each VARCHAR, CHAR or TEXT TYPE_INFO, and code page
        ' 1252 is used whatever it names. SQL Server decodes by the collation's code page.
        If t = &HA7 OrElse t = &HAF OrElse t = &H23 Then Return Encoding.GetEncoding(1252).GetString(d)
        Return d
    End Function
End Module

' The tokens of one answer, sent as TDS reply packets.
Class Tds
    ReadOnly b As New MemoryStream

    Sub Bytes(x As Byte())
        b.Write(x, 0, x.Length)
    End Sub
    Sub U16(v As Integer)
        Bytes(BitConverter.GetBytes(CUShort(v)))
    End Sub
    Sub I32(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Sub I64(v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Sub BStr(s As String)
        Bytes({CByte(s.Length)}) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Sub Env(type As Byte, nv As String, ov As String)
        Bytes({&HE3}) : U16(3 + 2 * (nv.Length + ov.Length)) : Bytes({type}) : BStr(nv) : BStr(ov)
    End Sub
    Sub Done(token As Byte, status As Integer, cmd As Integer, count As Long)
        Bytes({token}) : U16(status) : U16(cmd) : I64(count)
    End Sub
    Sub Err(msg As String)
        Bytes({&HAA}) : U16(14 + msg.Length * 2) : I32(50000) : Bytes({1, 16})
        U16(msg.Length) : Bytes(Encoding.Unicode.GetBytes(msg)) : Bytes({0, 0}) : I32(1)
    End Sub

    ' COLMETADATA and ROW tokens. Kinds: I int, L bigint, B bit, F float, M decimal, D datetime, S nvarchar, X varbinary.
    Sub Table(r As Sql.Result)
        Dim n = r.Names.Count, kinds(n - 1) As Char, big(n - 1) As Boolean, sc(n - 1) As Integer
        Bytes({&H81}) : U16(n)
        For i = 0 To n - 1
            ' Kind takes each column's reported type from the values actually returned, so one
            ' query can report int on one run and bigint on another. SQL Server reports declared
            ' types.
            kinds(i) = Kind(r, i)
            I32(0) : U16(1)
            Select Case kinds(i)
                Case "I"c : Bytes({&H26, 4})
                Case "L"c : Bytes({&H26, 8})
                Case "B"c : Bytes({&H68, 1})
                Case "F"c : Bytes({&H6D, 8})
                Case "M"c ' DECIMAL(38, the declared scale; money 4)
                    Dim m = Regex.Match(r.Decl(i), ",\s*(\d+)")
                    sc(i) = If(m.Success, CInt(m.Groups(1).Value), If(r.Decl(i).ToUpper().Contains("MONEY"), 4, 0))
                    ' Precision is always 38 here, whereas SQL Server reports the column's
                    ' declared precision.
                    Bytes({&H6A, 17, 38, sc(i)})
                ' Every date or time column goes out as DATETIME, so DATE, TIME and DATETIME2
                ' columns lose their own type and finer precision, unlike on SQL Server.
                Case "D"c : Bytes({&H6F, 8})
                Case Else
                    For Each row In r.Rows
                        If IsDBNull(row(i)) Then Continue For
                        If Not TypeOf row(i) Is Byte() Then row(i) = Encoding.Unicode.GetBytes(Convert.ToString(row(i), Globalization.CultureInfo.InvariantCulture))
                        If DirectCast(row(i), Byte()).Length > 8000 Then big(i) = True
                    Next
                    Bytes({If(kinds(i) = "S"c, &HE7, &HA5)}) : U16(If(big(i), &HFFFF, 8000))
                    If kinds(i) = "S"c Then Bytes({9, 4, &HD0, 0, &H34})
            End Select
            BStr(Left(r.Names(i), 128))
        Next
        For Each row In r.Rows
            Bytes({&HD1})
            For i = 0 To n - 1
                Dim v = row(i), d = TryCast(v, Byte())
                If kinds(i) = "S"c OrElse kinds(i) = "X"c Then
                    If Not big(i) Then
                        U16(If(d Is Nothing, &HFFFF, d.Length))
                    ElseIf d Is Nothing Then
                        I64(-1)
                    Else ' PLP: total length, one chunk, terminator
                        I64(d.Length)
                        If d.Length > 0 Then I32(d.Length)
                        Bytes(d) : I32(0)
                    End If
                    If d IsNot Nothing AndAlso Not big(i) Then Bytes(d)
                    Continue For
                End If
                If IsDBNull(v) Then Bytes({0}) : Continue For
                Select Case kinds(i)
                    Case "I"c : Bytes({4}) : I32(CInt(v))
                    Case "L"c : Bytes({8}) : I64(CLng(v))
                    Case "B"c : Bytes({1, If(CBool(v), 1, 0)})
                    Case "F"c : Bytes({8}) : Bytes(BitConverter.GetBytes(CDbl(v)))
                    Case "M"c
                        Dim bits = Decimal.GetBits(Decimal.Truncate(Math.Abs(Decimal.Round(CDec(v), sc(i))) * CDec(10 ^ sc(i))))
                        Bytes({17, If(CDec(v) < 0, 0, 1)}) : I32(bits(0)) : I32(bits(1)) : I32(bits(2)) : I32(0)
                    Case "D"c
                        Dim t = CDate(v)
                        Bytes({8}) : I32((t.Date - New Date(1900, 1, 1)).Days) : I32(CInt(t.TimeOfDay.Ticks * 3 \ 100000))
                End Select
            Next
        Next
    End Sub

    ' A column's kind from its values, else (all null) from its declared type.
    Function Kind(r As Sql.Result, i As Integer) As Char
        Const nums = "ILMF"
        Dim k As Char = Nothing
        For Each row In r.Rows
            Dim v = row(i), c As Char
            If IsDBNull(v) Then Continue For
            Select Case Type.GetTypeCode(v.GetType())
                Case TypeCode.DateTime : c = "D"c
                Case TypeCode.Boolean : c = "B"c
                Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32 : c = "I"c
                Case TypeCode.Int64 : c = If(CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue, "I"c, "L"c)
                Case TypeCode.Decimal : c = "M"c
                Case TypeCode.Single, TypeCode.Double : c = "F"c
                Case Else : c = If(TypeOf v Is Byte(), "X"c, "S"c)
            End Select
            If k = Nothing OrElse k = c Then
                k = c
            ElseIf nums.Contains(k) AndAlso nums.Contains(c) Then
                k = nums(Math.Max(nums.IndexOf(k), nums.IndexOf(c)))
            Else
                k = "S"c
            End If
        Next
        If k <> Nothing Then Return k
        Dim decl = r.Decl(i).ToUpper()
        For Each pair In {"INT:I", "BIT:B", "DATE:D", "TIME:D", "MONEY:M", "DEC:M", "NUM:M", "REAL:F", "FLOA:F", "DOUB:F", "BINARY:X", "BLOB:X", "IMAGE:X"}
            If decl.Contains(pair.Split(":"c)(0)) Then Return pair.Last()
        Next
        Return "S"c
    End Function

    Sub Send(s As Stream)
        Dim data = b.ToArray(), o As New MemoryStream, p = 0, id = 1
        Do
            Dim n = Math.Min(4088, data.Length - p)
            o.Write({4, If(p + n = data.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, id And 255, 0}, 0, 8)
            o.Write(data, p, n) : p += n : id += 1
        Loop While p < data.Length
        o.WriteTo(s)
    End Sub
End Class
