Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Npgsql

''' <summary>
''' A browser for the tests, against the pages run.sh serves: it keeps the session cookie, signs in
''' through the sign-in stand-in and posts a page back with all its fields.
''' </summary>
Public Class WebUser
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {
        .BaseAddress = New Uri("http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("PORT"), "8080") & "/")}

    Public Property Html As String
    Public Property Url As Uri

    Public Function Open(ByVal page As String) As String
        Return Send(New HttpRequestMessage(HttpMethod.Get, page))
    End Function

    ''' <summary>Opens the page, is sent to the sign-in, signs in for the year and comes back.</summary>
    Public Sub SignIn(ByVal page As String, ByVal year As Integer)
        Open(page)
        Post(New Dictionary(Of String, String) From {{"Default_Year", CStr(year)}, {"Default_Month", "1"},
            {"Default_UserName", "tester"}, {"Login_UserName", "tester"}, {"Login_UnitNo", "U01"},
            {"Login_UserNo", "E01"}, {"default_TeamNo", "T01"}})
    End Sub

    ''' <summary>Posts the form back as a browser does when the button is pressed.</summary>
    Public Function Press(ByVal button As String, Optional ByVal changes As Dictionary(Of String, String) = Nothing) As String
        Dim form As New Dictionary(Of String, String)
        For Each input As Match In Regex.Matches(Html, "<input\b[^>]*>")
            Dim name = Attr(input.Value, "name"), type = Attr(input.Value, "type")
            If name Is Nothing OrElse type = "submit" OrElse type = "button" Then Continue For
            If type = "checkbox" AndAlso Attr(input.Value, "checked") Is Nothing Then Continue For
            form(WebUtility.HtmlDecode(name)) = If(type = "checkbox", "on", WebUtility.HtmlDecode(If(Attr(input.Value, "value"), "")))
        Next
        For Each sel As Match In Regex.Matches(Html, "<select name=""([^""]+)"".*?<option (?:selected=""selected"" )?value=""([^""]*)""", RegexOptions.Singleline)
            form(sel.Groups(1).Value) = sel.Groups(2).Value
        Next
        If changes IsNot Nothing Then
            For Each change In changes
                form(change.Key) = change.Value
            Next
        End If
        form(button) = "x"
        Return Post(form)
    End Function

    ''' <summary>The grid's rows below its header, each as the text of its cells.</summary>
    Public Function GridRows() As List(Of String())
        Dim grid = Regex.Match(Html, "<table[^>]*id=""DataGrid1"".*?</table>", RegexOptions.Singleline).Value
        Return Regex.Matches(grid, "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline).Skip(1).Select(
            Function(row) Regex.Matches(row.Groups(1).Value, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline).
                Select(Function(cell) WebUtility.HtmlDecode(cell.Groups(1).Value)).ToArray()).ToList()
    End Function

    ''' <summary>Ticks the select box of the grid row whose column holds the text.</summary>
    Public Function Tick(ByVal rows As IEnumerable(Of String()), ByVal column As Integer, ByVal text As String) As KeyValuePair(Of String, String)
        Return New KeyValuePair(Of String, String)(Attr(rows.Single(Function(r) r(column) = text)(0), "name"), "on")
    End Function

    Public Shared Function Attr(ByVal tag As String, ByVal name As String) As String
        Dim m = Regex.Match(tag, "\s" & name & "(?:=""([^""]*)"")?", RegexOptions.IgnoreCase)
        Return If(m.Success, m.Groups(1).Value, Nothing)
    End Function

    Private Function Post(ByVal form As Dictionary(Of String, String)) As String
        Return Send(New HttpRequestMessage(HttpMethod.Post, Url) With {.Content = New FormUrlEncodedContent(form)})
    End Function

    Private Function Send(ByVal request As HttpRequestMessage) As String
        Using response = client.Send(request)
            Url = response.RequestMessage.RequestUri
            Html = response.Content.ReadAsStringAsync().Result
        End Using
        Return Html
    End Function
End Class

''' <summary>The databases behind the stand-in, read and written directly by the tests.</summary>
Public Module Db
    Public Const Local As String = "uigba", Central As String = "gba"

    Public Function Rows(ByVal database As String, ByVal sql As String, ParamArray ByVal values() As Object) As List(Of Object())
        Using conn As New NpgsqlConnection("Host=127.0.0.1;Username=uigba;Password=uigba;Database=" & database)
            conn.Open()
            Using cmd As New NpgsqlCommand(sql, conn)
                For Each value In values
                    cmd.Parameters.Add(New NpgsqlParameter With {.Value = value})
                Next
                Dim result As New List(Of Object())
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        reader.GetValues(row)
                        result.Add(row)
                    End While
                End Using
                Return result
            End Using
        End Using
    End Function

    Public Sub Exec(ByVal database As String, ByVal sql As String, ParamArray ByVal values() As Object)
        Rows(database, sql, values)
    End Sub
End Module
