Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite
Imports Xunit

' Drives the site that "bash run.sh test" serves as a browser does: it opens the page, then posts the form
' back with its hidden fields, keeping its session cookie. Each test starts the SafeNet server stand-ins it needs.
Public Class SafeNetPageTests
    Implements IDisposable

    ''' <summary>
    ''' Four folders above the test binaries' folder, which is the folder holding src and stubs.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../.."))
    ''' <summary>
    ''' With redirects off, tests read the Location header instead of following it. The handler
    ''' keeps cookies, so the session lasts for one test instance.
    ''' </summary>
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False}) With {.BaseAddress = New Uri("http://127.0.0.1:8080")}
    Private ReadOnly tokenFile As String = Path.GetTempFileName()
    Private ReadOnly servers As New List(Of Process)
    Private url As String
    Private page As String

    Public Sub New()
        ' Each line is "username passcode [code [challenge]]". With no code the answer is 1. The
        ' tests below expect code 3 to mean a new PIN, code 2 to return the challenge and code 8
        ' to be a system error.
        File.WriteAllLines(tokenFile, {"jsmith 111111", "pinuser 222222 3", "challengeuser 333333 2 Challenge:4711", "erroruser 444444 8"})
    End Sub

    ''' <summary>
    ''' Each started server is killed and awaited so its port is free for the next test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each server As Process In servers
            server.Kill()
            server.WaitForExit()
        Next
        File.Delete(tokenFile)
    End Sub

    ''' <summary>
    ''' Starts the server under mono, then polls up to 100 times, 100 ms apart, until a TCP
    ''' connection succeeds. If none ever does, it returns anyway and the test fails later.
    ''' </summary>
    Private Sub Serve(port As Integer)
        servers.Add(Process.Start("mono", {Root & "/stubs/server/bin/Server.exe", port.ToString(), tokenFile}))
        For attempt As Integer = 1 To 100
            Try
                Using connection As New TcpClient("localhost", port)
                    Return
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Opens the same SQLite file the site uses, so tests can seed lists and read audit rows
    ''' directly.
    ''' </summary>
    Private Shared Function Database() As SqliteConnection
        Dim connection As New SqliteConnection("Data Source=" & Root & "/src/App_Data/security.db")
        connection.Open()
        Return connection
    End Function

    ''' <summary>
    ''' last_insert_rowid runs in the same command and connection, so it returns the ID of this
    ''' insert. Passing DBNull.Value stores a NULL image.
    ''' </summary>
    Private Shared Function AddList(title As String, imageFileName As Object) As Long
        Using connection As SqliteConnection = Database(), command As SqliteCommand = connection.CreateCommand()
            command.CommandText = "INSERT INTO PasswordLists (PasswordList, ImageFileName) VALUES ($title, $image); SELECT last_insert_rowid()"
            command.Parameters.AddWithValue("$title", title)
            command.Parameters.AddWithValue("$image", imageFileName)
            Return CLng(command.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Joins the list's audit descriptions with '|'. With no rows, group_concat gives NULL and the
    ''' result is an empty string.
    ''' </summary>
    Private Shared Function Audits(listId As Long) As String
        Using connection As SqliteConnection = Database(), command As SqliteCommand = connection.CreateCommand()
            command.CommandText = "SELECT group_concat(Description, '|') FROM Auditing WHERE PasswordListID = $id"
            command.Parameters.AddWithValue("$id", listId)
            Return command.ExecuteScalar().ToString()
        End Using
    End Function

    ''' <summary>
    ''' Keeps the URL for later posts. PasswordListID in the query string also sets the session's
    ''' list.
    ''' </summary>
    Private Function Open(listId As Long) As HttpResponseMessage
        url = "/passwords/auth/safenet.aspx?PasswordListID=" & listId
        Dim response As HttpResponseMessage = client.GetAsync(url).Result
        page = response.Content.ReadAsStringAsync().Result
        Return response
    End Function

    ''' <summary>
    ''' Mimics an ASP.NET postback: __EVENTTARGET names the control that raises the event, such as
    ''' LogonButton or Timer1.
    ''' </summary>
    Private Function Post(target As String, Optional passcode As String = "", Optional username As String = "jsmith") As HttpResponseMessage
        Dim fields As New Dictionary(Of String, String) From {{"__EVENTTARGET", target}, {"Username", username}, {"Passcode", passcode}}
        For Each hidden As Match In Regex.Matches(page, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            ' TryAdd keeps the explicit __EVENTTARGET rather than the page's own empty hidden
            ' field. Values are decoded because the markup holds them HTML-encoded.
            fields.TryAdd(hidden.Groups(1).Value, WebUtility.HtmlDecode(hidden.Groups(2).Value))
        Next
        Dim response As HttpResponseMessage = client.PostAsync(url, New FormUrlEncodedContent(fields)).Result
        ' After a redirect the page stays unchanged, so the next post reuses its hidden fields.
        If response.StatusCode = HttpStatusCode.OK Then page = response.Content.ReadAsStringAsync().Result
        Return response
    End Function

    Private Function Label(id As String) As String
        ' Returns the raw markup text up to the next '<', still HTML-encoded, or an empty string
        ' when the id is absent.
        Return Regex.Match(page, "id=""" & id & """[^>]*>([^<]*)<").Groups(1).Value
    End Function

    Private Shared Function Location(response As HttpResponseMessage) As String
        Return response.Headers.Location?.OriginalString
    End Function

    <Fact>
    Public Sub OpensTheListsOfTheSession()
        ' The markup in the title must come back encoded. A NULL image must fall back to
        ' bullet_key.png.
        Dim first As Long = AddList("<b>Keys & Co</b>", "vault.png")
        Dim second As Long = AddList("Second list", DBNull.Value)

        Assert.Equal(HttpStatusCode.OK, Open(first).StatusCode)
        Assert.Equal("&lt;b&gt;Keys &amp; Co&lt;/b&gt;", Label("TitleLabel"))
        Assert.Contains("src=""../../images/lookupimages/vault.png""", page)
        Assert.Equal("Please authenticate to gain access to this Password List.", Label("DescriptionLabel"))
        Assert.Contains("value=""jsmith"" name=""Username""", page)
        Assert.Contains("href=""/css/site.css""", page)

        Open(second)
        Assert.Equal("Second list", Label("TitleLabel"))
        Assert.Contains("src=""../../images/bullet_key.png""", page)
    End Sub

    <Fact>
    Public Sub BlankUserNameOrPasscodeIsRefused()
        Open(AddList("Blanks", DBNull.Value))
        ' The blank username is posted together with a valid passcode, so only the username check
        ' can fail.
        Post("LogonButton", "111111", "")
        Assert.Equal("Status: Username cannot be blank.", Label("StatusLabel"))
        Post("LogonButton", "")
        Assert.Equal("Status: Passcode cannot be blank.", Label("StatusLabel"))
    End Sub

    <Fact>
    Public Sub StatusResetsOnTheSixthTimerTick()
        Open(AddList("Timer", DBNull.Value))
        Post("LogonButton", "")
        ' The status survives five Timer1 postbacks and resets on the sixth.
        For tick As Integer = 1 To 5
            Post("Timer1")
            Assert.Equal("Status: Passcode cannot be blank.", Label("StatusLabel"))
        Next
        Post("Timer1")
        Assert.Equal("Status: Awaiting Login", Label("StatusLabel"))
    End Sub

    <Fact>
    Public Sub GoodPasscodeOpensTheList()
        Serve(8091)
        Dim list As Long = AddList("Logon", DBNull.Value)
        Open(list)
        Assert.Equal("/passwords/shared/viewpasswords.aspx?PasswordListID=" & list, Location(Post("LogonButton", "111111")))
        ' The audit row is written against the list taken from the session.
        Assert.Contains("John Smith (jsmith) successfully authenticated (SafeNet Authentication) to the Password List called 'Logon'.", Audits(list))
    End Sub

    <Fact>
    Public Sub WrongPasscodesEndInTheBruteForcePage()
        Serve(8091)
        Dim list As Long = AddList("Wrong", DBNull.Value)
        Open(list)
        Post("LogonButton", "999999")
        Assert.Equal("Status: Authentication Failed. Check UserName and Passcode.", Label("StatusLabel"))
        Assert.Contains("failed to authenticate (SafeNet Authentication) to the Password List called 'Wrong'. Error = 'Check UserName and Passcode'.", Audits(list))
        Post("LogonButton", "999999")
        ' The third wrong passcode redirects, and even a fresh GET then redirects. The lockout is
        ' held in the session.
        Assert.Equal("/passwords/auth/bruteforce.aspx", Location(Post("LogonButton", "999999")))
        Assert.Equal("/passwords/auth/bruteforce.aspx", Location(Open(list)))
    End Sub

    <Fact>
    Public Sub FailsOverToTheSecondServer()
        Dim list As Long = AddList("Failover", DBNull.Value)
        Open(list)
        ' No server is listening yet, so the page reports the service as unavailable.
        Post("LogonButton", "111111")
        Assert.Equal("Status: SafeNet Server Unavailable", Label("StatusLabel"))
        Assert.Contains("Error = 'SafeNet Server appears to be Unavailable'.", Audits(list))

        ' Only port 8092 is served, so this success shows the page tries a second service address.
        Serve(8092)
        Assert.Equal("/passwords/shared/viewpasswords.aspx?PasswordListID=" & list, Location(Post("LogonButton", "111111")))
    End Sub

    <Fact>
    Public Sub ServerCodesAreReported()
        Serve(8091)
        Open(AddList("Codes", DBNull.Value))
        Post("LogonButton", "222222", "pinuser")
        Assert.Equal("Status: Authentication Failed. A new PIN needs to be allocated.", Label("StatusLabel"))
        Post("LogonButton", "333333", "challengeuser")
        Assert.Equal("Status: Challenge:4711", Label("StatusLabel"))
        Post("LogonButton", "444444", "erroruser")
        Assert.Equal("Status: Authentication Failed. SafeNet System Error.", Label("StatusLabel"))
        ' The page script must call hideLoadingImage on its own line.
        Assert.Contains(vbLf & "hideLoadingImage();", page)
    End Sub
End Class
