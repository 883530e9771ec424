' Starts the real Dovecot POP3 server on 127.0.0.1 at a free port, in a temporary folder, and stops it at the end.
Public Class Dovecot
    Implements IDisposable

    ''' <summary>
    ''' Chosen once in the constructor, then written into the config and used by Login.
    ''' </summary>
    Public ReadOnly Port As Integer
    Private ReadOnly m_Base As String = Path.Combine(Path.GetTempPath(), "readypop3-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_Process As Process

    Public Sub New()
        ' Binding port 0 has the OS pick a free port, and stopping the listener frees it so
        ' Dovecot can bind it.
        Dim listener As New TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Directory.CreateDirectory(Path.Combine(m_Base, "home"))
        ' The home folder is world-writable so the static userdb uid can create and change mail
        ' under it.
        File.SetUnixFileMode(m_Base, CType(&O755, UnixFileMode))
        File.SetUnixFileMode(Path.Combine(m_Base, "home"), CType(&O777, UnixFileMode))
        ' BASE and PORT are replaced after joining. The static passdb accepts "secret" for any
        ' user, and each user's Maildir lives under BASE/home/%u.
        File.WriteAllText(Path.Combine(m_Base, "dovecot.conf"), String.Join(vbLf,
            "base_dir = BASE/run", "log_path = BASE/log", "protocols = pop3", "listen = 127.0.0.1", "ssl = no",
            "disable_plaintext_auth = no", "first_valid_uid = 1", "mail_location = maildir:~/Maildir",
            "passdb {", "  driver = static", "  args = password=secret", "}",
            "userdb {", "  driver = static", "  args = uid=dovecot gid=dovecot home=BASE/home/%u", "}",
            "service pop3-login {", "  inet_listener pop3 {", "    port = PORT", "  }", "}", "").Replace("BASE", m_Base).Replace("PORT", Port))
        ' -F keeps Dovecot in the foreground, so m_Process is the server itself and Kill stops it.
        m_Process = Process.Start("dovecot", "-F -c " & Path.Combine(m_Base, "dovecot.conf"))
        ' Tries to connect up to 100 times, 100 ms apart, which is about 10 seconds. If it never
        ' succeeds, it throws with Dovecot's log.
        For i As Integer = 1 To 100
            Try
                Using New TcpClient("127.0.0.1", Port)
                End Using
                Return
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Throw New Exception("Dovecot did not start: " & File.ReadAllText(Path.Combine(m_Base, "log")))
    End Sub

    ' Gives the user a mailbox holding these messages, in order.
    Public Sub Seed(ByVal user As String, ByVal ParamArray messages() As String)
        Dim folder As String = Path.Combine(m_Base, "home", user, "Maildir")
        Directory.CreateDirectory(Path.Combine(folder, "new"))
        For Each dir As String In {Path.Combine(m_Base, "home", user), folder, Path.Combine(folder, "new")}
            File.SetUnixFileMode(dir, CType(&O777, UnixFileMode))
        Next
        For i As Integer = 0 To messages.Length - 1
            ' Names 1000, 1001 and so on have the same width for up to 9000 messages, so they sort
            ' in the order given as text as well as by number.
            Dim name As String = Path.Combine(folder, "new", (1000 + i) & ".msg")
            File.WriteAllText(name, messages(i))
            ' Mode 666 lets the server's uid read the files and move them out of new.
            File.SetUnixFileMode(name, CType(&O666, UnixFileMode))
        Next
    End Sub

    ' Logs in as Connect does after its serial check.
    Public Function Login(ByVal user As String, Optional ByVal password As String = "secret") As POP3Client
        Dim client As New POP3Client With {.Host = "127.0.0.1", .Port = Port, .Username = user, .Password = password}
        Dim server As New TcpClient(client.Host, client.Port)
        Dim reader As New StreamReader(server.GetStream())
        ' Reflection fills the private connection fields and the state that Connect would set, so
        ' no serial is needed.
        SetField(client, "m_Server", server)
        SetField(client, "m_NetworkStream", server.GetStream())
        SetField(client, "m_StreamReader", reader)
        SetField(client, "m_POP3ServerState", POP3ServerState.Authorization)
        ' Consumes the greeting so that User reads its own reply from the shared reader.
        reader.ReadLine()
        client.User()
        client.Pass()
        Return client
    End Function

    Private Shared Sub SetField(ByVal client As POP3Client, ByVal name As String, ByVal value As Object)
        ' GetField returns Nothing for an unknown name, so a renamed field surfaces here as a
        ' NullReferenceException.
        GetType(POP3Client).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(client, value)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill(True) also ends Dovecot's child processes, and waiting lets them release files
        ' before the folder is deleted.
        m_Process.Kill(True)
        m_Process.WaitForExit()
        Directory.Delete(m_Base, True)
    End Sub
End Class
