Partial Class FormPeta
    Inherits System.Windows.Forms.Form

    Private picPeta As New PictureBox
    Private lvDaftar As New ListView
    Private lblStatus As New Label
    Private btnTutup As New Button

End Class
