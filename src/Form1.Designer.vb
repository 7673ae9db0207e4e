Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents lstMails As System.Windows.Forms.ListView
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtServer As System.Windows.Forms.TextBox
    Friend WithEvents txtUser As System.Windows.Forms.TextBox
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents chkLeaveCopy As System.Windows.Forms.CheckBox
    Friend WithEvents chkIMAP4 As System.Windows.Forms.CheckBox
    Friend WithEvents colSender As System.Windows.Forms.ColumnHeader
    Friend WithEvents colSubject As System.Windows.Forms.ColumnHeader
    Friend WithEvents colDate As System.Windows.Forms.ColumnHeader
    Friend WithEvents colSort As System.Windows.Forms.ColumnHeader
    Friend WithEvents sBar As System.Windows.Forms.StatusBar
    Friend WithEvents btnRetrieve As System.Windows.Forms.Button
    Friend WithEvents webMail As AxSHDocVw.AxWebBrowser
    Friend WithEvents btnDel As System.Windows.Forms.Button
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Form1))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkLeaveCopy = New System.Windows.Forms.CheckBox()
        Me.btnRetrieve = New System.Windows.Forms.Button()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.txtUser = New System.Windows.Forms.TextBox()
        Me.txtServer = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.webMail = New AxSHDocVw.AxWebBrowser()
        Me.lstMails = New System.Windows.Forms.ListView()
        Me.colSender = New System.Windows.Forms.ColumnHeader()
        Me.colSubject = New System.Windows.Forms.ColumnHeader()
        Me.colDate = New System.Windows.Forms.ColumnHeader()
        Me.colSort = New System.Windows.Forms.ColumnHeader()
        Me.sBar = New System.Windows.Forms.StatusBar()
        Me.btnDel = New System.Windows.Forms.Button()
        Me.chkIMAP4 = New System.Windows.Forms.CheckBox()
        Me.GroupBox1.SuspendLayout()
        CType(Me.webMail, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkIMAP4)
        Me.GroupBox1.Controls.Add(Me.chkLeaveCopy)
        Me.GroupBox1.Controls.Add(Me.btnRetrieve)
        Me.GroupBox1.Controls.Add(Me.txtPassword)
        Me.GroupBox1.Controls.Add(Me.txtUser)
        Me.GroupBox1.Controls.Add(Me.txtServer)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 8)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(216, 176)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "pop3 account"
        '
        'chkLeaveCopy
        '
        Me.chkLeaveCopy.Location = New System.Drawing.Point(8, 120)
        Me.chkLeaveCopy.Name = "chkLeaveCopy"
        Me.chkLeaveCopy.Size = New System.Drawing.Size(200, 24)
        Me.chkLeaveCopy.TabIndex = 9
        Me.chkLeaveCopy.Text = "Leave a copy of message on server"
        '
        'btnRetrieve
        '
        Me.btnRetrieve.Location = New System.Drawing.Point(64, 88)
        Me.btnRetrieve.Name = "btnRetrieve"
        Me.btnRetrieve.Size = New System.Drawing.Size(144, 24)
        Me.btnRetrieve.TabIndex = 7
        Me.btnRetrieve.Text = "Retrieve Email"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(64, 64)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(144, 20)
        Me.txtPassword.TabIndex = 6
        Me.txtPassword.Text = ""
        '
        'txtUser
        '
        Me.txtUser.Location = New System.Drawing.Point(64, 40)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Size = New System.Drawing.Size(144, 20)
        Me.txtUser.TabIndex = 5
        Me.txtUser.Text = ""
        '
        'txtServer
        '
        Me.txtServer.Location = New System.Drawing.Point(64, 16)
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(144, 20)
        Me.txtServer.TabIndex = 4
        Me.txtServer.Text = ""
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 40)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(48, 23)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "User"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(48, 23)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Server"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 64)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(56, 23)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "Password"
        '
        'webMail
        '
        Me.webMail.Enabled = True
        Me.webMail.Location = New System.Drawing.Point(8, 189)
        Me.webMail.OcxState = CType(resources.GetObject("webMail.OcxState"), System.Windows.Forms.AxHost.State)
        Me.webMail.Size = New System.Drawing.Size(552, 150)
        Me.webMail.TabIndex = 1
        '
        'lstMails
        '
        Me.lstMails.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colSender, Me.colSubject, Me.colDate, Me.colSort})
        Me.lstMails.FullRowSelect = True
        Me.lstMails.GridLines = True
        Me.lstMails.HideSelection = False
        Me.lstMails.Location = New System.Drawing.Point(232, 16)
        Me.lstMails.Name = "lstMails"
        Me.lstMails.Size = New System.Drawing.Size(328, 136)
        Me.lstMails.TabIndex = 2
        Me.lstMails.View = System.Windows.Forms.View.Details
        '
        'colSender
        '
        Me.colSender.Text = "From"
        Me.colSender.Width = 100
        '
        'colSubject
        '
        Me.colSubject.Text = "Subject"
        Me.colSubject.Width = 130
        '
        'colDate
        '
        Me.colDate.Text = "Date"
        Me.colDate.Width = 100
        '
        'colSort
        '
        Me.colSort.Text = "0"
        Me.colSort.Width = 0
        '
        'sBar
        '
        Me.sBar.Location = New System.Drawing.Point(0, 351)
        Me.sBar.Name = "sBar"
        Me.sBar.Size = New System.Drawing.Size(568, 22)
        Me.sBar.TabIndex = 3
        '
        'btnDel
        '
        Me.btnDel.Location = New System.Drawing.Point(480, 160)
        Me.btnDel.Name = "btnDel"
        Me.btnDel.Size = New System.Drawing.Size(80, 24)
        Me.btnDel.TabIndex = 4
        Me.btnDel.Text = "Delete"
        '
        'chkIMAP4
        '
        Me.chkIMAP4.Location = New System.Drawing.Point(8, 152)
        Me.chkIMAP4.Name = "chkIMAP4"
        Me.chkIMAP4.Size = New System.Drawing.Size(88, 16)
        Me.chkIMAP4.TabIndex = 10
        Me.chkIMAP4.Text = "IMAP4 server"
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(568, 373)
        Me.Controls.Add(Me.btnDel)
        Me.Controls.Add(Me.sBar)
        Me.Controls.Add(Me.lstMails)
        Me.Controls.Add(Me.webMail)
        Me.Controls.Add(Me.GroupBox1)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "Form1"
        Me.GroupBox1.ResumeLayout(False)
        CType(Me.webMail, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
