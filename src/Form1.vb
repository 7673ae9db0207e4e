Imports ANPOPLib

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The handlers marked Handles m_oPop3 run retrieval as a chain of events. Connect leads to
    ''' OnConnected, then GetTotalOfMails, then GetMsgID for each message, then Retrieve or Close,
    ''' then Delete or Close, and finally OnClosed reloads the list.
    ''' </summary>
    Private WithEvents m_oPop3 As POPMAINClass = Nothing
    Private m_oMsg As POPMSGClass = Nothing
    Private m_oLocalMsg As POPMSGClass = Nothing
    ''' <summary>
    ''' Store used by the server event handlers to test for and save downloaded mail; the list view,
    ''' display and delete paths use m_oLocalStore instead, and both address the SZ_INBOX mailbox.
    ''' </summary>
    Private m_oStore As MSGSTOREClass = Nothing
    Private m_oLocalStore As MSGSTOREClass = Nothing
    Private ReadOnly SZ_INBOX As String = "Inbox"
    ''' <summary>
    ''' Folder under the application directory that holds the rendered .htm of each viewed email and
    ''' one attachment subfolder per email.
    ''' </summary>
    Private m_szFolder As String = ""
    ''' <summary>
    ''' Set by OnError so that OnClosed does not overwrite the error text in the status bar with
    ''' "Completed".
    ''' </summary>
    Private m_bError As Boolean = False
    ''' <summary>
    ''' Server message count from OnGetTotalOfMails; handlers compare a message number against it to
    ''' decide when to Close the session.
    ''' </summary>
    Private m_nTotalCount As Long = 0
    ''' <summary>
    ''' Message ids in the order OnGetMsgID delivers them, so index lMsg - 1 holds the id of message
    ''' lMsg only while those events arrive in message order.
    ''' </summary>
    Private m_arMessageIds As ArrayList = New ArrayList()
    ''' <summary>
    ''' Running byte total for the message currently downloading; OnRetrieve resets it and
    ''' OnReceiving adds to it.
    ''' </summary>
    Private m_nCurSize As Long = 0
    ''' <summary>
    ''' Copy of the checkbox taken when a run starts, so changing the box mid-run has no effect on
    ''' that run.
    ''' </summary>
    Private m_bLeaveCopy As Boolean = False
    Private m_nLastMessage As Integer

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        CreateObjectInNeed()
    End Sub

    ''' <summary>
    ''' Creates each library object only if it is still Nothing, so repeated calls from the
    ''' constructor and every Retrieve click are harmless. The local store branch runs once, setting
    ''' the temp folder and filling the list.
    ''' </summary>
    Private Sub CreateObjectInNeed()
        If m_oPop3 Is Nothing Then
            m_oPop3 = New POPMAINClass()
        End If
        If m_oMsg Is Nothing Then
            m_oMsg = New POPMSGClass()
        End If
        If m_oLocalMsg Is Nothing Then
            m_oLocalMsg = New POPMSGClass()
        End If
        If m_oStore Is Nothing Then
            m_oStore = New MSGSTOREClass()
        End If
        If m_oLocalStore Is Nothing Then
            m_oLocalStore = New MSGSTOREClass()
            m_szFolder = Application.StartupPath & "\temp"
            LoadLocalMails()
        End If
    End Sub

    <STAThread()> _
    Public Shared Sub Main()
        Application.Run(New Form1())
    End Sub

    Protected Delegate Sub UpdateStatusDelegate(ByVal v As String)
    ''' <summary>
    ''' Library events may be raised off the UI thread, so the call re-posts itself with BeginInvoke
    ''' and returns at once without waiting for the status bar to change.
    ''' </summary>
    Protected Sub UpdateStatus(ByVal v As String)
        If Me.InvokeRequired Then
            Dim args(0) As Object
            args(0) = v
            Dim d As UpdateStatusDelegate = New UpdateStatusDelegate(AddressOf UpdateStatus)
            BeginInvoke(d, args)
        Else
            Me.sBar.Text = v
        End If
    End Sub

    Protected Delegate Sub UpdateBtnTextDelegate(ByVal v As String)
    Protected Sub UpdateBtnText(ByVal v As String)
        If Me.InvokeRequired Then
            Dim args(0) As Object
            args(0) = v
            Dim d As UpdateBtnTextDelegate = New UpdateBtnTextDelegate(AddressOf UpdateBtnText)
            BeginInvoke(d, args)
        Else
            Me.btnRetrieve.Text = v
        End If
    End Sub


    Protected Delegate Sub LoadLocalMailsDelegate()
    ''' <summary>
    ''' Rebuilds the list from the local inbox. When called from a library event thread it queues
    ''' itself on the UI thread and exits; the locals declared above are unused in that case.
    ''' </summary>
    Protected Sub LoadLocalMails()
        Dim szSubject As String
        Dim szDate As String
        Dim i As Long
        Dim szId As String
        Dim nCount As Long
        Dim szFName As String
        Dim oMsg As POPMSGClass = m_oLocalMsg
        Dim oStore As MSGSTOREClass = m_oLocalStore

        If Me.InvokeRequired Then
            Dim d As LoadLocalMailsDelegate = New LoadLocalMailsDelegate(AddressOf LoadLocalMails)
            BeginInvoke(d)
            Exit Sub
        End If

        ' A nonzero result means the inbox does not exist yet. If creating it also fails, End
        ' stops the whole application, because the list cannot work without a mailbox.
        If oStore.IsMailBoxExisted(SZ_INBOX) <> 0 Then
            If oStore.CreateMailBox(SZ_INBOX) <> 0 Then
                MessageBox.Show("Create inbox failed")
                End
            End If
        End If

        lstMails.Items.Clear()

        nCount = oStore.GetEmailCount(SZ_INBOX)

        ' GetEmailId takes 0-based positions, so items run 0 through count - 1; a count of zero
        ' leaves the list empty.
        For i = 0 To nCount - 1
            szId = oStore.GetEmailId(SZ_INBOX, i)
            szFName = oStore.GetEmailFileName(SZ_INBOX, szId)

            oMsg.LoadHeader(szFName)

            Dim obj As ListViewItem           'define a listitem
            Dim oSubItem As ListViewItem.ListViewSubItem
            Dim szSender As String

            szSender = oMsg.GetFromAddress()
            szSubject = oMsg.GetSubject()
            szDate = oMsg.GetDate()

            obj = lstMails.Items.Add(szSender)

            ' A message with no X-Mail-Status header has never been opened here, because ShowEmail
            ' writes that header on first view, so it is shown in bold.
            If oMsg.GetHeaderItem("X-Mail-Status") = "" Then
                obj.Font = New System.Drawing.Font(obj.Font, FontStyle.Bold)
            End If
            ' The Tag holds the store id that the click and delete handlers pass back to the
            ' store.
            obj.Tag = szId
            'create subitems for listitem, and display date and subject
            oSubItem = New ListViewItem.ListViewSubItem()
            oSubItem.Text = szSubject
            obj.SubItems.Add(oSubItem)
            oSubItem = Nothing
            oSubItem = New ListViewItem.ListViewSubItem()
            oSubItem.Text = szDate
            'add the subitems to listitem
            obj.SubItems.Add(oSubItem)
        Next
    End Sub

    ''' <summary>
    ''' Only the first selected item is shown. Its bold is cleared on screen to match the Read
    ''' header that ShowEmail writes to the stored file.
    ''' </summary>
    Private Sub lstMails_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstMails.Click
        Dim lists As ListView.SelectedListViewItemCollection = lstMails.SelectedItems

        If lists.Count = 0 Then
            Exit Sub
        End If

        ShowEmail(lists.Item(0).Tag)
        If lists.Item(0).Font.Bold = True Then
            lists.Item(0).Font = New System.Drawing.Font(lists.Item(0).Font, FontStyle.Regular)
        End If
    End Sub


    Private Sub btnRetrieve_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRetrieve.Click
        ' The button caption doubles as state: "Retrieve Email" means idle, and "Cancel" means a
        ' session is in progress and a click aborts it.
        If btnRetrieve.Text = "Retrieve Email" Then
            If txtServer.Text = "" Or txtUser.Text = "" Or txtPassword.Text = "" Then
                MessageBox.Show("Please input server, user and password")
                Return
            End If

            btnRetrieve.Text = "Cancel"
            m_bError = False
            If chkLeaveCopy.Checked Then
                m_bLeaveCopy = True
            Else
                m_bLeaveCopy = False
            End If

            CreateObjectInNeed()
            m_arMessageIds.Clear()
            sBar.Text = "Connecting " & txtServer.Text & " ..."

            ' Ports 143 and 110 are the standard IMAP4 and POP3 ports.
            If chkIMAP4.Checked Then
                m_oPop3.IMAP4Connection = 1
                m_oPop3.ServerPort = 143
            Else
                m_oPop3.IMAP4Connection = 0
                m_oPop3.ServerPort = 110
            End If

            m_oPop3.Connect(Trim(txtServer.Text), Trim(txtUser.Text), Trim(txtPassword.Text))
        Else
            m_oPop3.Terminate()
            btnRetrieve.Text = "Retrieve Email"
            sBar.Text = "Task has been cancelled"
        End If
    End Sub

    Private Sub m_oPop3_OnConnected() Handles m_oPop3.OnConnected
        UpdateStatus("Connected")
        m_oPop3.GetTotalOfMails()
    End Sub

    Private Sub m_oPop3_OnClosed() Handles m_oPop3.OnClosed
        If m_bError = False Then
            UpdateStatus("Completed")
        End If
        UpdateBtnText("Retrieve Email")
        LoadLocalMails()
    End Sub

    ''' <summary>
    ''' An empty server mailbox is closed at once, so OnClosed still resets the button. Otherwise
    ''' ids are requested for messages 1 through lCount, 1-based.
    ''' </summary>
    Private Sub m_oPop3_OnGetTotalOfMails(ByVal lCount As Integer) Handles m_oPop3.OnGetTotalOfMails
        Dim i As Long

        m_nTotalCount = lCount
        UpdateStatus("Total " & lCount & " emails on server")

        If lCount = 0 Then
            m_oPop3.Close()
            Exit Sub
        End If

        For i = 1 To lCount
            m_oPop3.GetMsgID(i)
        Next i
    End Sub

    ''' <summary>
    ''' Resets the button here, since the session may not reach OnClosed.
    ''' </summary>
    Private Sub m_oPop3_OnError(ByVal lError As Integer, ByVal ErrDescription As String) Handles m_oPop3.OnError
        m_bError = True
        UpdateStatus(ErrDescription)
        UpdateBtnText("Retrieve Email")
    End Sub

    Private Sub m_oPop3_OnGetMsgID(ByVal sMsgID As String, ByVal lMsg As Integer) Handles m_oPop3.OnGetMsgID
        m_arMessageIds.Add(sMsgID)
        UpdateStatus("Checking " & lMsg & " ...")

        ' A zero result skips the download. If the skipped message is the last one, the session
        ' closes here, because no Retrieve or Delete event will follow to close it.
        If m_oStore.IsEmailExisted(SZ_INBOX, sMsgID) = 0 Then
            If lMsg = m_nTotalCount Then
                m_oPop3.Close()
            End If
        Else
            m_oPop3.Retrieve(lMsg)
        End If
    End Sub


    Private Sub m_oPop3_OnRetrieved(ByVal sData As String, ByVal lMsg As Integer) Handles m_oPop3.OnRetrieved
        ' lMsg is 1-based and the id list 0-based; for example, message 2 uses index 1. A failed
        ' save only warns, and the session goes on.
        If m_oStore.SaveEmailById(SZ_INBOX, sData, m_arMessageIds(lMsg - 1)) <> 0 Then
            MessageBox.Show("Warning: save email to inbox failed")
        End If

        ' When leaving copies, the session closes after saving the last message. Otherwise each
        ' message is deleted from the server, and OnDeleted closes after the last delete.
        If m_bLeaveCopy = True Then
            If lMsg = m_nTotalCount Then
                m_oPop3.Close()
            End If
        Else
            m_oPop3.Delete(lMsg)
        End If
    End Sub

    Private Sub m_oPop3_OnDeleted(ByVal lMsg As Integer) Handles m_oPop3.OnDeleted
        UpdateStatus("Deleted " & lMsg)
        If m_nTotalCount = lMsg Then
            m_oPop3.Close()
        End If
    End Sub

    Private Sub m_oPop3_OnRetrieve(ByVal lMsg As Integer) Handles m_oPop3.OnRetrieve
        m_nCurSize = 0
        UpdateStatus("Start to retrieve " & lMsg & "...")
    End Sub


    ''' <summary>
    ''' lBytes is the size of one received chunk, so the total grows through the download until the
    ''' next OnRetrieve resets it.
    ''' </summary>
    Private Sub m_oPop3_OnReceiving(ByVal lBytes As Integer, ByVal lMsg As Integer) Handles m_oPop3.OnReceiving
        m_nCurSize = m_nCurSize + lBytes
        UpdateStatus("Retrieved " & m_nCurSize & " bytes ...")
    End Sub


    Private Sub btnDel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDel.Click
        Dim lists As ListView.SelectedListViewItemCollection = lstMails.SelectedItems

        If lists.Count = 0 Then
            Exit Sub
        End If

        If MessageBox.Show("Do you want to delete all selected emails", "", MessageBoxButtons.YesNo) = DialogResult.No Then
            Exit Sub
        End If

        Dim szId As String

        ' SelectedItems is a live collection, so removing item 0 from the list shrinks it and the
        ' loop moves on. Exit Do on a store failure keeps the loop from retrying the same item
        ' forever.
        Do While lists.Count > 0
            szId = lists.Item(0).Tag

            If m_oLocalStore.DeleteEmailById(SZ_INBOX, szId) <> 0 Then
                MessageBox.Show("Delete email failed")
                Exit Do
            End If

            ' Temp file cleanup errors are ignored so the mail is still removed from the list
            ' after the store has deleted it.
            Try
                DeleteTempFiles(szId)
            Catch ex As Exception
            End Try

            lstMails.Items.Remove(lists.Item(0))
        Loop
    End Sub

    ''' <summary>
    ''' Rebuilds the names ShowEmail uses from the stored file name. For example, a stored file
    ''' "...\abc.eml" maps to m_szFolder\abc.htm and the folder m_szFolder\abc. A name with no dot
    ''' makes Substring throw.
    ''' </summary>
    Public Sub DeleteTempFiles(ByVal messageId As String)
        Dim szFile As String
        Dim szHtml As String
        Dim pos As Long
        Dim szAttachFolder As String
        Dim oStore As MSGSTOREClass = m_oLocalStore

        szFile = oStore.GetEmailFileName(SZ_INBOX, messageId)

        pos = szFile.LastIndexOf("\")
        szFile = szFile.Substring(pos + 1)
        pos = szFile.LastIndexOf(".")
        szAttachFolder = szFile.Substring(0, pos)
        szHtml = szAttachFolder & ".htm"
        szHtml = m_szFolder & "\" & szHtml
        szAttachFolder = m_szFolder & "\" & szAttachFolder

        ' Attachments are removed only when the .htm exists, since ShowEmail writes both together.
        If System.IO.File.Exists(szHtml) Then
            System.IO.File.Delete(szHtml)
            DeleteTempAttachments(szAttachFolder)
        End If
    End Sub


    ''' <summary>
    ''' Only files directly in the folder are deleted; Directory.Delete without recursion throws if
    ''' any subfolder remains.
    ''' </summary>
    Public Sub DeleteTempAttachments(ByVal folder As String)
        If System.IO.Directory.Exists(folder) = False Then
            Return
        End If

        Dim files() As String = System.IO.Directory.GetFiles(folder)
        Dim f As String

        For Each f In files
            System.IO.File.Delete(f)
        Next

        System.IO.Directory.Delete(folder)
    End Sub


    ''' <summary>
    ''' Renders the email to HTML once and reuses the cached .htm file on later views. The first
    ''' view also adds X-Mail-Status: Read and exports the message back to its store file, which is
    ''' what LoadLocalMails reads to un-bold it.
    ''' </summary>
    Public Sub ShowEmail(ByVal messageId As String)
        Dim szFile As String
        Dim szHtml As String
        Dim pos As Long
        Dim szAttachFolder As String
        Dim oStore As MSGSTOREClass = m_oLocalStore
        Dim oMsg As POPMSGClass = m_oLocalMsg

        szFile = oStore.GetEmailFileName(SZ_INBOX, messageId)
        oMsg.ImportFile(szFile)

        pos = szFile.LastIndexOf("\")
        szFile = szFile.Substring(pos + 1)
        pos = szFile.LastIndexOf(".")
        szAttachFolder = szFile.Substring(0, pos)
        szHtml = szAttachFolder & ".htm"
        szHtml = m_szFolder & "\" & szHtml
        szAttachFolder = m_szFolder & "\" & szAttachFolder

        If oMsg.CreateFolder(szAttachFolder) <> 0 Then
            MessageBox.Show("Create temporary folder for attachments failed")
            Exit Sub
        End If

        If System.IO.File.Exists(szHtml) = False Then
            oMsg.RawContent = oStore.GetEmailById(SZ_INBOX, messageId)
            Dim szFname As String
            szFname = oStore.GetEmailFileName(SZ_INBOX, messageId)

            oMsg.AddHeader("X-Mail-Status", "Read")
            oMsg.ExportFile(szFname)

            Dim szBody As String
            Dim szContent As String

            ' GetBody must run before GetAttachments, because GetAttachments rewrites cid:
            ' references in szBody through ByRef and appends images that have no content id.
            szBody = GetBody(oMsg)
            szContent = GetSummary(oMsg)
            szContent = szContent & GetAttachments(oMsg, szAttachFolder, szBody) & "<hr>"

            Using stream As System.IO.FileStream = System.IO.File.Create(szHtml)
                ' The header summary and attachment links come first, followed by the body.
                ' Encoding.UTF8.GetBytes writes no byte-order mark.
                Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(szContent + szBody)
                stream.Write(data, 0, data.Length)
            End Using
        End If

        m_oLocalMsg.RawContent = ""
        webMail.Navigate(szHtml)
    End Sub


    ''' <summary>
    ''' A blank display name falls back to the address. For example, ("", "x@y") gives &lt;a
    ''' href="mailto:x@y"&gt;x@y&lt;/a&gt;, with both parts HTML-encoded.
    ''' </summary>
    Public Function GenerateAddrLink(ByVal name As String, ByVal addr As String) As String
        If Trim(name) = "" Then
            name = addr
        End If

        Return "<a href=""mailto:" & System.Net.WebUtility.HtmlEncode(addr) & """>" & System.Net.WebUtility.HtmlEncode(name) & "</a>"
    End Function

    Public Function GetSummary(ByRef oMsg As POPMSGClass) As String
        Dim szSummary As String
        Dim nCount As Integer
        Dim i As Integer

        szSummary = ""

        szSummary = "<font face=""Courier New,Arial"" size=2>"
        szSummary = szSummary + "<b>From:</b> " & GenerateAddrLink(oMsg.GetFrom(), oMsg.GetFromAddress()) + "<br>"

        ' Recipient indexes are 1-based, and ";" goes only between entries, so three recipients
        ' get two separators. The To and CC lines are left out when their count is zero.
        nCount = oMsg.GetRecipientCount()
        If nCount > 0 Then
            szSummary = szSummary + "<b>To:</b> "
            For i = 1 To nCount
                szSummary = szSummary + GenerateAddrLink(oMsg.GetRecipientName(i), oMsg.GetRecipientAddr(i))
                If i <> nCount Then
                    szSummary = szSummary + ";"
                End If
            Next

            szSummary = szSummary + "<br>"
        End If

        nCount = oMsg.GetCCCount()
        If nCount > 0 Then
            szSummary = szSummary + "<b>CC:</b> "
            For i = 1 To nCount
                szSummary = szSummary + GenerateAddrLink(oMsg.GetCCName(i), oMsg.GetCCAddr(i))
                If i <> nCount Then
                    szSummary = szSummary + ";"
                End If
            Next

            szSummary = szSummary + "<br>"
        End If
        szSummary = szSummary + "<b>Subject:</b> " & System.Net.WebUtility.HtmlEncode(oMsg.GetSubject())
        szSummary = szSummary & "</font><br>"

        Return szSummary
    End Function

    ''' <summary>
    ''' Saves every attachment into tempFolder and returns a line of links to them. If there are no
    ''' attachments, szContent is never set, and the Nothing result concatenates as an empty string
    ''' in ShowEmail.
    ''' </summary>
    Public Function GetAttachments(ByRef oMsg As POPMSGClass, ByRef tempFolder As String, ByRef bodyText As String) As String
        Dim szContent As String
        Dim nCount As Integer
        Dim i As Integer
        Dim szAttName As String
        Dim szAttId As String
        Dim szExt As String

        nCount = oMsg.GetAttachmentCount()
        If nCount > 0 Then
            szContent = "<font face=""Courier New,Arial"" size=2>"
            szContent = szContent + "<b>Attachments:</b> "
            For i = 1 To nCount
                If oMsg.SaveAttachment(tempFolder, i) <> 0 Then
                    MessageBox.Show("Save attachment to " & tempFolder & " failed")
                End If

                szAttName = oMsg.GetAttachmentName(i)
                ' Takes the last four characters, with Math.Max keeping the start at 1 for short
                ' names. For example, "a.png" gives ".png", while "x.jpeg" gives "jpeg" and
                ' matches no image type.
                szExt = Mid(szAttName, Math.Max(Len(szAttName) - 3, 1))

                If LCase(szExt) = ".gif" Or LCase(szExt) = ".jpg" Or LCase(szExt) = ".bmp" Or LCase(szExt) = ".png" Then
                    szAttId = oMsg.GetContentID(i)
                    ' Inline images referenced as cid:<id> are pointed at the saved file; images
                    ' without a content id are appended below the body instead.
                    If szAttId <> "" Then
                        bodyText = Replace(bodyText, "cid:" & szAttId, System.Net.WebUtility.HtmlEncode(tempFolder & "\" & szAttName))
                    Else
                        bodyText = bodyText & "<hr><img src=""" & System.Net.WebUtility.HtmlEncode(tempFolder & "\" & szAttName) & """>"
                    End If
                End If

                szContent = szContent + "<a href=""" & System.Net.WebUtility.HtmlEncode(tempFolder & "\" & szAttName) & """ target=""_blank"">" & System.Net.WebUtility.HtmlEncode(szAttName) & "</a> "
            Next
            szContent = szContent & "</font><br>"
        End If

        Return szContent
    End Function

    Public Function GetBody(ByRef oMsg As POPMSGClass) As String
        Dim szBody As String

        szBody = oMsg.GetBodyText()

        ' Format 0 is handled as plain text. Encoding runs first so that the &nbsp; and <br>
        ' inserted afterwards are not themselves escaped.
        If oMsg.GetBodyFormat() = 0 Then
            szBody = System.Net.WebUtility.HtmlEncode(szBody)
            szBody = Replace(szBody, " ", "&nbsp;")
            szBody = Replace(szBody, vbCrLf, "<br>")
        Else
            Dim oSanitizer As New Ganss.Xss.HtmlSanitizer()
            ' The cid scheme is allowed so that inline image references survive sanitizing and
            ' GetAttachments can still rewrite them; mailto keeps address links.
            oSanitizer.AllowedSchemes.UnionWith({"cid", "mailto"})
            szBody = oSanitizer.Sanitize(szBody)
        End If

        Return szBody
    End Function

    Private Sub m_oPop3_OnGetMsgHeader(ByVal sData As String, ByVal lMsg As Integer)

    End Sub

    Private Sub m_oPop3_OnGetMsgSize(ByVal lSize As Integer, ByVal lMsg As Integer)

    End Sub

    Private Sub m_oPop3_OnGetSizeOfMails(ByVal lSize As Integer)

    End Sub
End Class
