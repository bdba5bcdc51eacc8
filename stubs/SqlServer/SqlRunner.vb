' Stand-in for Microsoft SQL Server: runs T-SQL batches and stored procedures on one SQLite database file,
' translating the few T-SQL forms the callers send (ISNULL, GETDATE, CONVERT(VARCHAR(n), x, 112), NOLOCK, EXEC).
Imports System.Globalization
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Public Class TSqlError
    Inherits Exception
    Public ReadOnly Number As Integer, Proc As String

    Public Sub New(number As Integer, message As String, Optional proc As String = "")
        MyBase.New(message)
        Me.Number = number
        Me.Proc = proc
    End Sub
End Class

' Kinds: 0 bigint (Long values), 1 float (Double), 2 nvarchar(4000), 3 nvarchar(max) (String); nulls are DBNull.
Public Class ResultSet
    Public Names As String(), Kinds As Integer(), Rows As New List(Of Object())
End Class

Public Class BatchResult
    Public Sets As New List(Of ResultSet), Affected As Integer = -1, Err As TSqlError
End Class

Public Class SqlRunner
    Implements IDisposable

    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    ' Strings, quoted and bracketed identifiers and comments: left untouched by the translation.
    Private Shared ReadOnly Untouched As New Regex("('(?:[^']|'')*'|""(?:[^""]|"""")*""|\[[^\]]*\]|--[^\r\n]*|/\*[\s\S]*?\*/)")
    Private Shared ReadOnly Leading As New Regex("^(?:\s+|--[^\n]*|/\*[\s\S]*?\*/)*")
    Private Shared ReadOnly ProcDef As New Regex("^(?:CREATE|ALTER)(?:\s+OR\s+ALTER)?\s+PROC(?:EDURE)?\s+(?<name>[^\s(]+)(?<params>[\s\S]*?)\bAS\b(?<body>[\s\S]*)$", RegexOptions.IgnoreCase)
    Private Shared ReadOnly ExecCall As New Regex("^EXEC(?:UTE)?\s+(?<name>""[^""]+""|\[[^\]]+\]|[^\s;]+)(?<args>[\s\S]*)$", RegexOptions.IgnoreCase)
    Private Shared ReadOnly ParamDef As New Regex("^(@\w+)\s+(\w+(?:\s*\([^)]*\))?)(?:\s*=\s*([\s\S]+?))?(?:\s+(?:OUT|OUTPUT|READONLY))?$", RegexOptions.IgnoreCase)
    Private ReadOnly Conn As SqliteConnection

    Public Sub New(file As String, create As Boolean)
        Dim cs As New SqliteConnectionStringBuilder With {.DataSource = file, .Pooling = False,
            .Mode = If(create, SqliteOpenMode.ReadWriteCreate, SqliteOpenMode.ReadWrite)}
        Conn = New SqliteConnection(cs.ToString())
        Conn.Open()
        ' GETDATE here returns text, not a datetime value as in SQL Server.
        Conn.CreateFunction("GETDATE", New Func(Of String)(Function() DateText(DateTime.Now)))
        Conn.CreateFunction("TSQL_CONVERT", New Func(Of Object, Object, String)(Function(t, v) ConvertText(t, v, Nothing)))
        Conn.CreateFunction("TSQL_CONVERT", New Func(Of Object, Object, Object, String)(AddressOf ConvertText))
        Conn.CreateFunction("XMLROWS", New Func(Of Object, String)(AddressOf XmlRows))
        Using c = Conn.CreateCommand()
            c.CommandText = "PRAGMA journal_mode=WAL; PRAGMA busy_timeout=10000;
                CREATE TABLE IF NOT EXISTS __procedures(name TEXT PRIMARY KEY COLLATE NOCASE, params TEXT, body TEXT)"
            c.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Conn.Dispose()
    End Sub

    ' Script batches are separated by lines holding only GO.
    Public Shared Function SplitBatches(script As String) As IEnumerable(Of String)
        Return Regex.Split(script, "^[ \t]*GO[ \t]*;?[ \t]*\r?$", RegexOptions.Multiline Or RegexOptions.IgnoreCase).Where(Function(b) b.Trim() <> "")
    End Function

    ' One batch: CREATE PROCEDURE, EXEC of a procedure with literal values, or SQL (with @named parameters).
    Public Function RunBatch(text As String, params As Dictionary(Of String, Object)) As BatchResult
        Return Guard(Sub(res)
                         Dim t = Leading.Replace(text, "", 1).TrimEnd()
                         Dim m = ProcDef.Match(t)
                         If m.Success Then
                             DefineProc(m)
                             Return
                         End If
                         m = ExecCall.Match(t)
                         If Not m.Success Then
                             Execute(Translate(text), params, res)
                             Return
                         End If
                         Dim args As New List(Of KeyValuePair(Of String, Object))
                         ' EXEC arguments are taken only as literals, so a variable such as @x is
                         ' passed as the text '@x', where SQL Server would pass the variable's
                         ' value.
                         For Each a In SplitTop(m.Groups("args").Value.Trim().TrimEnd(";"c))
                             Dim nm = Regex.Match(a, "^(@\w+)\s*=\s*([\s\S]*)$")
                             args.Add(If(nm.Success, New KeyValuePair(Of String, Object)(nm.Groups(1).Value, Literal(nm.Groups(2).Value)),
                                                     New KeyValuePair(Of String, Object)("", Literal(a))))
                         Next
                         CallProc(m.Groups("name").Value, args, res)
                     End Sub)
    End Function

    ' RPC call of a stored procedure with named (or unnamed, positional) values.
    Public Function RunProc(name As String, args As List(Of KeyValuePair(Of String, Object))) As BatchResult
        Return Guard(Sub(res) CallProc(name, args, res))
    End Function

    Private Shared Function Guard(work As Action(Of BatchResult)) As BatchResult
        Dim res As New BatchResult()
        Try
            work(res)
        Catch ex As TSqlError
            res.Err = ex
        Catch ex As Exception
            ' Errors from SQLite keep their own message under number 50000 instead of SQL Server's
            ' error numbers.
            res.Err = New TSqlError(50000, ex.Message)
        End Try
        Return res
    End Function

    Private Sub DefineProc(m As Match)
        Dim params = m.Groups("params").Value.Trim()
        ParseParams(params)
        Using c = Conn.CreateCommand()
            c.CommandText = "INSERT OR REPLACE INTO __procedures(name, params, body) VALUES(@n, @p, @b)"
            c.Parameters.AddWithValue("@n", NormName(m.Groups("name").Value))
            c.Parameters.AddWithValue("@p", params)
            c.Parameters.AddWithValue("@b", m.Groups("body").Value.Trim())
            c.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub CallProc(rawName As String, args As List(Of KeyValuePair(Of String, Object)), res As BatchResult)
        Dim name = NormName(rawName), params As String, body As String
        Using c = Conn.CreateCommand()
            c.CommandText = "SELECT name, params, body FROM __procedures WHERE name = @n"
            c.Parameters.AddWithValue("@n", name)
            Using rd = c.ExecuteReader()
                If Not rd.Read() Then Throw New TSqlError(2812, $"Could not find stored procedure '{name}'.")
                name = rd.GetString(0) : params = rd.GetString(1) : body = rd.GetString(2)
            End Using
        End Using
        Dim decl = ParseParams(params), vals As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For i = 0 To args.Count - 1
            Dim key = args(i).Key
            If String.IsNullOrEmpty(key) Then
                If i >= decl.Count Then Throw New TSqlError(8144, $"Procedure or function {name} has too many arguments specified.", name)
                key = decl(i).Name
            Else
                If Not key.StartsWith("@") Then key = "@" & key
                If Not decl.Exists(Function(d) d.Name.Equals(key, StringComparison.OrdinalIgnoreCase)) Then
                    Throw New TSqlError(8145, $"{key} is not a parameter for procedure {name}.", name)
                End If
            End If
            vals(key) = args(i).Value
        Next
        For Each d In decl
            If Not vals.ContainsKey(d.Name) Then
                If Not d.HasDefault Then Throw New TSqlError(201, $"Procedure or function '{name}' expects parameter '{d.Name}', which was not supplied.", name)
                vals(d.Name) = d.DefaultValue
            End If
            vals(d.Name) = Coerce(vals(d.Name), d.Type)
        Next
        Try
            ' The body runs as SQLite SQL after Translate, so T-SQL statements such as DECLARE,
            ' SET or IF fail here, and OUTPUT parameters are accepted but their values never reach
            ' the caller.
            Execute(Translate(body), vals, res)
        Catch ex As Exception When Not TypeOf ex Is TSqlError
            Throw New TSqlError(50000, ex.Message, name)
        End Try
    End Sub

    ' Runs the statements; each one with result columns gives a result set, in order.
    Private Sub Execute(sql As String, params As Dictionary(Of String, Object), res As BatchResult)
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = sql
            If params IsNot Nothing Then
                For Each name In ParamNames(sql)
                    Dim v As Object = Nothing
                    If params.TryGetValue(name, v) Then cmd.Parameters.AddWithValue(name, If(v, DBNull.Value))
                Next
            End If
            Using rd = cmd.ExecuteReader()
                Do
                    If rd.FieldCount > 0 Then res.Sets.Add(ReadSet(rd))
                Loop While rd.NextResult()
                If rd.RecordsAffected >= 0 Then res.Affected = Math.Max(res.Affected, 0) + rd.RecordsAffected
            End Using
        End Using
    End Sub

    ' Buffers a result set; a column's kind comes from its declared type when the values fit it, else from the values.
    Private Shared Function ReadSet(rd As SqliteDataReader) As ResultSet
        Dim n = rd.FieldCount, decl(n - 1) As String
        Dim rs As New ResultSet With {.Names = Enumerable.Range(0, n).Select(Function(i) rd.GetName(i)).ToArray(), .Kinds = New Integer(n - 1) {}}
        For i = 0 To n - 1
            Try
                decl(i) = rd.GetDataTypeName(i)
            Catch ex As Exception
            End Try
        Next
        While rd.Read()
            Dim row(n - 1) As Object
            For i = 0 To n - 1
                row(i) = rd.GetValue(i)
            Next
            rs.Rows.Add(row)
        End While
        For i = 0 To n - 1
            Dim c = i, k = DeclaredKind(decl(c))
            If k >= 0 AndAlso Not rs.Rows.All(Function(r) Fits(r(c), k)) Then k = -1
            If k < 0 Then
                If Not rs.Rows.Any(Function(r) Not TypeOf r(c) Is DBNull) Then
                    k = 2
                Else
                    k = If(rs.Rows.All(Function(r) Fits(r(c), 0)), 0, If(rs.Rows.All(Function(r) Fits(r(c), 1)), 1, 2))
                End If
            End If
            For Each r In rs.Rows
                If TypeOf r(c) Is DBNull Then Continue For
                r(c) = If(k = 0, CLng(r(c)), If(k = 1, Convert.ToDouble(r(c), Inv), CObj(Text(r(c)))))
            Next
            If k = 2 AndAlso rs.Rows.Any(Function(r) TypeOf r(c) Is String AndAlso CStr(r(c)).Length > 4000) Then k = 3
            rs.Kinds(c) = k
        Next
        Return rs
    End Function

    ' INTEGER/REAL/TEXT/BLOB may be a value's storage class rather than a declared type, so they decide nothing.
    Private Shared Function DeclaredKind(decl As String) As Integer
        Dim u = If(decl, "").ToUpperInvariant()
        If u = "" OrElse u = "INTEGER" OrElse u = "REAL" OrElse u = "TEXT" OrElse u = "BLOB" Then Return -1
        If u.Contains("INT") OrElse u = "BIT" Then Return 0
        ' Date and time columns are sent as text and decimal or money columns as float, where SQL
        ' Server would return datetime and decimal types.
        If {"CHAR", "CLOB", "TEXT", "DATE", "TIME"}.Any(Function(s) u.Contains(s)) Then Return 2
        If {"REAL", "FLOA", "DOUB", "DEC", "NUM", "MONEY"}.Any(Function(s) u.Contains(s)) Then Return 1
        Return -1
    End Function

    Private Shared Function Fits(v As Object, kind As Integer) As Boolean
        If TypeOf v Is DBNull OrElse kind >= 2 Then Return True
        Return TypeOf v Is Long OrElse (kind = 1 AndAlso TypeOf v Is Double)
    End Function

    ' T-SQL to SQLite, outside strings, quoted identifiers and comments.
    Public Shared Function Translate(sql As String) As String
        ' Only the T-SQL forms handled below are rewritten, and any other T-SQL syntax reaches
        ' SQLite as written.
        Dim parts = Untouched.Split(sql)
        For i = 0 To parts.Length - 1 Step 2
            Dim s = Regex.Replace(parts(i), "\bWITH\s*\(\s*NOLOCK\s*\)|\(\s*NOLOCK\s*\)", "", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
            ' ConvertText honours no style but 112, and VARCHAR without a length is not cut, where
            ' SQL Server's CONVERT defaults to 30 characters.
            s = Regex.Replace(s, "\bCONVERT\s*\(\s*(N?VARCHAR|N?CHAR)\s*(\(\s*(?:\d+|MAX)\s*\))?\s*,", "TSQL_CONVERT('$1$2',", RegexOptions.IgnoreCase)
            parts(i) = Regex.Replace(s, "\b(BEGIN|COMMIT|ROLLBACK)\s+TRAN\b", "$1 TRANSACTION", RegexOptions.IgnoreCase)
        Next
        Return String.Concat(parts)
    End Function

    ' The @names the SQL uses, spelled as written.
    Private Shared Function ParamNames(sql As String) As IEnumerable(Of String)
        Dim parts = Untouched.Split(sql)
        Return Enumerable.Range(0, (parts.Length + 1) \ 2).SelectMany(Function(i) Regex.Matches(parts(2 * i), "@\w+").Select(Function(x) x.Value)).Distinct()
    End Function

    Private Class ProcParam
        Public Name As String, Type As String, HasDefault As Boolean, DefaultValue As Object
    End Class

    ' "@A NVARCHAR(50), @B DECIMAL(19,6), @C INT = 0" (optionally in parentheses).
    Private Shared Function ParseParams(text As String) As List(Of ProcParam)
        Dim t = Regex.Replace(text, "--[^\n]*|/\*[\s\S]*?\*/", "").Trim()
        If t.StartsWith("(") AndAlso t.EndsWith(")") Then t = t.Substring(1, t.Length - 2)
        Dim list As New List(Of ProcParam)
        For Each p In SplitTop(t)
            Dim m = ParamDef.Match(p)
            If Not m.Success Then Throw New TSqlError(102, $"Incorrect syntax near '{p}'.")
            list.Add(New ProcParam With {.Name = m.Groups(1).Value, .Type = m.Groups(2).Value, .HasDefault = m.Groups(3).Success,
                                         .DefaultValue = If(m.Groups(3).Success, Literal(m.Groups(3).Value), Nothing)})
        Next
        Return list
    End Function

    ' Splits on commas outside parentheses and quotes; trimmed, empty parts dropped.
    Private Shared Function SplitTop(s As String) As List(Of String)
        Dim parts As New List(Of String), depth = 0, quoted = False, start = 0
        For i = 0 To s.Length
            If i = s.Length OrElse (s(i) = ","c AndAlso depth = 0 AndAlso Not quoted) Then
                Dim p = s.Substring(start, i - start).Trim()
                If p <> "" Then parts.Add(p)
                start = i + 1
            ElseIf s(i) = "'"c Then
                quoted = Not quoted
            ElseIf Not quoted AndAlso s(i) = "("c Then
                depth += 1
            ElseIf Not quoted AndAlso s(i) = ")"c Then
                depth -= 1
            End If
        Next
        Return parts
    End Function

    Private Shared Function Literal(s As String) As Object
        s = s.Trim()
        If s.Equals("NULL", StringComparison.OrdinalIgnoreCase) Then Return DBNull.Value
        Dim m = Regex.Match(s, "^N?'([\s\S]*)'$", RegexOptions.IgnoreCase)
        If m.Success Then Return m.Groups(1).Value.Replace("''", "'")
        Dim l As Long, d As Double
        If Long.TryParse(s, NumberStyles.AllowLeadingSign, Inv, l) Then Return l
        If Double.TryParse(s, NumberStyles.Float, Inv, d) Then Return d
        Return s
    End Function

    Private Shared Function NormName(name As String) As String
        Dim n = name.Replace("[", "").Replace("]", "").Replace("""", "")
        Return n.Substring(n.LastIndexOf("."c) + 1).Trim()
    End Function

    ' A value for a declared parameter type: integer types -> Long, decimal/float types -> Double, others text.
    Private Shared Function Coerce(v As Object, type As String) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
        Dim t = Regex.Match(type, "^\w+").Value.ToUpperInvariant()
        Dim isInt = {"INT", "BIGINT", "SMALLINT", "TINYINT", "BIT"}.Contains(t)
        If Not isInt AndAlso Not {"DECIMAL", "NUMERIC", "FLOAT", "REAL", "MONEY", "SMALLMONEY"}.Contains(t) Then
            Return If(TypeOf v Is String OrElse TypeOf v Is Byte(), v, Text(v))
        End If
        If TypeOf v Is Byte() Then Return v
        Dim d As Double, l As Long
        If TypeOf v Is String Then
            Dim s = CStr(v).Trim()
            ' A blank string becomes NULL for a numeric parameter, where SQL Server converts it to
            ' 0 for an integer type and rejects it for decimal.
            If s = "" Then Return DBNull.Value
            If isInt AndAlso Long.TryParse(s, NumberStyles.AllowLeadingSign, Inv, l) Then Return l
            ' A string that is not a number is kept as text instead of raising the conversion
            ' error that SQL Server gives.
            If Not Double.TryParse(s, NumberStyles.Float, Inv, d) Then Return v
        Else
            d = Convert.ToDouble(v, Inv)
        End If
        If isInt Then Return If(TypeOf v Is Long, v, CLng(Math.Truncate(d)))
        ' DECIMAL, NUMERIC and MONEY values become Double, so they lose the exact decimal
        ' precision that SQL Server keeps.
        Return d
    End Function

    Private Shared Function Text(v As Object) As String
        If TypeOf v Is Double Then Return CDbl(v).ToString("R", Inv)
        If TypeOf v Is Byte() Then Return Convert.ToHexString(CType(v, Byte()))
        Return Convert.ToString(v, Inv)
    End Function

    ' TSQL_CONVERT('VARCHAR(10)', x[, style]): text of x, style 112 = yyyyMMdd of a date, cut to the length.
    Private Shared Function ConvertText(type As Object, v As Object, style As Object) As String
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
        Dim s = Text(v), st As Long = -1, d As DateTime
        If style IsNot Nothing AndAlso Not TypeOf style Is DBNull Then Long.TryParse(Text(style), st)
        If st = 112 AndAlso (DateTime.TryParseExact(s, {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss",
                "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyyMMdd"}, Inv, DateTimeStyles.None, d) OrElse
                DateTime.TryParse(s, Inv, DateTimeStyles.None, d)) Then s = d.ToString("yyyyMMdd", Inv)
        Dim m = Regex.Match(Text(type), "\((\d+)\)")
        If m.Success AndAlso s.Length > CInt(m.Groups(1).Value) Then s = s.Substring(0, CInt(m.Groups(1).Value))
        Return s
    End Function

    ' XMLROWS(xml): JSON array, one object per child of the root with its text-only child elements as properties.
    Private Shared Function XmlRows(xml As Object) As String
        If xml Is Nothing OrElse TypeOf xml Is DBNull Then Return Nothing
        Dim nil = XName.Get("nil", "http://www.w3.org/2001/XMLSchema-instance"), arr As New JsonArray()
        For Each item In XDocument.Parse(Text(xml)).Root.Elements()
            Dim o As New JsonObject()
            For Each f In item.Elements().Where(Function(e) Not e.HasElements)
                o(f.Name.LocalName) = If(CStr(f.Attribute(nil)) = "true", Nothing, JsonValue.Create(f.Value))
            Next
            arr.Add(o)
        Next
        Return arr.ToJsonString()
    End Function
End Class
