Namespace Global.Manager
    ''' <summary>
    ''' Shown by the licence checks at design time with a demo key: it shows the registration code
    ''' (clsImgManager.RegCode) that a user sends to obtain a key, and closes.
    ''' </summary>
    Public Class frmRegistration
        Inherits Form

        Private lblCode As New Label
        Private btnClose As New Button

        Public Sub New()
            Text = "Registration"
            FormBorderStyle = FormBorderStyle.FixedDialog
            ClientSize = New Size(320, 90)
            lblCode.SetBounds(12, 12, 296, 36)
            lblCode.Text = "Registration code: " & clsImgManager.RegCode
            btnClose.SetBounds(233, 55, 75, 25)
            btnClose.Text = "Close"
            btnClose.DialogResult = DialogResult.OK
            AcceptButton = btnClose
            Controls.AddRange(New Control() {lblCode, btnClose})
        End Sub
    End Class
End Namespace
