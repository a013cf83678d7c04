' Starts the site with ./start.sh, as the README does, and ends it with its whole process tree.
Public Class SiteFixture
    Implements IDisposable

    Private ReadOnly site As Process

    Public Sub New()
        Dim root = AppContext.BaseDirectory
        ' BaseDirectory ends with a slash, and GetDirectoryName of a path ending in a slash gives
        ' back that same directory, so the slash is trimmed before each step up towards start.sh.
        Do Until File.Exists(Path.Combine(root, "start.sh"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        Loop
        site = Process.Start(New ProcessStartInfo("bash", "start.sh") With {.WorkingDirectory = root})
        ' Polls index.aspx once a second for up to five minutes; a refused connection surfaces
        ' from .Result as an AggregateException and, like a status that is not a success, just
        ' leads to another try.
        Dim deadline = Now.AddMinutes(5)
        Using http As New HttpClient()
            Do
                Try
                    If http.GetAsync(SiteTests.Site & "index.aspx").Result.IsSuccessStatusCode Then Return
                Catch ex As AggregateException
                End Try
                If site.HasExited OrElse Now > deadline Then
                    ' A constructor that throws leaves xUnit no fixture to dispose, so the started
                    ' process is killed here before throwing.
                    Dispose()
                    Throw New InvalidOperationException("the site did not start")
                End If
                Thread.Sleep(1000)
            Loop
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        site.Kill(True)
        site.WaitForExit()
    End Sub
End Class

' Uses the pages as a browser does, against the stand-in's sample data.
Public Class SiteTests
    Implements IClassFixture(Of SiteFixture)

    Public Const Site = "http://localhost:8080/"

    Private Shared Function NewBrowser(cookies As CookieContainer) As HttpClient
        ' Redirects are not followed, so tests can read the 302 and its Location through Target,
        ' and the caller's CookieContainer lets a test inspect the cookies the site set.
        Return New HttpClient(New HttpClientHandler With {.CookieContainer = cookies, .AllowAutoRedirect = False}) With {.BaseAddress = New Uri(Site)}
    End Function

    Private Shared Function Hidden(page As String, name As String) As String
        ' Expects id before value in the input tag, in the order the pattern has them; a field
        ' that is not found gives an empty string, not an error.
        Return Regex.Match(page, "id=""" & name & """ value=""([^""]*)""").Groups(1).Value
    End Function

    Private Shared Function LogIn(browser As HttpClient, user As String, password As String, remember As Boolean) As HttpResponseMessage
        ' The page is fetched first so the post carries its current __VIEWSTATE and
        ' __EVENTVALIDATION, which WebForms checks on a postback; button1 names the clicked
        ' button, and CheckBox1 is sent only when ticked, as a browser does.
        Dim page = browser.GetStringAsync("index.aspx").Result
        Dim form As New Dictionary(Of String, String) From {
            {"__VIEWSTATE", Hidden(page, "__VIEWSTATE")}, {"__EVENTVALIDATION", Hidden(page, "__EVENTVALIDATION")},
            {"login", user}, {"psword", password}, {"button1", "Login"}}
        If remember Then form("CheckBox1") = "on"
        Return browser.PostAsync("index.aspx", New FormUrlEncodedContent(form)).Result
    End Function

    Private Shared Function Target(response As HttpResponseMessage) As String
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        Return response.Headers.Location.OriginalString
    End Function

    Private Shared Sub AssertMainShows(browser As HttpClient)
        Dim main = browser.GetAsync("Main.aspx").Result
        Assert.Equal(HttpStatusCode.OK, main.StatusCode)
        Assert.Contains("<h1>Main</h1>", main.Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Public Sub AdminLoginRememberedFillsTheLoginPageNextTime()
        Dim cookies As New CookieContainer()
        Dim browser = NewBrowser(cookies)
        Assert.Equal("/Main.aspx", Target(LogIn(browser, "admin", "admin123", True)))
        ' Reading cookies for the site's URI shows only those still kept: the user name is
        ' remembered in TextBox12, while the missing TextBox22 cookie means the password was not
        ' stored.
        Dim kept = cookies.GetCookies(New Uri(Site))
        Assert.Equal("Y", kept("PWRemember").Value)
        Assert.Equal("admin", kept("TextBox12").Value)
        Assert.Null(kept("TextBox22"))
        AssertMainShows(browser)

        Dim page = browser.GetStringAsync("index.aspx").Result
        Assert.Matches("<input type=""text"" value=""admin"" name=""login""", page)
        Assert.Matches("name=""psword"" id=""psword"" ", page)
        Assert.DoesNotContain("admin123", page)
        Assert.Matches("name=""CheckBox1"" checked=""checked""", page)
    End Sub

    <Fact>
    Public Sub AdminLoginNotRememberedExpiresTheCookie()
        Dim cookies As New CookieContainer()
        Dim browser = NewBrowser(cookies)
        Dim response = LogIn(browser, "admin", "admin123", False)
        Assert.Equal("/Main.aspx", Target(response))
        ' The reply still sets PWRemember=F, but afterwards the container holds no such cookie, so
        ' the site must send it already expired.
        Assert.Contains(response.Headers.GetValues("Set-Cookie"), Function(c) c.StartsWith("PWRemember=F;"))
        Assert.Null(cookies.GetCookies(New Uri(Site))("PWRemember"))
        AssertMainShows(browser)
    End Sub

    <Fact>
    Public Sub AdminsLoggingInAtOnceAllOpenMain()
        ' Twenty logins run at once, each with its own cookie container so that no session is
        ' shared between them.
        Parallel.For(0, 20, Sub(i)
                                Dim browser = NewBrowser(New CookieContainer())
                                Assert.Equal("/Main.aspx", Target(LogIn(browser, "admin", "admin123", False)))
                                AssertMainShows(browser)
                            End Sub)
    End Sub

    <Fact>
    Public Sub RefusedLoginsGiveNoAccess()
        For Each user In {({"admin", "wrong"}), ({"nobody", "admin123"})}
            Dim browser = NewBrowser(New CookieContainer())
            Assert.Equal("/loginerror.htm", Target(LogIn(browser, user(0), user(1), False)))
            Assert.Equal("/noaccess.htm", Target(browser.GetAsync("Main.aspx").Result))
        Next
        ' These two accounts are refused at login with noaccess.htm rather than loginerror.htm.
        Assert.Equal("/noaccess.htm", Target(LogIn(NewBrowser(New CookieContainer()), "blocked", "blocked123", False)))
        Assert.Equal("/noaccess.htm", Target(LogIn(NewBrowser(New CookieContainer()), "user", "user123", False)))
    End Sub

    <Fact>
    Public Sub MainWithoutLoginGoesToNoAccess()
        Assert.Equal("/noaccess.htm", Target(NewBrowser(New CookieContainer()).GetAsync("Main.aspx").Result))
    End Sub
End Class
