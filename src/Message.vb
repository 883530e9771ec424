Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Public Class Message
    Private m_MaxBufferSize As Integer = 1048576 '1MB of memory...used as the read buffer size
    Private m_Headers As New ArrayList()        'used to store the message header information
    Private m_MIMEAttachment As MIMEAttachment
    Private m_Date As String
    Private m_From As String
    Private m_To As String
    Private m_CC As String
    Private m_Subject As String
    Private m_PlainBody As String
    Private m_HTMLBody As String
    Private boundary As String
    Private m_Body As New Body
    Private m_ID As String
    Private m_Attachments As Boolean
    Private m_MessageData As String
    Private m_MultipartMIME As Boolean = False
    Private m_Children As New ArrayList()
    Private m_AttachList As New ArrayList()

    Public Sub New()

    End Sub


    Public Sub New(ByVal msg As String, Optional ByVal forceMIME As Boolean = False)
        Me.New()
        If forceMIME Then Headers.Add(New Header("MIME-Version", "1.0"))
        m_MessageData = msg
        ParseMessage()
        CheckAttachments(Me)

    End Sub

    Public ReadOnly Property DateSent() As String
        'returns the date the message was sent
        Get
            m_Date = GetLocalDateTime()
            Return m_Date
        End Get
    End Property

    Public ReadOnly Property From() As String
        'returns the name of the origional sender
        Get
            Dim tempArr
            Try
                m_From = GetHeader("From").Data
                m_From = Replace(m_From, "<", "")
                m_From = Replace(m_From, ">", "")
                m_From = Replace(m_From, """", "")
                If InStr(1, m_From, " ") Then
                    tempArr = Split(m_From, " ")
                    m_From = tempArr(UBound(tempArr))
                End If
                Return m_From
            Catch ex As Exception
                Try
                    m_From = GetHeader("Sender").Data
                    m_From = Replace(m_From, "<", "")
                    m_From = Replace(m_From, ">", "")
                    m_From = Replace(m_From, """", "")
                    If InStr(1, m_From, " ") Then
                        tempArr = Split(m_From, " ")
                        m_From = tempArr(UBound(tempArr))
                    End If
                    Return m_From
                Catch ex2 As Exception

                End Try
            End Try

        End Get
    End Property

    Public ReadOnly Property SentTo() As String
        'returns the email recipient of the message
        Get
            m_To = GetHeader("To")?.Data
            m_To = Replace(m_To, "<", "")
            m_To = Replace(m_To, ">", "")
            Return m_To
        End Get
    End Property

    Public ReadOnly Property CC() As String
        'returns recipients receiving copies of the msg
        Get
            Try
                m_CC = GetHeader("Cc").Data
                m_CC = Replace(m_CC, "<", "")
                m_CC = Replace(m_CC, ">", "")
            Catch ex As Exception

            End Try
            Return m_CC
        End Get
    End Property

    Public ReadOnly Property Subject() As String
        'returns the Subject of the email
        Get
            Try
                m_Subject = GetHeader("Subject").Data
                If m_Subject <> "" Then
                    m_Subject = Replace(m_Subject, "<", "")
                    m_Subject = Replace(m_Subject, ">", "")
                    m_Subject = Replace(m_Subject, "'", "''")
                Else
                    m_Subject = "(none)"
                End If
            Catch ex As Exception
                m_Subject = "(none)"
            End Try
            Return m_Subject
        End Get
    End Property

    Public ReadOnly Property PlainBody() As String
        'returns the plain body of the email
        Get
            Return m_PlainBody
        End Get
    End Property

    Public ReadOnly Property HtmlBody() As String
        'returns the html body of the email
        Get
            Return m_HTMLBody
        End Get
    End Property

    Public ReadOnly Property Body() As Body
        'returns the text in the body of the email
        Get
            Return m_Body
        End Get
    End Property

    Private ReadOnly Property MIMEBoundary() As String
        Get
            Return boundary
        End Get
    End Property
    Public ReadOnly Property MessageID() As String
        'returns the future ID of the saved email (if saved to DB)
        Get
            Try
                m_ID = GetHeader("Message-ID").Data
                m_ID = Replace(m_ID, "<", "")
                m_ID = Replace(m_ID, ">", "")
            Catch
                m_ID = DateSent
            End Try
            Return m_ID
        End Get
    End Property

    Public ReadOnly Property HasAttachments() As Boolean
        'returns true if the email has any document, I.E file attatched
        Get
            Return m_Attachments
        End Get
    End Property


    Private ReadOnly Property Headers() As ArrayList
        Get
            Return m_Headers
        End Get
    End Property

    Private ReadOnly Property MIMEAttachment() As MIMEAttachment
        Get
            Return m_MIMEAttachment
        End Get
    End Property

    Private Property MessageData() As String
        Get
            Return m_MessageData
        End Get
        Set(ByVal Value As String)
            m_MessageData = Value
        End Set
    End Property

    Private ReadOnly Property IsMultipartMIME() As Boolean
        Get
            Return m_MultipartMIME
        End Get
    End Property

    Private ReadOnly Property Children() As ArrayList
        Get
            Return m_Children
        End Get
    End Property

    Public ReadOnly Property Attachments() As ArrayList
        Get
            Return m_AttachList
        End Get
    End Property

    Public Function GetHeader(ByVal hdr As String) As Header
        For Each h As Header In Me.Headers
            If String.Compare(h.Field, hdr, True) = 0 Then
                Return h
            End If
        Next
        Return Nothing
    End Function

    Private Sub ParseMIME()
        'if this is a Multipart-MIME message, parse its children
        Dim ContentType, ContentTransferEncoding As Header
        ContentType = GetHeader("Content-type")
        ContentTransferEncoding = GetHeader("Content-Transfer-Encoding")

        If ContentType Is Nothing Then ContentType = New Header("Content-Type", "text/plain") : Headers.Add(ContentType)
        If ContentType.Data.ToLower().StartsWith("multipart") Then
            'this is a multipart MIME message
            m_MultipartMIME = True

            On Error Resume Next
            boundary = Regex.Match(ContentType.Data, "boundary=[""|](.*)[""|]").Result("$1")
            'handles type:    boundary="bounds--1234"
            If Err.Number <> 0 Then
                Err.Clear()
                boundary = Regex.Match(ContentType.Data, "boundary=(.*)").Result("$1")
            End If
            'this will handle formats like this:   boundary="------------Boundary-00-00=_N2TD040848740"
            If Err.Number <> 0 Then
                Err.Clear()
                boundary = Regex.Match(ContentType.Data, "Boundary=[""|](.*)[""|]").Result("$1")
            End If
            'handles type:    Boundary="bounds--1234"
            If Err.Number <> 0 Then boundary = Regex.Match(ContentType.Data, "Boundary=(.*)").Result("$1")
            'handles type:    Boundary=bounds--1234

            'Split the body by the boundaries
            Dim values() As String = Regex.Split(Me.Body.Data.ToString(), "--" & Regex.Escape(boundary))

            If values.Length = 1 Then
                'for emails with no real content, but  
                'specifies multipart/alternative boundaries
                Return
            Else
                'skip first section, and throw away last section too (prolly nothing)
                Dim goodValues(values.Length - 3) As String
                Array.Copy(values, 1, goodValues, 0, values.Length - 2)

                For Each C As String In goodValues
                    C = Regex.Replace(C, "^\r\n", "")
                    Dim msg As New Message(C, True)
                    Me.Children.Add(msg)
                Next
            End If
        Else
            'this is not a multi-part MIME message
            m_MultipartMIME = False
            m_MIMEAttachment = New MIMEAttachment() With {.Data = Me.Body.Data.ToString(), .ContentType = ContentType.Data}
            If ContentTransferEncoding Is Nothing Then ContentTransferEncoding = New Header("Content-Transfer-Encoding", "7bit")
            m_MIMEAttachment.ContentTransferEncoding = ContentTransferEncoding.Data
        End If
    End Sub

    Private Function IsMIME() As Boolean
        Dim versionHeader As Header = GetHeader("MIME-Version")
        If (versionHeader IsNot Nothing) AndAlso (String.Compare(versionHeader.WithoutComment().Trim(), "1.0") = 0) Then
            Return True
        End If

        Return False
    End Function

    Private Sub ParseMessage()
        'reads each line in message, and builds up the rest of the message
        If MessageData.Length = 0 Then
            Return
        End If
        Dim bDataMode As Boolean = False
        Dim currentHdr As Header = Nothing
        Dim reader As StreamReader
        Dim oStream As New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(MessageData))

        reader = New StreamReader(oStream, System.Text.Encoding.UTF8, True, m_MaxBufferSize)

        Dim line As String = reader.ReadLine()
        Do While line IsNot Nothing
            If bDataMode = False Then
                If line.Length = 0 Then
                    bDataMode = True
                ElseIf currentHdr IsNot Nothing AndAlso (line.StartsWith(" ") Or line.StartsWith(vbTab)) Then
                    'this is a folded line, to wrap long header fields
                    currentHdr.Data = currentHdr.Data & " " & line.TrimStart
                Else
                    Dim colon As Integer = line.IndexOf(":"c)
                    If colon >= 0 Then
                        Dim HdrFieldName As String = line.Substring(0, colon)
                        Dim HdrFieldData As String = line.Substring(colon + 1).TrimStart
                        currentHdr = New Header(HdrFieldName, HdrFieldData)
                        Me.Headers.Add(currentHdr)
                    End If
                End If
            Else
                Me.Body.Data.Append(line & vbCrLf)
            End If
            line = reader.ReadLine
        Loop

        'process the MIME if this is a Multi-Part MIME message
        If IsMIME() Then
            ParseMIME()
        End If
    End Sub

    Private Sub CheckAttachments(ByVal msg As Message)
        If msg.IsMIME Then
            'this is a Multi-Part MIME message
            If msg.IsMultipartMIME Then
                'if this is a Multi-Part MIME message node, then process its children
                For Each m As Message In msg.Children
                    If Not IsNothing(m) Then
                        CheckAttachments(m)
                    End If
                Next
            Else
                Try
                    If (msg.MIMEAttachment.ContentTransferEncoding.StartsWith("quoted-printable") And msg.GetHeader("Content-type").Attributes.ContainsKey("name")) Then
                        'If this name part is found, then this is an attachment
                        m_Attachments = True
                        Dim attachName As String = msg.GetHeader("Content-type").Attributes.Item("name")
                        m_AttachList.Add(msg.MIMEAttachment)
                        msg.MIMEAttachment.Name = attachName
                    ElseIf (msg.MIMEAttachment.ContentTransferEncoding.StartsWith("quoted-printable") And (Not msg.GetHeader("Content-type").Attributes.ContainsKey("name"))) Then
                        If msg.GetHeader("Content-type").Data.StartsWith("text/html") Then
                            'this is the message body
                            m_HTMLBody = msg.MIMEAttachment.ToString
                        ElseIf msg.GetHeader("Content-type").Data.StartsWith("text/plain") Then
                            'this is the message body
                            m_PlainBody = msg.MIMEAttachment.ToString
                        End If
                    ElseIf msg.MIMEAttachment.ContentType.StartsWith("text/html") And (Not msg.GetHeader("Content-type").Attributes.ContainsKey("name")) Then
                        'this is the message body
                        m_HTMLBody = msg.MIMEAttachment.ToString
                    ElseIf msg.MIMEAttachment.ContentType.StartsWith("text/plain") And (Not msg.GetHeader("Content-type").Attributes.ContainsKey("name")) Then
                        'this is the message body
                        m_PlainBody = msg.MIMEAttachment.ToString
                    ElseIf Not msg.MIMEAttachment.ContentTransferEncoding.StartsWith("quoted-printable") Then
                        If (msg.GetHeader("Content-type") IsNot Nothing) Then
                            'again...if the Name attrib is found, then this is an attachment
                            If (msg.GetHeader("Content-type").Attributes.ContainsKey("name")) Then
                                m_Attachments = True
                                Dim attachName As String = msg.GetHeader("Content-type").Attributes.Item("name")
                                m_AttachList.Add(msg.MIMEAttachment)
                                msg.MIMEAttachment.Name = attachName
                            End If
                        End If
                    End If
                Catch
                End Try
            End If
        Else
            'this is not a Multi-Part MIME message node, so grab its data and put it in the Me property
            Try
                Dim contentType As Header = msg.GetHeader("Content-type")
                If contentType IsNot Nothing AndAlso contentType.Data.StartsWith("text/html") Then
                    m_HTMLBody = msg.Body.Data.ToString()
                Else
                    m_PlainBody = msg.Body.Data.ToString()
                End If
            Catch
            End Try
        End If
    End Sub

    Private Function GetLocalDateTime() As System.DateTime
        ' Note that RFC822 also allows for an optional zone at the start of the 
        ' date header, but it seems that this was dropped in later RFC's
        ' and the docs say that a conforming mailClient should not produce it

        ' Fri, 27 Apr 1969 21:19:03+0100 (BST)
        ' Mon, 19 Apr 2004 06:18:53 (EDT)

        ' Datetime = Date, then Space (CFWS), then Time
        ' Date = DayOfWeek, Comma, Space (CFWS), DayOfMonth, Space, 
        '        Month, Space, Year(4dig)
        ' Time = Hour(2dig), Colon, Minute(2dig), Colon, Second(2dig),
        ' Comment (like EDT) => Space, Minus, Space, Alpha, Alpha
        ' Alternative comment => Space OR Plus OR Minus, Digit, Digit, Digit, Digit

        Dim headerDate As Header = GetHeader("Date")
        If headerDate Is Nothing Then Return DateTime.Now

        Dim m As Match = Regex.Match(headerDate.Data, "^(Fri|Sat|Sun|Mon|Tue|Wed|Thu),\s(\d\d|\d)\s(Jan" & "|Feb|Mar|Apr|May|Jun|Jul|Aug|Sep|Oct|Nov|Dec)\s(\d\d|\d\d\d\d)\s(\d|\d" & "\d):(\d|\d\d):(\d|\d\d)\s([\+|-]\d\d\d\d|UT|GMT|EST|EDT|CST|CDT|MST|MDT|PST|PDT|[A-Z]).*$")

        If Not m.Success Then
            'if date is invalid, return nothin
            Return Nothing
        End If

        Dim tzhhmm As String = m.Result("$8")

        Dim tzoffset As TimeSpan
        If tzhhmm.Length = 0 Then tzoffset = TimeSpan.Zero

        Select Case tzhhmm
            Case "UT", "GMT"
                tzoffset = TimeSpan.Zero
            Case "EDT"
                tzoffset = TimeSpan.FromHours(-4)
            Case "EST", "CDT"
                tzoffset = TimeSpan.FromHours(-5)
            Case "CST", "MDT"
                tzoffset = TimeSpan.FromHours(-6)
            Case "MST", "PDT"
                tzoffset = TimeSpan.FromHours(-7)
            Case "PST"
                tzoffset = TimeSpan.FromHours(-8)
            Case "A" To "Z"
                tzoffset = TimeSpan.Zero
            Case Else
                If tzhhmm.StartsWith("+") Then
                    tzoffset = TimeSpan.Parse(tzhhmm.Substring(1, 2) & ":" & tzhhmm.Substring(3, 2))
                Else
                    tzoffset = TimeSpan.Parse(tzhhmm.Insert(tzhhmm.Length - 2, ":"))
                End If
        End Select

        Dim dt As DateTime = DateTime.Parse(m.Result("$2 $3 $4 $5:$6:$7"), Globalization.CultureInfo.InvariantCulture)
        Return TimeZone.CurrentTimeZone.ToLocalTime(dt.Subtract(tzoffset))

    End Function


End Class
