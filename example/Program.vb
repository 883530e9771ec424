' Reads a mailbox: dotnet run --project example -- HOST PORT USER PASSWORD SERIAL
Module Program
    Sub Main(ByVal args() As String)
        Try
            Dim client As New POP3Client With {.Host = args(0), .Port = CInt(args(1)), .Username = args(2), .Password = args(3), .Serial = args(4)}
            client.Connect()
            ' Stat fills MessageCount, the loop bound, and POP3 numbers messages from 1.
            client.Stat()
            For n As Integer = 1 To client.MessageCount
                Dim msg As New Message(client.Retr(n))
                Console.WriteLine("From: " & msg.From)
                Console.WriteLine("Subject: " & msg.Subject)
                For Each attachment As MIMEAttachment In msg.Attachments
                    Console.WriteLine("Attachment: " & attachment.Name)
                Next
            Next
            ' In POP3, deletions take effect only at QUIT, so Quit comes before Disconnect.
            client.Quit()
            client.Disconnect()
        Catch ex As Exception
            ' Any failure, including a refused serial, ends the run with just its message printed.
            Console.WriteLine(ex.Message)
        End Try
    End Sub
End Module
