' A small working replacement for the message of the mail component that Form1 imports (a COM library,
' not to be had here): MimeKit parses and writes the MIME. Recipients and attachments count from 1.
Public Class POPMSGClass
    Private Shared ReadOnly Format As New FormatOptions() With {.NewLineFormat = NewLineFormat.Dos}
    Private m_oMsg As New MimeMessage()

    Friend Shared Function ToRaw(ByVal message As MimeMessage) As String
        Using s As New MemoryStream()
            message.WriteTo(Format, s)
            Return MSGSTOREClass.Raw.GetString(s.ToArray())
        End Using
    End Function

    Public Sub LoadHeader(ByVal file As String)
        Using s As Stream = IO.File.OpenRead(file)
            m_oMsg = New MimeMessage(New MimeParser(s).ParseHeaders())
        End Using
    End Sub

    Public Sub ImportFile(ByVal file As String)
        m_oMsg = MimeMessage.Load(file)
    End Sub

    Public Property RawContent As String
        Get
            Return ToRaw(m_oMsg)
        End Get
        Set(ByVal value As String)
            m_oMsg = If(value = "", New MimeMessage(), MimeMessage.Load(New MemoryStream(MSGSTOREClass.Raw.GetBytes(value))))
        End Set
    End Property

    Public Sub AddHeader(ByVal name As String, ByVal value As String)
        m_oMsg.Headers(name) = value
    End Sub

    Public Function GetHeaderItem(ByVal name As String) As String
        Return If(m_oMsg.Headers(name), "")
    End Function

    Public Sub ExportFile(ByVal file As String)
        m_oMsg.WriteTo(Format, file)
    End Sub

    Public Function GetFrom() As String
        Return If(m_oMsg.From.Mailboxes.Select(Function(m) m.Name).FirstOrDefault(), "")
    End Function

    Public Function GetFromAddress() As String
        Return If(m_oMsg.From.Mailboxes.Select(Function(m) m.Address).FirstOrDefault(), "")
    End Function

    Public Function GetSubject() As String
        Return If(m_oMsg.Subject, "")
    End Function

    Public Function GetDate() As String
        Return GetHeaderItem("Date")
    End Function

    Public Function GetRecipientCount() As Integer
        Return m_oMsg.To.Mailboxes.Count()
    End Function

    Public Function GetRecipientName(ByVal i As Integer) As String
        Return If(m_oMsg.To.Mailboxes.ElementAt(i - 1).Name, "")
    End Function

    Public Function GetRecipientAddr(ByVal i As Integer) As String
        Return m_oMsg.To.Mailboxes.ElementAt(i - 1).Address
    End Function

    Public Function GetCCCount() As Integer
        Return m_oMsg.Cc.Mailboxes.Count()
    End Function

    Public Function GetCCName(ByVal i As Integer) As String
        Return If(m_oMsg.Cc.Mailboxes.ElementAt(i - 1).Name, "")
    End Function

    Public Function GetCCAddr(ByVal i As Integer) As String
        Return m_oMsg.Cc.Mailboxes.ElementAt(i - 1).Address
    End Function

    ' MimeKit ends the text's lines with the platform's new line; the component ends them with CRLF.
    Public Function GetBodyText() As String
        Return If(m_oMsg.HtmlBody, If(m_oMsg.TextBody, "")).Replace(Environment.NewLine, vbCrLf)
    End Function

    ' 0 for plain text, 1 for HTML
    Public Function GetBodyFormat() As Integer
        Return If(m_oMsg.HtmlBody Is Nothing, 0, 1)
    End Function

    ' Every part that is not the body's text: attached files and inline images alike.
    Private Function Attachment(ByVal i As Integer) As MimePart
        Return Attachments()(i - 1)
    End Function

    Private Function Attachments() As List(Of MimePart)
        Return m_oMsg.BodyParts.OfType(Of MimePart)().Where(Function(p) p.IsAttachment OrElse Not TypeOf p Is TextPart).ToList()
    End Function

    Public Function GetAttachmentCount() As Integer
        Return Attachments().Count
    End Function

    Public Function GetAttachmentName(ByVal i As Integer) As String
        Return If(Attachment(i).FileName, "attachment" & i)
    End Function

    Public Function GetContentID(ByVal i As Integer) As String
        Return If(Attachment(i).ContentId, "")
    End Function

    Public Function SaveAttachment(ByVal folder As String, ByVal i As Integer) As Integer
        Return MSGSTOREClass.Attempt(Sub()
                                         Using s As Stream = File.Create(folder & "\" & GetAttachmentName(i))
                                             Attachment(i).Content.DecodeTo(s)
                                         End Using
                                     End Sub)
    End Function

    Public Function CreateFolder(ByVal folder As String) As Integer
        Return MSGSTOREClass.Attempt(Sub() Directory.CreateDirectory(folder))
    End Function
End Class
