Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Public Class MIMEAttachment
    Private m_Data As String                       'original data
    Private m_Name As String                       'filename (if attachment)
    Private m_ContentType As String                'Content-Type of MIME segment (eg "text/plain")
    Private m_ContentTransferEncoding As String    'Content-Transfer-Encoding (eg "quoted-printable")
    Private m_DecodedData() As Byte                'data decoded in form specified by m_ContentTransferEncoding

    Public Property ContentTransferEncoding() As String
        Get
            Return m_ContentTransferEncoding.ToLower()
        End Get
        Set(ByVal Value As String)
            m_ContentTransferEncoding = Value
        End Set
    End Property

    Public Property ContentType() As String
        Get
            Return m_ContentType.ToLower()
        End Get
        Set(ByVal Value As String)
            m_ContentType = Value
        End Set
    End Property

    Public Property Data() As String
        Get
            Return m_Data
        End Get
        Set(ByVal Value As String)
            m_Data = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property

    Public ReadOnly Property DecodedData() As Byte()
        'return data decoded to the same form specified by m_ContentTransferEncoding
        Get
            If m_DecodedData Is Nothing Then DecodeData()
            Return m_DecodedData
        End Get
    End Property

    Private Function ConvertFromQuotedPrintable(ByVal dat As String) As Byte()
        'convert quoted-printable data into binary data and return result
        Dim values() As String = Regex.Split(dat, vbCrLf)
        Dim mData As New ArrayList()
        Dim CR As Byte = 13
        Dim LF As Byte = 10
        Dim State As Integer = 0
        Dim StateString As String = ""

        For Each sLine As String In values
            Dim chars() As Char = sLine.ToCharArray()
            If sLine.Length = 0 Then
                'string consists of only CR+LF..this is a blank line
                mData.Add(CR)
                mData.Add(LF)
            End If

            For pos As Integer = 0 To chars.Length - 1
                If pos = chars.Length - 1 And State = 0 Then
                    'the last character must be a line break, or the character must be converted to hex
                    If chars(pos) = "="c Then
                        'if previous line ends with "=", then ignor this character
                    Else
                        'not endong with "=" then process normally                        
                        mData.Add(Convert.ToByte(chars(pos)))
                        mData.Add(CR)
                        mData.Add(LF)
                    End If

                ElseIf State = 1 Then
                    'previous character was an "="...this should be the first char in a hex string
                    StateString = chars(pos)
                    State = 2
                ElseIf State = 2 Then
                    'previous 2 characters were "=#"...this should be the second char in a hex string
                    StateString = StateString & chars(pos)
                    State = 0

                    'convert the StateString to Integer. Then validate that it is a correct conversion
                    'by converting it back to a Hex string...storing it in the target byte array
                    Dim H As Byte = Val("&H" & StateString)
                    If StateString = Hex(H).PadLeft(2, "0"c) Then
                        mData.Add(H)
                    End If
                    If pos = chars.Length - 1 Then mData.Add(CR) : mData.Add(LF)
                Else
                    If chars(pos) = "="c Then
                        State = 1
                    Else
                        'this is a printable character...add to array
                        mData.Add(Convert.ToByte(chars(pos)))
                    End If
                End If
            Next
        Next
        Return mData.ToArray(GetType(Byte))
    End Function

    Private Sub DecodeData()
        Select Case ContentTransferEncoding
            Case "7bit" : m_DecodedData = System.Text.Encoding.ASCII.GetBytes(m_Data)
            Case "base64" : m_DecodedData = Convert.FromBase64String(m_Data)
            Case "quoted-printable" : m_DecodedData = ConvertFromQuotedPrintable(m_Data)
            Case "8bit" : m_DecodedData = System.Text.Encoding.UTF8.GetBytes(m_Data)
            Case "binary" : m_DecodedData = System.Text.Encoding.UTF8.GetBytes(m_Data)
            Case Else : m_DecodedData = System.Text.Encoding.UTF8.GetBytes(m_Data)
        End Select
    End Sub

    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder
        For Each B As Byte In DecodedData
            sb.Append(Convert.ToChar(B))
        Next
        Return sb.ToString()
    End Function

    Public Sub SaveAs(ByVal filename As String)
        Using stream As System.IO.FileStream = System.IO.File.Create(filename)
            stream.Write(Me.DecodedData, 0, Me.DecodedData.Length)
        End Using
    End Sub
End Class
