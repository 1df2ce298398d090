''' <summary>
''' Dialog pilih kegiatan: daftar kegiatan, buat, ubah, hapus, lalu pilih. Ditutup dengan OK bila
''' satu kegiatan dipilih; properti KegiatanTerpilih* berisi datanya.
''' </summary>
Public Class FrmKegiatan

    ''' <summary>
    ''' Stays -1 unless the dialog is closed with PILIH.
    ''' </summary>
    Public Property KegiatanTerpilihId As Integer = -1
    Public Property KegiatanTerpilihNama As String = ""
    Public Property KegiatanTerpilihCallsignStasiun As String = ""
    Public Property KegiatanTerpilihCallsignOperator As String = ""
    Public Property KegiatanTerpilihGrid As String = ""

    ''' <summary>
    ''' This is a Long because AturDaftar compares it with Convert.ToInt64 of the Id cell.
    ''' </summary>
    Private idDipilih As Long = -1   ' baris yang dipilih setelah daftar dimuat ulang

    Public Sub New()
        Me.Text = "Pilih Kegiatan"
        Me.ClientSize = New Size(640, 440)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False : Me.MinimizeBox = False
        Me.Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)
        TemaKayu.Pasang(Me)
        SusunTampilan()
        ' -1 asks for no particular row to be selected.
        MuatDaftar(-1)
    End Sub

    Private Function BuatPanel(judul As String, lokasi As Point, ukuran As Size) As GroupBox
        Dim grp As New GroupBox With {.Text = "  " & judul, .Location = lokasi, .Size = ukuran,
            .BackColor = TemaKayu.Panel, .ForeColor = TemaKayu.Tua, .Font = New Font(Me.Font, FontStyle.Bold)}
        AddHandler grp.Paint, AddressOf TemaKayu.GambarBorderPanel
        Me.Controls.Add(grp)
        Return grp
    End Function

    Private Sub Isian(grp As GroupBox, judul As String, txt As TextBox, x As Integer, y As Integer, lebar As Integer)
        grp.Controls.Add(New Label With {.Text = judul, .Location = New Point(x, y), .AutoSize = True,
                                         .Font = New Font(Me.Font, FontStyle.Regular)})
        txt.Location = New Point(x, y + 20)
        txt.Width = lebar
        txt.Font = New Font(Me.Font, FontStyle.Regular)
        grp.Controls.Add(txt)
    End Sub

    Private Sub SusunTampilan()
        Dim pnlDaftar = BuatPanel("Daftar Kegiatan", New Point(12, 12), New Size(616, 240))
        dgvKegiatan.Location = New Point(10, 25)
        dgvKegiatan.Size = New Size(596, 205)
        TemaKayu.GayaTabel(dgvKegiatan)
        AddHandler dgvKegiatan.SelectionChanged, AddressOf IsiDariBaris
        ' Columns exist only once binding is done, so AturDaftar runs both right after DataSource
        ' is set and again on this event.
        AddHandler dgvKegiatan.DataBindingComplete, AddressOf AturDaftar
        ' A double-click on a data row acts as PILIH. RowIndex is -1 for the header, which is
        ' ignored.
        AddHandler dgvKegiatan.CellDoubleClick, Sub(s, ev)
                                                    If ev.RowIndex >= 0 Then btnPilih.PerformClick()
                                                End Sub
        pnlDaftar.Controls.Add(dgvKegiatan)

        Dim pnlData = BuatPanel("Data Kegiatan", New Point(12, 262), New Size(616, 115))
        Isian(pnlData, "Nama Kegiatan", txtNama, 10, 25, 300)
        Isian(pnlData, "Callsign Stasiun", txtCallsignStasiun, 320, 25, 135)
        Isian(pnlData, "Callsign Operator", txtCallsignOperator, 465, 25, 135)
        Isian(pnlData, "Grid Locator", txtGrid, 10, 68, 90)
        ' Callsigns and grid are upper-cased as they are typed, so they are stored upper-case.
        For Each t In New TextBox() {txtCallsignStasiun, txtCallsignOperator, txtGrid}
            t.CharacterCasing = CharacterCasing.Upper
        Next
        ' This limits entry to six characters, enough for a six-character locator.
        txtGrid.MaxLength = 6

        btnBaru.Text = "Buat Baru" : btnBaru.Location = New Point(12, 392) : btnBaru.Size = New Size(100, 32)
        btnUbah.Text = "Simpan Perubahan" : btnUbah.Location = New Point(118, 392) : btnUbah.Size = New Size(130, 32)
        btnHapus.Text = "Hapus" : btnHapus.Location = New Point(254, 392) : btnHapus.Size = New Size(80, 32)
        btnPilih.Text = "PILIH" : btnPilih.Location = New Point(444, 392) : btnPilih.Size = New Size(95, 32)
        btnBatal.Text = "Batal" : btnBatal.Location = New Point(545, 392) : btnBatal.Size = New Size(83, 32)
        For Each b In New Button() {btnBaru, btnUbah, btnHapus, btnBatal}
            TemaKayu.GayaTombol(b, False)
        Next
        TemaKayu.GayaTombol(btnPilih, True)
        btnPilih.Font = New Font(Me.Font, FontStyle.Bold)
        btnBatal.DialogResult = DialogResult.Cancel
        Me.CancelButton = btnBatal
        Me.Controls.AddRange(New Control() {btnBaru, btnUbah, btnHapus, btnPilih, btnBatal})
    End Sub

    ' Isi tabel dari database (terbaru dulu); baris dengan Id itu dipilih bila ada.
    Private Sub MuatDaftar(id As Long)
        idDipilih = id
        ' Replacing DataSource rebinds the whole grid. That raises DataBindingComplete, which runs
        ' AturDaftar again.
        dgvKegiatan.DataSource = Database.GetKegiatanList()
        AturDaftar()
    End Sub

    ' Kolom baru ada setelah tabel terikat, jadi ini dijalankan lagi pada DataBindingComplete.
    Private Sub AturDaftar()
        Dim judul As New Dictionary(Of String, String) From {
            {"NamaKegiatan", "Kegiatan"}, {"CallsignStasiun", "Stasiun"}, {"CallsignOperator", "Operator"},
            {"GridLocator", "Grid"}, {"TanggalDibuat", "Dibuat"}}
        For Each k As DataGridViewColumn In dgvKegiatan.Columns
            ' Only the five mapped columns stay visible, and the keys must match the database
            ' column names. Id stays hidden but is still read below.
            k.Visible = judul.ContainsKey(k.Name)
            If k.Visible Then k.HeaderText = judul(k.Name)
        Next
        For Each r As DataGridViewRow In dgvKegiatan.Rows
            ' Setting CurrentCell moves the selection to the row with that Id and raises
            ' SelectionChanged. If no Id matches, the grid keeps its own current row.
            If Convert.ToInt64(r.Cells("Id").Value) = idDipilih Then dgvKegiatan.CurrentCell = r.Cells("NamaKegiatan")
        Next
        ' This refreshes the text boxes even when the selection did not change and
        ' SelectionChanged did not fire.
        IsiDariBaris()
    End Sub

    Private Function BarisTerpilih() As DataRow
        If dgvKegiatan.CurrentRow Is Nothing Then Return Nothing
        ' When the grid is bound to a DataTable, each row's DataBoundItem is a DataRowView;
        ' anything else gives Nothing.
        Dim drv = TryCast(dgvKegiatan.CurrentRow.DataBoundItem, DataRowView)
        Return If(drv Is Nothing, Nothing, drv.Row)
    End Function

    ' Kotak isian mengikuti baris terpilih; tanpa baris, kotak dikosongkan.
    Private Sub IsiDariBaris()
        Dim r = BarisTerpilih()
        ' Convert.ToString turns DBNull into "", so empty database columns show as empty boxes.
        txtNama.Text = If(r Is Nothing, "", Convert.ToString(r("NamaKegiatan")))
        txtCallsignStasiun.Text = If(r Is Nothing, "", Convert.ToString(r("CallsignStasiun")))
        txtCallsignOperator.Text = If(r Is Nothing, "", Convert.ToString(r("CallsignOperator")))
        txtGrid.Text = If(r Is Nothing, "", Convert.ToString(r("GridLocator")))
    End Sub

    ' Nama kegiatan wajib (NamaKegiatan NOT NULL).
    Private Function NamaTerisi() As Boolean
        If txtNama.Text.Trim() <> "" Then Return True
        MessageBox.Show("Nama kegiatan wajib diisi.", "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        txtNama.Focus()
        Return False
    End Function

    Private Function AdaTerpilih(aksi As String) As Boolean
        If BarisTerpilih() IsNot Nothing Then Return True
        MessageBox.Show("Pilih dulu kegiatan yang mau " & aksi & " dari daftar.", "Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return False
    End Function

    Private Sub btnBaru_Click(sender As Object, e As EventArgs) Handles btnBaru.Click
        If Not NamaTerisi() Then Exit Sub
        ' The new Id is passed to MuatDaftar so the new activity is selected right after the
        ' reload.
        Dim idBaru = Database.InsertKegiatan(txtNama.Text.Trim(), txtCallsignStasiun.Text.Trim(),
                                             txtCallsignOperator.Text.Trim(), txtGrid.Text.Trim())
        MuatDaftar(idBaru)
    End Sub

    Private Sub btnUbah_Click(sender As Object, e As EventArgs) Handles btnUbah.Click
        ' OrElse stops at the first failure, so the user sees at most one message.
        If Not AdaTerpilih("diubah") OrElse Not NamaTerisi() Then Exit Sub
        ' The Id comes from the selected row; the text boxes supply only the new values.
        Dim id = Convert.ToInt32(BarisTerpilih()("Id"))
        Database.UpdateKegiatan(id, txtNama.Text.Trim(), txtCallsignStasiun.Text.Trim(),
                                txtCallsignOperator.Text.Trim(), txtGrid.Text.Trim())
        MuatDaftar(id)
    End Sub

    Private Sub btnHapus_Click(sender As Object, e As EventArgs) Handles btnHapus.Click
        If Not AdaTerpilih("dihapus") Then Exit Sub
        Dim r = BarisTerpilih()
        ' The message warns that the activity's QSOs are removed too. Nothing is deleted unless
        ' Yes is chosen.
        If MessageBox.Show("Hapus kegiatan """ & Convert.ToString(r("NamaKegiatan")) & """?" & vbCrLf &
                           "Semua QSO di kegiatan ini ikut terhapus.", "Konfirmasi",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            Database.DeleteKegiatan(Convert.ToInt32(r("Id")))
            ' After a delete, -1 means no row is selected on purpose.
            MuatDaftar(-1)
        End If
    End Sub

    Private Sub btnPilih_Click(sender As Object, e As EventArgs) Handles btnPilih.Click
        If Not AdaTerpilih("dipakai") Then Exit Sub
        Dim r = BarisTerpilih()
        KegiatanTerpilihId = Convert.ToInt32(r("Id"))
        KegiatanTerpilihNama = Convert.ToString(r("NamaKegiatan"))
        KegiatanTerpilihCallsignStasiun = Convert.ToString(r("CallsignStasiun"))
        KegiatanTerpilihCallsignOperator = Convert.ToString(r("CallsignOperator"))
        KegiatanTerpilihGrid = Convert.ToString(r("GridLocator"))
        ' The caller reads the KegiatanTerpilih* properties after ShowDialog returns OK.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
