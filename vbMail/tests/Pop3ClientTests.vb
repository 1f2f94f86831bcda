''' <summary>
''' Each public call of Pop3Client against the sample POP3 server that scripts/pop3-server starts
''' on this machine (user mario, three messages).
''' </summary>
Public Class Pop3ClientTests
    Private Const Server As String = "127.0.0.1"

    ''' <summary>
    ''' Connects and logs in as mario, and fails the calling test at once if the login is refused,
    ''' so tests that start from it can assume an authenticated session; the caller must close the
    ''' returned client.
    ''' </summary>
    Private Function loggedIn() As Pop3Client
        Dim objPop As New Pop3Client
        objPop.connect(Server)
        Assert.True(objPop.login("mario", "segreto"))
        Return objPop
    End Function

    <Fact>
    Public Sub ConnectFollowsTheServerAndForgetsAnEarlierConnection()
        Dim objPop As New Pop3Client
        objPop.connect(Server)
        Assert.True(objPop.isConnect)
        ' Port 110 listens on 127.0.0.1 alone, so nothing answers here.
        objPop.connect("127.0.0.2")
        ' A second connect replaces the earlier state: isConnect turns false when the new address
        ' does not answer, and the first live connection is not kept.
        Assert.False(objPop.isConnect)
    End Sub

    <Fact>
    Public Sub LoginRefusesAWrongPassword()
        Dim objPop As New Pop3Client
        objPop.connect(Server)
        Assert.False(objPop.login("mario", "sbagliata"))
        objPop.closeConnection()
    End Sub

    <Fact>
    Public Sub MailboxStatsAndMessageSizeGiveWhatTheServerCounts()
        Dim objPop As Pop3Client = loggedIn()
        objPop.mailboxStats()
        ' The sample server holds three messages with 570 octets in all, and 222 of them belong to
        ' message 2.
        Assert.Equal(3, objPop.intMessageCount)
        Assert.Equal(570, objPop.intMailboxSize)
        Assert.Equal(222, objPop.messageSize(2))
        objPop.closeConnection()
    End Sub

    <Fact>
    Public Sub GetMailHeaderGivesTheHeaderTextAlone()
        Dim objPop As Pop3Client = loggedIn()
        ' Message 2 is the one whose header carries To, From, Cc and Subject, so this call fills
        ' all four fields.
        objPop.getMailHeader(2)
        Assert.Equal("Mario Rossi <mario@example.com>", objPop.strTo)
        Assert.Equal("Anna Bianchi <anna@example.com>", objPop.strFrom)
        Assert.Equal("Luigi Verdi <luigi@example.com>", objPop.strCC)
        Assert.Equal("Riunione di lunedi", objPop.strSubject)
        objPop.closeConnection()
    End Sub

    <Fact>
    Public Sub GetMessageHoldsTheMessageAndItsHeader()
        Dim objPop As Pop3Client = loggedIn()
        objPop.getMessage(1)
        Assert.Contains("ci vediamo domani alle dieci.", objPop.strMessage)
        Assert.Equal("Ciao Mario", objPop.strSubject)
        objPop.closeConnection()
    End Sub

    <Fact>
    Public Sub GetMessageWaitsForTheWholeReplyOfASlowServer()
        ' A server on 127.0.0.3 that sends the RETR reply in two parts, 600 ms apart.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Parse("127.0.0.3"), 110)
        listener.Start()
        ' The fake server reads one line after its greeting, with no login in between, and answers
        ' with the status, the header and a blank line. It pauses, then sends the body and the "."
        ' line. It then reads a second line and answers with a header-only reply, and reads a
        ' third line before the socket closes.
        Dim slowServer As Threading.Tasks.Task = Threading.Tasks.Task.Run(
            Sub()
                Using client As Net.Sockets.TcpClient = listener.AcceptTcpClient()
                    Dim stream As Net.Sockets.NetworkStream = client.GetStream()
                    Dim reader As New IO.StreamReader(stream)
                    ' The byte count passed to Write is reply.Length, which equals the encoded
                    ' length only because every reply here is plain ASCII.
                    Dim send = Sub(reply As String) stream.Write(Text.Encoding.ASCII.GetBytes(reply), 0, reply.Length)
                    send("+OK ready" & vbCrLf)
                    reader.ReadLine()
                    ' This chunk leaves the reply unfinished, so a client that returned after its
                    ' first read would miss the body and the terminating "." line.
                    send("+OK 40 octets" & vbCrLf & "Subject: Ciao" & vbCrLf & vbCrLf)
                    Threading.Thread.Sleep(600)
                    send("ci vediamo domani" & vbCrLf & "." & vbCrLf)
                    reader.ReadLine()
                    send("+OK" & vbCrLf & "Subject: Ciao" & vbCrLf & vbCrLf & "." & vbCrLf)
                    reader.ReadLine()
                End Using
            End Sub)
        Dim objPop As New Pop3Client
        objPop.connect("127.0.0.3")
        objPop.getMessage(1)
        objPop.closeConnection()
        ' Waiting for the server task before Stop lets its Using block finish and brings out any
        ' exception thrown inside it.
        slowServer.Wait()
        listener.Stop()
        Assert.Contains("ci vediamo domani", objPop.strMessage)
        Assert.Equal("Ciao", objPop.strSubject)
    End Sub

    <Fact>
    Public Sub DeleteMessageDropsItFromTheCount()
        Dim objPop As Pop3Client = loggedIn()
        ' POP3 marks the message deleted only for this session, and STAT no longer counts it, so
        ' mailboxStats reports 2.
        Assert.True(objPop.deleteMessage(3))
        objPop.mailboxStats()
        Assert.Equal(2, objPop.intMessageCount)
        ' Closed with no QUIT, so the server keeps the message for the other tests.
        objPop.closeConnection()
    End Sub

    <Fact>
    Public Sub LogOutEndsTheSessionAndConnectOpensANewOne()
        Dim objPop As Pop3Client = loggedIn()
        ' On success, messageString keeps the server's reply to the logout.
        Assert.True(objPop.logOut())
        Assert.StartsWith("+OK", objPop.messageString)
        objPop.closeConnection()
        Assert.False(objPop.isConnect)
        ' Reusing the same object after closeConnection must give a fresh session, which the
        ' second login shows.
        objPop.connect(Server)
        Assert.True(objPop.isConnect)
        Assert.True(objPop.login("mario", "segreto"))
        objPop.closeConnection()
    End Sub
End Class
