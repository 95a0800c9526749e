' About dialog that shows the product version when it loads, closes when OK is clicked, and opens
' a web address in the system's default handler when its link is clicked.
Namespace mGALSyncDesktop
Public Class frmAbout
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub frmAbout_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'set the version of GALSync
        Dim sVersion As String = "Version " & Mid(Application.ProductVersion, 1, Len(Application.ProductVersion) - 2)
        lblVersion.Text = sVersion
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

    Private Sub lnkSlipstream_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkSlipstream.LinkClicked
        Dim sWebsiteURI As String = "http://www.northwindsoftware.example"
        ' The address is passed straight to the shell, which picks the program that opens it.
        System.Diagnostics.Process.Start(sWebsiteURI)
    End Sub

End Class
End Namespace
