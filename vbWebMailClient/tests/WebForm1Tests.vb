''' <summary>
''' Drives Default.aspx through the host that scripts/web-host starts, as a browser does: each
''' post sends back the page's hidden fields and the session cookie. The page talks to the sample
''' POP3 server that scripts/pop3-server starts (user mario, three messages).
''' </summary>
Public Class WebForm1Tests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test starts with an empty cookie jar and
    ''' no page, and its clicks share one ASP.NET session.
    ''' </summary>
    Private Const PageUrl As String = "http://127.0.0.1:8080/Default.aspx"
    ''' <summary>
    ''' The Disconnetti test reads this log of the sample POP3 server to see how the session ended.
    ''' </summary>
    Private Const Pop3Log As String = "/tmp/vbMail-pop3/dovecot.log"
    Private ReadOnly cookies As New CookieContainer
    ''' <summary>
    ''' The last page received: click reads the hidden fields from it, and log and rows parse it.
    ''' </summary>
    Private html As String

    ''' <summary>
    ''' Sends a GET when body is Nothing and a form POST otherwise; either way, the response text
    ''' replaces html.
    ''' </summary>
    Private Sub request(ByVal body As String)
        Dim req As HttpWebRequest = CType(WebRequest.Create(PageUrl), HttpWebRequest)
        req.CookieContainer = cookies
        If body IsNot Nothing Then
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            Using writer As New StreamWriter(req.GetRequestStream())
                writer.Write(body)
            End Using
        End If
        Using response As WebResponse = req.GetResponse(), reader As New StreamReader(response.GetResponseStream())
            html = reader.ReadToEnd()
        End Using
    End Sub

    ''' <summary>Opens the page if it is not open yet, then posts the form as that button.</summary>
    Private Sub click(ByVal button As String, ByVal server As String, ByVal password As String)
        If html Is Nothing Then request(Nothing)
        ' Posting the button's name with a value tells ASP.NET which button was clicked; the text
        ' fields go in without escaping.
        Dim body As String = button & "=1&txtServer=" & server & "&txtUserName=mario&txtPassword=" & password
        ' The pattern takes each input whose name starts with two underscores, such as the view
        ' state, and expects name to come before value in the tag; values are escaped because view
        ' state can hold characters like + / =.
        For Each hidden As Match In Regex.Matches(html, "name=""(__\w+)""[^>]*value=""([^""]*)""")
            body &= "&" & hidden.Groups(1).Value & "=" & Uri.EscapeDataString(hidden.Groups(2).Value)
        Next
        request(body)
    End Sub

    Private Function log() As String
        ' Returns the text of the txtMessages span, or "" when it is missing; HTML entities stay
        ' encoded.
        Return Regex.Match(html, "<span id=""txtMessages""[^>]*>([^<]*)</span>").Groups(1).Value
    End Function

    Private Function rows() As MatchCollection
        ' Each match is one table row with number, subject and size cells; a cell that holds
        ' markup does not match.
        Return Regex.Matches(html, "<td>([^<]*)</td><td>([^<]*)</td><td>([^<]*)</td>")
    End Function

    <Fact>
    Public Sub PageOpensEmpty()
        request(Nothing)
        Assert.Contains("Connetti", html)
        Assert.Equal("", log())
        Assert.Empty(rows())
    End Sub

    <Fact>
    Public Sub ConnettiListsEachMessageWithItsEncodedSubjectAndSize()
        click("Button1", "127.0.0.1", "segreto")
        Assert.Equal("UTENTE CONNESSO" & vbCrLf & "Login effettuato con successo" & vbCrLf, log())
        Assert.Equal(3, rows().Count)
        Assert.Equal("3", rows()(2).Groups(1).Value)
        ' The subject reaches the page HTML-encoded, so the tags show as text and are not
        ' rendered.
        Assert.Equal("&lt;b&gt;Offerta&lt;/b&gt; speciale", rows()(2).Groups(2).Value)
        Assert.Equal("160 byte", rows()(2).Groups(3).Value)
    End Sub

    <Fact>
    Public Sub FailedConnettiClicksAddToTheLog()
        click("Button1", "127.0.0.1", "sbagliata")
        click("Button1", "", "segreto")
        ' Both clicks append to one log, so the log outlives each post within the session.
        Assert.Equal("UTENTE CONNESSO" & vbCrLf & "ERRORE NEL LOGIN" & vbCrLf & "UTENTE NON CONNESSO" & vbCrLf, log())
        Assert.Empty(rows())
    End Sub

    <Fact>
    Public Sub DisconnettiLogsOutTheConnectionThatConnettiOpened()
        click("Button1", "127.0.0.1", "segreto")
        ' Only log lines written after this offset are searched, so sessions from earlier tests
        ' cannot match.
        Dim logStart As Long = New FileInfo(Pop3Log).Length
        click("Button2", "127.0.0.1", "segreto")
        Assert.EndsWith("UTENTE DISCONNESSO" & vbCrLf, log())
        ' The server logs a session that ended with QUIT as "Logged out".
        Dim serverLog As String = ""
        ' The server may write its entry after the page has answered, so the file is read again up
        ' to 20 times, 100 ms apart, about two seconds in all.
        For tries As Integer = 1 To 20
            ' FileShare.ReadWrite lets the file open while the server keeps it open for writing.
            Using file As New FileStream(Pop3Log, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                file.Seek(logStart, SeekOrigin.Begin)
                serverLog = New StreamReader(file).ReadToEnd()
            End Using
            If serverLog.Contains("Disconnected: Logged out") Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Contains("Disconnected: Logged out", serverLog)
        click("Button1", "127.0.0.1", "segreto")
        Assert.EndsWith("UTENTE DISCONNESSO" & vbCrLf & "UTENTE CONNESSO" & vbCrLf & "Login effettuato con successo" & vbCrLf, log())
        Assert.Equal(3, rows().Count)
    End Sub
End Class
