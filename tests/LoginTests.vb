' Drives each edition's running sign-in page (./start) over HTTP as a browser does, and seeds and checks its database.
Public MustInherit Class LoginTests
    ''' <summary>
    ''' Every refused sign-in must return status 200 and show this text somewhere in its page, since
    ''' AssertRefused checks for it as a substring.
    ''' </summary>
    Protected Const Refused As String = "Неправильные имя пользователя или пароль!"

    ' The site's root, such as http://127.0.0.1:8081/
    Protected MustOverride ReadOnly Property Site As String
    ' The table that 001_part calls ish and 002_part [is], and its columns that a sign-in cleans to ''.
    Protected MustOverride ReadOnly Property IsTable As String
    Protected MustOverride ReadOnly Property CleanedColumns As String()
    ''' <summary>
    ''' Must give a new, unopened connection on each call, because Sql opens it and disposes of it
    ''' after one statement.
    ''' </summary>
    Protected MustOverride Function Connect() As DbConnection

    ' Runs SQL whose values are @p0, @p1, ...; returns the first column of the first row.
    Protected Function Sql(text As String, ParamArray values As Object()) As Object
        Using connection As DbConnection = Connect()
            connection.Open()
            Using command As DbCommand = connection.CreateCommand()
                command.CommandText = text
                For i As Integer = 0 To values.Length - 1
                    Dim parameter As DbParameter = command.CreateParameter()
                    parameter.ParameterName = "@p" & i
                    parameter.Value = values(i)
                    command.Parameters.Add(parameter)
                Next
                ' Gives Nothing when no row matches and DBNull when the column is null, so the
                ' Assert.Equal checks against "" fail in either case instead of passing.
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function

    ' A login of the test's own, so that no two tests share a row.
    Private Function NewLogin(psw As String) As String
        ' The name is "u" followed by the first 12 hex digits of a new GUID, 13 characters in all,
        ' none of them a space, quote, asterisk, dash or percent sign.
        Dim name As String = "u" & Guid.NewGuid().ToString("N").Substring(0, 12)
        ' The row starts enabled (webo TRUE) with no failed attempts (wiwwdeny 0), the state that
        ' the lockout and reset checks count from.
        Sql("INSERT INTO login9 (text, psw, webo, wiwwdeny) VALUES (@p0, @p1, TRUE, 0)", name, psw)
        Return name
    End Function

    ' Opens Login.aspx, then posts its form back with the name and password, as a browser does on Button1.
    Private Function SignIn(name As String, psw As String) As HttpResponseMessage
        ' Redirects are not followed, so a good sign-in shows up as a 302 with its Location, and
        ' the cookie container carries the GET's cookies into the POST.
        Dim client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = New CookieContainer()})
        Dim page As String = client.GetStringAsync(Site & "Login.aspx").Result
        Dim form As New Dictionary(Of String, String) From {{"TextBox1", name}, {"TextBox2", psw}, {"Button1", "Войти"}}
        ' Copies each hidden field of the page, such as the view state, HTML-decoded, back into
        ' the form; a hidden input whose attributes come in another order is not matched.
        For Each field As Match In Regex.Matches(page, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            form(field.Groups(1).Value) = WebUtility.HtmlDecode(field.Groups(2).Value)
        Next
        Return client.PostAsync(Site & "Login.aspx", New FormUrlEncodedContent(form)).Result
    End Function

    Private Sub AssertRefused(response As HttpResponseMessage)
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Contains(Refused, response.Content.ReadAsStringAsync().Result)
    End Sub

    Private Function Count(text As String, name As String) As Long
        Return Convert.ToInt64(Sql(text, name))
    End Function

    <Fact>
    Public Sub GoodSignInLogsResetsCountCleansUpAndRedirects()
        Dim name As String = NewLogin("secret")
        Dim marker As String = Guid.NewGuid().ToString("N").Substring(0, 10)
        Sql("INSERT INTO vx (datt0, dakka0) VALUES (' .  . ', @p0)", marker)
        Sql("INSERT INTO " & IsTable & " (datt0, dakka0) VALUES ('.  .', @p0)", marker)

        ' One failure comes first, so the later check that wiwwdeny is 0 shows that a good sign-in
        ' resets the counter, not just leaves it alone.
        AssertRefused(SignIn(name, "wrong"))
        Dim response As HttpResponseMessage = SignIn(name, "secret")

        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        Assert.EndsWith("/Default.aspx", response.Headers.Location.OriginalString)
        ' A fresh client with no cookies must still get a 200 from Default.aspx.
        Assert.Equal(HttpStatusCode.OK, New HttpClient().GetAsync(Site & "Default.aspx").Result.StatusCode)
        Assert.Equal(1, Count("SELECT count(*) FROM syslog WHERE usr = @p0 AND inout = 'вход через веб-клиент'", name))
        Assert.Equal(0D, Convert.ToDecimal(Sql("SELECT wiwwdeny FROM login9 WHERE text = @p0", name)))
        Assert.Equal(Of Object)("", Sql("SELECT datt0 FROM vx WHERE dakka0 = @p0", marker))
        For Each column As String In CleanedColumns
            Assert.Equal(Of Object)("", Sql("SELECT " & column & " FROM " & IsTable & " WHERE dakka0 = @p0", marker))
        Next
    End Sub

    <Fact>
    Public Sub WrongPasswordIsCountedAndLocksPast3()
        Dim name As String = NewLogin("secret")
        For attempt As Integer = 1 To 5
            AssertRefused(SignIn(name, "wrong"))
            ' The counter stops at 4, and webo turns false on the fifth failure: attempts 1 to 4
            ' leave counts 1, 2, 3 and 4 with webo true, and attempt 5 leaves 4 with webo false.
            Assert.Equal(Math.Min(attempt, 4), Convert.ToDecimal(Sql("SELECT wiwwdeny FROM login9 WHERE text = @p0", name)))
            Assert.Equal(attempt < 5, Convert.ToBoolean(Sql("SELECT webo FROM login9 WHERE text = @p0", name)))
        Next
        Assert.Equal(5, Count("SELECT count(*) FROM syslog WHERE usr = @p0 AND inout = 'неудачная попытка входа через веб-клиент'", name))

        ' Once the login is locked, even the right password is refused.
        AssertRefused(SignIn(name, "secret"))
    End Sub

    <Fact>
    Public Sub UnknownOrEmptyNameGetsTheMessage()
        AssertRefused(SignIn("nobody" & Guid.NewGuid().ToString("N"), "secret"))
        AssertRefused(SignIn("", "secret"))
    End Sub

    <Fact>
    Public Sub StrippedCharactersAreScrubbedBeforeTheMatch()
        Dim name As String = NewLogin("secret")
        ' For a name such as uabcdef012345 this types "  «uabc'*def012345--%»  ", so the site must
        ' strip spaces, guillemets, quotes, asterisks, dashes and percent signs from both name and
        ' password before comparing.
        Dim typed As String = "  «" & name.Substring(0, 4) & "'*" & name.Substring(4) & "--%»  "

        Assert.Equal(HttpStatusCode.Found, SignIn(typed, " se%c'r*et-- ").StatusCode)
    End Sub
End Class

Public Class PostgreSqlEdition
    Inherits LoginTests

    Protected Overrides ReadOnly Property Site As String = "http://127.0.0.1:8081/"
    Protected Overrides ReadOnly Property IsTable As String = "ish"
    ''' <summary>
    ''' This edition blanks doppol1 as well as datt0, while the SQL Server edition checks datt0
    ''' only.
    ''' </summary>
    Protected Overrides ReadOnly Property CleanedColumns As String() = {"datt0", "doppol1"}

    Protected Overrides Function Connect() As DbConnection
        Return New Npgsql.NpgsqlConnection("Host=127.0.0.1;Database=security;Username=security;Password=security")
    End Function
End Class

Public Class SqlServerEdition
    Inherits LoginTests

    Protected Overrides ReadOnly Property Site As String = "http://127.0.0.1:8082/"
    ''' <summary>
    ''' The brackets quote the name, which is an SQL keyword; both SQL Server and SQLite accept
    ''' them.
    ''' </summary>
    Protected Overrides ReadOnly Property IsTable As String = "[is]"
    Protected Overrides ReadOnly Property CleanedColumns As String() = {"datt0"}

    ' The stand-in's store (stubs/SqlServer/security.db), read and written beside it with SQLite.
    Protected Overrides Function Connect() As DbConnection
        ' The path is resolved against the test's output directory, which must lie four folders
        ' below the folder that holds stubs.
        Return New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & Path.Combine(AppContext.BaseDirectory, "../../../../stubs/SqlServer/security.db"))
    End Function
End Class
