''' <summary>
''' Rekap log kegiatan aktif (hanya baca): jumlah QSO, callsign berbeda, QSO per band x mode, serta
''' QSO pertama dan terakhir (UTC).
''' </summary>
Public Class FrmRekap

    ' Urutan baris dan kolom tabel; band atau mode lain menyusul di belakang.
    Private Shared ReadOnly UrutanBand() As String = {"160m", "80m", "40m", "30m", "20m", "17m", "15m", "12m", "10m",
                                                      "6m", "2m", "70cm", "23cm", "13cm", "3cm"}
    ''' <summary>
    ''' Modes not in this list are placed after these, in alphabetical order.
    ''' </summary>
    Private Shared ReadOnly UrutanMode() As String = {"SSB", "FM", "CW", "AM", "RTTY", "FT8", "FT4", "PSK31"}

    Public Sub New(kegiatanId As Integer, kegiatanNama As String, callsignStasiun As String, callsignOperator As String)
        Me.Text = "Rekap Log - " & kegiatanNama
        Me.ClientSize = New Size(640, 470)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False : Me.MinimizeBox = False
        Me.Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)
        TemaKayu.Pasang(Me)
        SusunTampilan()
        lblJudul.Text = kegiatanNama
        lblCallsign.Text = "Stasiun: " & callsignStasiun & "  |  Op: " & callsignOperator
        ' The activity's QSOs are read once when the form is built, and the view is read-only.
        IsiRekap(Database.GetQsoByKegiatan(kegiatanId))
    End Sub

    Private Function BuatPanel(judul As String, lokasi As Point, ukuran As Size) As GroupBox
        Dim grp As New GroupBox With {.Text = "  " & judul, .Location = lokasi, .Size = ukuran,
            .BackColor = TemaKayu.Panel, .ForeColor = TemaKayu.Tua, .Font = New Font(Me.Font, FontStyle.Bold)}
        AddHandler grp.Paint, AddressOf TemaKayu.GambarBorderPanel
        Me.Controls.Add(grp)
        Return grp
    End Function

    Private Sub SusunTampilan()
        Dim pnlRingkas = BuatPanel("Ringkasan", New Point(12, 12), New Size(616, 150))
        lblJudul.Location = New Point(12, 24) : lblJudul.AutoSize = True
        lblJudul.Font = New Font(Me.Font.FontFamily, 12.0F, FontStyle.Bold)
        lblCallsign.Location = New Point(12, 50)
        lblJumlahQso.Location = New Point(12, 78)
        lblJumlahCallsign.Location = New Point(220, 78)
        lblQsoPertama.Location = New Point(12, 104)
        lblQsoTerakhir.Location = New Point(12, 124)
        For Each l In New Label() {lblJudul, lblCallsign, lblJumlahQso, lblJumlahCallsign, lblQsoPertama, lblQsoTerakhir}
            l.AutoSize = True
            l.ForeColor = TemaKayu.Tua
            ' The title keeps its 12 pt font, the station line is regular, and every other label
            ' is bold.
            If l IsNot lblJudul Then l.Font = New Font(Me.Font, If(l Is lblCallsign, FontStyle.Regular, FontStyle.Bold))
            pnlRingkas.Controls.Add(l)
        Next

        Dim pnlTabel = BuatPanel("QSO per Band x Mode", New Point(12, 172), New Size(616, 240))
        dgvBandMode.Location = New Point(10, 25)
        dgvBandMode.Size = New Size(596, 205)
        TemaKayu.GayaTabel(dgvBandMode)
        pnlTabel.Controls.Add(dgvBandMode)
        lblKosong.Text = "Belum ada QSO di kegiatan ini."
        lblKosong.Location = New Point(12, 30) : lblKosong.AutoSize = True
        lblKosong.Font = New Font(Me.Font, FontStyle.Bold) : lblKosong.ForeColor = Color.DarkRed
        lblKosong.Visible = False
        pnlTabel.Controls.Add(lblKosong)

        ' The button is local because it only closes the form through DialogResult.Cancel and
        ' CancelButton.
        Dim btnTutup As New Button With {.Text = "Tutup", .Location = New Point(543, 424), .Size = New Size(85, 32)}
        TemaKayu.GayaTombol(btnTutup, False)
        btnTutup.DialogResult = DialogResult.Cancel
        Me.CancelButton = btnTutup
        Me.Controls.Add(btnTutup)
    End Sub

    ' Posisi dalam urutan; nilai di luar daftar menyusul di belakang.
    Private Shared Function Urutan(daftar() As String, nilai As String) As Integer
        Dim i As Integer = Array.IndexOf(daftar, nilai)
        ' Every unknown value gets the same position, daftar.Length. The ThenBy below then sorts
        ' those alphabetically.
        Return If(i < 0, daftar.Length, i)
    End Function

    Private Sub IsiRekap(dt As DataTable)
        Dim hitung As New Dictionary(Of String, Integer)
        Dim callsign As New HashSet(Of String)
        Dim band As New List(Of String), mode As New List(Of String)
        Dim waktu As New List(Of String)
        For Each r As DataRow In dt.Rows
            ' A DBNull band or mode becomes "", which then gets its own row or column.
            Dim b As String = Convert.ToString(r("Band")), m As String = Convert.ToString(r("Mode"))
            If Not band.Contains(b) Then band.Add(b)
            If Not mode.Contains(m) Then mode.Add(m)
            ' The key joins band and mode with "|", e.g. "20m|SSB".
            Dim kunci As String = b & "|" & m
            hitung(kunci) = If(hitung.ContainsKey(kunci), hitung(kunci), 0) + 1
            ' Callsigns are trimmed and upper-cased, so "yb0abc " and "YB0ABC" count as one.
            callsign.Add(Convert.ToString(r("Callsign")).Trim().ToUpper())
            ' When both date and time are empty, Trim leaves "", which sorts first.
            waktu.Add((Convert.ToString(r("TanggalUTC")) & " " & Convert.ToString(r("WaktuUTC"))).Trim())
        Next
        ' Ordinal text order. For example, "2026-12-15 07:11:05" sorts before "2026-12-15
        ' 10:00:00".
        waktu.Sort(StringComparer.Ordinal)
        ' Example: bands {"2m", "40m", "11m"} get positions 10, 2 and 15, giving the order 40m,
        ' 2m, 11m.
        band = band.OrderBy(Function(x) Urutan(UrutanBand, x)).ThenBy(Function(x) x).ToList()
        mode = mode.OrderBy(Function(x) Urutan(UrutanMode, x)).ThenBy(Function(x) x).ToList()

        lblJumlahQso.Text = "Jumlah QSO: " & dt.Rows.Count
        lblJumlahCallsign.Text = "Callsign berbeda: " & callsign.Count
        lblQsoPertama.Text = "QSO pertama: " & If(waktu.Count > 0, waktu(0) & " UTC", "-")
        lblQsoTerakhir.Text = "QSO terakhir: " & If(waktu.Count > 0, waktu(waktu.Count - 1) & " UTC", "-")
        lblKosong.Visible = (dt.Rows.Count = 0)
        dgvBandMode.Visible = (dt.Rows.Count > 0)
        ' With no QSOs the table stays hidden and no columns are built.
        If dt.Rows.Count = 0 Then Exit Sub

        ' Baris per band, kolom per mode, ditambah kolom dan baris Total.
        Dim jumlah As Func(Of String, String, Integer) =
            Function(b, m) If(hitung.ContainsKey(b & "|" & m), hitung(b & "|" & m), 0)
        dgvBandMode.Columns.Add("Band", "Band")
        For Each m In mode
            dgvBandMode.Columns.Add(m, m)
        Next
        dgvBandMode.Columns.Add("Total", "Total")
        For Each b In band
            Dim isi As New List(Of Object) From {b}
            For Each m In mode
                isi.Add(jumlah(b, m))
            Next
            ' The row total is the sum over the shown modes for that band.
            isi.Add(mode.Sum(Function(m) jumlah(b, m)))
            dgvBandMode.Rows.Add(isi.ToArray())
        Next
        Dim total As New List(Of Object) From {"Total"}
        For Each m In mode
            total.Add(band.Sum(Function(b) jumlah(b, m)))
        Next
        ' Every row was counted under exactly one band and mode, so the grand total equals the
        ' number of rows.
        total.Add(dt.Rows.Count)
        dgvBandMode.Rows.Add(total.ToArray())
        ' The last row added is the Total row, shown in bold.
        dgvBandMode.Rows(dgvBandMode.Rows.Count - 1).DefaultCellStyle.Font = New Font(dgvBandMode.Font, FontStyle.Bold)
    End Sub

End Class
