' Stand-in for SQL Server, used only because SQL Server can't be had here:
' a small TDS server that hands every statement to PostgreSQL through Npgsql.
' Usage: SqlServer <port> "<npgsql connection string>" <schema.sql> [seed.sql ...]
Module Program
    Public ConnStr As String, Ansi As Encoding
    Public ReadOnly Schema As New Dictionary(Of String, String)

    ' T-SQL functions, operator and types the application's SQL needs, created on PostgreSQL.
    Const Compat = "
CREATE OR REPLACE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2)';
CREATE OR REPLACE FUNCTION ltrim(bigint) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1::text';
CREATE OR REPLACE FUNCTION len(text) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT length(rtrim($1))';
CREATE OR REPLACE FUNCTION month(timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT extract(month FROM $1)::int';
CREATE OR REPLACE FUNCTION str(numeric) RETURNS text LANGUAGE sql IMMUTABLE
  AS 'SELECT CASE WHEN length(t) > 10 THEN ''**********'' ELSE lpad(t, 10) END FROM (SELECT round($1)::text t) s';
DO $$BEGIN
IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '+' AND oprleft = 'text'::regtype AND oprright = 'text'::regtype) THEN
  CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
END IF;
IF to_regtype('datetime') IS NULL THEN CREATE DOMAIN datetime AS timestamp(3); END IF;
IF to_regtype('nvarchar') IS NULL THEN CREATE DOMAIN nvarchar AS text; END IF;
END$$;"

    Sub Main(args As String())
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Ansi = Encoding.GetEncoding(950) ' code page of the collation announced to clients (Chinese_Taiwan_Stroke_CI_AS)
        ConnStr = args(1)
        For Each m As Match In Regex.Matches(File.ReadAllText(args(2)), "\w+")
            Schema.TryAdd(m.Value.ToLowerInvariant(), m.Value)
        Next
        Using c As New NpgsqlConnection(ConnStr)
            c.Open()
            ' isnull here is coalesce, whose result takes the common type of both arguments, while
            ' SQL Server's ISNULL returns the first argument's type.
            Call New NpgsqlCommand(Compat, c).ExecuteNonQuery()
            If CLng(New NpgsqlCommand("SELECT count(*) FROM pg_tables WHERE schemaname = 'public'", c).ExecuteScalar()) = 0 Then
                Dim s As New Session With {.Pg = c}
                For Each f In args.Skip(2)
                    s.RunBatch(File.ReadAllText(f), Nothing, New BinaryWriter(Stream.Null), False)
                Next
            End If
        End Using
        Dim l As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        l.Start()
        Console.WriteLine("listening on 127.0.0.1:" & args(0))
        Do
            Dim s As New Session With {.Tcp = l.AcceptTcpClient()}
            Call New Thread(AddressOf s.Serve) With {.IsBackground = True}.Start()
        Loop
    End Sub

    ' Splits a batch into statements at top-level ';', dropping comments.
    Function SplitBatch(sql As String) As List(Of String)
        ' Only ';' ends a statement, so T-SQL statements written one after another without it
        ' reach PostgreSQL as one statement, while SQL Server runs them separately.
        Dim res As New List(Of String), sb As New StringBuilder
        For Each t As Match In Regex.Matches(sql & ";", "'[^']*'|""[^""]*""|--[^\n]*|/\*[\s\S]*?\*/|[^'"";/-]+|[\s\S]")
            If t.Value = ";" Then
                If sb.ToString().Trim() <> "" Then res.Add(sb.ToString())
                sb.Clear()
            Else
                sb.Append(If(t.Value.StartsWith("--") OrElse t.Value.StartsWith("/*"), " ", t.Value))
            End If
        Next
        Return res
    End Function

    ' Same text with quoted strings and parenthesised contents blanked out, so keywords can be found at top level.
    Function Mask(s As String) As String
        Dim c = s.ToCharArray(), d = 0, q As Char = Nothing
        For i = 0 To c.Length - 1
            Dim ch = c(i)
            If q <> Nothing Then
                If ch = q Then q = Nothing
                c(i) = "#"c
            ElseIf ch = "'"c OrElse ch = """"c Then
                q = ch : c(i) = "#"c
            ElseIf ch = "("c Then
                d += 1
            ElseIf ch = ")"c Then
                d -= 1
            ElseIf d > 0 Then
                c(i) = "#"c
            End If
        Next
        Return New String(c)
    End Function

    ' T-SQL "UPDATE t SET ... FROM ... JOIN t alias ON cond ... WHERE w" binds t to its aliased reference in the
    ' FROM list; PostgreSQL spells that "UPDATE t AS alias SET ... FROM <rest> WHERE cond AND (w)".
    Function Rewrite(s As String) As String
        Dim k = Mask(s)
        Dim m = Regex.Match(k, "^\s*UPDATE\s+(\w+)\s+(SET\s.*?)\sFROM\s(.*?)(?:\sWHERE\s(.*))?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not m.Success Then Return s
        Dim f = m.Groups(3), fk = f.Value
        Dim seps = Regex.Matches(fk, ",|\b(?:(?:INNER|CROSS|(?:LEFT|RIGHT|FULL)(?:\s+OUTER)?)\s+)?JOIN\b", RegexOptions.IgnoreCase)
        Dim items As New List(Of (Sep As String, Txt As String, Head As String, Tab As String, Al As String, Cond As String))
        For i = 0 To seps.Count
            Dim a = If(i = 0, 0, seps(i - 1).Index + seps(i - 1).Length), b = If(i < seps.Count, seps(i).Index, fk.Length)
            Dim txt = s.Substring(f.Index + a, b - a)
            Dim im = Regex.Match(fk.Substring(a, b - a), "^(\s*(\w+)(?:\s+(?:AS\s+)?(?!ON\b)(\w+))?)(?:\s+ON\s(.*))?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not im.Success Then Return s
            items.Add((If(i = 0, "", s.Substring(f.Index + seps(i - 1).Index, seps(i - 1).Length)), txt, im.Groups(1).Value, im.Groups(2).Value, im.Groups(3).Value,
                       If(im.Groups(4).Success, txt.Substring(im.Groups(4).Index, im.Groups(4).Length), "")))
        Next
        Dim hits = items.Where(Function(x) x.Tab.Equals(m.Groups(1).Value, StringComparison.OrdinalIgnoreCase)).ToList()
        ' Any other UPDATE ... FROM goes through as written. PostgreSQL takes a repeat of the
        ' target table in FROM as a separate table reference, not as the row being updated as in
        ' SQL Server.
        If hits.Count <> 1 OrElse hits(0).Al = "" Then Return s
        Dim conds As New List(Of String), rest As New StringBuilder
        If hits(0).Cond <> "" Then conds.Add(hits(0).Cond)
        For Each x In items
            If x.Equals(hits(0)) Then Continue For
            If rest.Length > 0 Then
                rest.Append(x.Sep).Append(x.Txt)
            ElseIf x.Cond <> "" Then
                conds.Add(x.Cond) : rest.Append(x.Head)
            Else
                rest.Append(x.Txt)
            End If
        Next
        If m.Groups(4).Success Then conds.Add(s.Substring(m.Groups(4).Index, m.Groups(4).Length))
        Return "UPDATE " & m.Groups(1).Value & " AS " & hits(0).Al & " " & s.Substring(m.Groups(2).Index, m.Groups(2).Length) &
            If(rest.Length > 0, " FROM " & rest.ToString(), "") &
            If(conds.Count > 0, " WHERE " & String.Join(" AND ", conds.Select(Function(c) "(" & c & ")")), "")
    End Function
End Module
