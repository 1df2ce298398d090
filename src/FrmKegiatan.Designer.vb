Partial Class FrmKegiatan
    Inherits System.Windows.Forms.Form

    Private dgvKegiatan As New DataGridView
    Private txtNama As New TextBox
    Private txtCallsignStasiun As New TextBox
    Private txtCallsignOperator As New TextBox
    Private txtGrid As New TextBox
    Private WithEvents btnBaru As New Button
    Private WithEvents btnUbah As New Button
    Private WithEvents btnHapus As New Button
    Private WithEvents btnPilih As New Button
    Private btnBatal As New Button

End Class
