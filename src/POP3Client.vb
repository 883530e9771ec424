Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Wraps one TCP connection to a POP3 mail server, sending text commands and reading their replies
''' line by line. Connect first runs CheckSerial on the Serial property, opens the socket and waits
''' for a non-blank greeting line, then sends USER and PASS in that order. Every later command goes
''' through Exec, which writes one command line and collects either a single reply line or a
''' dot-terminated multi-line block. The shared state field gates Exec: while it is Disconnected,
''' Exec returns Nothing, and any read or write failure sets it back to Disconnected. Stat fills the
''' count and size fields, and Retr refuses message numbers above five.
''' </summary>
Public Class POP3Client

    Private m_Host As String
    Private m_Server As TcpClient
    ''' <summary>
    ''' Starts as Disconnected, so Exec sends nothing until Connect has moved the state to
    ''' Authorization.
    ''' </summary>
    Private m_POP3ServerState As POP3ServerState = POP3ServerState.Disconnected
    Private m_Username As String
    Private m_Password As String
    Private m_Port As Integer = 110 'the default POP3 port
    ''' <summary>
    ''' Exec writes commands straight to this stream and reads replies through the reader below,
    ''' which wraps the same stream.
    ''' </summary>
    Private m_NetworkStream As NetworkStream
    Private m_StreamReader As StreamReader
    ''' <summary>
    ''' This field and the mailbox size below are filled only by Stat and stay zero until it
    ''' succeeds.
    ''' </summary>
    Private m_MessageCount As Integer
    Private m_MailboxSize As Integer
    Private m_InstallDate As String
    Private m_Serial As String
    Private m_SerDate As String


    Public Property Host() As String
        Get
            Return Me.m_Host
        End Get
        Set(ByVal Value As String)
            Me.m_Host = Value
        End Set
    End Property

    Public Property Username() As String
        Get
            Return Me.m_Username
        End Get
        Set(ByVal Value As String)
            Me.m_Username = Value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return Me.m_Password
        End Get
        Set(ByVal Value As String)
            Me.m_Password = Value
        End Set
    End Property

    Public ReadOnly Property ServerState() As POP3ServerState
        Get
            Try
                ' GetStream throws when the client is not connected, or when m_Server is Nothing;
                ' the bare Catch handles both cases. Reading this property can therefore downgrade
                ' the state to Disconnected, but it never restores it.
                m_Server.GetStream()
            Catch
                m_POP3ServerState = POP3ServerState.Disconnected
            End Try
            Return Me.m_POP3ServerState
        End Get
    End Property

    Private Property Server() As TcpClient
        Get
            Return Me.m_Server
        End Get
        Set(ByVal Value As TcpClient)
            Me.m_Server = Value
        End Set
    End Property

    Public Property Port() As Integer
        Get
            Return Me.m_Port
        End Get
        Set(ByVal Value As Integer)
            Me.m_Port = Value
        End Set
    End Property

    Public ReadOnly Property MailboxSize() As Integer
        Get
            Return Me.m_MailboxSize
        End Get
    End Property

    Public ReadOnly Property MessageCount() As Integer
        Get
            Return Me.m_MessageCount
        End Get
    End Property
    ' Add serial number
    Public Property Serial() As String
        Get
            Return (Me.m_Serial)
        End Get
        Set(ByVal Value As String)
            Me.m_Serial = Value
        End Set
    End Property
    'check the serial for date
    Public ReadOnly Property SerDate() As String
        Get
            ' CheckSerial returns a Boolean inside an Object, so this stores its text form, such
            ' as "True", rather than a date. Like Connect, it raises an error if the serial is
            ' malformed.
            Me.m_SerDate = CheckSerial(m_Serial)
            Return (Me.m_SerDate)
        End Get
    End Property

    Public Sub Connect()
        'First test the serial
        If (Not CheckSerial(m_Serial)) Then
            'The demo has expired inform the developer
            Err.Raise(444, , "Demo version has expired")

        End If
        ' The TcpClient constructor connects synchronously and sits outside the Try, so an
        ' unreachable host or port throws to the caller.
        m_Server = New TcpClient(m_Host, m_Port)
        ' Set before the greeting is read so that the USER and PASS commands below pass Exec's
        ' Disconnected check.
        m_POP3ServerState = POP3ServerState.Authorization
        Try
            m_NetworkStream = m_Server.GetStream()
            m_StreamReader = New StreamReader(m_NetworkStream)
            Dim dat As String = ""
            ' Skips blank lines until the greeting arrives. If ReadLine returns Nothing at end of
            ' stream, dat.Length throws, and the Catch marks the connection Disconnected.
            Do
                dat = m_StreamReader.ReadLine()
                Threading.Thread.Sleep(0)
            Loop While dat.Length = 0
        Catch
            m_POP3ServerState = POP3ServerState.Disconnected
        End Try
        ' The greeting text is never examined; the login commands follow it directly.
        Me.User()
        Me.Pass()
    End Sub

    Public Sub Disconnect()
        ' Closes the socket without sending QUIT, and does nothing if Connect was never called.
        If Not m_Server Is Nothing Then
            Me.m_Server.Close()
            Me.m_POP3ServerState = POP3ServerState.Disconnected
        End If
    End Sub

    Private Function RemoveStatusLine(ByVal dat As String) As String
        If Not dat Is Nothing Then
            If dat.StartsWith("+") Then
                ' For example, "+OK 120 octets" & vbCrLf & "From: a" & vbCrLf becomes "From: a" &
                ' vbCrLf. The +2 skips the CR LF pair. If there is no CR LF, IndexOf gives -1 and
                ' only the leading "+" is dropped.
                Return dat.Substring(dat.IndexOf(vbCrLf) + 2)
            Else
                ' Error replies starting with "-" are returned whole, so callers of Retr and Top
                ' see the server's error text.
                Return dat
            End If
        End If
        Return Nothing
    End Function

    Public Function Exec(ByVal cmd As String, Optional ByVal Multiline As Boolean = False) As String
        If m_POP3ServerState = POP3ServerState.Disconnected Then
            Return Nothing
        End If

        ' Each POP3 command is a single line ending in CR LF. ASCII encoding turns any non-ASCII
        ' character into "?".
        cmd = cmd & vbCrLf
        Dim sb As New StringBuilder
        Dim dat As String
        Dim bytes() As Byte = Encoding.ASCII.GetBytes(cmd)
        Dim firstLine As Boolean = True

        Try
            m_NetworkStream.Write(bytes, 0, bytes.Length)

            ' When Multiline is False the loop runs once, so exactly one reply line is read.
            Do
                Threading.Thread.Sleep(0)
                ' If the stream ends, dat is Nothing and the StartsWith call below throws into the
                ' Catch.
                dat = m_StreamReader.ReadLine

                'If we start with a - then this is a single line response
                If firstLine And dat.StartsWith("-") Then Multiline = False
                firstLine = False

                If Multiline Then
                    ' A line holding only "." ends the block and is not appended; the status line
                    ' before it is appended.
                    If String.Compare(dat, ".") = 0 Then
                        Multiline = False
                    ElseIf dat.StartsWith(".") Then
                        ' Undoes dot-stuffing: a data line sent as "..x" is stored as ".x".
                        sb.Append(dat.Substring(1, dat.Length - 1) & vbCrLf)
                    Else
                        sb.Append(dat & vbCrLf)
                    End If
                Else
                    sb.Append(dat & vbCrLf)
                End If
            Loop While Multiline
        Catch
            ' Whatever was read before the failure is still returned, and later Exec calls return
            ' Nothing.
            m_POP3ServerState = POP3ServerState.Disconnected
        End Try
        Return sb.ToString()
    End Function

    Public Sub User()
        Exec("USER " & Me.m_Username)
    End Sub

    Public Sub Pass()
        Dim dat As String = Exec("PASS " & Me.m_Password)
        ' Only a "+" reply moves the state to Transaction. A rejected password leaves it at
        ' Authorization.
        If dat.StartsWith("+") Then m_POP3ServerState = POP3ServerState.Transaction
    End Sub

    Public Function List(Optional ByVal messageNumber As Integer = 0) As String
        ' Zero asks for the whole listing as a multi-line block. Any other number gets the
        ' single-line reply for that message.
        If messageNumber = 0 Then
            Return Exec("LIST", True)
        Else
            Return Exec("LIST " & messageNumber)
        End If
    End Function

    Public Function Retr(ByVal messageNumber As Integer) As String
        ' Numbers above five raise error 1 before any command is sent.
        If messageNumber > 5 Then
            Err.Raise(1, , "Message cannot be retrieved in demo version.")
        End If
        Return RemoveStatusLine(Exec("RETR " & messageNumber, True))
    End Function

    Public Sub Stat()
        Dim dat As String = Exec("STAT")
        ' For example, "+OK 2 320" & vbCrLf splits into three parts. Convert.ToInt32 allows
        ' trailing white space, so the CR LF on "320" parses, giving a count of 2 and a size of
        ' 320.
        Dim data() As String = dat.Split(" ")
        ' Any other shape, such as an error reply, leaves both fields unchanged. A parse failure
        ' is swallowed, possibly after the count has already been updated.
        If data.Length = 3 Then
            Try
                m_MessageCount = Convert.ToInt32(data(1))
                m_MailboxSize = Convert.ToInt32(data(2))
            Catch
            End Try
        End If
    End Sub

    Public Sub Delete(ByVal messageNumber As Integer)
        Exec("DELE " & messageNumber)
    End Sub

    Public Sub Noop()
        Exec("NOOP")
    End Sub

    Public Sub Rset()
        Exec("RSET")
    End Sub

    Public Sub Quit()
        Exec("QUIT")
        ' The state goes back to Authorization, not Disconnected, and the socket stays open until
        ' Disconnect is called.
        m_POP3ServerState = POP3ServerState.Authorization
    End Sub

    Public Function Top(ByVal messageNumber As Integer) As String
        ' The trailing 0 asks for the headers with no body lines. The CR LF appended here adds a
        ' blank line after the headers.
        Return RemoveStatusLine(Exec("TOP " & messageNumber & " 0", True) & vbCrLf)
    End Function

    Public Function Uidl(Optional ByVal messageNumber As Integer = 0) As String
        ' As in List, zero requests the full multi-line listing and other numbers request one
        ' message's line.
        If messageNumber = 0 Then
            Return Exec("UIDL", True)
        Else
            Return Exec("UIDL " & messageNumber)
        End If
    End Function

    ''' <summary>
    ''' Builds three text parts from fixed character positions in the serial, joins them as
    ''' "p1/p2/p3" and parses the result as a date. It returns True only while the current time is
    ''' earlier than five days after that date. Invalid input raises error 4431 or 4432.
    ''' </summary>
    Private Function CheckSerial(ByVal vSerial As String)

        Dim SerDate
        Dim Z
        Dim A As String
        Dim B
        Dim SerMon
        Dim ReturnValue
        Dim SerCode
        Dim SerialCode
        Dim Expired
        ' check serial length
        If Len(vSerial) <> 28 Then
            ' create the error
            Err.Raise(4431, , "Invalid Serial Number")

            Exit Function
        Else : Expired = Mid(vSerial, 15, 1) & Mid(vSerial, 4, 1) & Mid(vSerial, 8, 1)

        End If
        For Z = 1 To Len(Expired)
            A = Mid(Expired, Z, 1)
            ' Each character is looked up in the table and its text is appended. Characters not
            ' listed, like "q", add nothing, so the part can be shorter than three codes.
            Select Case A
            Case "A"
                SerialCode = SerialCode & "1"
            Case "W"
                SerialCode = SerialCode & "2"
            Case "y"
                SerialCode = SerialCode & "3"
            Case "C"
                SerialCode = SerialCode & "4"
            Case "F"
                SerialCode = SerialCode & "5"
            Case "U"
                SerialCode = SerialCode & "6"
            Case "f"
                SerialCode = SerialCode & "7"
            Case "b"
                SerialCode = SerialCode & "8"
            Case "X"
                SerialCode = SerialCode & "9"
            Case "L"
                SerialCode = SerialCode & "10"
            Case "d"
                SerialCode = SerialCode & "11"
            Case "l"
                SerialCode = SerialCode & "12"
            Case "h"
                SerialCode = SerialCode & "13"
            Case "O"
                SerialCode = SerialCode & "14"
            Case "w"
                SerialCode = SerialCode & "15"
            Case "J"
                SerialCode = SerialCode & "16"
            Case "n"
                SerialCode = SerialCode & "17"
            Case "Q"
                SerialCode = SerialCode & "18"
            Case "H"
                SerialCode = SerialCode & "19"
            Case "R"
                SerialCode = SerialCode & "20"
            Case "u"
                SerialCode = SerialCode & "21"
            Case "r"
                SerialCode = SerialCode & "22"
            Case "I"
                SerialCode = SerialCode & "23"
            Case "a"
                SerialCode = SerialCode & "24"
            Case "D"
                SerialCode = SerialCode & "25"
            Case "c"
                SerialCode = SerialCode & "26"
            Case "Y"
                SerialCode = SerialCode & "27"
            Case "N"
                SerialCode = SerialCode & "28"
            Case "p"
                SerialCode = SerialCode & "29"
            Case "i"
                SerialCode = SerialCode & "30"
            Case "S"
                SerialCode = SerialCode & "31"
            Case "x"
                SerialCode = SerialCode & "0"
            Case "E"
                SerialCode = SerialCode & "00"
            Case "q"
                SerialCode = SerialCode
            End Select
        Next Z
        ' The character at position 22 alone gives the first date part, using the same table.
        B = Mid(vSerial, 22, 1)
        Select Case B
        Case "A"
            SerDate = SerDate & "1"
        Case "W"
            SerDate = SerDate & "2"
        Case "y"
            SerDate = SerDate & "3"
        Case "C"
            SerDate = SerDate & "4"
        Case "F"
            SerDate = SerDate & "5"
        Case "U"
            SerDate = SerDate & "6"
        Case "f"
            SerDate = SerDate & "7"
        Case "b"
            SerDate = SerDate & "8"
        Case "X"
            SerDate = SerDate & "9"
        Case "L"
            SerDate = SerDate & "10"
        Case "d"
            SerDate = SerDate & "11"
        Case "l"
            SerDate = SerDate & "12"
        Case "h"
            SerDate = SerDate & "13"
        Case "O"
            SerDate = SerDate & "14"
        Case "w"
            SerDate = SerDate & "15"
        Case "J"
            SerDate = SerDate & "16"
        Case "n"
            SerDate = SerDate & "17"
        Case "Q"
            SerDate = SerDate & "18"
        Case "H"
            SerDate = SerDate & "19"
        Case "R"
            SerDate = SerDate & "20"
        Case "u"
            SerDate = SerDate & "21"
        Case "r"
            SerDate = SerDate & "22"
        Case "I"
            SerDate = SerDate & "23"
        Case "a"
            SerDate = SerDate & "24"
        Case "D"
            SerDate = SerDate & "25"
        Case "c"
            SerDate = SerDate & "26"
        Case "Y"
            SerDate = SerDate & "27"
        Case "N"
            SerDate = SerDate & "28"
        Case "p"
            SerDate = SerDate & "29"
        Case "i"
            SerDate = SerDate & "30"
        Case "S"
            SerDate = SerDate & "31"
        Case "x"
            SerDate = SerDate & "0"
        Case "E"
            SerDate = SerDate & "00"
        Case "q"
            SerDate = SerDate
        End Select
        ' The character at position 12 gives the middle part. A character not in the table leaves
        ' it empty.
        SerMon = Mid(vSerial, 12, 1)
        Select Case SerMon
        Case "A"
            SerCode = "1"
        Case "W"
            SerCode = "2"
        Case "y"
            SerCode = "3"
        Case "C"
            SerCode = "4"
        Case "F"
            SerCode = "5"
        Case "U"
            SerCode = "6"
        Case "f"
            SerCode = "7"
        Case "b"
            SerCode = "8"
        Case "X"
            SerCode = "9"
        Case "L"
            SerCode = "10"
        Case "d"
            SerCode = "11"
        Case "l"
            SerCode = "12"
        Case "h"
            SerCode = "13"
        Case "O"
            SerCode = "14"
        Case "w"
            SerCode = "15"
        Case "J"
            SerCode = "16"
        Case "n"
            SerCode = "17"
        Case "Q"
            SerCode = "18"
        Case "H"
            SerCode = "19"
        Case "R"
            SerCode = "20"
        Case "u"
            SerCode = "21"
        Case "r"
            SerCode = "22"
        Case "I"
            SerCode = "23"
        Case "a"
            SerCode = "24"
        Case "D"
            SerCode = "25"
        Case "c"
            SerCode = "26"
        Case "Y"
            SerCode = "27"
        Case "N"
            SerCode = "28"
        Case "p"
            SerCode = "29"
        Case "i"
            SerCode = "30"
        Case "S"
            SerCode = "31"
        Case "x"
            SerCode = "0"
        Case "E"
            SerCode = "00"
        Case "q"
            SerCode = SerCode
        End Select
        ' DateTime.Parse reads this under the current culture, so which part is taken as day,
        ' month or year depends on the machine's settings.
        SerDate = SerDate & "/" & SerCode & "/" & SerialCode
        'Check if current date is less than 5 days after serial number
        'if date is less than 5 days then return true
        Try
            ' DateAdd adds five calendar days. Comparing with Date.Now makes the result depend on
            ' local time.
            ReturnValue = DateTime.Compare(Date.Now, DateAdd("d", 5, DateTime.Parse(SerDate))) < 0
        Catch
            ' Any string that DateTime.Parse rejects, including one with empty parts, ends here as
            ' error 4432.
            Err.Raise(4432, , "Error 4432: Invalid Serial Number")
        End Try

        Return ReturnValue


    End Function


End Class
