Option Strict On
Option Explicit On

Partial Class FrmQsl
    Inherits Form

    Private picPratinjau As New PictureBox
    Private rdoTerpilih As New RadioButton
    Private rdoSemua As New RadioButton
    Private txtJudul1, txtJudul2, txtSub, txtLogo1, txtLogo2 As New TextBox
    Private txtRemarks, txtPesan, txtLinkQr As New TextBox
    Private chkHeader, chkQr, chkWeb As New CheckBox
    Private lblLatar, lblStatus As New Label
    Private WithEvents tmrPratinjau As New Timer With {.Interval = 450}
End Class
