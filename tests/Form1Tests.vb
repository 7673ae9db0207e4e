' Form1 as its Sub Main creates it, against the local mail server (mailserver/start).
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' Folder that the local mail server delivers the test user's mail from. Under the Maildir
    ''' convention, a server moves messages it has seen from new to cur, so OnServerCount counts
    ''' both subfolders.
    ''' </summary>
    Private Const Maildir As String = "/tmp/pop3client-mail/test/Maildir/"
    ''' <summary>
    ''' The same folder that MSGSTOREClass builds for the "Inbox" mailbox, which is "Mailbox" under
    ''' the base directory.
    ''' </summary>
    Private ReadOnly Inbox As String = AppDomain.CurrentDomain.BaseDirectory & "Mailbox/Inbox/"
    Private ReadOnly m_oStore As New ANPOPLib.MSGSTOREClass()
    Private m_oForm As Form1

    ''' <summary>
    ''' The subject holds angle brackets and the body holds a double space, a tag and an ampersand,
    ''' so the page test can check escaping. The second To recipient has no display name, so the
    ''' page must show the address in its place.
    ''' </summary>
    Private Const Plain As String = "From: Alice <alice@example.org>" & vbCrLf & "To: Bob <bob@example.org>, carol@example.org" & vbCrLf &
        "Cc: Dave <dave@example.org>" & vbCrLf & "Subject: Plain <1>" & vbCrLf & "Date: Mon, 14 Dec 2026 10:00:00 +0000" & vbCrLf & vbCrLf &
        "Hi  Bob," & vbCrLf & "<b>x</b> & y" & vbCrLf
    ''' <summary>
    ''' An HTML body whose image points at an inline part by cid, plus a script, a named text
    ''' attachment and an attachment named "ab" with no extension. The eight base64 characters, two
    ''' of them padding, decode to the 4 bytes checked later.
    ''' </summary>
    Private Const Html As String = "From: eve@example.org" & vbCrLf & "Subject: Html" & vbCrLf &
        "Content-Type: multipart/mixed; boundary=b" & vbCrLf & vbCrLf & "--b" & vbCrLf & "Content-Type: text/html" & vbCrLf & vbCrLf &
        "<p><img src=""cid:pic@x""></p><script>document.title='Html'</script>" & vbCrLf & "--b" & vbCrLf & "Content-Type: image/png; name=pic.png" & vbCrLf &
        "Content-ID: <pic@x>" & vbCrLf & "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf & "iVBORw==" & vbCrLf & "--b" & vbCrLf &
        "Content-Type: text/plain; name=notes.txt" & vbCrLf & "Content-Disposition: attachment; filename=notes.txt" & vbCrLf & vbCrLf &
        "notes" & vbCrLf & "--b" & vbCrLf & "Content-Type: text/plain; name=ab" & vbCrLf & "Content-Disposition: attachment; filename=ab" & vbCrLf & vbCrLf &
        "ab" & vbCrLf & "--b--" & vbCrLf

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this clears the store's inbox, the server's
    ''' Maildir and the temp folder before every test. Then it makes sure the Inbox mailbox exists.
    ''' </summary>
    Public Sub New()
        For Each folder As String In {Inbox, Maildir & "new", Maildir & "cur"}
            If Directory.Exists(folder) Then Array.ForEach(Directory.GetFiles(folder), AddressOf File.Delete)
        Next
        If Directory.Exists(Application.StartupPath & "/temp") Then Directory.Delete(Application.StartupPath & "/temp", True)
        m_oStore.CreateMailBox("Inbox")
    End Sub

    ''' <summary>
    ''' Every test calls Start, so m_oForm is set by the time this runs. In the first test it
    ''' disposes only the second form.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_oForm.Dispose()
    End Sub

    ''' <summary>
    ''' Showing the form runs its start-up, which lists the stored emails and, as the first test
    ''' shows, recreates a missing Inbox folder.
    ''' </summary>
    Private Sub Start()
        m_oForm = New Form1()
        m_oForm.Show()
    End Sub

    ''' <summary>
    ''' Work reaches the form only while window messages are processed, so this pumps them every 20
    ''' ms until done holds or the time runs out. It then pumps once more and asserts, with the
    ''' status bar text as the failure message.
    ''' </summary>
    Private Sub Pump(ByVal done As Func(Of Boolean), Optional ByVal seconds As Integer = 20)
        Dim until As Date = Date.Now.AddSeconds(seconds)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop Until done() OrElse Date.Now > until
        Application.DoEvents()
        Assert.True(done(), m_oForm.sBar.Text)
    End Sub

    ' Answers the next message box with the given button and hands back its text.
    Private Function Answer(ByVal result As DialogResult, ByVal click As Action) As String
        Dim text As String = Nothing
        Dim timer As New Timer() With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each f As Form In Application.OpenForms
                                       If f IsNot m_oForm Then
                                           text = CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f))
                                           f.DialogResult = result
                                           timer.Stop()
                                           Exit For
                                       End If
                                   Next
                               End Sub
        timer.Start()
        click()
        timer.Dispose()
        Return text
    End Function

    ''' <summary>
    ''' Each file gets a unique name, so the server offers every email as new mail. The file names
    ''' say nothing about the order.
    ''' </summary>
    Private Sub OnServer(ByVal ParamArray emails() As String)
        For i As Integer = 0 To emails.Length - 1
            File.WriteAllText(Maildir & "new/" & Guid.NewGuid().ToString("N") & ".eml", emails(i))
        Next
    End Sub

    Private Function OnServerCount() As Integer
        Return Directory.GetFiles(Maildir & "new").Length + Directory.GetFiles(Maildir & "cur").Length
    End Function

    ''' <summary>
    ''' The button reads Cancel while the task runs and returns to "Retrieve Email" when it ends.
    ''' That change is what Pump waits for, up to 20 s.
    ''' </summary>
    Private Sub Retrieve(Optional ByVal imap As Boolean = False, Optional ByVal leaveCopy As Boolean = False, Optional ByVal password As String = "test")
        m_oForm.txtServer.Text = "127.0.0.1"
        m_oForm.txtUser.Text = "test"
        m_oForm.txtPassword.Text = password
        m_oForm.chkIMAP4.Checked = imap
        m_oForm.chkLeaveCopy.Checked = leaveCopy
        m_oForm.btnRetrieve.PerformClick()
        Assert.Equal("Cancel", m_oForm.btnRetrieve.Text)
        Pump(Function() m_oForm.btnRetrieve.Text = "Retrieve Email")
    End Sub

    Private Function Row(ByVal i As Integer) As String
        Return String.Join("|", m_oForm.lstMails.Items(i).SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text))
    End Function

    <Fact>
    Public Sub StartListsTheInboxWithUnreadEmailsBold()
        ' Removing the folder checks that starting the form creates it again.
        Directory.Delete(Inbox, True)
        Start()
        Assert.True(Directory.Exists(Inbox))
        m_oForm.Dispose()
        ' The X-Mail-Status header marks this email as read. The store sorts files by the hex of
        ' the id: "id 1" gives 69642031 and "id/2" gives 69642f32, so Plain comes first.
        m_oStore.SaveEmailById("Inbox", "X-Mail-Status: Read" & vbCrLf & Plain, "id 1")
        m_oStore.SaveEmailById("Inbox", Html, "id/2")
        Start()
        Assert.Equal(2, m_oForm.lstMails.Items.Count)
        Assert.Equal("alice@example.org|Plain <1>|Mon, 14 Dec 2026 10:00:00 +0000", Row(0))
        Assert.False(m_oForm.lstMails.Items(0).Font.Bold)
        ' Html has no Date header, so its last column is empty.
        Assert.Equal("eve@example.org|Html|", Row(1))
        Assert.True(m_oForm.lstMails.Items(1).Font.Bold)
    End Sub

    <Fact>
    Public Sub Pop3RetrievesNewEmailsAndDeletesThemOnTheServer()
        OnServer(Plain, Html)
        Start()
        Retrieve()
        Assert.Equal("Completed", m_oForm.sBar.Text)
        Assert.Equal(2, m_oForm.lstMails.Items.Count)
        Assert.True(m_oForm.lstMails.Items(0).Font.Bold AndAlso m_oForm.lstMails.Items(1).Font.Bold)
        ' The copy is not kept, so both emails must be gone from new and cur.
        Assert.Equal(0, OnServerCount())
    End Sub

    <Fact>
    Public Sub Pop3LeavesACopyAndFetchesNothingAgain()
        OnServer(Plain)
        Start()
        Retrieve(leaveCopy:=True)
        Assert.Equal(1, OnServerCount())
        ' Showing the email marks it read. The second retrieval must neither fetch it again nor
        ' lose that mark.
        m_oForm.ShowEmail(CStr(m_oForm.lstMails.Items(0).Tag))
        Retrieve(leaveCopy:=True)
        Assert.Equal("Completed", m_oForm.sBar.Text)
        Assert.Equal(1, m_oForm.lstMails.Items.Count)
        Assert.False(m_oForm.lstMails.Items(0).Font.Bold)
        Assert.Equal(1, OnServerCount())
    End Sub

    <Fact>
    Public Sub Imap4RetrievesNewEmailsAndDeletesThemOnTheServer()
        OnServer(Plain, Html)
        Start()
        Retrieve(imap:=True)
        Assert.Equal("Completed", m_oForm.sBar.Text)
        Assert.Equal(2, m_oForm.lstMails.Items.Count)
        ' One file in the store for each retrieved email.
        Assert.Equal(2, Directory.GetFiles(Inbox).Length)
        Assert.Equal(0, OnServerCount())
    End Sub

    <Fact>
    Public Sub CancelStopsTheTaskAtOnce()
        ' Accepts the connection but never sends anything, so the client stays stuck connecting
        ' until it is cancelled.
        Dim silent As New Net.Sockets.TcpListener(Net.IPAddress.Parse("127.0.0.2"), 110)
        silent.Start()
        Try
            Start()
            m_oForm.txtServer.Text = "127.0.0.2"
            m_oForm.txtUser.Text = "test"
            m_oForm.txtPassword.Text = "test"
            m_oForm.btnRetrieve.PerformClick()
            ' Waits until the form's connection attempt reaches the listener.
            Pump(AddressOf silent.Pending, 5)
            Dim peer As Net.Sockets.TcpClient = silent.AcceptTcpClient()
            ' The second click, while the button reads Cancel, must set the status at once.
            m_oForm.btnRetrieve.PerformClick()
            Assert.Equal("Task has been cancelled", m_oForm.sBar.Text)
            ' Closing the socket makes the stuck connection fail. After a second of pumping, that
            ' failure must not have overwritten the cancelled status or the button text.
            peer.Close()
            Threading.Thread.Sleep(1000)
            Application.DoEvents()
            Assert.Equal("Task has been cancelled", m_oForm.sBar.Text)
            Assert.Equal("Retrieve Email", m_oForm.btnRetrieve.Text)
        Finally
            silent.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub MistakesAndFailuresAreReported()
        Start()
        m_oForm.txtServer.Text = "127.0.0.1"
        ' Only the server is filled in, so the form must refuse with a message box and start no
        ' task.
        Assert.Equal("Please input server, user and password", Answer(DialogResult.OK, AddressOf m_oForm.btnRetrieve.PerformClick))
        Assert.Equal("Retrieve Email", m_oForm.btnRetrieve.Text)
        Retrieve(password:="wrong")
        Assert.Contains("Authentication failed", m_oForm.sBar.Text)
    End Sub

    <Fact>
    Public Sub ReadingAPlainEmailShowsItsPageAndMarksItRead()
        m_oStore.SaveEmailById("Inbox", Plain, "p1")
        Start()
        m_oForm.lstMails.Items(0).Selected = True
        ' ListView has no PerformClick, so the protected OnClick is invoked through reflection, as
        ' a user's click would raise it.
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(m_oForm.lstMails, {EventArgs.Empty})
        Assert.Equal("<font face=""Courier New,Arial"" size=2><b>From:</b> <a href=""mailto:alice@example.org"">Alice</a><br>" &
                     "<b>To:</b> <a href=""mailto:bob@example.org"">Bob</a>;<a href=""mailto:carol@example.org"">carol@example.org</a><br>" &
                     "<b>CC:</b> <a href=""mailto:dave@example.org"">Dave</a><br><b>Subject:</b> Plain &lt;1&gt;</font><br><hr>" &
                     "Hi&nbsp;&nbsp;Bob,<br>&lt;b&gt;x&lt;/b&gt;&nbsp;&amp;&nbsp;y<br>", m_oForm.webMail.Text)
        ' Reading the email writes the read mark into the stored email itself.
        Assert.Contains("X-Mail-Status: Read", m_oStore.GetEmailById("Inbox", "p1"))
        Assert.False(m_oForm.lstMails.Items(0).Font.Bold)
    End Sub

    <Fact>
    Public Sub ReadingAnHtmlEmailSavesItsAttachmentsAndPointsTheImagesAtThem()
        m_oStore.SaveEmailById("Inbox", Html, "h1")
        Start()
        m_oForm.ShowEmail("h1")
        Dim folder As String = Application.StartupPath & "\temp\6831\"
        Assert.Equal("notes", File.ReadAllText(folder & "notes.txt"))
        Assert.Equal(4, File.ReadAllBytes(folder & "pic.png").Length)
        Assert.Equal("ab", File.ReadAllText(folder & "ab"))
        ' The script must be stripped from the page.
        Assert.DoesNotContain("<script", m_oForm.webMail.Text)
        ' The cid reference is replaced by the path of the saved image.
        Assert.Contains("<p><img src=""" & folder & "pic.png""></p>", m_oForm.webMail.Text)
        Assert.Contains("<a href=""" & folder & "notes.txt"" target=""_blank"">notes.txt</a>", m_oForm.webMail.Text)
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheConfirmedEmailsWithTheirPages()
        m_oStore.SaveEmailById("Inbox", Html, "h1")
        m_oStore.SaveEmailById("Inbox", Plain, "p1")
        Start()
        m_oForm.ShowEmail("h1")
        ' Item 0 is h1, because the store's hex file name for h1 sorts before p1's.
        m_oForm.lstMails.Items(0).Selected = True
        ' Answering No must leave both emails.
        Answer(DialogResult.No, AddressOf m_oForm.btnDel.PerformClick)
        Assert.Equal(2, m_oForm.lstMails.Items.Count)
        Answer(DialogResult.Yes, AddressOf m_oForm.btnDel.PerformClick)
        Assert.Equal("p1", CStr(m_oForm.lstMails.Items(0).Tag))
        ' IsEmailExisted returns 0 when the email exists, so p1 remains and h1 is gone.
        Assert.Equal(0, m_oStore.IsEmailExisted("Inbox", "p1"))
        Assert.NotEqual(0, m_oStore.IsEmailExisted("Inbox", "h1"))
        ' Deleting h1 also removes the page and attachment folder that ShowEmail created for it.
        Assert.False(File.Exists(Application.StartupPath & "/temp/6831.htm") OrElse Directory.Exists(Application.StartupPath & "/temp/6831"))
    End Sub
End Class
