''' <summary>
''' Runs POP3ClientTests, which exercise POP3Client against the shared Dovecot fixture, one server
''' for the whole class. Each test seeds and logs in with its own user name, so the mailboxes stay
''' apart even though they share a server. Most tests go through Mailbox, which seeds the same two
''' messages and returns a client in the Transaction state. The serial tests instead call Connect
''' directly and read the VB error number it raises.
''' </summary>
Public Class POP3ClientTests
    Implements IClassFixture(Of Dovecot)

    ''' <summary>
    ''' The line beginning with "." is dot-stuffed by the server on RETR, so equality with First
    ''' shows that Retr removes the extra dot. The text is ASCII with CRLF line ends, so Length
    ''' equals the octet sizes the server reports.
    ''' </summary>
    Private Const First As String = "From: ann@example.com" & vbCrLf & "Subject: one" & vbCrLf & vbCrLf & "first body" & vbCrLf & ".dotted" & vbCrLf
    Private Const Second As String = "From: bob@example.com" & vbCrLf & "Subject: two" & vbCrLf & vbCrLf & "second body" & vbCrLf
    Private ReadOnly m_Server As Dovecot

    Public Sub New(ByVal server As Dovecot)
        m_Server = server
    End Sub

    Private Function Mailbox(ByVal user As String) As POP3Client
        m_Server.Seed(user, First, Second)
        Return m_Server.Login(user)
    End Function

    ''' <summary>
    ''' Returns Err.Number from the error that Connect raises, or 0 when Connect succeeds.
    ''' </summary>
    Private Shared Function ErrorNumber(ByVal serial As String) As Integer
        Try
            Dim client As New POP3Client With {.Host = "127.0.0.1", .Serial = serial}
            client.Connect()
        Catch
            Return Err.Number
        End Try
        Return 0
    End Function

    <Fact>
    Public Sub SerialCheckRefusesMissingUndatedAndExpiredSerials()
        ' A missing serial gives 4431 and an all-"z" serial gives 4432, so the two refusals carry
        ' different numbers.
        Assert.Equal(4431, ErrorNumber(Nothing))
        Assert.Equal(4432, ErrorNumber(New String("z"c, 28)))
        ' day A (1), month A (1), year W x L (2 0 10): 1/1/2010
        Dim expired As Char() = New String("q"c, 28).ToCharArray()
        expired(21) = "A"c : expired(11) = "A"c : expired(14) = "W"c : expired(3) = "x"c : expired(7) = "L"c
        Assert.Equal(444, ErrorNumber(New String(expired)))
    End Sub

    <Fact>
    Public Sub LogInSetsTransactionOnlyWithTheRightPassword()
        Assert.Equal(POP3ServerState.Transaction, m_Server.Login("login").ServerState)
        ' A wrong password leaves the client in Authorization without throwing.
        Assert.Equal(POP3ServerState.Authorization, m_Server.Login("login", "wrong").ServerState)
    End Sub

    <Fact>
    Public Sub StatReadsCountAndSize()
        Dim client As POP3Client = Mailbox("stat")
        client.Stat()
        Assert.Equal(2, client.MessageCount)
        Assert.Equal(First.Length + Second.Length, client.MailboxSize)
    End Sub

    <Fact>
    Public Sub ListGivesEveryMessageOrOne()
        Dim client As POP3Client = Mailbox("list")
        ' The no-argument List joins the status line and one "number size" line per message.
        Assert.Equal("+OK 2 messages:" & vbCrLf & "1 " & First.Length & vbCrLf & "2 " & Second.Length & vbCrLf, client.List())
        Assert.Equal("+OK 2 " & Second.Length & vbCrLf, client.List(2))
    End Sub

    <Fact>
    Public Sub RetrGivesTheMessageUnstuffedUpToTheDemoCap()
        Dim client As POP3Client = Mailbox("retr")
        Assert.Equal(First, client.Retr(1))
        ' Only two messages exist, yet the error is the demo cap rather than a server error, so
        ' number 6 is refused before anything is sent.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() client.Retr(6))
        Assert.Equal("Message cannot be retrieved in demo version.", ex.Message)
    End Sub

    <Fact>
    Public Sub TopGivesHeadersOnly()
        Dim top As String = Mailbox("top").Top(1)
        Assert.StartsWith("From: ann@example.com" & vbCrLf & "Subject: one" & vbCrLf, top)
        Assert.DoesNotContain("body", top)
    End Sub

    <Fact>
    Public Sub UidlGivesUniqueIds()
        Dim client As POP3Client = Mailbox("uidl")
        Dim all() As String = client.Uidl().Split(vbCrLf)
        ' The split yields the status line, two id lines and an empty string after the final CRLF,
        ' which makes four.
        Assert.Equal(4, all.Length)
        Assert.Equal("+OK " & all(1), client.Uidl(1).TrimEnd())
    End Sub

    <Fact>
    Public Sub DeleteMarksRsetUnmarksQuitRemoves()
        Dim client As POP3Client = Mailbox("delete")
        ' Rset undoes the mark on message 1, so only message 2 is deleted when Quit commits. After
        ' logging in again, the one message left is First.
        client.Delete(1)
        client.Rset()
        client.Delete(2)
        client.Quit()
        client.Disconnect()
        client = m_Server.Login("delete")
        client.Stat()
        Assert.Equal(1, client.MessageCount)
        Assert.Equal(First, client.Retr(1))
    End Sub

    <Fact>
    Public Sub ExecAnswersUntilDisconnect()
        Dim client As POP3Client = Mailbox("exec")
        client.Noop()
        Assert.Equal("+OK 2 " & (First.Length + Second.Length) & vbCrLf, client.Exec("STAT"))
        ' With True, Exec reads a multi-line reply. TOP with 0 lines returns only headers, ending
        ' at the blank separator line.
        Assert.EndsWith("Subject: two" & vbCrLf & vbCrLf, client.Exec("TOP 2 0", True))
        Assert.Equal("+OK" & vbCrLf, client.Exec("NOOP"))
        client.Disconnect()
        Assert.Equal(POP3ServerState.Disconnected, client.ServerState)
        ' After Disconnect, Exec returns Nothing instead of throwing.
        Assert.Null(client.Exec("NOOP"))
    End Sub
End Class
