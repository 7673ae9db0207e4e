' A small working replacement for the local store of the mail component that Form1 imports (a COM library,
' not to be had here): a mailbox is a folder of the program's, an email a file in it named after its id.
' Results: 0 when it exists or succeeded, else 1.
Public Class MSGSTOREClass
    Friend Shared ReadOnly Raw As Text.Encoding = Text.Encoding.GetEncoding(28591)
    Private ReadOnly m_szRoot As String = AppDomain.CurrentDomain.BaseDirectory & "Mailbox"

    Friend Shared Function Attempt(ByVal work As Action) As Integer
        Try
            work()
            Return 0
        Catch ex As Exception
            Return 1
        End Try
    End Function

    Private Function MailBoxPath(ByVal mailbox As String) As String
        Return m_szRoot & "\" & mailbox
    End Function

    Private Function Files(ByVal mailbox As String) As String()
        Dim names() As String = Directory.GetFiles(MailBoxPath(mailbox), "*.eml")
        Array.Sort(names)
        Return names
    End Function

    Public Function IsMailBoxExisted(ByVal mailbox As String) As Integer
        Return If(Directory.Exists(MailBoxPath(mailbox)), 0, 1)
    End Function

    Public Function CreateMailBox(ByVal mailbox As String) As Integer
        Return Attempt(Sub() Directory.CreateDirectory(MailBoxPath(mailbox)))
    End Function

    Public Function GetEmailCount(ByVal mailbox As String) As Integer
        Return Files(mailbox).Length
    End Function

    ' The id may hold any printable character, so the file is named after its bytes in hex.
    Public Function GetEmailId(ByVal mailbox As String, ByVal index As Integer) As String
        Dim hex As String = Path.GetFileNameWithoutExtension(Files(mailbox)(index))
        Return Text.Encoding.UTF8.GetString(Enumerable.Range(0, hex.Length \ 2).Select(Function(i) Convert.ToByte(hex.Substring(2 * i, 2), 16)).ToArray())
    End Function

    Public Function GetEmailFileName(ByVal mailbox As String, ByVal id As String) As String
        Return MailBoxPath(mailbox) & "\" & String.Concat(Text.Encoding.UTF8.GetBytes(id).Select(Function(b) b.ToString("x2"))) & ".eml"
    End Function

    Public Function IsEmailExisted(ByVal mailbox As String, ByVal id As String) As Integer
        Return If(File.Exists(GetEmailFileName(mailbox, id)), 0, 1)
    End Function

    Public Function SaveEmailById(ByVal mailbox As String, ByVal data As String, ByVal id As String) As Integer
        Return Attempt(Sub() File.WriteAllText(GetEmailFileName(mailbox, id), data, Raw))
    End Function

    Public Function GetEmailById(ByVal mailbox As String, ByVal id As String) As String
        Return File.ReadAllText(GetEmailFileName(mailbox, id), Raw)
    End Function

    Public Function DeleteEmailById(ByVal mailbox As String, ByVal id As String) As Integer
        Return Attempt(Sub() File.Delete(GetEmailFileName(mailbox, id)))
    End Function
End Class
