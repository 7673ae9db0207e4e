' A small working replacement for the POP3/IMAP4 client of the mail component that Form1 imports (a COM library,
' not to be had here): MailKit speaks the protocols. Each call is queued and run in turn on the client's own
' thread, and answered by its event. Emails count from 1.
Public Class POPMAINClass
    Public Event OnConnected()
    Public Event OnGetTotalOfMails(ByVal lCount As Integer)
    Public Event OnGetMsgID(ByVal sMsgID As String, ByVal lMsg As Integer)
    Public Event OnRetrieve(ByVal lMsg As Integer)
    Public Event OnReceiving(ByVal lBytes As Integer, ByVal lMsg As Integer)
    Public Event OnRetrieved(ByVal sData As String, ByVal lMsg As Integer)
    Public Event OnDeleted(ByVal lMsg As Integer)
    Public Event OnClosed()
    Public Event OnError(ByVal lError As Integer, ByVal ErrDescription As String)

    ' 1 for IMAP4, 0 for POP3
    Public Property IMAP4Connection As Integer
    Public Property ServerPort As Integer = 110

    Private m_oQueue As New BlockingCollection(Of Action(Of CancellationToken))()
    Private m_oCancel As New CancellationTokenSource()
    Private m_oClient As MailService
    Private m_oInbox As IMailFolder

    Public Sub Connect(ByVal server As String, ByVal user As String, ByVal password As String)
        Dim imap As Boolean = IMAP4Connection = 1
        Dim port As Integer = ServerPort
        Dim queue As New BlockingCollection(Of Action(Of CancellationToken))()
        Dim cancel As New CancellationTokenSource()
        m_oQueue = queue
        m_oCancel = cancel
        m_oClient = Nothing
        m_oInbox = Nothing
        Enqueue(Sub(token)
                    m_oClient = If(imap, CType(New ImapClient(), MailService), New Pop3Client())
                    m_oClient.Connect(server, port, SecureSocketOptions.None, token)
                    m_oClient.Authenticate(user, password, token)
                    If imap Then
                        m_oInbox = CType(m_oClient, ImapClient).Inbox
                        m_oInbox.Open(FolderAccess.ReadWrite, token)
                    End If
                    RaiseEvent OnConnected()
                End Sub)
        Dim worker As New Thread(Sub() Work(queue, cancel.Token))
        worker.IsBackground = True
        worker.Start()
    End Sub

    Private Sub Work(ByVal queue As BlockingCollection(Of Action(Of CancellationToken)), ByVal token As CancellationToken)
        Try
            Do
                queue.Take(token)(token)
            Loop Until queue.IsAddingCompleted
        Catch ex As Exception
            If m_oClient IsNot Nothing Then
                m_oClient.Dispose()
            End If
            If Not token.IsCancellationRequested Then
                RaiseEvent OnError(1, ex.Message)
                RaiseEvent OnClosed()
            End If
        End Try
    End Sub

    Private Sub Enqueue(ByVal task As Action(Of CancellationToken))
        If Not m_oQueue.IsAddingCompleted Then
            m_oQueue.Add(task)
        End If
    End Sub

    Public Sub GetTotalOfMails()
        Enqueue(Sub(token) RaiseEvent OnGetTotalOfMails(If(m_oInbox Is Nothing, CType(m_oClient, Pop3Client).Count, m_oInbox.Count)))
    End Sub

    ' The id the server keeps for the email: POP3 UIDL, IMAP4 UID.
    Public Sub GetMsgID(ByVal n As Integer)
        Enqueue(Sub(token)
                    Dim id As String
                    If m_oInbox Is Nothing Then
                        id = CType(m_oClient, Pop3Client).GetMessageUid(n - 1, token)
                    Else
                        id = m_oInbox.Fetch(n - 1, n - 1, MessageSummaryItems.UniqueId, token)(0).UniqueId.Id.ToString()
                    End If
                    RaiseEvent OnGetMsgID(id, n)
                End Sub)
    End Sub

    Public Sub Retrieve(ByVal n As Integer)
        Enqueue(Sub(token)
                    RaiseEvent OnRetrieve(n)
                    Dim message As MimeMessage
                    If m_oInbox Is Nothing Then
                        message = CType(m_oClient, Pop3Client).GetMessage(n - 1, token)
                    Else
                        message = m_oInbox.GetMessage(n - 1, token)
                    End If
                    Dim data As String = POPMSGClass.ToRaw(message)
                    RaiseEvent OnReceiving(data.Length, n)
                    RaiseEvent OnRetrieved(data, n)
                End Sub)
    End Sub

    ' Marks the email; the server removes it when Close ends the session.
    Public Sub Delete(ByVal n As Integer)
        Enqueue(Sub(token)
                    If m_oInbox Is Nothing Then
                        CType(m_oClient, Pop3Client).DeleteMessage(n - 1, token)
                    Else
                        m_oInbox.AddFlags(n - 1, MessageFlags.Deleted, True, token)
                    End If
                    RaiseEvent OnDeleted(n)
                End Sub)
    End Sub

    ' What is queued after Close is dropped with the session.
    Public Sub Close()
        Enqueue(Sub(token)
                    If m_oInbox IsNot Nothing Then
                        m_oInbox.Close(True, token)
                    End If
                    m_oClient.Disconnect(True, token)
                    m_oQueue.CompleteAdding()
                    RaiseEvent OnClosed()
                End Sub)
    End Sub

    Public Sub Terminate()
        m_oCancel.Cancel()
    End Sub
End Class
