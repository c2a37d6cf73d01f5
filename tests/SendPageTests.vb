Imports System.IO
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports netDumbster.smtp
Imports Xunit

' Starts the site as the README's start command does: fastcgi-mono-server4 behind nginx.
Public Class SiteFixture
    Implements IDisposable

    ''' <summary>
    ''' Every request here goes to this address: both the constructor's readiness polling and the
    ''' form posts in Send.
    ''' </summary>
    Private Const PageUrl As String = "http://127.0.0.1:8080/default.aspx"
    ''' <summary>
    ''' One client serves the fixture's whole lifetime, shared by the polling loop and every Send
    ''' call.
    ''' </summary>
    Public Client As New HttpClient()
    ''' <summary>
    ''' Both processes come from Start, and Dispose kills both.
    ''' </summary>
    Private server As Process
    Private nginx As Process

    Public Sub New()
        Dim root As String = AppContext.BaseDirectory
        ' Walks up from the test binaries' folder, dropping one path segment per pass, until it
        ' reaches the folder holding nginx.conf. That folder becomes the working directory for
        ' both processes.
        While Not File.Exists(Path.Combine(root, "nginx.conf"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        End While
        ' The FastCGI backend serves the src folder at the site root on TCP port 9000.
        server = Start("fastcgi-mono-server4", "/applications=/:src /socket=tcp:127.0.0.1:9000", root)
        ' With -p . nginx takes the working directory as its prefix, so the relative nginx.conf is
        ' read from root.
        nginx = Start("nginx", "-p . -c nginx.conf", root)
        ' The first request compiles the page, so wait until it answers.
        For i As Int32 = 1 To 120
            ' Connection errors while the processes start are swallowed, and a non-success status
            ' also counts as not ready. With 120 tries one second apart, the site gets about two
            ' minutes.
            Try
                If Client.GetAsync(PageUrl).Result.IsSuccessStatusCode Then Return
            Catch ex As Exception
            End Try
            Threading.Thread.Sleep(1000)
        Next
        Throw New TimeoutException("The site did not answer.")
    End Sub

    Private Shared Function Start(ByVal fileName As String, ByVal arguments As String, ByVal root As String) As Process
        Dim info As New ProcessStartInfo(fileName, arguments)
        info.WorkingDirectory = root
        ' With shell execution off, the program starts directly and WorkingDirectory applies.
        info.UseShellExecute = False
        Return Process.Start(info)
    End Function

    ' Posts the send form as a browser does, with the fields of a fresh page, and returns the
    ' texts of labelStatus and validator1.
    Public Function Send(ByVal port As String) As String()
        Dim page As String = Client.GetStringAsync(PageUrl).Result
        Dim fields As New Dictionary(Of String, String)
        ' Copies each field whose name starts with two underscores. The pattern needs the
        ' attributes in name, id, value order.
        For Each m As Match In Regex.Matches(page, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            fields(m.Groups(1).Value) = m.Groups(2).Value
        Next
        fields("textSmtpServer") = "127.0.0.1"
        fields("textSmtpPort") = port
        fields("textFrom") = "from@example.org"
        fields("textTo") = "to@example.org"
        fields("textSubject") = "Hello"
        fields("textMessage") = "A short message."
        ' Posting the button's name and value makes the server treat the request as a click of
        ' that button.
        fields("buttonSend") = "Send"
        Dim answer As String = Client.PostAsync(PageUrl, _
            New FormUrlEncodedContent(fields)).Result.Content.ReadAsStringAsync().Result
        ' A span that is missing gives an empty string, because a failed Match has an empty group.
        Return New String() { _
            Regex.Match(answer, "<span id=""labelStatus"">(.*?)</span>").Groups(1).Value, _
            Regex.Match(answer, "<span id=""validator1""[^>]*>(.*?)</span>").Groups(1).Value}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        nginx.Kill()
        server.Kill()
    End Sub

End Class

''' <summary>
''' xUnit creates one SiteFixture for all tests in this class, so the site starts only once.
''' </summary>
Public Class SendPageTests
    Implements IClassFixture(Of SiteFixture)

    Private site As SiteFixture

    Public Sub New(ByVal site As SiteFixture)
        Me.site = site
    End Sub

    <Fact>
    Public Sub SendWithGoodSettingsArrives()
        ' Using stops the listener afterwards, which frees port 2526.
        Using smtp As SimpleSmtpServer = SimpleSmtpServer.Start(2526)
            Dim texts As String() = site.Send("2526")

            Assert.Equal("Sent successfully.", texts(0))
            Assert.Equal("", texts(1))
            ' Assert.Single checks that exactly one message arrived and returns it.
            Dim mail As SmtpMessage = Assert.Single(smtp.ReceivedEmail)
            Assert.Equal("from@example.org", mail.FromAddress.Address)
            Assert.Equal("to@example.org", Assert.Single(mail.ToAddresses).Address)
            Assert.Equal("Hello", mail.Headers("Subject"))
            Assert.Equal("A short message.", mail.MessageParts(0).BodyData.Trim())
        End Using
    End Sub

    <Fact>
    Public Sub FailuresAreShown()
        ' Nothing listens on this port: the component's code and reason go to labelStatus.
        Dim texts As String() = site.Send("2527")
        ' Requires a positive code followed by a period, a space and some reason text.
        Assert.Matches("^Error [1-9]\d*\. \S", texts(0))
        Assert.Equal("", texts(1))

        ' A port that isn't a number: the parse error goes through validator1 alone.
        Dim parseError As String = ""
        ' The expected text comes from Int32.Parse on the same input, so the test doesn't depend
        ' on the message's wording or culture.
        Try
            Int32.Parse("25x")
        Catch ex As FormatException
            parseError = ex.Message
        End Try
        texts = site.Send("25x")
        Assert.Equal("", texts(0))
        Assert.Equal(parseError, texts(1))
    End Sub

End Class
