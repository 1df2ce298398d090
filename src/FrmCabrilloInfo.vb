''' <summary>
''' Dialog header Cabrillo sebelum ekspor: nama kontes, kategori dan data operator. Hasil berisi
''' isiannya bila ditutup dengan OK.
''' </summary>
Public Class FrmCabrilloInfo

    ''' <summary>
    ''' Created once with InfoCabrillo's own initial values, which preselect the combo boxes and the
    ''' country. It is filled from the form only when OK passes validation.
    ''' </summary>
    Public ReadOnly Property Hasil As New InfoCabrillo

    Public Sub New(namaKegiatan As String)
        Me.Text = "Info Cabrillo"
        Me.ClientSize = New Size(470, 470)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False : Me.MinimizeBox = False
        Me.Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)
        TemaKayu.Pasang(Me)
        SusunTampilan()
        ' The contest name is prefilled from the activity name and can still be edited.
        txtNamaKontes.Text = If(namaKegiatan, "")
    End Sub

    ''' <summary>
    ''' The label sits at x = 12 with a fixed width of 140 and is shifted 3 pixels down to line up
    ''' with the control. The control starts at x = 160 with width 270.
    ''' </summary>
    Private Sub Baris(grp As GroupBox, judul As String, c As Control, y As Integer)
        grp.Controls.Add(New Label With {.Text = judul, .Location = New Point(12, y + 3), .Size = New Size(140, 18),
                                         .Font = New Font(Me.Font, FontStyle.Regular)})
        c.Location = New Point(160, y)
        c.Width = 270
        ' Each control gets its own regular font; otherwise it would take the group box's bold
        ' font.
        c.Font = New Font(Me.Font, FontStyle.Regular)
        grp.Controls.Add(c)
    End Sub

    ' Daftar nilai Cabrillo; nilai awal dari InfoCabrillo terpilih.
    Private Sub Pilihan(c As ComboBox, nilai As String, ParamArray daftar() As String)
        c.DropDownStyle = ComboBoxStyle.DropDownList
        c.Items.AddRange(daftar)
        ' With DropDownList, a value that is not in the list leaves nothing selected, and Text is
        ' then "".
        c.SelectedItem = nilai
    End Sub

    Private Sub SusunTampilan()
        Dim grp As New GroupBox With {.Text = "  Header Log Kontes", .Location = New Point(12, 12), .Size = New Size(446, 398),
            .BackColor = TemaKayu.Panel, .ForeColor = TemaKayu.Tua, .Font = New Font(Me.Font, FontStyle.Bold)}
        AddHandler grp.Paint, AddressOf TemaKayu.GambarBorderPanel
        Me.Controls.Add(grp)

        Pilihan(cboKategoriOperator, Hasil.KategoriOperator, "SINGLE-OP", "MULTI-OP", "CHECKLOG")
        Pilihan(cboKategoriBand, Hasil.KategoriBand, "ALL", "160M", "80M", "40M", "20M", "15M", "10M", "6M", "4M", "2M",
                "222", "432", "902", "1.2G", "2.3G", "3.4G", "5.7G", "10G", "24G", "47G", "75G", "122G", "134G", "241G",
                "LIGHT", "VHF-3-BAND", "VHF-FM-ONLY")
        Pilihan(cboKategoriPower, Hasil.KategoriPower, "HIGH", "LOW", "QRP")
        Pilihan(cboKategoriMode, Hasil.KategoriMode, "CW", "DIGI", "FM", "RTTY", "SSB", "MIXED")
        txtNegara.Text = Hasil.Negara

        ' Rows are 33 pixels apart, starting at y = 28, which matches the group box's 398-pixel
        ' height.
        Baris(grp, "Nama Kontes", txtNamaKontes, 28)
        Baris(grp, "Kategori Operator", cboKategoriOperator, 61)
        Baris(grp, "Kategori Band", cboKategoriBand, 94)
        Baris(grp, "Kategori Power", cboKategoriPower, 127)
        Baris(grp, "Kategori Mode", cboKategoriMode, 160)
        Baris(grp, "Nama Operator", txtNamaOperator, 193)
        Baris(grp, "Klub", txtKlub, 226)
        Baris(grp, "Alamat", txtAlamat, 259)
        Baris(grp, "Kota", txtKota, 292)
        Baris(grp, "Provinsi", txtProvinsi, 325)
        Baris(grp, "Negara", txtNegara, 358)

        btnOk.Text = "OK" : btnOk.Location = New Point(282, 424) : btnOk.Size = New Size(84, 32)
        btnBatal.Text = "Batal" : btnBatal.Location = New Point(374, 424) : btnBatal.Size = New Size(84, 32)
        TemaKayu.GayaTombol(btnOk, True)
        TemaKayu.GayaTombol(btnBatal, False)
        ' Only Batal carries a fixed DialogResult. OK sets its own result in the click handler
        ' after validation, so a missing contest name keeps the dialog open.
        btnBatal.DialogResult = DialogResult.Cancel
        ' Enter also runs btnOk_Click, including the validation.
        Me.AcceptButton = btnOk
        Me.CancelButton = btnBatal
        Me.Controls.Add(btnOk)
        Me.Controls.Add(btnBatal)
    End Sub

    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        If txtNamaKontes.Text.Trim() = "" Then
            MessageBox.Show("Nama kontes wajib diisi.", "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtNamaKontes.Focus()
            Exit Sub
        End If
        Hasil.NamaKontes = txtNamaKontes.Text.Trim()
        ' For DropDownList combos, Text is the selected item, or "" if none was selected.
        Hasil.KategoriOperator = cboKategoriOperator.Text
        Hasil.KategoriBand = cboKategoriBand.Text
        Hasil.KategoriPower = cboKategoriPower.Text
        Hasil.KategoriMode = cboKategoriMode.Text
        Hasil.NamaOperator = txtNamaOperator.Text.Trim()
        Hasil.Klub = txtKlub.Text.Trim()
        Hasil.Alamat = txtAlamat.Text.Trim()
        Hasil.Kota = txtKota.Text.Trim()
        Hasil.Provinsi = txtProvinsi.Text.Trim()
        Hasil.Negara = txtNegara.Text.Trim()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
