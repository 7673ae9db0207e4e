' A plain stand-in for the browser ActiveX control (COM, a renderer), which can't be had here:
' it renders nothing and shows the text of the file that it is told to navigate to.
Public Class AxWebBrowser
    Inherits TextBox
    Implements System.ComponentModel.ISupportInitialize

    Public Property OcxState As AxHost.State

    Public Sub New()
        Me.Multiline = True
        Me.ReadOnly = True
        Me.ScrollBars = ScrollBars.Vertical
    End Sub

    Public Sub Navigate(ByVal URL As String)
        Text = System.IO.File.ReadAllText(URL)
    End Sub

    Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
    End Sub

    Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
    End Sub
End Class
