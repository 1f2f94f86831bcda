Option Strict On

Imports System.Threading
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

''' <summary>
''' A client for the POP3 mail protocol that talks to a server on port 110 and keeps each reply's
''' results in fields exposed through read-only properties. Call connect first, because every
''' command method does nothing until its greeting check sets blnConnect. Then call login before the
''' mailbox commands. Each command goes through executeCommand, which writes one line and reads the
''' reply with getServerData, and chekMessage judges success by a leading "+OK". getMessage and
''' getMailHeader parse headers into the To, From, CC and Subject fields, and mailboxStats fills the
''' count and size fields.
''' </summary>
Public Class Pop3Client
    Private sckStreamSocket As NetworkStream
    Private sckTcpClient As New TcpClient
    Private blnConnect As Boolean = False

    Private _intMessageCount As Integer
    Private _intMailboxSize As Integer
    Private _strMessage As String

    ''' <summary>
    ''' Holds the raw reply to the last login, logOut or deleteMessage command, exposed as
    ''' messageString.
    ''' </summary>
    Private cmdString As String
    'Header
    Private _strTo As String
    Private _strFrom As String
    Private _strCC As String
    Private _strSubject As String

    Public ReadOnly Property strTo() As String
        Get
            Return _strTo
        End Get
    End Property

    Public ReadOnly Property strFrom() As String
        Get
            Return _strFrom
        End Get
    End Property
    Public ReadOnly Property strCC() As String
        Get
            Return _strCC
        End Get
    End Property

    Public ReadOnly Property strSubject() As String
        Get
            Return _strSubject
        End Get
    End Property
    Public ReadOnly Property strMessage() As String
        Get
            Return _strMessage
        End Get
    End Property
    Public ReadOnly Property intMessageCount() As Integer
        Get
            Return _intMessageCount
        End Get
    End Property
    Public ReadOnly Property intMailboxSize() As Integer
        Get
            Return _intMailboxSize
        End Get
    End Property
    Public ReadOnly Property messageString() As String
        Get
            Return cmdString
        End Get
    End Property

    Public ReadOnly Property isConnect() As Boolean
        Get
            Return blnConnect
        End Get
    End Property

    'Umruhmt überschriebenes Socket Objekt schonmal ein wenig!

    Public Sub closeConnection()
        ' The stream and client are closed only while flagged connected, so a failed connect,
        ' which already closed its client, is not closed twice here.
        If blnConnect Then
            sckTcpClient.Close()
            sckStreamSocket.Close()
            blnConnect = False
        End If
    End Sub
    Public Sub connect(ByVal Server As String)
        ' A fresh TcpClient is created each time because a closed one cannot be reused.
        closeConnection()
        sckTcpClient = New TcpClient
        Try
            sckTcpClient.Connect(Server, 110)
            sckStreamSocket = sckTcpClient.GetStream()
            ' The connection counts as established only if the server's greeting begins with
            ' "+OK"; any exception skips this and leaves blnConnect False.
            If chekMessage(Me.getServerData) Then blnConnect = True
        Catch
        End Try
        If Not blnConnect Then sckTcpClient.Close()
    End Sub

    Private Function getServerData(Optional ByVal blnMultiLine As Boolean = False) As String
        ' Because VB array bounds are inclusive, the buffer holds ReceiveBufferSize + 1 bytes.
        Dim inStream(CInt(sckTcpClient.ReceiveBufferSize)) As [Byte]
        Dim GetData As String = ""
        Dim intRead As Integer
        Do
            intRead = sckStreamSocket.Read(inStream, 0, inStream.Length)
            GetData &= System.Text.ASCIIEncoding.ASCII.GetString(inStream, 0, intRead)
            Array.Clear(inStream, 0, inStream.Length)
            ' The pause gives the server time to send more, so DataAvailable in the loop test can
            ' see it.
            System.Threading.Thread.Sleep(250)
        Loop While intRead > 0 AndAlso (sckStreamSocket.DataAvailable OrElse Not GetData.EndsWith(If(blnMultiLine AndAlso chekMessage(GetData), vbCrLf & "." & vbCrLf, vbCrLf)))
        Return GetData
    End Function

    Private Function executeCommand(ByVal Cmd As String) As String
        Dim outStream As [Byte]() = System.Text.ASCIIEncoding.ASCII.GetBytes(Cmd & vbCrLf)
        'Eine CMD an den Mailserver senden
        sckStreamSocket.Write(outStream, 0, outStream.Length)
        ' Only RETR and TOP replies are read as multi-line, so every other command stops at its
        ' first CRLF.
        Return Me.getServerData(Cmd.StartsWith("RETR") OrElse Cmd.StartsWith("TOP"))
    End Function

    Private Function chekMessage(ByVal strMessage As String) As Boolean
        ' Left$ returns the whole string when it is shorter than three characters, so a short
        ' reply simply fails the comparison.
        If StrComp(Left$(strMessage, 3), "+OK") = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function logOut() As Boolean
        If blnConnect Then
            cmdString = executeCommand("QUIT")
            If chekMessage(cmdString) Then
                Return True
            Else
                Return False
            End If
        Else
        End If
    End Function

    Public Function deleteMessage(ByVal intMessageNum As Integer) As Boolean
        If blnConnect Then
            cmdString = executeCommand("DELE " & intMessageNum.ToString)
            If chekMessage(cmdString) Then
                Return True
            Else
                Return False
            End If
        Else
        End If
    End Function

    Public Sub getMessage(ByVal intMessageNum As Integer)
        _strMessage = ""
        If blnConnect Then
            _strMessage = executeCommand("RETR " & intMessageNum.ToString)
            'Überprüfen ob ok
            If chekMessage(_strMessage) Then
                'Header holen
                Dim strTemp As String
                ' TOP n 0 asks for the headers only. Its reply text is removed from the RETR reply
                ' below only where it appears there character for character.
                strTemp = Me.executeCommand("TOP " & intMessageNum.ToString & " 0")
                Call getHeader(strTemp)
                _strMessage = _strMessage.Replace(strTemp, "")
            End If
        End If
    End Sub

    Public Sub getMailHeader(ByVal intMessageNum As Integer)
        If blnConnect Then
            Dim strTemp As String = executeCommand("TOP " & intMessageNum.ToString & " 0")
            If Me.chekMessage(strTemp) Then
                Me.getHeader(strTemp)
            End If
        End If
    End Sub

    Private Sub getHeader(ByVal strHeader As String)
        ' Each pattern needs a preceding LF, so a header on the very first line is not matched.
        ' The capture runs to the next LF, and Trim drops the CR and spaces. Only the first match
        ' is kept, and a missing header yields an empty string.
        _strTo = Regex.Match(strHeader, "\nTo:(?<to>[^\n]+)\n", RegexOptions.IgnoreCase).Groups("to").Value.Trim()
        _strFrom = Regex.Match(strHeader, "\nFrom:(?<from>[^\n]+)\n", RegexOptions.IgnoreCase).Groups("from").Value.Trim()
        _strCC = Regex.Match(strHeader, "\nCC:(?<cc>[^\n]+)\n", RegexOptions.IgnoreCase).Groups("cc").Value.Trim()
        _strSubject = Regex.Match(strHeader, "\nSubject:(?<subject>[^\n]+)\n", RegexOptions.IgnoreCase).Groups("subject").Value.Trim()
    End Sub

    Public Sub mailboxStats()
        Dim strArr As String()
        If blnConnect Then
            Dim strTemp As String = executeCommand("STAT")
            ' A reply such as "+OK 2 320" splits on spaces into "+OK", "2" and "320", with the
            ' reply's trailing CRLF left on the last part.
            strArr = strTemp.Split(" ".ToCharArray)
            'Chekmessage
            If chekMessage(strArr(0)) Then
                _intMessageCount = CInt(strArr(1))
                _intMailboxSize = CInt(strArr(2))
            End If
        End If
    End Sub
    Public Function messageSize(ByVal intMessageNum As Integer) As Integer
        Dim strArr As String()
        If blnConnect Then
            ' The reply "+OK n size" puts the octet size in the third part after splitting on
            ' spaces.
            Dim strTemp As String = executeCommand("LIST " + (intMessageNum).ToString())
            strArr = strTemp.Split(" ".ToCharArray)
            If chekMessage(strArr(0)) Then
                Return CInt(strArr(2))
            End If
        Else
            Return -1
        End If
    End Function
    Public Function login(ByVal userName As String, ByVal passWord As String) As Boolean
        If blnConnect Then
            cmdString = executeCommand("USER " & userName)
            If chekMessage(cmdString) Then
                ' PASS is sent only after USER is accepted, and cmdString keeps whichever reply
                ' came last.
                cmdString = executeCommand("PASS " & passWord)
                If chekMessage(cmdString) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
End Class
