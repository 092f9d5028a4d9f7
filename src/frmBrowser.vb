Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' Shows the text of the message page (msgPage) until the user clicks the button, which closes it.
''' </summary>
Public Class frmBrowser
    Inherits Form

    Private lblMessage As New Label With {.Dock = DockStyle.Fill, .Padding = New Padding(10), .UseMnemonic = False}
    Private btnClose As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}

    Public Sub New()
        Text = "Emergency Broadcast System"
        Controls.Add(lblMessage)
        Controls.Add(btnClose)
    End Sub

    Private Sub frmBrowser_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        'Fetched as Worker fetches the control file, with the HTML tags stripped out
        Try
            Using client As New WebClient
                lblMessage.Text = WebUtility.HtmlDecode(Regex.Replace(client.DownloadString(msgPage), "<[^>]*>", "")).Trim()
            End Using
        Catch ex As Exception
            lblMessage.Text = "The emergency message could not be loaded."
        End Try
    End Sub
End Class
