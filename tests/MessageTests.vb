''' <summary>
''' Runs MessageTests, which build Message and Header objects straight from raw text, with no
''' server, and check parsed headers, the plain and HTML bodies, decoded attachments and header
''' attributes. The shared Multipart sample holds most of the awkward cases in one message, so
''' several tests parse the same text and each checks a different part of the result.
''' </summary>
Public Class MessageTests
    ''' <summary>
    ''' A multipart/alternative part sits inside multipart/mixed. The outer boundary is quoted and
    ''' the inner one is on a folded continuation line. MIME-Version carries a parenthesized
    ''' comment. In the quoted-printable text, "=3D" decodes to "=" and a trailing "=" is a soft
    ''' break that joins "second " and "line".
    ''' </summary>
    Private Const Multipart As String =
        "From: ann@example.com" & vbCrLf &
        "MIME-Version: 1.0 (produced by a mail program)" & vbCrLf &
        "Content-Type: multipart/mixed; boundary=""outer""" & vbCrLf & vbCrLf &
        "--outer" & vbCrLf &
        "Content-Type: multipart/alternative;" & vbCrLf & vbTab & "boundary=inner" & vbCrLf & vbCrLf &
        "--inner" & vbCrLf &
        "Content-Type: text/plain; charset=us-ascii" & vbCrLf &
        "Content-Transfer-Encoding: quoted-printable" & vbCrLf & vbCrLf &
        "end=3D" & vbCrLf & "second =" & vbCrLf & "line" & vbCrLf &
        "--inner" & vbCrLf &
        "Content-Type: text/html" & vbCrLf & vbCrLf &
        "<p>hi</p>" & vbCrLf &
        "--inner--" & vbCrLf &
        "--outer" & vbCrLf &
        "Content-Type: application/octet-stream; name=""data.bin""" & vbCrLf &
        "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf &
        "AAEC/w==" & vbCrLf &
        "--outer--" & vbCrLf

    <Fact>
    Public Sub HeadersGiveAddressesSubjectDateAndId()
        Dim msg As New Message("From: ""Ann Smith"" <ann@example.com>" & vbCrLf & "To: <bob@example.com>" & vbCrLf & "Cc: cy@example.com" & vbCrLf &
            "Subject: long" & vbCrLf & vbTab & "subject" & vbCrLf & "Date: Mon, 19 Apr 2004 06:18:53 -0400" & vbCrLf & "Message-ID: <id1@example.com>" & vbCrLf & vbCrLf & "hi" & vbCrLf)
        Assert.Equal("ann@example.com", msg.From)
        Assert.Equal("bob@example.com", msg.SentTo)
        Assert.Equal("cy@example.com", msg.CC)
        Assert.Equal("long subject", msg.Subject)
        ' The -0400 offset puts 06:18:53 at 10:18:53 UTC, and DateSent is compared in local time.
        Assert.Equal(New DateTime(2004, 4, 19, 10, 18, 53, DateTimeKind.Utc).ToLocalTime(), CDate(msg.DateSent))
        Assert.Equal("id1@example.com", msg.MessageID)
        ' GetHeader matches "from" against "From:", so the lookup ignores case, and Data keeps the
        ' raw value, display name included.
        Assert.Equal("""Ann Smith"" <ann@example.com>", msg.GetHeader("from").Data)
        ' With no From, the address comes from Sender. An empty Subject reads "(none)" and a
        ' missing To gives Nothing. The weekday here differs from the first message, yet DateSent
        ' matches, so the weekday name doesn't affect the date.
        Dim bare As New Message("Sender: Cy <cy@example.com>" & vbCrLf & "Subject:" & vbCrLf & "Date: Sun, 19 Apr 2004 06:18:53 -0400" & vbCrLf & vbCrLf)
        Assert.Equal("cy@example.com", bare.From)
        Assert.Equal("(none)", bare.Subject)
        Assert.Null(bare.SentTo)
        Assert.Equal(msg.DateSent, bare.DateSent)
    End Sub

    <Fact>
    Public Sub BodiesOfPlainSinglePartAndMultipartMessages()
        Dim plain As New Message("Subject: plain" & vbCrLf & vbCrLf & "just text" & vbCrLf)
        Assert.Equal("just text" & vbCrLf, plain.PlainBody)
        Assert.Equal(plain.PlainBody, plain.Body.Data.ToString())
        ' With no multipart, the single base64 part is decoded, and the result is exposed as
        ' HtmlBody.
        Dim html As New Message("MIME-Version: 1.0" & vbCrLf & "Content-Type: text/html" & vbCrLf & "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf & "PGI+aGk8L2I+" & vbCrLf)
        Assert.Equal("<b>hi</b>", html.HtmlBody)
        Dim mixed As New Message(Multipart)
        ' StartsWith rather than Equal, so any text after each part's content, up to the next
        ' boundary, doesn't matter.
        Assert.StartsWith("end=" & vbCrLf & "second line" & vbCrLf, mixed.PlainBody)
        Assert.StartsWith("<p>hi</p>", mixed.HtmlBody)
    End Sub

    <Fact>
    Public Sub AttachmentsAreDecodedAndSaved()
        Dim msg As New Message(Multipart)
        Assert.True(msg.HasAttachments)
        Dim attachment As MIMEAttachment = Assert.Single(msg.Attachments)
        Assert.Equal("data.bin", attachment.Name)
        Assert.Equal(New Byte() {0, 1, 2, 255}, attachment.DecodedData)
        Dim saved As String = Path.GetTempFileName()
        ' Filling the file first with longer text checks that SaveAs replaces the whole file, not
        ' just its first bytes.
        File.WriteAllText(saved, "an older, longer file")
        attachment.SaveAs(saved)
        Assert.Equal(attachment.DecodedData, File.ReadAllBytes(saved))
        File.Delete(saved)
    End Sub

    <Fact>
    Public Sub HeaderAttributesAndComments()
        Dim contentType As New Header("Content-Type", "text/plain; charset=""us-ascii""; format=flowed")
        ' Quoted and unquoted parameter values both come back bare, keyed by parameter name.
        Assert.Equal("us-ascii", CStr(contentType.Attributes("charset")))
        Assert.Equal("flowed", CStr(contentType.Attributes("format")))
        ' The parenthesized comment is dropped, but the space before it stays, giving "1.0 ".
        Assert.Equal("1.0 ", New Header("MIME-Version", "1.0 (by hand)").WithoutComment())
    End Sub
End Class
