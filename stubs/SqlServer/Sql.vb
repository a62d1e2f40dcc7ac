' Stand-in for Microsoft SQL Server: runs the T-SQL on SQLite. A catalog is the file <data>/<name>.db, or, when the
' folder <data>/<name> exists, that folder's .txt/.csv files read as tables the way the ODBC text driver reads them.
Module Sql
    Public DataFolder, SchemaFile As String
    ReadOnly Dbs As New Dictionary(Of String, SqliteConnection)(StringComparer.OrdinalIgnoreCase)
    ReadOnly Us As New Globalization.CultureInfo("en-US")
    Const IC As RegexOptions = RegexOptions.IgnoreCase

    ' One statement's answer: Names is Nothing when it gives no rows; Count -1 when it counts none.
    Class Result
        Public Names As List(Of String), Decl As New List(Of String), Rows As New List(Of Object()), Count As Integer = -1, Use As String
    End Class

    ' The catalog's SQLite file, opened once; TalneVio is made from the schema file when missing. Nothing for a text folder.
    Function Open(catalog As String) As SqliteConnection
        If Directory.Exists(Path.Combine(DataFolder, catalog)) Then Return Nothing
        SyncLock Dbs
            Dim db As SqliteConnection = Nothing
            If Dbs.TryGetValue(catalog, db) Then Return db
            Dim file = Path.Combine(DataFolder, catalog & ".db"), fresh = Not IO.File.Exists(file)
            db = New SqliteConnection("Data Source=" & file)
            db.Open()
            If fresh AndAlso catalog.Equals("TalneVio", StringComparison.OrdinalIgnoreCase) Then
                Try
                    Using tx = db.BeginTransaction()
                        For Each st In Split(IO.File.ReadAllText(SchemaFile)) : Query(db, Translate(st), Nothing) : Next
                        tx.Commit()
                    End Using
                Catch
                    db.Close() : IO.File.Delete(file) : Throw
                End Try
            End If
            Dbs(catalog) = db
            Return db
        End SyncLock
    End Function

    ' Runs a batch's statements in turn, one batch at a time per catalog; err is the message of the one that failed.
    Function Execute(ByRef catalog As String, text As String, args As Dictionary(Of String, Object), ByRef err As String) As List(Of Result)
        Dim results As New List(Of Result), db = Open(catalog)
        SyncLock If(db, New Object)
            Try
                For Each st In Split(text)
                    Dim m = Regex.Match(st, "^USE\s+\[?([^\]\s]+)", IC)
                    If m.Success Then
                        catalog = m.Groups(1).Value : db = Open(catalog) : results.Add(New Result With {.Use = catalog})
                    ElseIf Regex.IsMatch(st, "^(SET|BEGIN\s+TRAN|COMMIT|ROLLBACK|DECLARE|PRINT)\b", IC) Then
                        results.Add(New Result)
                    ElseIf db Is Nothing Then
                        Using mem As New SqliteConnection("Data Source=:memory:")
                            mem.Open()
                            results.Add(Query(mem, LoadFiles(mem, Path.Combine(DataFolder, catalog), Translate(st)), args))
                        End Using
                    Else
                        results.Add(Query(db, Translate(st), args))
                    End If
                Next
            Catch ex As Exception
                err = ex.Message.Substring(ex.Message.LastIndexOf(vbLf) + 1) ' SQLite's own line, without its "SQLite error" heading
            End Try
        End SyncLock
        Return results
    End Function

    ' Runs one statement and reads its whole result. Dates are kept as ISO text and given back as dates where declared.
    Function Query(db As SqliteConnection, text As String, args As Dictionary(Of String, Object)) As Result
        Dim res As New Result
        Using cmd As New SqliteCommand(text, db)
            For Each a In If(args, New Dictionary(Of String, Object))
                Dim v = a.Value
                If TypeOf v Is Date Then v = CDate(v).ToString("yyyy-MM-dd HH:mm:ss")
                If TypeOf v Is Boolean Then v = If(CBool(v), 1L, 0L)
                If TypeOf v Is Decimal Then v = CDbl(v)
                If TypeOf v Is Guid Then v = v.ToString()
                cmd.Parameters.AddWithValue(a.Key, v)
            Next
            Using r = cmd.ExecuteReader()
                If r.FieldCount > 0 Then
                    res.Names = New List(Of String)
                    For c = 0 To r.FieldCount - 1 : res.Names.Add(r.GetName(c)) : res.Decl.Add(If(r.GetDataTypeName(c), "")) : Next
                    While r.Read()
                        Dim row(r.FieldCount - 1) As Object
                        For c = 0 To row.Length - 1
                            Try
                                row(c) = r.GetValue(c)
                            Catch ex As FormatException ' a declared date holding other text
                                row(c) = r.GetString(c)
                            End Try
                            Dim d As Date
                            If TypeOf row(c) Is String AndAlso res.Decl(c).ToUpper().Contains("DATE") Then row(c) = If(Date.TryParse(CStr(row(c)), Us, Globalization.DateTimeStyles.None, d), CObj(d), DBNull.Value)
                        Next
                        res.Rows.Add(row)
                    End While
                    res.Count = res.Rows.Count
                ElseIf Regex.IsMatch(text, "^(INSERT|UPDATE|DELETE)\b", IC) Then
                    res.Count = r.RecordsAffected
                End If
            End Using
        End Using
        Return res
    End Function

    ' The statements of a batch: split at ; and at GO lines and lines that start a new statement, outside quotes and parentheses.
    Function Split(text As String) As List(Of String)
        Dim res As New List(Of String), sb As New StringBuilder, q As Char = Nothing, depth = 0
        Dim starts As New Regex("\G\s*(GO|CREATE|INSERT|UPDATE|DELETE|DROP|ALTER)\b", IC)
        For c = 0 To text.Length - 1
            Dim ch = text(c)
            If q <> Nothing Then
                If ch = q Then q = Nothing
            ElseIf ch = "'"c OrElse ch = """"c OrElse ch = "["c Then
                q = If(ch = "["c, "]"c, ch)
            ElseIf ch = "-"c AndAlso c + 1 < text.Length AndAlso text(c + 1) = "-"c Then ' a comment, to the end of the line
                Dim e = text.IndexOf(ControlChars.Lf, c)
                c = If(e < 0, text.Length, e) - 1
                Continue For
            ElseIf ch = "("c Then
                depth += 1
            ElseIf ch = ")"c Then
                depth -= 1
            ElseIf ch = ";"c OrElse (ch = ControlChars.Lf AndAlso depth = 0 AndAlso starts.IsMatch(text, c + 1)) Then
                res.Add(sb.ToString()) : sb.Clear()
                Continue For
            End If
            sb.Append(ch)
        Next
        res.Add(sb.ToString())
        Return res.Select(Function(x) Regex.Replace(x, "^\s*GO\b", "", IC).Trim()).Where(Function(x) x <> "").ToList()
    End Function

    ' The T-SQL the program sends that SQLite lacks, changed outside string literals.
    Function Translate(s As String) As String
        s = Rx(s, "\[?\bdbo\]?\.", "")
        s = Rx(s, "\[?\b(?:big)?int\]?\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)(?:\s+NOT\s+NULL)?(?:\s+PRIMARY\s+KEY)?", "INTEGER PRIMARY KEY AUTOINCREMENT")
        s = Rx(s, "\bIDENT_CURRENT\s*\(([^)]*)\)", "IFNULL((SELECT seq FROM sqlite_sequence WHERE name = REPLACE($2, 'dbo.', '') COLLATE NOCASE), 1)")
        s = Rx(s, "@@IDENTITY\b|\bSCOPE_IDENTITY\s*\(\s*\)", "last_insert_rowid()")
        s = Rx(s, "\bGETDATE\s*\(\s*\)", "(datetime('now','localtime'))")
        s = Rx(s, "\bISNULL\s*\(", "IFNULL(")
        s = Rx(s, "\bLEN\s*\(", "LENGTH(")
        s = Rx(s, "\(\s*MAX\s*\)|\b(?:NON)?CLUSTERED\b|\bN(?=')", "")
        ' SQL Server's default collation ignores case
        If Regex.IsMatch(s, "^CREATE\s+TABLE", IC) Then s = Rx(s, "(?<![\[\w])(N?VARCHAR|N?CHAR|N?TEXT)\b(\s*\(\s*\d+\s*\))?(?!\s*\])", "$0 COLLATE NOCASE")
        Dim m = Regex.Match(s, "^SELECT\s+(?:DISTINCT\s+)?(TOP\s*\(?\s*(\d+)\s*\)?)", IC)
        If m.Success Then s = s.Remove(m.Groups(1).Index, m.Groups(1).Length) & " LIMIT " & m.Groups(2).Value
        ' a date written into the text the US way (CStr of a date) is stored as ISO text
        Return Regex.Replace(s, "'(\d{1,2}/\d{1,2}/\d{4}(?: \d{1,2}:\d{2}(?::\d{2})? ?[AP]M)?)'", Function(x)
                                                                                                   Dim d As Date
                                                                                                   Return If(Date.TryParse(x.Groups(1).Value, Us, Globalization.DateTimeStyles.None, d), "'" & d.ToString("yyyy-MM-dd HH:mm:ss") & "'", x.Value)
                                                                                               End Function)
    End Function

    Function Rx(s As String, pattern As String, replacement As String) As String
        Return Regex.Replace(s, "('(?:[^']|'')*')|" & pattern, Function(m) If(m.Groups(1).Success, m.Value, m.Result(replacement)), IC)
    End Function

    ' Loads each file the statement names (NAME.ext or [NAME.ext]) into the in-memory db as table [NAME.ext].
    Function LoadFiles(db As SqliteConnection, folder As String, text As String) As String
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Return Regex.Replace(text, "\[([^\]]+\.(?:txt|csv))\]|\b(\w+\.(?:txt|csv))\b", Function(m)
                                                                                          Dim name = m.Groups(1).Value & m.Groups(2).Value
                                                                                          If seen.Add(name) Then LoadFile(db, folder, name)
                                                                                          Return "[" & name & "]"
                                                                                      End Function, IC)
    End Function

    ' As the text driver reads it at this moment: comma-separated, "quoted" fields, empty fields null; the first line is the
    ' header unless schema.ini's [NAME.ext] says ColNameHeader=False; its ColN=Name Type lines name (and type) the columns.
    Sub LoadFile(db As SqliteConnection, folder As String, name As String)
        Dim files = Directory.GetFiles(folder)
        Dim file = files.FirstOrDefault(Function(f) Path.GetFileName(f).Equals(name, StringComparison.OrdinalIgnoreCase))
        If file Is Nothing Then Throw New Exception("Invalid object name '" & name & "'.")
        Dim rows = IO.File.ReadAllLines(file).Where(Function(l) l.Trim() <> "").Select(AddressOf SplitCsv).ToList()
        Dim header = True, cols As New List(Of String), types As New List(Of String), inside = False
        Dim ini = files.FirstOrDefault(Function(f) Path.GetFileName(f).Equals("schema.ini", StringComparison.OrdinalIgnoreCase))
        For Each l In If(ini Is Nothing, {}, IO.File.ReadAllLines(ini))
            If l.Trim().StartsWith("[") Then inside = l.Trim().Equals("[" & name & "]", StringComparison.OrdinalIgnoreCase)
            If inside AndAlso Regex.IsMatch(l, "^\s*ColNameHeader\s*=\s*False", IC) Then header = False
            Dim m = Regex.Match(l, "^\s*Col\d+\s*=\s*(""[^""]*""|\S+)\s*(\w*)", IC)
            If inside AndAlso m.Success Then cols.Add(m.Groups(1).Value.Trim(""""c)) : types.Add(m.Groups(2).Value)
        Next
        If header AndAlso rows.Count > 0 Then
            If cols.Count = 0 Then cols.AddRange(rows(0).Select(Function(x, c) If(x, "F" & (c + 1))))
            rows.RemoveAt(0)
        End If
        For c = cols.Count To If(rows.Count = 0, 0, rows.Max(Function(x) x.Length)) - 1 : cols.Add("F" & (c + 1)) : Next
        Dim n As Long
        ' a column is INTEGER when schema.ini types it so, or, untyped, when every value is a plain integer
        Dim isInt = cols.Select(Function(x, c) If(c < types.Count AndAlso types(c) <> "", Regex.IsMatch(types(c), "^(Integer|Long|Short|Byte)$", IC),
            rows.All(Function(row) c >= row.Length OrElse row(c) Is Nothing OrElse (Long.TryParse(row(c), n) AndAlso n.ToString() = row(c))))).ToList()
        Dim table = "[" & name & "]"
        Using cmd As New SqliteCommand("CREATE TABLE " & table & " (" & String.Join(", ", cols.Select(Function(x, c) "[" & x & "] " & If(isInt(c), "INTEGER", "TEXT COLLATE NOCASE"))) & ")", db)
            cmd.ExecuteNonQuery()
        End Using
        Using tx = db.BeginTransaction(), cmd As New SqliteCommand("INSERT INTO " & table & " VALUES (" & String.Join(", ", cols.Select(Function(x, c) "@p" & c)) & ")", db)
            For Each row In rows
                cmd.Parameters.Clear()
                For c = 0 To cols.Count - 1
                    Dim v As Object = If(c < row.Length, row(c), Nothing)
                    cmd.Parameters.AddWithValue("@p" & c, If(v Is Nothing, DBNull.Value, If(isInt(c) AndAlso Long.TryParse(CStr(v), n), CObj(n), v)))
                Next
                cmd.ExecuteNonQuery()
            Next
            tx.Commit()
        End Using
    End Sub

    Function SplitCsv(line As String) As String()
        Dim fields As New List(Of String), sb As New StringBuilder, quoted = False
        For c = 0 To line.Length - 1
            Dim ch = line(c)
            If quoted Then
                If ch <> """"c Then
                    sb.Append(ch)
                ElseIf c + 1 < line.Length AndAlso line(c + 1) = """"c Then
                    sb.Append(ch) : c += 1
                Else
                    quoted = False
                End If
            ElseIf ch = """"c Then
                quoted = True
            ElseIf ch = ","c Then
                fields.Add(Field(sb)) : sb.Clear()
            Else
                sb.Append(ch)
            End If
        Next
        fields.Add(Field(sb))
        Return fields.ToArray()
    End Function

    ' A field without the spaces around it, as the text driver reads it; Nothing when empty.
    Function Field(sb As StringBuilder) As String
        Dim v = sb.ToString().Trim(" "c)
        Return If(v = "", Nothing, v)
    End Function
End Module
