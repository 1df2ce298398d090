''' <summary>
''' Main logging window: the constructor builds every panel, grid and handler in code, and the Load
''' handler starts the clock, blink and network timers, then asks for an activity through
''' FrmKegiatan. Once an activity is chosen, kegiatanId stops being -1 and gates every save, export
''' and view; MuatLog fills the grid from Database and sets the next transmit serial. Typing a
''' callsign runs, in order, the suffix caret jump, the live dupe check and a debounced callbook
''' lookup that fills name, city and grid. SIMPAN inserts a new QSO, or updates the row whose Id is
''' in idSedangDiedit, then clears the input and reloads the log. The export, recap, map and QSL
''' buttons pass the activity fields to other forms, and the QSL and map views read fresh rows from
''' Database rather than the grid.
''' </summary>
Public Class FrmMain

    ' ======================================================================
    '  FrmMain  -  tampilan dibangun di kode (SusunTampilan, dipanggil dari
    '  Sub New()).
    ' ======================================================================

    ' Warna tema dari TemaKayu.
    Private ReadOnly WarnaTua As Color = TemaKayu.Tua
    ''' <summary>
    ''' Restores the SIMPAN button to its normal colour when BersihkanFormSetelahSimpan leaves edit
    ''' mode, after edit mode turned it orange.
    ''' </summary>
    Private ReadOnly WarnaTombol As Color = TemaKayu.Tombol
    Private ReadOnly WarnaPanel As Color = TemaKayu.Panel

    '== Konteks kegiatan aktif ==
    Private kegiatanId As Integer = -1
    ''' <summary>
    ''' Together with kegiatanId, this holds the active activity's context. All five fields are set
    ''' at once in PilihKegiatan from the dialog's result, and are passed on to the exports, recap,
    ''' map and QSL card.
    ''' </summary>
    Private kegiatanNama As String = ""
    Private callsignStasiun As String = ""
    Private callsignOperator As String = ""
    ''' <summary>
    ''' Station grid, shown in the activity panel and passed to the ADIF export, the map and every
    ''' QSL record.
    ''' </summary>
    Private gridStasiun As String = ""       ' grid-square stasiun (dari kegiatan)

    ''' <summary>
    ''' Read by tmrBlink_Tick to choose between a blinking green dot and a steady grey one. It is
    ''' rewritten by every CekKoneksiOnline call, including the first one made in Load.
    ''' </summary>
    Private statusOnlineSaatIni As Boolean = True

    '== Edit QSO ==
    Private idSedangDiedit As Long = -1    ' Id QSO yang sedang diedit (-1 = tidak)

    ' ---------------- Suffix Mode ----------------
    Private suffixAktif As Boolean = False
    ''' <summary>
    ''' Set once the caret has been moved to the front of the callsign, so the jump happens only
    ''' once per callsign. It is reset when the suffix label is toggled, when the text becomes
    ''' empty, and when the form is cleared after a save.
    ''' </summary>
    Private suffixSudahLompat As Boolean = False

    ' Nama resmi OP (untuk QSL) - dari Callbook Lokal.
    Private opNamaQsl As String = ""

    ' ------------------------------------------------------------------
    ' Properti: grid lawan (tanpa spasi, huruf besar)
    ' ------------------------------------------------------------------
    Private Property gridLawanTersimpan() As String
        Get
            ' The value is read straight from the textbox, so the "stored" grid is always what is
            ' on screen, normalised. For example, " jo12ab " reads as "JO12AB".
            Return txtGridLawan.Text.Trim().ToUpper()
        End Get
        Set(value As String)
            ' If(value, "") lets callers pass Nothing from a callbook result without a null
            ' reference.
            txtGridLawan.Text = If(value, "").Trim().ToUpper()
        End Set
    End Property

    ' ------------------------------------------------------------------
    ' Konstruktor: properti form + desain visual
    ' ------------------------------------------------------------------
    Public Sub New()
        ' Order matters below: the theme is applied first, the database tables are created before
        ' any query can run, and the controls exist before the timer intervals are set.
        Me.Text = "SYRENIX Logger"
        Me.Width = 950
        Me.Height = 700
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Font = New Font("Segoe UI", 9.75F, FontStyle.Regular)

        ' Tema
        TemaKayu.Pasang(Me)

        ' Database siap (tabel ada)
        Database.InitializeDatabase()

        ' Desain visual dibuat dalam kode
        SusunTampilan()

        ' Debounce delay: each keystroke stops this timer, and TextChanged restarts it, so the
        ' callbook lookup runs only 700 ms after the last keystroke.
        tmrDebounceCallsign.Interval = 700
        ' Each tick toggles the online dot's visibility, so a full on/off blink takes 1 second.
        tmrBlink.Interval = 500
        tmrCekOnline.Interval = 5000   ' 5 detik
        ' The clock labels are refreshed once a second by tmrJamUtc_Tick.
        tmrJamUtc.Interval = 1000      ' 1 detik
    End Sub

    ' ==================== FORM LOAD ====================
    Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Enter = Simpan
        Me.AcceptButton = btnSimpanQso

        ' Cek status online dan mulai timer
        CekKoneksiOnline()
        ' CekKoneksiOnline runs before the timers start, so the status label shows a real state at
        ' once instead of waiting 5 seconds for the first tick.
        tmrBlink.Start()
        tmrCekOnline.Start()

        ' Jam awal dan timer jam
        PerbaruiJam()
        ' PerbaruiJam runs once first, so the clocks replace their "00:00:00" placeholders without
        ' waiting a second.
        tmrJamUtc.Start()

        ' Pilih kegiatan
        PilihKegiatan()
    End Sub

    ' ==================== BANGUN PANEL GROUPBOX ====================
    Private Function BuatPanel(judul As String, lokasi As Point, ukuran As Size) As GroupBox
        ' The two leading spaces pad the caption away from the custom border that the Paint
        ' handler draws.
        Dim grp As New GroupBox With {.Text = "  " & judul, .Location = lokasi, .Size = ukuran, .Padding = New Padding(6)}
        With grp
            .BackColor = WarnaPanel
            .ForeColor = WarnaTua
            .Font = New Font(Me.Font, FontStyle.Bold)
            ' Every panel shares the theme's border painter.
            AddHandler .Paint, AddressOf TemaKayu.GambarBorderPanel
        End With
        ' The panel is added to the form itself; callers add their child controls to the returned
        ' GroupBox.
        Me.Controls.Add(grp)
        Return grp
    End Function

    ' ==================== SUSUN TAMPILAN (dipanggil dari constructor) ====================
    Private Sub SusunTampilan()

        ' ------------------------------------------------------------------
        ' Panel "Pengaturan"
        ' ------------------------------------------------------------------
        Dim pnlPengaturan As GroupBox = BuatPanel("Pengaturan", New Point(15, 15), New Size(320, 130))
        With pnlPengaturan.Controls
            .Add(New Label With {.Text = "Freq (MHz)", .Location = New Point(10, 25), .AutoSize = True})
        End With
        txtFreq.Location = New Point(10, 45)
        txtFreq.Width = 90
        pnlPengaturan.Controls.Add(txtFreq)

        With pnlPengaturan.Controls
            .Add(New Label With {.Text = "Band", .Location = New Point(110, 25), .AutoSize = True})
        End With
        cboBand.Location = New Point(110, 45)
        cboBand.Width = 56
        cboBand.DropDownWidth = 80  ' dropdown sedikit lebih lebar agar item terbaca
        ' EditQsoTerpilih selects a stored band only if its text matches one of these items
        ' exactly; any other value leaves the current selection unchanged.
        cboBand.Items.AddRange(New Object() {
            "160m", "80m", "40m", "20m", "15m", "10m", "6m", "2m", "70cm", "23cm", "13cm", "3cm"})
        pnlPengaturan.Controls.Add(cboBand)

        With pnlPengaturan.Controls
            .Add(New Label With {.Text = "Mode", .Location = New Point(176, 25), .AutoSize = True})
        End With
        cboMode.Location = New Point(176, 45)
        cboMode.Width = 60
        cboMode.DropDownWidth = 80  ' dropdown sedikit lebih lebar agar item terbaca
        ' The same exact-match rule applies to modes restored during an edit.
        cboMode.Items.AddRange(New Object() {
            "SSB", "FM", "CW", "AM", "RTTY", "FT8", "FT4", "PSK31"})
        pnlPengaturan.Controls.Add(cboMode)

        ' Kolom waktu di bawah dropdown Band/Mode: jam UTC & Lokal.
        Dim xJam As Integer = 110

        ' --- Logo: gambar orari.png dari folder aplikasi ---
        picLogo.Location = New Point(30, 74)
        picLogo.Size = New Size(48, 48)
        picLogo.SizeMode = PictureBoxSizeMode.Zoom
        picLogo.BackColor = Color.Transparent
        picLogo.Cursor = Cursors.Hand
        ' AmbilLogo can yield Nothing; picLogo_Paint then draws the dashed placeholder, and the
        ' tooltip below explains how to pick a file.
        picLogo.Image = TemaKayu.AmbilLogo()   ' orari.png dari folder aplikasi, jika ada
        AddHandler picLogo.Paint, AddressOf picLogo_Paint
        AddHandler picLogo.Click, AddressOf picLogo_Click
        ' The tooltip is chosen once here, and replaced by picLogo_Click after a logo has been
        ' installed.
        tipLogo.SetToolTip(picLogo, If(picLogo.Image Is Nothing,
            "Logo belum ada. Klik untuk memilih file logo (orari.png)." & vbCrLf &
            "Dicari di: " & Application.StartupPath,
            "Klik untuk mengganti logo"))
        pnlPengaturan.Controls.Add(picLogo)

        ' Font jam.
        Dim fontJam As New Font("Consolas", 12.0!, FontStyle.Bold)

        ' Kolom UTC.
        With pnlPengaturan.Controls
            ' xJam = 110 lines the UTC column up under the Band dropdown. The local column is
            ' offset by 110–112 px to sit beside it.
            Dim lblUtcKepala As New Label With {.Text = "UTC", .Location = New Point(xJam + 2, 76), .AutoSize = True,
                                                .Font = New Font(Me.Font.FontFamily, 8.25F, FontStyle.Bold)}
            .Add(lblUtcKepala)
        End With
        lblJamUtc.Text = "00:00:00"
        lblJamUtc.Location = New Point(xJam, 94) : lblJamUtc.AutoSize = True : lblJamUtc.Font = fontJam : lblJamUtc.ForeColor = Color.Black
        pnlPengaturan.Controls.Add(lblJamUtc)

        ' Kolom waktu lokal di sebelah kanan UTC
        lblJudulLokal.Text = "Lokal (" & NamaZonaLokal() & ")"
        ' The zone name is computed once when the form is built, so an offset change while the
        ' program runs is not reflected in this caption.
        lblJudulLokal.Font = New Font(Me.Font.FontFamily, 8.25F, FontStyle.Bold)
        lblJudulLokal.Location = New Point(xJam + 112, 76) : lblJudulLokal.AutoSize = True
        pnlPengaturan.Controls.Add(lblJudulLokal)
        lblJamLokal.Text = "00:00:00"
        lblJamLokal.Location = New Point(xJam + 110, 94) : lblJamLokal.AutoSize = True : lblJamLokal.Font = fontJam : lblJamLokal.ForeColor = Color.FromArgb(30, 110, 50)
        pnlPengaturan.Controls.Add(lblJamLokal)

        ' ------------------------------------------------------------------
        ' Panel "Kegiatan Aktif"
        ' ------------------------------------------------------------------
        Dim pnlAktif As GroupBox = BuatPanel("Kegiatan Aktif", New Point(345, 15), New Size(560, 130))
        ' An AutoSize label: a long activity name grows to the right across the panel.
        lblKegiatanNama.Location = New Point(10, 25) : lblKegiatanNama.AutoSize = True : lblKegiatanNama.Font = New Font(Me.Font.FontFamily, 12.0!, FontStyle.Bold) : lblKegiatanNama.ForeColor = WarnaTua
        pnlAktif.Controls.Add(lblKegiatanNama)
        lblCallsignInfo.Location = New Point(10, 55) : lblCallsignInfo.AutoSize = True
        pnlAktif.Controls.Add(lblCallsignInfo)

        ' Tombol
        btnGantiKegiatan.Text = "Ganti / Pilih" : btnGantiKegiatan.Location = New Point(10, 85) : btnGantiKegiatan.Size = New Size(135, 30)
        btnBukaCallbook.Text = "Buka Callbook" : btnBukaCallbook.Location = New Point(152, 85) : btnBukaCallbook.Size = New Size(110, 30)
        btnEksporAdif.Text = "EKSPOR ADIF" : btnEksporAdif.Location = New Point(269, 85) : btnEksporAdif.Size = New Size(110, 30)
        btnEksporCabrillo.Text = "EKSPOR CABRILLO" : btnEksporCabrillo.Location = New Point(386, 85) : btnEksporCabrillo.Size = New Size(140, 30)
        ' Tombol di kanan atas panel kegiatan
        btnQsl.Text = "QSL CARD" : btnQsl.Location = New Point(426, 20) : btnQsl.Size = New Size(100, 28)
        btnRekap.Text = "REKAP LOG" : btnRekap.Location = New Point(426, 52) : btnRekap.Size = New Size(100, 28)
        btnPeta.Text = "PETA QSO" : btnPeta.Location = New Point(320, 52) : btnPeta.Size = New Size(100, 28)
        ' Each button gets the non-primary theme style and is added to the activity panel in one
        ' pass.
        For Each t In New Button() {btnGantiKegiatan, btnBukaCallbook, btnEksporAdif, btnEksporCabrillo, btnQsl, btnRekap, btnPeta}
            TemaKayu.GayaTombol(t, False) : pnlAktif.Controls.Add(t)
        Next
        ' Warna khusus tombol QSL Card & BringToFront
        btnQsl.BackColor = Color.FromArgb(241, 196, 15)
        ' These three buttons share the panel's upper area with the AutoSize name and callsign
        ' labels, so they are raised to stay on top if those labels grow under them.
        btnQsl.BringToFront()
        btnRekap.BringToFront()
        btnPeta.BringToFront()


        ' ------------------------------------------------------------------
        ' Panel "Input QSO" - Baris pertama (Input)
        ' ------------------------------------------------------------------
        Dim pnlInputQso As GroupBox = BuatPanel("Input QSO", New Point(15, 155), New Size(890, 112))
        With pnlInputQso.Controls
            .Add(New Label With {.Text = "CALLSIGN", .Location = New Point(10, 25), .AutoSize = True})
        End With
        txtCallsignLawan.Location = New Point(10, 45)
        txtCallsignLawan.Width = 100
        ' Upper-casing is relied on by CekLompatSuffix, whose pattern accepts only A–Z.
        txtCallsignLawan.CharacterCasing = CharacterCasing.Upper   ' Otomatis huruf besar
        pnlInputQso.Controls.Add(txtCallsignLawan)

        ' Label suffix (di atas textbox callsign) - klik untuk ON/OFF
        lblSuffix.AutoSize = False : lblSuffix.TextAlign = ContentAlignment.MiddleCenter
        lblSuffix.Font = New Font("Segoe UI", 6.75F, FontStyle.Bold)
        ' The suffix label sits over the right end of the callsign label row and is raised to the
        ' front after being added, so it stays clickable.
        lblSuffix.Location = New Point(82, 26) : lblSuffix.Size = New Size(44, 16)
        lblSuffix.Cursor = Cursors.Hand
        ' Called here to give the label its initial OFF text and colours before it is shown.
        TampilkanSuffix()
        pnlInputQso.Controls.Add(lblSuffix)
        lblSuffix.BringToFront()
        AddHandler lblSuffix.Click, AddressOf lblSuffix_Click
        Dim tipSuffix As New ToolTip()
        tipSuffix.SetToolTip(lblSuffix,
            "Mode Suffix ON: ketik suffix dulu (mis. SYRENIX), kursor otomatis pindah ke depan" & vbCrLf &
            "untuk mengetik prefix (mis. YD1). Suffix 1-2 huruf: tekan Spasi untuk pindah ke depan.")

        ' Wired by AddHandler: in suffix mode, Space moves the caret to the front instead of
        ' typing a space.
        AddHandler txtCallsignLawan.KeyDown, AddressOf txtCallsignLawan_KeyDown

        With pnlInputQso.Controls
            .Add(New Label With {.Text = "RST Tx", .Location = New Point(130, 25), .AutoSize = True})
        End With
        ' The RST fields default to 59 and are never cleared by BersihkanFormSetelahSimpan, so a
        ' report carries over between QSOs.
        txtRstTx.Text = "59" : txtRstTx.Location = New Point(130, 45) : txtRstTx.Width = 45
        pnlInputQso.Controls.Add(txtRstTx)

        With pnlInputQso.Controls
            .Add(New Label With {.Text = "RST Rx", .Location = New Point(181, 25), .AutoSize = True})
        End With
        txtRstRx.Text = "59" : txtRstRx.Location = New Point(181, 45) : txtRstRx.Width = 45
        pnlInputQso.Controls.Add(txtRstRx)

        With pnlInputQso.Controls
            .Add(New Label With {.Text = "No.Tx", .Location = New Point(233, 25), .AutoSize = True})
        End With
        ' The transmit serial is a label, not an input. MuatLog fills it from
        ' Database.GetNextSerial, and edit mode shows the stored SerialSent.
        lblSerialTx.Text = "001" : lblSerialTx.Location = New Point(236, 48) : lblSerialTx.AutoSize = True : lblSerialTx.Font = New Font(Me.Font, FontStyle.Bold)
        pnlInputQso.Controls.Add(lblSerialTx)

        With pnlInputQso.Controls
            .Add(New Label With {.Text = "No.Rx", .Location = New Point(282, 25), .AutoSize = True})
        End With
        txtSerialRcvd.Location = New Point(282, 45) : txtSerialRcvd.Width = 54
        pnlInputQso.Controls.Add(txtSerialRcvd)

        With pnlInputQso.Controls
            .Add(New Label With {.Text = "Nama", .Location = New Point(346, 25), .AutoSize = True})
        End With
        txtNamaLawan.Location = New Point(346, 45) : txtNamaLawan.Width = 166
        pnlInputQso.Controls.Add(txtNamaLawan)

        With pnlInputQso.Controls
            .Add(New Label With {.Text = "Kota", .Location = New Point(520, 25), .AutoSize = True})
        End With
        txtKotaLawan.Location = New Point(520, 45) : txtKotaLawan.Width = 130
        pnlInputQso.Controls.Add(txtKotaLawan)

        With pnlInputQso.Controls
            .Add(New Label With {.Text = "Grid", .Location = New Point(658, 25), .AutoSize = True})
        End With
        txtGridLawan.Location = New Point(658, 45) : txtGridLawan.Width = 64
        ' Limited to 6 characters, the usual longest grid-square form.
        txtGridLawan.CharacterCasing = CharacterCasing.Upper : txtGridLawan.MaxLength = 6
        pnlInputQso.Controls.Add(txtGridLawan)
        ' Provinsi disembunyikan
        txtProvinsiLawan.Visible = False
        ' Province stays hidden but is still filled from callbook results and saved with every QSO
        ' and callbook upsert.
        pnlInputQso.Controls.Add(txtProvinsiLawan)

        With pnlInputQso.Controls
            .Add(New Label With {.Text = "Catatan", .Location = New Point(730, 25), .AutoSize = True})
        End With
        txtCatatan.Location = New Point(730, 45) : txtCatatan.Width = 58
        pnlInputQso.Controls.Add(txtCatatan)

        ' Tombol SIMPAN / UPDATE
        btnSimpanQso.Text = "SIMPAN" : btnSimpanQso.Location = New Point(796, 43) : btnSimpanQso.Size = New Size(84, 28)
        ' The second argument marks the primary button style. The bold font is set after
        ' GayaTombol so that styling cannot reset it.
        TemaKayu.GayaTombol(btnSimpanQso, True) : btnSimpanQso.Font = New Font(Me.Font, FontStyle.Bold)
        pnlInputQso.Controls.Add(btnSimpanQso)

        ' ---- BARIS KEDUA Input QSO ----
        ' Status Online
        lblDotOnline.Text = "●" : lblDotOnline.Font = New Font(Me.Font.FontFamily, 12.0!) : lblDotOnline.ForeColor = Color.Green
        ' The dot uses y = 78 rather than 83 because its 12-pt glyph is taller, which keeps it
        ' visually level with the 9.75-pt text.
        lblDotOnline.Location = New Point(8, 78) : lblDotOnline.AutoSize = True : pnlInputQso.Controls.Add(lblDotOnline)
        lblTeksOnline.Text = "Online" : lblTeksOnline.Location = New Point(28, 83) : lblTeksOnline.AutoSize = True : lblTeksOnline.Font = New Font(Me.Font, FontStyle.Regular) : pnlInputQso.Controls.Add(lblTeksOnline)
        chkPaksaOffline.Text = "Paksa Offline" : chkPaksaOffline.Location = New Point(130, 82) : chkPaksaOffline.AutoSize = True : chkPaksaOffline.Font = New Font(Me.Font, FontStyle.Bold) : chkPaksaOffline.ForeColor = WarnaTua
        pnlInputQso.Controls.Add(chkPaksaOffline)

        ' Baris kedua: jumlah QSO, peringatan dupe, status callbook.
        lblJumlahQso.Text = "QSO: 0" : lblJumlahQso.AutoSize = True : lblJumlahQso.Font = New Font(Me.Font, FontStyle.Bold) : lblJumlahQso.ForeColor = WarnaTua : pnlInputQso.Controls.Add(lblJumlahQso)
        lblDupeWarning.Text = "" : lblDupeWarning.AutoSize = True : lblDupeWarning.Font = New Font(Me.Font, FontStyle.Bold) : lblDupeWarning.ForeColor = Color.Red : pnlInputQso.Controls.Add(lblDupeWarning)
        ' The callbook status label is last in the row, so its own width never affects the others
        ' and it needs no reflow handler.
        lblStatusCallbook.AutoSize = True : lblStatusCallbook.ForeColor = Color.DarkGreen : pnlInputQso.Controls.Add(lblStatusCallbook)

        ' Jika posisi berubah (teks berbeda panjang), reflow baris kedua agar tidak saling menimpa.
        AddHandler lblTeksOnline.TextChanged, AddressOf SusunBaris2
        ' Any of these texts changing its width repositions the whole second row through
        ' SusunBaris2; the direct call afterwards sets the initial layout.
        AddHandler lblJumlahQso.TextChanged, AddressOf SusunBaris2
        AddHandler lblDupeWarning.TextChanged, AddressOf SusunBaris2
        SusunBaris2()

        ' ------------------------------------------------------------------
        ' Tabel Log QSO
        ' ------------------------------------------------------------------
        dgvLog.Location = New Point(15, 277)
        ' Anchored on all four sides, so the grid absorbs any resize of the form.
        dgvLog.Size = New Size(890, 353)
        dgvLog.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        TemaKayu.GayaTabel(dgvLog)
        ' Column trimming runs after every data binding; MuatLog also calls it directly after
        ' assigning DataSource.
        AddHandler dgvLog.DataBindingComplete, AddressOf RingkasKolomLog
        Me.Controls.Add(dgvLog)

        ' Menu konteks pada baris log: Edit / Hapus / Buat QSL Card.
        Dim ctxMenu As New ContextMenuStrip()
        Dim mniEdit As New ToolStripMenuItem("✏ Edit QSO ini")
        AddHandler mniEdit.Click, AddressOf EditQsoTerpilih
        ctxMenu.Items.Add(mniEdit)
        Dim mniHapus As New ToolStripMenuItem("🗑 Hapus QSO ini")
        AddHandler mniHapus.Click, AddressOf HapusQsoTerpilih
        ctxMenu.Items.Add(mniHapus)
        ctxMenu.Items.Add(New ToolStripSeparator())
        Dim mniQsl As New ToolStripMenuItem("🖼 Buat QSL Card QSO ini")
        AddHandler mniQsl.Click, AddressOf BukaQsl
        ctxMenu.Items.Add(mniQsl)
        ' Edit, Delete and QSL all act on SelectedRows(0), so the right-click handler below must
        ' select the row first.
        dgvLog.ContextMenuStrip = ctxMenu
        ' Pilihkan baris yang diklik kanan sebelum menu muncul.
        AddHandler dgvLog.CellMouseDown, Sub(s, ev)
                                             ' Header clicks have RowIndex −1 and are ignored.
                                             ' CurrentCell is set only on a visible column,
                                             ' because DataGridView refuses an invisible cell as
                                             ' current, and RingkasKolomLog hides most columns.
                                             If ev.Button = MouseButtons.Right AndAlso ev.RowIndex >= 0 Then
                                                 dgvLog.ClearSelection()
                                                 dgvLog.Rows(ev.RowIndex).Selected = True
                                                 If ev.ColumnIndex >= 0 AndAlso dgvLog.Columns(ev.ColumnIndex).Visible Then dgvLog.CurrentCell = dgvLog.Rows(ev.RowIndex).Cells(ev.ColumnIndex)
                                             End If
                                         End Sub
        ' Double-click baris = Edit QSO terpilih
        AddHandler dgvLog.CellDoubleClick, Sub(s, ev)
                                               ' RowIndex ≥ 0 keeps a double-click on the column
                                               ' header from opening an edit.
                                               If ev.RowIndex >= 0 Then EditQsoTerpilih(s, EventArgs.Empty)
                                           End Sub

        ' Credit
        Dim lblCreditLink As New Label With {
                     .Text = "SYRENIX Logger V 1.4  -  Power by ixsanix",
                     .Font = New Font(Me.Font.FontFamily, 7.5F, FontStyle.Bold Or FontStyle.Italic), .ForeColor = Color.FromArgb(250, 235, 210),
                     .BackColor = Color.Transparent, .AutoSize = True, .Cursor = Cursors.Hand,
                     .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        ' The position is computed from the client size once; the Bottom/Right anchor keeps it in
        ' the corner after that.
        lblCreditLink.Location = New Point(ClientSize.Width - lblCreditLink.PreferredWidth - 14, ClientSize.Height - 22)
        Me.Controls.Add(lblCreditLink)
        Dim tipCredit As New ToolTip()
        tipCredit.SetToolTip(lblCreditLink, "Buka https://www.galdenia.example/")

        ' The hover effect swaps in an underlined font and white text, and MouseLeave restores the
        ' original style.
        AddHandler lblCreditLink.MouseEnter, Sub(s, v)
                                                 lblCreditLink.Font = New Font(lblCreditLink.Font, FontStyle.Bold Or FontStyle.Italic Or FontStyle.Underline)
                                                 lblCreditLink.ForeColor = Color.White
                                             End Sub

        AddHandler lblCreditLink.MouseLeave, Sub(s, v)
                                                 lblCreditLink.Font = New Font(lblCreditLink.Font, FontStyle.Bold Or FontStyle.Italic)
                                                 lblCreditLink.ForeColor = Color.FromArgb(250, 235, 210)
                                             End Sub

        AddHandler lblCreditLink.Click, Sub(s, v)
                                            Try
                                                ' Failure to start a browser is reported in a
                                                ' message box instead of propagating out of the
                                                ' click handler.
                                                Process.Start("https://www.galdenia.example/")
                                            Catch ex As Exception
                                                MessageBox.Show("Browser tidak bisa dibuka: " & ex.Message, "SYRENIX Logger", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                            End Try
                                        End Sub
    End Sub

    ' ------------------------------------------------------------------
    ' Ringkas kolom log: header singkat, lebar tetap atau Fill, urutan tetap;
    ' kolom lain disembunyikan.
    ' ------------------------------------------------------------------
    Private Sub RingkasKolomLog()
        ' Setiap entri: Caption Header, LebarPixel (0 = Fill), lalu nama kolom yang dicari
        Dim petaKolom As New List(Of String())
        ' Each entry is: header caption, width in pixels (0 = Fill), then the aliases tried
        ' against the grid's columns. The first alias that matches wins.
        petaKolom.Add({"Callsign", "95", "Callsign", "Call"})
        petaKolom.Add({"Band", "55", "Band"})
        petaKolom.Add({"Freq", "70", "Freq", "Frekuensi"})
        petaKolom.Add({"Mode", "55", "Mode"})
        petaKolom.Add({"Tanggal", "90", "TanggalUTC", "Tanggal", "QsoDate", "QSO_DATE",
                    "Date", "TglUtc"})
        petaKolom.Add({"UTC", "70", "WaktuUTC", "Waktu", "TimeOn", "TIME_ON",
                    "Jam", "JamUtc", "Time"})
        petaKolom.Add({"Tx", "40", "RSTSent", "RstTx"})
        petaKolom.Add({"Rx", "40", "RSTRcvd", "RstRx"})
        petaKolom.Add({"Nama", "0", "Nama", "Name"})                 ' Flex
        petaKolom.Add({"Kota", "0", "Kota", "City"})                 ' Flex
        petaKolom.Add({"Grid", "70", "Grid", "GridSquare"})
        petaKolom.Add({"Catatan", "0", "Catatan", "Comment"})                 ' Flex

        Dim ditampilkan As New List(Of DataGridViewColumn)
        ' Entry order decides both which columns appear and their left-to-right display order.
        For Each baris In petaKolom
            Dim kolom As DataGridViewColumn = Nothing
            ' Aliases are tried in listed order. For each alias, every grid column is compared
            ' case-insensitively by DataPropertyName or Name.
            For i As Integer = 2 To baris.Length - 1
                For Each cari As DataGridViewColumn In dgvLog.Columns
                    If String.Equals(cari.DataPropertyName, baris(i), StringComparison.OrdinalIgnoreCase) OrElse
                       String.Equals(cari.Name, baris(i), StringComparison.OrdinalIgnoreCase) Then
                        kolom = cari : Exit For
                    End If
                Next
                ' Leaves the alias loop as soon as a column is found, so earlier aliases take
                ' priority.
                If kolom IsNot Nothing Then Exit For
            Next
            ' The Contains check keeps one column from being claimed by two entries, in case
            ' aliases overlap.
            If kolom IsNot Nothing AndAlso Not ditampilkan.Contains(kolom) Then
                kolom.HeaderText = baris(0)
                ' Fixed-width entries switch off autosizing so the width sticks.
                Dim lebar As Integer = CInt(baris(1))
                If lebar > 0 Then
                    kolom.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
                    kolom.Width = lebar
                Else
                    kolom.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                    ' Fill columns share the leftover width by weight (Nama 200, Kota 150, Catatan
                    ' 90). For example, with 440 px left over they get about 200, 150 and 90 px,
                    ' each held to at least 70 px.
                    kolom.FillWeight = If(baris(0) = "Nama", 200, If(baris(0) = "Kota", 150, 90))
                    kolom.MinimumWidth = 70
                End If
                ditampilkan.Add(kolom)
            End If
        Next

        ' Every column no entry claimed is hidden, including Id. It stays in the data, so Edit,
        ' Delete and QSL can still read Cells("Id").
        For Each klm As DataGridViewColumn In dgvLog.Columns
            klm.Visible = ditampilkan.Contains(klm)
        Next
        For i As Integer = 0 To ditampilkan.Count - 1
            ' DisplayIndex is assigned in entry order, so the layout does not depend on the column
            ' order in the query.
            ditampilkan(i).DisplayIndex = i
        Next
        If ditampilkan.Count > 0 Then
            ' The first column shown, normally Callsign, is drawn bold.
            ditampilkan(0).DefaultCellStyle.Font = New Font(dgvLog.Font, FontStyle.Bold)
        End If
    End Sub

    ' Nama zona waktu lokal menurut offset UTC
    Private Function NamaZonaLokal() As String
        ' TotalHours is compared exactly, so only whole offsets of 7, 8 or 9 hours get a zone
        ' name. For example, a 5.5-hour offset falls to "Lokal".
        Select Case TimeZoneInfo.Local.GetUtcOffset(DateTime.Now).TotalHours
            Case 7 : Return "WIB"
            Case 8 : Return "WITA"
            Case 9 : Return "WIT"
            Case Else : Return "Lokal"
        End Select
    End Function

    ' Perbarui jam UTC dan lokal.
    Private Sub PerbaruiJam()
        ' Both clocks use 24-hour format. The UTC value matches the time that btnSimpanQso_Click
        ' stamps on new QSOs.
        lblJamUtc.Text = DateTime.UtcNow.ToString("HH:mm:ss")
        lblJamLokal.Text = DateTime.Now.ToString("HH:mm:ss")
    End Sub

    ' ==================== LOGO ====================
    Private Sub picLogo_Paint(sender As Object, e As PaintEventArgs)
        ' Draws only when no logo image is set, so the placeholder disappears as soon as one is
        ' installed.
        If picLogo.Image IsNot Nothing Then Return
        ' Bingkai putus-putus dan teks petunjuk saat logo belum ada.
        Using pen As New Pen(TemaKayu.Tua, 1.0!) With {.DashStyle = Drawing2D.DashStyle.Dash}
            ' Width − 1 and Height − 1 keep the dashed rectangle's right and bottom edges inside
            ' the control.
            e.Graphics.DrawRectangle(pen, 0, 0, picLogo.Width - 1, picLogo.Height - 1)
        End Using
        TextRenderer.DrawText(e.Graphics, "LOGO" & vbCrLf & "klik", _
                        New Font("Segoe UI", 7.0!, FontStyle.Bold), _
                        picLogo.ClientRectangle, TemaKayu.Tua, _
                        TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
    End Sub

    Private Sub picLogo_Click(sender As Object, e As EventArgs)
        Using dlg As New OpenFileDialog()
            dlg.Title = "Pilih file logo"
            dlg.Filter = "Gambar (*.png;*.jpg;*.gif;*.bmp;*.ico)|*.png;*.jpg;*.jpeg;*.gif;*.bmp;*.ico"
            ' Cancelling the dialog changes nothing.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' Disimpan sebagai PNG dengan nama tetap orari.png
                Dim tujuan As String = IO.Path.Combine(Application.StartupPath, "orari.png")
                Using img As Image = Image.FromFile(dlg.FileName)
                    ' The Bitmap copy outlives the Using block. Image.FromFile keeps the source
                    ' file locked until disposed, so showing the copy leaves the chosen file free.
                    Dim bmp As New Bitmap(img)
                    bmp.Save(tujuan, Imaging.ImageFormat.Png)
                    picLogo.Image = bmp
                End Using
                tipLogo.SetToolTip(picLogo, "Klik untuk mengganti logo")
                ' Success is reported on the callbook status line, which doubles as the form's
                ' general message area.
                lblStatusCallbook.ForeColor = Color.DarkGreen
                lblStatusCallbook.Text = "Logo disimpan: " & tujuan
            Catch ex As Exception
                MessageBox.Show("Gagal memasang logo: " & ex.Message, "Logo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ' ==================== SUFFIX MODE ====================
    Private Sub lblSuffix_Click(sender As Object, e As EventArgs)
        ' Toggling also clears the jump flag, so the next suffix typed gets its own jump.
        suffixAktif = Not suffixAktif
        suffixSudahLompat = False
        TampilkanSuffix()
        lblStatusCallbook.ForeColor = WarnaTua
        lblStatusCallbook.Text = If(suffixAktif,
                "Suffix ON: ketik suffix dulu, lalu prefix. Gunakan Spasi untuk 2 huruf",
                "Suffix OFF: pengetikan callsign normal.")
        txtCallsignLawan.Focus()
        ' Focus returns to the callsign box with the caret at the end, ready for typing.
        txtCallsignLawan.SelectionStart = txtCallsignLawan.Text.Length
    End Sub

    Private Sub TampilkanSuffix()
        If suffixAktif Then
            lblSuffix.Text = "SFX ON"
            ' The ON state uses the same orange as the UPDATE button, so it stands out.
            lblSuffix.BackColor = Color.FromArgb(230, 126, 34)   ' Oranye (aktif) - mencolok
            lblSuffix.ForeColor = Color.White
        Else
            lblSuffix.Text = "SFX OFF"
            lblSuffix.BackColor = TemaKayu.TombolMuda
            lblSuffix.ForeColor = WarnaTua
        End If
    End Sub

    Private Sub CekLompatSuffix()
        ' Does nothing when suffix mode is off or the caret has already jumped for this callsign.
        If Not suffixAktif OrElse suffixSudahLompat Then Return
        Dim s As String = txtCallsignLawan.Text
        ' The jump fires when exactly 3 letters have been typed with the caret at the end. For
        ' example, typing "ABC" moves the caret to 0, so typing a prefix next yields the prefix
        ' followed by "ABC". Any digit in those 3 characters blocks the jump.
        If s.Length = 3 AndAlso txtCallsignLawan.SelectionStart = 3 AndAlso
           System.Text.RegularExpressions.Regex.IsMatch(s, "^[A-Z]+$") Then
            suffixSudahLompat = True
            ' Only the caret moves; the suffix text stays in place.
            txtCallsignLawan.SelectionStart = 0
            txtCallsignLawan.SelectionLength = 0
        End If
    End Sub

    ' Tekan Spasi untuk memaksa lompat ke prefix untuk suffix 1-2 huruf.
    Private Sub txtCallsignLawan_KeyDown(sender As Object, e As KeyEventArgs)
        ' In suffix mode Space is always swallowed, so it never enters the callsign. It triggers
        ' the jump only when some suffix text exists, for 1–2 letter suffixes that the 3-letter
        ' rule never catches.
        If e.KeyCode = Keys.Space AndAlso suffixAktif Then
            e.SuppressKeyPress = True
            If txtCallsignLawan.Text.Length > 0 Then      ' sudah ada suffix
                suffixSudahLompat = True
                txtCallsignLawan.SelectionStart = 0
                txtCallsignLawan.SelectionLength = 0
            End If
        End If
    End Sub

    ' Di mode suffix, callsign dianggap lengkap setelah memiliki angka.
    ' Selain mode suffix selalu dianggap lengkap.
    Private Function CallsignLengkap() As Boolean
        ' Outside suffix mode every non-empty text counts as complete. In suffix mode a callsign
        ' is taken as complete once any digit appears, since prefixes carry a digit.
        If Not suffixAktif Then Return True
        Return System.Text.RegularExpressions.Regex.IsMatch(txtCallsignLawan.Text, "[0-9]")
    End Function


    ' ==================== KEGIATAN ====================
    Private Sub PilihKegiatan()
        ' The dialog is modal, and its values are copied only on OK.
        Using dlg As New FrmKegiatan
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                kegiatanId = dlg.KegiatanTerpilihId
                kegiatanNama = dlg.KegiatanTerpilihNama
                callsignStasiun = dlg.KegiatanTerpilihCallsignStasiun
                callsignOperator = dlg.KegiatanTerpilihCallsignOperator
                gridStasiun = dlg.KegiatanTerpilihGrid
                lblKegiatanNama.Text = kegiatanNama
                ' Station, operator and grid are shown in one line under the activity name.
                lblCallsignInfo.Text = "Stasiun: " & callsignStasiun & "  |  Op: " & callsignOperator & "  |  Grid: " & gridStasiun
                ' An edit left open belongs to the previous activity, so it is dropped.
                If idSedangDiedit <> -1 Then BersihkanFormSetelahSimpan()
                ' Reloading the log also refreshes the QSO count and the next transmit serial for
                ' the new activity.
                MuatLog()
            Else
                ' Cancelling with no activity yet closes the main form. Cancelling a change of
                ' activity keeps the current one.
                If kegiatanId = -1 Then Me.Close()   ' Belum ada kegiatan: tutup form.
            End If
        End Using
    End Sub

    Private Sub btnGantiKegiatan_Click(sender As Object, e As EventArgs) Handles btnGantiKegiatan.Click
        PilihKegiatan()
    End Sub

    ' Posisikan ulang kontrol baris kedua (Online, Paksa Offline, jumlah QSO,
    ' peringatan dupe, status callbook) menurut lebar teksnya.
    Private Sub SusunBaris2()
        ' Controls are laid out left to right by their preferred widths, with 14-px gaps. For
        ' example, a 15-px dot puts "Online" at x = 23, and a 45-px "Online" puts the checkbox at
        ' 23 + 45 + 14 = 82.
        Const y2 As Integer = 83          ' baris label kedua
        Dim x As Integer = 8
        ' The dot is followed with no gap, so it reads as part of the status text.
        lblDotOnline.Location = New Point(x, 78) : x += lblDotOnline.PreferredWidth
        lblTeksOnline.Location = New Point(x, y2) : x += lblTeksOnline.PreferredWidth + 14
        chkPaksaOffline.Location = New Point(x, 82) : x += chkPaksaOffline.PreferredSize.Width + 14
        lblJumlahQso.Location = New Point(x, y2) : x += lblJumlahQso.PreferredWidth + 14
        lblDupeWarning.Location = New Point(x, y2)
        ' An empty dupe label adds no width or gap, so the callbook status sits right after the
        ' QSO count.
        If lblDupeWarning.Text <> "" Then x += lblDupeWarning.PreferredWidth + 14
        lblStatusCallbook.Location = New Point(x, y2)
    End Sub

    ' ==================== LOG QSO ====================
    ''' <summary>Memuat daftar QSO kegiatan aktif ke tabel log.</summary>
    Private Sub MuatLog()
        ' With no activity there is nothing to load; the grid keeps whatever it showed.
        If kegiatanId = -1 Then Exit Sub
        Dim dt As DataTable = Database.GetQsoByKegiatan(kegiatanId)
        ' A missing table counts as 0. The label change also triggers the SusunBaris2 reflow.
        lblJumlahQso.Text = "QSO: " & If(dt Is Nothing, 0, dt.Rows.Count)
        ' Urutkan terbaru dulu (Id DESC); RingkasKolomLog menyesuaikan tampilan kolom.
        If dt IsNot Nothing AndAlso dt.Columns.Contains("Id") Then dt.DefaultView.Sort = "Id DESC"
        dgvLog.DataSource = dt
        RingkasKolomLog()
        ' The next serial comes from the database after each reload, so saves and deletions are
        ' reflected in it.
        lblSerialTx.Text = Database.GetNextSerial(kegiatanId)
    End Sub

    ' Muat baris QSO terpilih di tabel ke panel input untuk diedit.
    Private Sub EditQsoTerpilih(sender As Object, e As EventArgs)
        If dgvLog.SelectedRows.Count = 0 Then
            MessageBox.Show("Pilih dulu QSO yang mau diedit dari tabel.", "Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' Reads the hidden Id column of the selected row, then reloads the full row from the
        ' database instead of trusting the grid cells.
        Dim idTerpilih As Long = Convert.ToInt64(dgvLog.SelectedRows(0).Cells("Id").Value)
        Dim row As DataRow = Database.GetQsoById(idTerpilih)
        ' A row missing from the database silently leaves the form as it was.
        If row Is Nothing Then Exit Sub

        ' idSedangDiedit is set before the fields are filled. The callsign assignment fires
        ' TextChanged, which must see edit mode so it neither clears the grid nor runs the dupe
        ' check.
        idSedangDiedit = idTerpilih
        txtCallsignLawan.Text = Convert.ToString(row("Callsign"))
        ' Band and mode are selected only when the stored text is one of the dropdown items.
        If cboBand.Items.Contains(Convert.ToString(row("Band"))) Then cboBand.SelectedItem = Convert.ToString(row("Band"))
        txtFreq.Text = Convert.ToString(row("Freq"))
        If cboMode.Items.Contains(Convert.ToString(row("Mode"))) Then cboMode.SelectedItem = Convert.ToString(row("Mode"))
        txtRstTx.Text = Convert.ToString(row("RSTSent"))
        txtRstRx.Text = Convert.ToString(row("RSTRcvd"))
        txtSerialRcvd.Text = Convert.ToString(row("SerialRcvd"))
        ' The grid is assigned after the callsign, so it holds the stored value whatever the
        ' callsign change did.
        gridLawanTersimpan = Convert.ToString(row("Grid"))
        txtNamaLawan.Text = Convert.ToString(row("Nama"))
        txtProvinsiLawan.Text = Convert.ToString(row("Provinsi"))
        ' Kota is read only when the row has that column; otherwise the field is emptied.
        txtKotaLawan.Text = If(row.Table.Columns.Contains("Kota"), Convert.ToString(row("Kota")), "")
        txtCatatan.Text = Convert.ToString(row("Catatan"))
        ' Serial Tx: pakai nilai tersimpan.
        lblSerialTx.Text = Convert.ToString(row("SerialSent"))

        ' The button turns orange and reads UPDATE, which btnSimpanQso_Click recognises through
        ' idSedangDiedit. BersihkanFormSetelahSimpan restores it.
        btnSimpanQso.Text = "UPDATE"
        btnSimpanQso.BackColor = Color.FromArgb(230, 126, 34)
        lblStatusCallbook.ForeColor = Color.DarkBlue
        lblStatusCallbook.Text = "Mode edit aktif -- ubah data lalu klik ""UPDATE"" (atau tekan Enter)."
        txtCallsignLawan.Focus()
    End Sub

    ' Hapus baris QSO terpilih di tabel.
    Private Sub HapusQsoTerpilih(sender As Object, e As EventArgs)
        If dgvLog.SelectedRows.Count = 0 Then
            MessageBox.Show("Pilih dulu QSO yang mau dihapus dari tabel.", "Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' The callsign is read only to name the QSO in the confirmation text.
        Dim idHapus As Integer = Convert.ToInt32(dgvLog.SelectedRows(0).Cells("Id").Value)
        Dim cs As String = Convert.ToString(dgvLog.SelectedRows(0).Cells("Callsign").Value)
        If MessageBox.Show("Hapus QSO dengan " & cs & " ini?", "Konfirmasi", _
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            Database.DeleteQso(idHapus)
            ' Reloading after the delete refreshes the count and the next serial.
            MuatLog()
        End If
    End Sub

    ' ==================== CARI CALLSIGN ====================
    ' Cari callsign sekarang (dipanggil oleh debounce timer atau Leave).
    Private Sub CariCallsignSekarang()
        Dim cs As String = txtCallsignLawan.Text.Trim()
        ' Whitespace-only or empty input is ignored before any status text is changed.
        If String.IsNullOrEmpty(cs) Then Exit Sub
        ' Refresh repaints the status line at once, because the lookup below runs synchronously on
        ' the UI thread.
        lblStatusCallbook.Text = "Mencari callsign..." : lblStatusCallbook.Refresh()

        ' Mode Paksa Offline: cari di Callbook Lokal saja. Selain itu: cari lokal + online.
        Dim hasil As CallbookResult = If(chkPaksaOffline.Checked, CallbookService.CariCallsignLokalSaja(cs), CallbookService.CariCallsign(cs))
        If hasil.Ditemukan Then
            txtNamaLawan.Text = hasil.Nama
            txtProvinsiLawan.Text = hasil.Provinsi
            ' A found result always replaces the name and province fields.
            Dim kota As String = If(hasil.Kota, "")
            ' Kota kosong: ambil dari Callbook Lokal.
            If kota = "" Then kota = Database.GetKotaCallbook(cs)
            ' The city is taken from the result, or else from the local callbook. When both are
            ' empty, the city already typed is kept.
            If kota <> "" Then txtKotaLawan.Text = kota
            ' Grid-square otomatis dari callbook bila belum diisi.
            If String.IsNullOrWhiteSpace(gridLawanTersimpan) Then gridLawanTersimpan = hasil.Grid
            ' An empty licence status is accepted. Only a non-empty status that does not start with
            ' "AKTIF" is flagged, so "TIDAK AKTIF" is flagged too.
            If Not String.IsNullOrEmpty(hasil.StatusIzin) AndAlso Not hasil.StatusIzin.Trim().ToUpper().StartsWith("AKTIF") Then
                ' Only a non-empty status is judged; an empty status clears the status line like
                ' an active one.
                lblStatusCallbook.ForeColor = Color.DarkOrange
                lblStatusCallbook.Text = "PERHATIAN: status izin " & hasil.StatusIzin
            Else
                lblStatusCallbook.Text = ""
            End If
        Else
            ' Not found: the local callbook's city is still tried, while the name, province and
            ' grid typed by the user are left untouched.
            Dim kota As String = Database.GetKotaCallbook(cs)
            If kota <> "" Then txtKotaLawan.Text = kota
            lblStatusCallbook.ForeColor = Color.DarkRed
            lblStatusCallbook.Text = "Callsign tidak ditemukan di lokal maupun online. Isi manual."
        End If
    End Sub

    ' ==================== STATUS DUPE ====================
    ' Cek dupe langsung untuk callsign, band dan mode yang dipilih.
    Private Sub CekDupeLive()
        ' Cleared first, so every early exit below leaves no stale DUPE warning.
        lblDupeWarning.Text = ""
        ' The checks below need an activity, a non-empty callsign, and a selected band and mode.
        ' Edit mode is skipped because the QSO being edited would match itself.
        If kegiatanId = -1 Then Exit Sub
        ' Tidak cek dupe di mode edit.
        If idSedangDiedit <> -1 Then Exit Sub
        Dim cs As String = txtCallsignLawan.Text.Trim()
        If String.IsNullOrEmpty(cs) Then Exit Sub
        If cboBand.SelectedItem Is Nothing Then Exit Sub
        If cboMode.SelectedItem Is Nothing Then Exit Sub

        ' A dupe is the same callsign, band and mode within the current activity.
        If Database.IsDupeQso(kegiatanId, cs,
                         cboBand.SelectedItem.ToString, cboMode.SelectedItem.ToString) Then
            lblDupeWarning.Text = "⚠ DUPE!"
        End If

    End Sub

    ''' <summary>
    ''' Runs on every keystroke and on programmatic assignments, such as those made by
    ''' EditQsoTerpilih and by Clear.
    ''' </summary>
    Private Sub txtCallsignLawan_TextChanged(sender As Object, e As EventArgs) Handles txtCallsignLawan.TextChanged
        ' Callsign diubah (bukan mode edit): grid lawan dikosongkan agar diisi ulang dari callbook.
        If idSedangDiedit = -1 Then gridLawanTersimpan = ""
        ' Callsign dikosongkan: reset lompatan suffix.
        If txtCallsignLawan.Text.Length = 0 Then suffixSudahLompat = False
        ' The suffix jump is checked before the lookup logic, so a 3-letter suffix moves the caret
        ' right away.
        CekLompatSuffix()
        ' The pending lookup is always cancelled; it is restarted below only for a complete
        ' callsign of 4 or more characters.
        tmrDebounceCallsign.Stop()
        ' Mode suffix: callsign masih parsial (belum ada angka), jangan cek dupe dan cari.
        If Not CallsignLengkap() Then
            ' A partial suffix-mode callsign has no digit yet, so the dupe warning is blanked and
            ' no lookup is queued.
            lblDupeWarning.Text = "" : Exit Sub
        End If
        CekDupeLive()   ' status DUPE langsung tampil saat callsign diketik
        ' A callsign of 3 characters or fewer never starts the timer, so it is looked up only when
        ' the box loses focus.
        If txtCallsignLawan.Text.Trim.Length >= 4 Then
            tmrDebounceCallsign.Start()
        End If
    End Sub
    ' Perubahan band/mode: cek ulang dupe.
    Private Sub cboBand_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboBand.SelectedIndexChanged
        ' Changing band or mode can turn a callsign into a dupe or clear the warning, so the check
        ' reruns.
        CekDupeLive()
    End Sub
    Private Sub cboMode_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboMode.SelectedIndexChanged
        CekDupeLive()
    End Sub
    Private Sub tmrDebounceCallsign_Tick(sender As Object, e As EventArgs) Handles tmrDebounceCallsign.Tick
        ' The timer is stopped before the lookup, so each debounce produces exactly one search.
        tmrDebounceCallsign.Stop()
        CariCallsignSekarang()
    End Sub

    Private Sub txtCallsignLawan_Leave(sender As Object, e As EventArgs) Handles txtCallsignLawan.Leave
        ' Stopping the timer prevents a second lookup from firing after the immediate one below.
        tmrDebounceCallsign.Stop()
        ' Cari langsung saat keluar, hanya jika callsign sudah lengkap.
        If Not String.IsNullOrWhiteSpace(txtCallsignLawan.Text) AndAlso CallsignLengkap() Then
            ' Leave applies the same completeness rule as typing, so a digit-less suffix-mode
            ' callsign is never searched.
            CariCallsignSekarang()
        End If
    End Sub

    ' ==================== STATUS ONLINE & BLINK & TIMER ====================
    ' Memeriksa koneksi Online dan memperbarui label status.
    Private Sub CekKoneksiOnline()
        ' Paksa Offline: tidak cek jaringan.
        If chkPaksaOffline.Checked Then
            ' Forced offline skips the network probe entirely and shows a steady grey dot.
            statusOnlineSaatIni = False
            lblTeksOnline.Text = "Offline (Manual)"
            lblDotOnline.ForeColor = Color.Gray
            lblDotOnline.Visible = True
            Exit Sub
        End If

        Try
            ' IsAvailable reports whether any network connection is up, not whether a particular
            ' server answers. Any exception counts as offline.
            statusOnlineSaatIni = My.Computer.Network.IsAvailable
        Catch
            statusOnlineSaatIni = False
        End Try
        lblTeksOnline.Text = If(statusOnlineSaatIni, "Online", "Offline")
        ' Titik abu-abu diam saat offline.
        If Not statusOnlineSaatIni Then
            ' When online, the dot is left to tmrBlink_Tick, which makes it blink green.
            lblDotOnline.ForeColor = Color.Gray
            lblDotOnline.Visible = True
        End If
    End Sub

    ' Cek online berulang otomatis tiap 5 detik
    Private Sub tmrCekOnline_Tick(sender As Object, e As EventArgs) Handles tmrCekOnline.Tick
        CekKoneksiOnline()
    End Sub

    ' Paksa Offline diubah: cek ulang segera.
    Private Sub chkPaksaOffline_CheckedChanged(sender As Object, e As EventArgs) Handles chkPaksaOffline.CheckedChanged
        ' Ticking or unticking the box updates the status immediately instead of waiting up to 5
        ' seconds.
        CekKoneksiOnline()
    End Sub

    ' Titik Online berkedip
    Private Sub tmrBlink_Tick(sender As Object, e As EventArgs) Handles tmrBlink.Tick
        ' The forced-offline box is checked again here, so the dot stops blinking even before the
        ' next network check.
        If statusOnlineSaatIni AndAlso Not chkPaksaOffline.Checked Then
            lblDotOnline.ForeColor = Color.LimeGreen
            lblDotOnline.Visible = Not lblDotOnline.Visible
        Else
            lblDotOnline.ForeColor = Color.Gray
            ' Visible is forced True, so the dot never stays hidden from a blink that ended in the
            ' off state.
            lblDotOnline.Visible = True
        End If
    End Sub

    ' Timer jam UTC & lokal - per detik.
    Private Sub tmrJamUtc_Tick(sender As Object, e As EventArgs) Handles tmrJamUtc.Tick
        PerbaruiJam()
    End Sub

    ' ==================== LAIN-LAIN ====================
    Private Sub btnBukaCallbook_Click(sender As Object, e As EventArgs) Handles btnBukaCallbook.Click
        Using dlg As New FrmCallbook
            ' Modal; changes made in the callbook dialog take effect on the next lookup.
            dlg.ShowDialog(Me)
        End Using
    End Sub

    ' Tombol SIMPAN / UPDATE.
    ' - Mode edit (idSedangDiedit <> -1): perbarui QSO yang sudah ada.
    ' - QSO baru: konfirmasi bila dupe (callsign, band, mode sama di kegiatan ini), lalu simpan.
    Private Sub btnSimpanQso_Click(sender As Object, e As EventArgs) Handles btnSimpanQso.Click
        ' Both branches below require an active activity, a callsign, and a selected band and
        ' mode.
        If kegiatanId = -1 Then
            MessageBox.Show("Belum ada kegiatan aktif. Pilih kegiatan dulu.", "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        If String.IsNullOrWhiteSpace(txtCallsignLawan.Text) OrElse cboBand.SelectedItem Is Nothing OrElse cboMode.SelectedItem Is Nothing Then
            MessageBox.Show("Callsign, Band, dan Mode wajib diisi.", "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Band and mode come from the selected items, so a typed value that is not in the list is
        ' never saved.
        Dim cs As String = txtCallsignLawan.Text.Trim()
        Dim band As String = cboBand.SelectedItem.ToString()
        Dim modeQSO As String = cboMode.SelectedItem.ToString()

        ' Edit mode updates the existing row in place and skips the dupe prompt.
        If idSedangDiedit <> -1 Then
            ' -------------------- MODE EDIT: perbarui baris QSO --------------------
            Try
                ' The QSO keeps its logged date and time; only the fields in the form change.
                Dim lama As DataRow = Database.GetQsoById(idSedangDiedit)
                ' The row's original UTC date and time are passed back unchanged, as are the
                ' displayed SerialSent and all form fields. If the row has vanished, lama is
                ' Nothing and the resulting error is shown by the Catch below.
                Database.UpdateQso(idSedangDiedit, cs, band, txtFreq.Text.Trim, "",
                       modeQSO, "", "",
                       Convert.ToString(lama("TanggalUTC")), Convert.ToString(lama("WaktuUTC")),
                       txtRstTx.Text.Trim, txtRstRx.Text.Trim, lblSerialTx.Text.Trim, txtSerialRcvd.Text.Trim,
                       gridLawanTersimpan, txtNamaLawan.Text.Trim, txtProvinsiLawan.Text.Trim,
                       txtCatatan.Text.Trim, txtKotaLawan.Text.Trim)
                ' Simpan juga data lawan ke Callbook Lokal.
                If Not String.IsNullOrWhiteSpace(txtNamaLawan.Text) Then
                    ' The contact is written to the local callbook, marked "MANUAL", only when a
                    ' name is present.
                    Database.UpsertCallbookLocal(cs, txtNamaLawan.Text.Trim, txtProvinsiLawan.Text.Trim, gridLawanTersimpan, "", "MANUAL", txtKotaLawan.Text.Trim)
                End If
                ' The form is cleared before MuatLog, so the reload is not affected by the
                ' finished edit.
                BersihkanFormSetelahSimpan()
                lblStatusCallbook.ForeColor = Color.DarkGreen
                lblStatusCallbook.Text = "QSO berhasil diperbarui."
                MuatLog()
            Catch ex As Exception
                MessageBox.Show("Gagal memperbarui QSO: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            Exit Sub
        End If

        ' -------------------- MODE BARU: konfirmasi dupe lalu simpan --------------------
        If Database.IsDupeQso(kegiatanId, cs, band, modeQSO) Then
            ' Choosing Yes saves the dupe anyway; No cancels the save and keeps the input.
            Dim jawabDupe As DialogResult = MessageBox.Show(
            cs & " sudah pernah di-log di band " & band & " mode " & modeQSO & " pada kegiatan ini." & vbCrLf & "Tetap simpan sebagai QSO baru?",
            "Dupe Terdeteksi", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If jawabDupe = DialogResult.No Then Exit Sub
        End If

        ' New QSOs are stamped with the current UTC date ("yyyy-MM-dd") and time ("HH:mm:ss"). The
        ' serial sent is the value MuatLog last put in the label.
        Database.InsertQso(kegiatanId, cs, band, txtFreq.Text.Trim, "",
               modeQSO, "", "",
               DateTime.UtcNow.ToString("yyyy-MM-dd"), DateTime.UtcNow.ToString("HH:mm:ss"),
               txtRstTx.Text.Trim, txtRstRx.Text.Trim, lblSerialTx.Text.Trim, txtSerialRcvd.Text.Trim,
               gridLawanTersimpan, txtNamaLawan.Text.Trim, txtProvinsiLawan.Text.Trim, txtCatatan.Text.Trim, txtKotaLawan.Text.Trim)
        ' Simpan callsign + nama + provinsi + grid + kota ke Callbook Lokal.
        If Not String.IsNullOrWhiteSpace(txtNamaLawan.Text) Then
            ' As in edit mode, the local callbook is upserted only when a name was entered.
            Database.UpsertCallbookLocal(cs, txtNamaLawan.Text.Trim, txtProvinsiLawan.Text.Trim, gridLawanTersimpan, "", "MANUAL", txtKotaLawan.Text.Trim)
        End If
        ' Clearing happens before the reload; MuatLog then shows the new row and advances the
        ' serial label.
        BersihkanFormSetelahSimpan()
        lblStatusCallbook.ForeColor = Color.DarkGreen
        lblStatusCallbook.Text = "QSO berhasil disimpan."
        MuatLog()
    End Sub

    ' Bersihkan form setelah simpan/update: input QSO dikosongkan, konteks
    ' kegiatan serta Band, Mode, Freq dan RST tetap.
    Private Sub BersihkanFormSetelahSimpan()
        ' Clearing the callsign fires TextChanged while edit mode may still be on. For that reason
        ' the grid is cleared explicitly on the next line, and idSedangDiedit is reset only
        ' afterwards.
        txtCallsignLawan.Clear()
        gridLawanTersimpan = ""   ' Grid-square
        txtNamaLawan.Clear() : txtProvinsiLawan.Clear() : txtKotaLawan.Clear() : txtCatatan.Clear()
        txtSerialRcvd.Clear()
        lblDupeWarning.Text = ""
        lblStatusCallbook.Text = ""
        ' Leaving edit mode here is what returns the next SIMPAN to inserting.
        idSedangDiedit = -1
        btnSimpanQso.Text = "SIMPAN"
        btnSimpanQso.BackColor = WarnaTombol
        ' Band, mode, frequency and RST are kept for fast repeated logging; only the per-contact
        ' fields are reset.
        suffixSudahLompat = False
        txtCallsignLawan.Focus()
    End Sub

    Private Sub btnEksporAdif_Click(sender As Object, e As EventArgs) Handles btnEksporAdif.Click
        If kegiatanId = -1 Then
            MessageBox.Show("Belum ada kegiatan aktif.", "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Using sfd As New SaveFileDialog
            sfd.Filter = "ADIF File (*.adi)|*.adi"
            ' The file name is suggested from the activity name with invalid characters replaced.
            sfd.FileName = BersihkanNamaFile(kegiatanNama) & ".adi"
            If sfd.ShowDialog(Me) = DialogResult.OK Then
                Try
                    ' Export errors are caught and shown, so the main form stays usable.
                    ExportLog.EksporAdif(kegiatanId, callsignStasiun, gridStasiun, sfd.FileName)
                    MessageBox.Show("Berhasil ekspor ke:" & vbCrLf & sfd.FileName, "Sukses", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    MessageBox.Show("Gagal ekspor ADIF: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        End Using
    End Sub

    Private Sub btnEksporCabrillo_Click(sender As Object, e As EventArgs) Handles btnEksporCabrillo.Click
        If kegiatanId = -1 Then
            MessageBox.Show("Belum ada kegiatan aktif.", "Validasi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Using frm As New FrmCabrilloInfo(kegiatanNama)
            ' The extra Cabrillo information is collected first. Cancelling it aborts before the
            ' save dialog opens.
            If frm.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            Using sfd As New SaveFileDialog
                sfd.Filter = "Cabrillo Log (*.log)|*.log|Semua File (*.*)|*.*"
                sfd.FileName = BersihkanNamaFile(kegiatanNama) & ".log"
                If sfd.ShowDialog(Me) = DialogResult.OK Then
                    Try
                        ' The info dialog's Hasil is read while it is still inside its Using
                        ' block.
                        ExportLog.EksporCabrillo(kegiatanId, callsignStasiun, frm.Hasil, sfd.FileName)
                        MessageBox.Show("Berhasil ekspor ke:" & vbCrLf & sfd.FileName, "Sukses", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Catch ex As Exception
                        MessageBox.Show("Gagal ekspor Cabrillo: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            End Using
        End Using
    End Sub

    Private Sub btnRekap_Click(sender As Object, e As EventArgs) Handles btnRekap.Click
        ' Rekap log kegiatan aktif, dibuka sebagai modal.
        If kegiatanId = -1 Then
            MessageBox.Show("Belum ada kegiatan aktif.", "Rekap Log", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' Error apapun ditampilkan ke pengguna.
        Try
            ' The recap receives IDs and callsigns only. Any failure while building or showing it
            ' is reported instead of propagating out of the click handler.
            Using frm As New FrmRekap(kegiatanId, kegiatanNama, callsignStasiun, callsignOperator)
                frm.ShowDialog(Me)
            End Using
        Catch ex As Exception
            MessageBox.Show("Gagal membuka Rekap Log: " & ex.Message, "Rekap Log", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnPeta_Click(sender As Object, e As EventArgs) Handles btnPeta.Click
        ' Peta QSO: grid stasiun vs grid lawan (Maidenhead).
        If kegiatanId = -1 Then
            MessageBox.Show("Belum ada kegiatan aktif.", "Peta QSO", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Try
            ' Shows a wait cursor while the QSO list is built; Finally restores it even if an
            ' error occurs.
            Me.Cursor = Cursors.WaitCursor
            ' Tema untuk form peta.
            FormPeta.AturForm = AddressOf TemaKayu.Pasang
            ' The theme delegates are assigned on FormPeta before the map form is constructed.
            FormPeta.AturTombol = AddressOf TemaKayu.GayaTombol
            ' Grid yang kosong dicari dari Callbook Lokal; data QSO diambil segar dari database.
            Dim cariCb As Func(Of String, DataRow) = AddressOf Database.GetCallbookLocal
            ' Rows are read fresh from the database, not from the grid. The lookup delegate lets
            ' PetaGeo consult the local callbook for each row.
            Dim daftar As List(Of QsoPeta) = PetaGeo.DariTabel(Database.GetQsoByKegiatan(kegiatanId), cariCb)
            Dim gridStasiunPeta As String = PetaGeo.GridStasiun(gridStasiun, callsignStasiun, callsignOperator, cariCb)
            Using frm As New FormPeta(daftar, kegiatanNama, callsignStasiun, gridStasiunPeta, "SYRENIX Logger V 1.4")
                ' The cursor is reset before the modal map opens, so it does not stay busy while
                ' the user works in it.
                Me.Cursor = Cursors.Default
                frm.ShowDialog(Me)
            End Using
        Catch ex As Exception
            MessageBox.Show("Gagal membuka Peta QSO: " & ex.Message, "Peta QSO", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub btnQsl_Click(sender As Object, e As EventArgs) Handles btnQsl.Click
        BukaQsl()
    End Sub

    Private Sub BukaQsl()
        ' QSL Card: daftar QSO kegiatan aktif, urut Tanggal dan Waktu.
        If kegiatanId = -1 Then
            MessageBox.Show("Belum ada kegiatan aktif.", "QSL Card", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' The operator's name is looked up anew on each call. The operator callsign is used, or
        ' the station callsign when it is empty, and any lookup failure leaves the name empty.
        opNamaQsl = ""
        Try
            Dim rowCb As DataRow = Database.GetCallbookLocal(If(callsignOperator <> "", callsignOperator, callsignStasiun))
            If rowCb IsNot Nothing AndAlso rowCb.Table.Columns.Contains("Nama") AndAlso Not rowCb.IsNull("Nama") Then
                opNamaQsl = Convert.ToString(rowCb("Nama")).Trim()
            End If
        Catch
            ' abaikan
        End Try

        ' Kumpulkan data QSL, diurutkan menurut kolom Tanggal dan Waktu.
        Dim qsos As New List(Of DataQsl)
        ' All QSOs of the activity are read directly from the database, independent of the grid's
        ' Id-descending view.
        Dim dt As DataTable = Database.GetQsoByKegiatan(kegiatanId)
        Dim dv As New DataView(dt)
        Dim namaTanggal As String = CariNamaKolom(dt, "TanggalUTC", "Tanggal", "QsoDate", "QSO_DATE", "Date", "TglUtc")
        Dim namaWaktu As String = CariNamaKolom(dt, "WaktuUTC", "Waktu", "TimeOn", "TIME_ON", "Jam", "JamUtc", "Time")
        ' The list is sorted by date then time only when both columns are found; otherwise the
        ' rows keep the table's own order.
        If namaTanggal <> "" AndAlso namaWaktu <> "" Then
            dv.Sort = namaTanggal & " ASC, " & namaWaktu & " ASC"
        End If
        For Each dr As DataRowView In dv
            qsos.Add(DataQslDariBaris(dr.Row))
        Next

        Dim qslDipilih As DataQsl = Nothing
        ' The grid row selected by right-click or click becomes the preselected card.
        ' DataBoundItem is a DataRowView because the grid is bound to a DataTable.
        If dgvLog.SelectedRows.Count > 0 Then
            Dim dr = TryCast(dgvLog.SelectedRows(0).DataBoundItem, DataRowView)
            If dr IsNot Nothing Then qslDipilih = DataQslDariBaris(dr.Row)
        End If

        Using frm As New FrmQsl(qsos, qslDipilih, callsignStasiun, kegiatanNama)
            ' The QSL window takes the main form's icon.
            frm.Icon = Me.Icon
            frm.ShowDialog(Me)
        End Using
    End Sub

    ' ------------------------------------------------------------------
    ' Mencari nama kolom pertama yang ada di tabel (tanpa beda huruf besar/kecil).
    ' ------------------------------------------------------------------
    Private Function CariNamaKolom(dt As DataTable, ParamArray nama() As String) As String
        ' The alias order takes priority over the column order, so the first alias present wins.
        ' The column's actual name is returned, in its own casing.
        For Each n In nama
            For Each k As DataColumn In dt.Columns
                If String.Equals(k.ColumnName, n, StringComparison.OrdinalIgnoreCase) Then Return k.ColumnName
            Next
        Next
        ' An empty string means none of the aliases exists in the table.
        Return ""
    End Function

    Private Function NilaiKolom(r As DataRow, ParamArray nama() As String) As Object
        Dim k As String = CariNamaKolom(r.Table, nama)
        ' Returns Nothing both when no alias column exists and when the value is DBNull.
        If k = "" OrElse r.IsNull(k) Then Return Nothing
        Return r(k)
    End Function

    Private Function TeksKolom(r As DataRow, ParamArray nama() As String) As String
        Dim v As Object = NilaiKolom(r, nama)
        If v Is Nothing Then Return ""
        ' Missing or null values become "", and everything else is trimmed text.
        Return Convert.ToString(v).Trim()
    End Function

    ' Bentuk DataQsl dari baris QSO dan data kegiatan.
    Private Function DataQslDariBaris(r As DataRow) As DataQsl
        Dim d As New DataQsl
        ' opNamaQsl must already be set by BukaQsl, so every card built in one call carries the
        ' same operator name.
        d.OpNama = opNamaQsl
        d.Remarks = TeksKolom(r, "Catatan", "Remarks")
        ' The station, operator and grid fields come from the activity context and are the same on
        ' every card.
        d.StasiunCall = callsignStasiun.ToUpper()
        d.OpCall = callsignOperator.ToUpper()
        d.Grid = gridStasiun.ToUpper()
        d.Kegiatan = kegiatanNama
        d.KeCall = TeksKolom(r, "Callsign", "Call").ToUpper()   ' callsign lawan
        d.Nama = TeksKolom(r, "Nama", "Name")
        d.Band = TeksKolom(r, "Band")
        d.Freq = TeksKolom(r, "Freq", "Frekuensi")
        d.Mode = TeksKolom(r, "Mode").ToUpper()
        d.Rst = TeksKolom(r, "RSTSent", "RstTx")
        Dim tgl As Object = NilaiKolom(r, "TanggalUTC", "Tanggal", "QsoDate", "QSO_DATE", "Date", "TglUtc")
        ' A DateTime value is formatted directly. Other values are stripped to digits: with 8 or
        ' more digits, the first 4, next 2 and next 2 are joined with dashes; shorter text is kept
        ' as it was, and a missing value gives "".
        If TypeOf tgl Is DateTime Then
            d.Tanggal = CDate(tgl).ToString("yyyy-MM-dd")
        Else
            Dim angka As String = System.Text.RegularExpressions.Regex.Replace(Convert.ToString(tgl), "[^0-9]", "")
            d.Tanggal = If(angka.Length >= 8, angka.Substring(0, 4) & "-" & angka.Substring(4, 2) & "-" & angka.Substring(6, 2), Convert.ToString(tgl))
        End If
        Dim jam As Object = NilaiKolom(r, "WaktuUTC", "Waktu", "TimeOn", "TIME_ON", "Jam", "JamUtc", "Time")
        ' Time is reduced to hours and minutes. A DateTime is formatted "HH:mm", and a TimeSpan
        ' uses its Hours and Minutes padded to two digits.
        If TypeOf jam Is DateTime Then
            d.Jam = CDate(jam).ToString("HH:mm")
        ElseIf TypeOf jam Is TimeSpan Then
            Dim ts As TimeSpan = CType(jam, TimeSpan)
            d.Jam = ts.Hours.ToString("00") & ":" & ts.Minutes.ToString("00")
        Else
            ' Text keeps its first 4 digits. For example, "14:32:05" becomes "143205" and then
            ' "14:32", and "1432" becomes "14:32". Fewer than 4 digits leaves the text unchanged.
            Dim digits As String = System.Text.RegularExpressions.Regex.Replace(Convert.ToString(jam), "[^0-9]", "")
            d.Jam = If(digits.Length >= 4, digits.Substring(0, 2) & ":" & digits.Substring(2, 2), Convert.ToString(jam))
        End If
        Return d
    End Function

    Private Function BersihkanNamaFile(nama As String) As String
        ' Each character not allowed in a file name becomes "_". For example, "Lomba 1/2" becomes
        ' "Lomba 1_2".
        For Each c In IO.Path.GetInvalidFileNameChars()
            nama = nama.Replace(c, "_"c)
        Next
        ' An empty or blank activity name falls back to "log", so the dialog always has a
        ' suggested name.
        Return If(String.IsNullOrWhiteSpace(nama), "log", nama)
    End Function


End Class
