' Starts the site with the README's start command (start.sh) and stops what it started after the tests.
Public Class Site
    Implements IDisposable

    ''' <summary>
    ''' Resolves four levels above the test binaries' folder, such as from
    ''' tests/bin/Debug/&lt;framework&gt;/ up to the folder holding tests; start.sh runs there and
    ''' src/Users.xml is found from it.
    ''' </summary>
    Public Shared ReadOnly Folder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))

    ''' <summary>
    ''' Through IClassFixture, xUnit builds one Site before the first test of SiteTests, so a
    ''' non-zero exit from start.sh fails every test in the class.
    ''' </summary>
    Public Sub New()
        If Start("") <> 0 Then Throw New Exception("start.sh did not start the site")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs after the class's last test; the exit code of "start.sh stop" is ignored.
        Start("stop")
    End Sub

    Shared Function Start(argument As String) As Integer
        ' Blocks until the script exits, so the site is up before any test runs; an empty argument
        ' still leaves a trailing space in the command line.
        Dim script As Process = Process.Start(New ProcessStartInfo("bash", "start.sh " & argument) With {.WorkingDirectory = Folder, .UseShellExecute = False})
        script.WaitForExit()
        Return script.ExitCode
    End Function
End Class

' Gets pages and posts their forms back with their hidden fields, keeping cookies, as a browser does.
Public Class Browser
    ''' <summary>
    ''' Cookies, the session and the sign-in ticket alike, carry across every request from one
    ''' Browser; xUnit makes a new SiteTests, and so a new Browser, for each test.
    ''' </summary>
    ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})
    ''' <summary>
    ''' Holds the final address after redirects; Post sends its form there.
    ''' </summary>
    Public Url As String

    Public Function GetPage(address As String) As String
        Return Read(client.GetAsync("http://127.0.0.1:8080/" & address).Result)
    End Function

    Public Function Post(address As String, ParamArray fields As String()) As String
        Dim form As New Dictionary(Of String, String)
        ' The form is read from the page the GET lands on after redirects, so a signed-out post of
        ' WebForm1.aspx goes to the login page; only fields whose attributes come as name, id,
        ' value in that order are picked up.
        For Each field As Match In Regex.Matches(GetPage(address), "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            form(field.Groups(1).Value) = field.Groups(2).Value
        Next
        ' Fields come as name and value pairs, so the count must be even; a pair overrides a
        ' hidden field with the same name.
        For i As Integer = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Return Read(client.PostAsync(Url, New FormUrlEncodedContent(form)).Result)
    End Function

    Function Read(response As HttpResponseMessage) As String
        ' HttpClient follows redirects, so this is the address of the last request.
        Url = response.RequestMessage.RequestUri.ToString()
        Return response.Content.ReadAsStringAsync().Result
    End Function

    Public Function SignIn(user As String, password As String) As String
        Return Post("WebForm1.aspx", "TextBox1", user, "TextBox2", password, "Button1", "Login")
    End Function

    ' Whether the details of a request on trace.axd hold the text.
    Public Function Traced(text As String) As Boolean
        ' Each id on the trace list is opened in turn; Any stops at the first detail page holding
        ' the text.
        Return Regex.Matches(GetPage("trace.axd"), "id=(\d+)").Cast(Of Match).Any(Function(id) GetPage("Trace.axd?id=" & id.Groups(1).Value).Contains(text))
    End Function
End Class

Public Class SiteTests
    Implements IClassFixture(Of Site)

    ReadOnly browser As New Browser()

    <Fact>
    Public Sub UserOfUsersXmlSignsInAndLandsOnTheWelcomePage()
        Dim page As String = browser.SignIn("alice", "wonderland")
        Assert.EndsWith("/WebForm1.aspx", browser.Url)
        Assert.Contains("Welcome : alice<p>Authentifié : True", page)
        Assert.Contains("Password (SHA1) : B6263BB14858294C08E4BDFCEBA90363E10D72B4", page)
        ' Matches the entry as trace.axd shows it, with &nbsp; between the words.
        Assert.True(browser.Traced("LogIn&nbsp;alice"))
        Assert.Contains("Application_AuthenticateRequest", File.ReadAllText(Path.Combine(Site.Folder, "c:\temp\errlog.txt")))
    End Sub

    <Fact>
    Public Sub WrongPasswordOrEmptyFieldIsRefused()
        Assert.Contains("Utilisateur inconnu.", browser.SignIn("alice", "wrong"))
        Assert.Contains("Certains champs à saisie obligatoire ne sont pas renseignés", browser.SignIn("alice", ""))
        Assert.Contains("login.aspx", browser.Url)
    End Sub

    <Fact>
    Public Sub UnknownUserIsAddedToUsersXmlAndSignedIn()
        Dim users As String = Path.Combine(Site.Folder, "src/Users.xml")
        ' Restoring the saved text in Finally keeps reruns finding the user unknown, even when an
        ' assertion fails.
        Dim tracked As String = File.ReadAllText(users)
        Try
            Assert.Contains("Welcome : newcomer<p>Authentifié : True", browser.SignIn("newcomer", "pw"))
            Assert.EndsWith("/WebForm1.aspx", browser.Url)
            Assert.Contains("<User>newcomer</User>", File.ReadAllText(users))
            Assert.False(browser.Traced("UserPassword="))
        Finally
            File.WriteAllText(users, tracked)
        End Try
    End Sub

    <Fact>
    Public Sub LogOutSendsTheNextVisitToLogin()
        browser.SignIn("admin", "secret")
        ' The browser is signed in, so the Logout form is read from WebForm1.aspx and posted back
        ' there.
        browser.Post("WebForm1.aspx", "Button1", "Logout")
        browser.GetPage("WebForm1.aspx")
        Assert.Contains("/login.aspx", browser.Url)
        browser.SignIn("admin", "secret")
        Assert.True(browser.Traced("logout&nbsp;admin"))
    End Sub

    <Fact>
    Public Sub AuthorsButtonListsTheAuthorsTable()
        browser.SignIn("admin", "secret")
        Dim page As String = browser.Post("WebForm1.aspx", "Button2", "Authors")
        Assert.Contains("<td>Carson</td><td>Cheryl</td>", page)
        Assert.Contains("<span id=""Label2"">Data Source=127.0.0.1,1433;Initial Catalog=pubs;", page)
        ' Checks that the connection string on the page carries no password.
        Assert.DoesNotContain("Password=", page)
    End Sub
End Class
