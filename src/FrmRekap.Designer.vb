Partial Class FrmRekap
    Inherits System.Windows.Forms.Form

    Private lblJudul As New Label
    Private lblCallsign As New Label
    Private lblJumlahQso As New Label
    Private lblJumlahCallsign As New Label
    Private lblQsoPertama As New Label
    Private lblQsoTerakhir As New Label
    Private lblKosong As New Label
    Private dgvBandMode As New DataGridView

End Class
