<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Drives the site over HTTP as a browser does: cookies, the fields of the last page's form, post-backs.</summary>
Public Class Browser
    ''' <summary>
    ''' Used only for the first request, before any page has set Url.
    ''' </summary>
    Public Const Root As String = "http://127.0.0.1:8080/"
    ''' <summary>
    ''' A single cookie container per Browser keeps the sign-in session across its requests.
    ''' </summary>
    Private ReadOnly objClient As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})
    ''' <summary>
    ''' Html and Url always hold the last loaded page. Post reads its form from them, and a test can
    ''' set them to return to an earlier page.
    ''' </summary>
    Public Html As String
    Public Url As Uri

    ''' <summary>A browser signed in as "tester" for the test year and month.</summary>
    Public Shared Function SignIn(Optional ByVal intMonth As Integer = 3) As Browser
        Dim objBrowser As New Browser()
        ' The login page is loaded first so that Post has a form to fill. Month 3 matches the
        ' month of the batches MakeBatch creates.
        objBrowser.Get("Login.aspx")
        objBrowser.Post("TBUserName=tester", "TBYear=" & Db.Year, "TBMonth=" & intMonth, "BtnLogin=x")
        Return objBrowser
    End Function

    Public Function [Get](ByVal strPath As String) As String
        ' Relative paths resolve against the current page, or against Root before any page is
        ' loaded.
        Return Load(objClient.GetAsync(New Uri(If(Url, New Uri(Root)), strPath)).Result)
    End Function

    ''' <summary>Posts the form back with its fields changed by "name=value" items; "-name" leaves a field out.</summary>
    Public Function Post(ParamArray aryChanges() As String) As String
        Dim objFields As New Dictionary(Of String, String)
        ' Only the opening tag is inspected for attributes; for a select, the whole element is
        ' kept so its options can be searched.
        For Each objTag As Match In Regex.Matches(Html, "<input\b[^>]*>|<select\b[^>]*>.*?</select>", RegexOptions.Singleline)
            Dim strTag As String = Regex.Match(objTag.Value, "^<[^>]*>").Value
            Dim strName As String = Attr(strTag, "name"), strType As String = Attr(strTag, "type")
            ' Nameless fields are skipped, and so is any tag containing "disabled" anywhere.
            If strName Is Nothing OrElse strTag.Contains("disabled") Then Continue For
            If strTag.StartsWith("<select") Then
                Dim objSelected As Match = Regex.Match(objTag.Value, "<option[^>]*selected[^>]*>")
                ' A select posts its selected option's value, or its first option's value when
                ' none is marked.
                objFields(strName) = Attr(If(objSelected.Success, objSelected, Regex.Match(objTag.Value, "<option[^>]*>")).Value, "value")
            ElseIf If(strType = "checkbox" OrElse strType = "radio", strTag.Contains("checked"), strType <> "submit" AndAlso strType <> "button") Then
                ' A checkbox with no value posts "on", and any other field with no value posts "".
                objFields(strName) = If(Attr(strTag, "value"), If(strType = "checkbox", "on", ""))
            End If
        Next
        For Each strChange As String In aryChanges
            ' The name is the text before the first "=" and the value everything after it, so
            ' "DDLSortPassFlag=" posts an empty value.
            If strChange.StartsWith("-") Then objFields.Remove(strChange.Substring(1)) Else objFields(strChange.Split("="c)(0)) = strChange.Substring(strChange.IndexOf("="c) + 1)
        Next
        Dim strAction As String = Attr(Regex.Match(Html, "<form[^>]*>").Value, "action")
        Return Load(objClient.PostAsync(New Uri(Url, strAction), New FormUrlEncodedContent(objFields)).Result)
    End Function

    ''' <summary>The messages the page shows with alert().</summary>
    Public Function Alerts() As String
        ' Each alert argument is a double-quoted script string; JSON decoding unescapes it.
        ' Messages are joined with "|", giving an empty string when there are none.
        Return String.Join("|", Regex.Matches(Html, "alert\((""(?:[^""\\]|\\.)*"")\)").Select(Function(m) Text.Json.JsonSerializer.Deserialize(Of String)(m.Groups(1).Value)))
    End Function

    Private Function Load(ByVal objResponse As HttpResponseMessage) As String
        ' The final request's URI is used, so Url reflects any redirect that was followed.
        Url = objResponse.RequestMessage.RequestUri
        Html = objResponse.Content.ReadAsStringAsync().Result
        ' Html is stored before the check, so a failed request fails the test with the server's
        ' page as the message.
        Assert.True(objResponse.IsSuccessStatusCode, Html)
        Return Html
    End Function

    Public Shared Function Attr(ByVal strTag As String, ByVal strName As String) As String
        ' Only double-quoted attributes preceded by whitespace match, so "value" does not match
        ' inside a longer name ending in "-value". Returns Nothing when the attribute is absent.
        Dim objMatch As Match = Regex.Match(strTag, "\s" & strName & "=""([^""]*)""")
        Return If(objMatch.Success, WebUtility.HtmlDecode(objMatch.Groups(1).Value), Nothing)
    End Function
End Class

''' <summary>The test year's data in the site's database (PostgreSQL behind the SQL Server stand-in).</summary>
Public Module Db
    ''' <summary>
    ''' A batch number is this year followed by the batch's number padded to four digits: 190 and 3
    ''' give 1900003.
    ''' </summary>
    Public Const Year As Integer = 190
    Private Const ConnectionString As String = "Host=127.0.0.1;Port=5432;Database=trlbatch;Username=trlbatch;Password=trlbatch"

    ''' <summary>
    ''' Runs any SQL, including several statements, and collects the rows of every result set.
    ''' Statements that return no rows add nothing, so updates also go through here.
    ''' </summary>
    Public Function Rows(ByVal strSql As String) As List(Of String)
        Dim objRows As New List(Of String)
        Using objCn As New NpgsqlConnection(ConnectionString)
            objCn.Open()
            Using objReader = New NpgsqlCommand(strSql, objCn).ExecuteReader()
                Do
                    While objReader.Read()
                        ' Columns are joined with "|" in the invariant culture so money reads
                        ' 600.00; DBNull converts to an empty string.
                        objRows.Add(String.Join("|", Enumerable.Range(0, objReader.FieldCount).Select(Function(i) Convert.ToString(objReader.GetValue(i), Globalization.CultureInfo.InvariantCulture))))
                    End While
                Loop While objReader.NextResult()
            End Using
        End Using
        Return objRows
    End Function

    Public Function Value(ByVal strSql As String) As String
        ' The first row, or Nothing when there is none.
        Return Rows(strSql).FirstOrDefault()
    End Function

    ''' <summary>Key of travel record n of the test data, as cashDtl2.csmSourKeys holds it.</summary>
    Public Function Key(ByVal n As Integer) As String
        ' For record 2 this gives 190:2:1:12:1:0:0:190:2:1:0:0:2.
        Return $"{Year}:{n}:1:{10 + n}:1:0:0:{Year}:{n}:1:0:0:{n}"
    End Function

    ''' <summary>Clears the test year and makes four travel records n = 1..4: barcode T{n}-{10+n}-{n}, money n*100;
    ''' Amy travels on 1 and 2, Bob on 3, Cat on 4; voucher 4 is of another kind.</summary>
    Public Sub Reset()
        ' Details are deleted before their headers. Departments are never deleted, so their insert
        ' ignores rows that already exist.
        Dim strSql As String = $"DELETE FROM cashDtl2 WHERE csmYear={Year}; DELETE FROM cashMain2 WHERE csmYear={Year}; DELETE FROM actPayVisa WHERE acmYear={Year};
            DELETE FROM actPay WHERE acmYear={Year}; DELETE FROM actMain WHERE acmYear={Year}; DELETE FROM actPayeeDtl WHERE aceYear={Year};
            DELETE FROM actPayeeMain WHERE aceYear={Year}; DELETE FROM plans WHERE codCodeVer={Year}; DELETE FROM outlays WHERE codCodeVer={Year};
            INSERT INTO departments VALUES ('D1', 'Dep one'), ('D2', 'Dep two') ON CONFLICT DO NOTHING;
            INSERT INTO plans VALUES ({Year}, 'P1', 'Plan one'), ({Year}, 'P2', 'Plan two');
            INSERT INTO outlays VALUES ({Year}, 'P1', 'O1', 'Outlay one'), ({Year}, 'P2', 'O2', 'Outlay two');"
        For n As Integer = 1 To 4
            ' Record 2 alone has department D2, plan 2 and outlay 2, which the chooser's filter
            ' test relies on.
            Dim strEmp As String = {"Amy", "Amy", "Bob", "Cat"}(n - 1), strDep As String = If(n = 2, "D2", "D1"), strPlan As String = If(n = 2, "2", "1")
            ' Records 1 and 2 are of kind Trl1, record 3 of kind Other and record 4 of kind Xyz.
            strSql &= $"INSERT INTO actMain VALUES ({Year}, {n}, 'T{n}', '{If(n = 4, "Xyz", If(n = 3, "Other", "Trl1"))}', '{strDep}', 'U{n}', 'memo{n}', '');
                INSERT INTO actPay VALUES ({Year}, {n}, {Year}, {n}, '{strEmp}', '2101-03-0{n}', '2101-03-1{n}', 'memo{n}', '', '');
                INSERT INTO actPayVisa VALUES ({Year}, {n}, 1, {10 + n}, 1, 0, 0, {Year}, {n}, 1, {n}, '{strDep}', 'P{strPlan}', 'O{strPlan}', {n * 100}, 'visa{n}', NULL);"
        Next
        Rows(strSql)
    End Sub

    ''' <summary>A saved batch (number {Year}{no:0000}) of month 3 holding the given travel records, its payments tagged.</summary>
    Public Sub MakeBatch(ByVal intNo As Integer, ByVal strMemo As String, ByVal strPassFlag As String, ParamArray aryRecords() As Integer)
        ' Record n carries n × 100, so the money is the sum of the record numbers × 100: records 2
        ' and 4 give count 2 and 600.
        Dim strSql As String = $"INSERT INTO cashMain2 (csmYear, csmNo, csmBatchNo, csmSDate, csmEDate, csmMemo, csmCnt, csmMoney, csmPassFlag)
            VALUES ({Year}, {intNo}, '{Year}{intNo:0000}', '2101-03-05', '2101-03-20', '{strMemo}', {aryRecords.Length}, {aryRecords.Sum() * 100}, '{strPassFlag}');"
        For i As Integer = 0 To aryRecords.Length - 1
            ' csdNo and csmOrderFlag both follow the order of the arguments, from 1.
            strSql &= $"INSERT INTO cashDtl2 (csmYear, csmNo, csdNo, csmSourKeys, csmOrderFlag, csdMoney) VALUES ({Year}, {intNo}, {i + 1}, '{Key(aryRecords(i))}', {i + 1}, {aryRecords(i) * 100});
                UPDATE actPay SET acpGroupNo='{Year}{intNo:0000}' WHERE acmYear={Year} AND acmNo={aryRecords(i)};"
        Next
        Rows(strSql)
    End Sub
End Module
