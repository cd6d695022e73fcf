''' <summary>
''' Dialog asking the user to agree to usage reporting.
''' </summary>
Public Class frmGA
    Private Const GATermsURL As String = "https://www.google.com/analytics/terms/us.html"

    Private Sub frmGA_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lblInfo.Text = UA.getName() & " would like to send Google Analytics its name and version, " &
            "an anonymous user hash, and when it starts and ends. Nothing else is sent." &
            vbCrLf & vbCrLf & "Do you agree?"
    End Sub

    Private Sub cmbYes_Click(sender As Object, e As EventArgs) Handles cmbYes.Click
        ' Setting DialogResult lets a caller that opened this form with ShowDialog read Yes as
        ' consent, while closing the window any other way returns Cancel.
        DialogResult = DialogResult.Yes
        Close()
    End Sub

    Private Sub cmbNo_Click(sender As Object, e As EventArgs) Handles cmbNo.Click
        ' No is set explicitly, so the caller can tell a refusal apart from the Cancel result of
        ' simply closing the window.
        DialogResult = DialogResult.No
        Close()
    End Sub

    Private Sub lblGALink_Click(sender As Object, e As EventArgs) Handles lblGALink.Click
        ' Each click creates a new cBrowser, calls init on it and navigates the result to the
        ' terms page; the form keeps no browser instance.
        Call New cBrowser().init().Navigate(GATermsURL)
    End Sub

    Private Sub lblPrivacyLink_Click(sender As Object, e As EventArgs) Handles lblPrivacyLink.Click
        ' The privacy policy's address is the calling application's appSettings key privacyURL.
        Call New cBrowser().init().Navigate(Configuration.ConfigurationManager.AppSettings("privacyURL"))
    End Sub
End Class
