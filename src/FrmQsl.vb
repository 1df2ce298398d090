' Builds a fixed-size dialog that turns the logged QSOs of one activity into QSL card images. The
' constructor loads the saved settings for the activity, lays out the controls through Susun, and
' then draws the first preview. Edits in the text boxes and checkboxes go through MintaPratinjau
' into a timer, and the timer's tick redraws the preview. Before every render or save,
' AmbilSetelan copies the control values into the shared setelan object. Background and logo
' images are stored under fixed file names in the application startup folder. BuatQsl writes one
' JPG per QSO into a per-activity subfolder, while BagikanWa saves one card, copies it to the
' clipboard and tries to open WhatsApp.
Option Strict On
Option Explicit On

Imports System.Text.RegularExpressions
Imports System.IO

Public Class FrmQsl

    ''' <summary>
    ''' All QSOs of the activity. A Nothing argument becomes an empty list, so later Count checks
    ''' need no null test.
    ''' </summary>
    Private ReadOnly semua As List(Of DataQsl)
    ''' <summary>
    ''' May be Nothing. In that case the selected-QSO option is disabled and the all-QSOs option
    ''' starts checked.
    ''' </summary>
    Private ReadOnly terpilih As DataQsl
    ''' <summary>
    ''' Uppercased station callsign, or empty when Nothing. It is used in the sample card and as the
    ''' folder-name fallback in BuatQsl.
    ''' </summary>
    Private ReadOnly stasiun As String
    Private ReadOnly kegiatan As String
    ''' <summary>
    ''' Settings shared by preview and export. AmbilSetelan refreshes it from the controls right
    ''' before each use, and it is stored per activity name.
    ''' </summary>
    Private setelan As SetelanQsl

    Private ReadOnly Gelap As Color = QslCard.WarnaTua
    Private ReadOnly Latar As Color = QslCard.WarnaPanel

    ''' <summary>
    ''' Stays True while Susun fills the controls, so MintaPratinjau ignores change events raised
    ''' during layout.
    ''' </summary>
    Private sedangMemuat As Boolean = True

    Public Sub New(dataSemua As List(Of DataQsl), dataTerpilih As DataQsl,
                   callStasiun As String, namaKegiatan As String)
        semua = If(dataSemua, New List(Of DataQsl))
        terpilih = dataTerpilih
        stasiun = If(callStasiun, "").ToUpper
        kegiatan = If(namaKegiatan, "")
        ' Read before Susun, because Susun fills the text boxes and checkboxes from these values.
        setelan = SetelanQsl.Baca(kegiatan)

        Text = "QSL Card - " & kegiatan
        ' Every control is placed at fixed pixel coordinates inside the 1010x600 client area, so
        ' automatic scaling is switched off.
        AutoScaleMode = Windows.Forms.AutoScaleMode.None
        ClientSize = New Size(1010, 600)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Font = New Font("Segoe UI", 9.0!)
        BackColor = Latar
        ForeColor = Gelap
        Susun()
        ' Cleared only after layout is finished. The first preview is then drawn directly rather
        ' than through the timer.
        sedangMemuat = False
        PerbaruiPratinjau()
    End Sub

    ''' <summary>
    ''' Applies the shared QslCard button style and additionally bolds primary buttons.
    ''' </summary>
    Private Sub GayaTombol(b As Button, utama As Boolean)
        QslCard.GayaTombol(b, utama)
        If utama Then b.Font = New Font("Segoe UI", 9.0!, FontStyle.Bold)
    End Sub

    ''' <summary>
    ''' Adds a bold caption label to the form. Callers ignore the returned label.
    ''' </summary>
    Private Function Judul(teks As String, x As Integer, y As Integer) As Label
        Dim lb As New Label With {.Text = teks, .Location = New Point(x, y),
                                  .AutoSize = True,
                                  .Font = New Font("Segoe UI", 8.25!, FontStyle.Bold),
                                  .ForeColor = Gelap}
        Controls.Add(lb)
        Return lb
    End Function

    ''' <summary>
    ''' The text is set before the TextChanged handler is attached, so filling a box from settings
    ''' requests no preview. Later edits call MintaPratinjau.
    ''' </summary>
    Private Sub Kotak(t As TextBox, x As Integer, y As Integer, w As Integer, isi As String)
        t.Location = New Point(x, y)
        t.Width = w
        t.Text = isi
        AddHandler t.TextChanged, Sub() MintaPratinjau()
        Controls.Add(t)
    End Sub

    Private Sub Susun()
        ' ===== Kolom kiri: pratinjau =====
        With picPratinjau
            .Location = New Point(14, 14)
            .Size = New Size(620, 399)
            .SizeMode = PictureBoxSizeMode.Zoom
            .BorderStyle = BorderStyle.FixedSingle
            .BackColor = Color.White
        End With
        Controls.Add(picPratinjau)

        ' The doubled ampersand shows as one "&", because a single one would mark a mnemonic key
        ' in the label.
        Judul("GAMBAR LATAR && LOGO", 14, 424)
        With lblLatar
            .Location = New Point(14, 442)
            .Size = New Size(620, 18)
        End With
        Controls.Add(lblLatar)

        Dim b1 = New Button With {.Text = "Ganti gambar latar...",
                                  .Location = New Point(14, 464), .Size = New Size(150, 28)}
        Dim b2 = New Button With {.Text = "Latar bawaan",
                                  .Location = New Point(170, 464), .Size = New Size(100, 28)}
        Dim b3 = New Button With {.Text = "Logo kanan...",
                                  .Location = New Point(290, 464), .Size = New Size(110, 28)}
        Dim b4 = New Button With {.Text = "Hapus logo kanan",
                                  .Location = New Point(406, 464), .Size = New Size(124, 28)}
        ' The click handlers pass "latar" or "logo". PilihGambar, HapusGambar and HapusFile
        ' compare against exactly these strings.
        For Each k As Button In New Button() {b1, b2, b3, b4}
            GayaTombol(k, False)
            Controls.Add(k)
        Next
        AddHandler b1.Click, Sub() PilihGambar("latar")
        AddHandler b2.Click, Sub() HapusGambar("latar")
        AddHandler b3.Click, Sub() PilihGambar("logo")
        AddHandler b4.Click, Sub() HapusGambar("logo")
        Dim tip As New ToolTip
        tip.SetToolTip(b1, "Gambar sendiri (JPG/PNG), paling pas 1400 x 900 piksel")
        tip.SetToolTip(b3, "Logo tambahan di kanan atas (PNG transparan paling bagus)")

        ' ===== Kolom kanan: setelan =====
        Dim kx As Integer = 652, kw As Integer = 344
        ' The right column starts at x = kx with width kw. Paired boxes split it: the logo boxes
        ' are 110 wide at kx and kw - 116 = 228 wide at kx + 116, leaving a 6-pixel gap.
        Judul("BUAT QSL UNTUK", kx, 14)
        rdoTerpilih.Location = New Point(kx, 32)
        rdoTerpilih.AutoSize = True
        ' The callsign in the label tells the user which QSO the single-card option will produce.
        rdoTerpilih.Text = If(terpilih IsNot Nothing,
                              "QSO dipilih (" & terpilih.KeCall & ")", "QSO dipilih (belum ada)")
        rdoTerpilih.Enabled = (terpilih IsNot Nothing)
        rdoSemua.Location = New Point(kx, 54)
        rdoSemua.AutoSize = True
        rdoSemua.Text = "Semua QSO kegiatan ini (" & semua.Count & ")"
        ' Defaults to the selected QSO when there is one; otherwise the all-QSOs option is
        ' checked.
        If terpilih IsNot Nothing Then
            rdoTerpilih.Checked = True
        Else
            rdoSemua.Checked = True
        End If
        Controls.Add(rdoTerpilih)
        Controls.Add(rdoSemua)
        ' The web-page checkbox is enabled only while all QSOs are chosen. BuatQsl checks rdoSemua
        ' again, so a checked but disabled chkWeb still writes no page.
        AddHandler rdoSemua.CheckedChanged, Sub() chkWeb.Enabled = rdoSemua.Checked

        Judul("JUDUL BARIS 1 (emas)", kx, 84)
        Kotak(txtJudul1, kx, 101, kw, setelan.Judul1)

        Judul("JUDUL BARIS 2 (emas, lebih kecil)", kx, 130)
        Kotak(txtJudul2, kx, 147, kw, setelan.Judul2)

        Judul("TEKS DI BAWAH JUDUL (mis. Club Station ...)", kx, 176)
        Kotak(txtSub, kx, 193, kw, setelan.SubJudul)

        Judul("TEKS LOGO (mis. ORARI  /  KLUB ANDA)", kx, 222)
        Kotak(txtLogo1, kx, 239, 110, setelan.Logo1)
        Kotak(txtLogo2, kx + 116, 239, kw - 116, setelan.Logo2)

        Judul("REMARKS BAWAAN", kx, 268)
        Kotak(txtRemarks, kx, 285, 150, setelan.RemarksBawaan)
        Judul("PESAN DI KARTU", kx + 158, 268)
        Kotak(txtPesan, kx + 158, 285, kw - 158, setelan.Pesan)

        Judul("LINK QR (opsional, kosong = ringkasan QSO)", kx, 314)
        Kotak(txtLinkQr, kx, 331, kw, setelan.LinkQr)

        chkHeader.Text = "Tulis logo, judul && callsign di atas gambar latar sendiri"
        chkHeader.Location = New Point(kx, 362)
        chkHeader.AutoSize = True
        chkHeader.Checked = setelan.TulisHeader
        chkQr.Text = "Tampilkan QR verifikasi"
        chkQr.Location = New Point(kx, 384)
        chkQr.AutoSize = True
        chkQr.Checked = setelan.TampilQr
        ' The header and QR options affect the card, so toggling either one requests a debounced
        ' preview like a text edit.
        For Each c As CheckBox In New CheckBox() {chkHeader, chkQr}
            AddHandler c.CheckedChanged, Sub() MintaPratinjau()
            Controls.Add(c)
        Next
        tip.SetToolTip(chkHeader, "Matikan kalau gambar latar Anda sudah berisi logo dan judul")
        tip.SetToolTip(txtLinkQr,
                       "Contoh: https://situsanda.id/qsl/  (halaman download dari centang di bawah)." & Environment.NewLine &
                       "Callsign lawan ditambahkan otomatis (?call=YB9XYZ), atau tulis {CALL} di tempat yang Anda mau.")

        chkWeb.Text = "Buat juga halaman download web (index.html + data.js)"
        chkWeb.Location = New Point(kx, 414)
        chkWeb.AutoSize = True
        ' Checked by default, but it starts disabled whenever a selected QSO exists, because
        ' rdoTerpilih is then the checked option.
        chkWeb.Checked = True
        chkWeb.Enabled = rdoSemua.Checked
        Controls.Add(chkWeb)

        Controls.Add(New Label With {
            .Text = "Kartu disimpan sebagai JPG di subfolder QSL_<nama kegiatan>. Unggah isi " &
                    "subfolder itu ke server, lalu bagikan link-nya: rekan QSO cukup mengetik callsign " &
                    "untuk mengunduh kartunya.",
            .Location = New Point(kx, 438), .Size = New Size(kw, 66),
            .ForeColor = Color.FromArgb(120, 85, 50)})

        ' ===== Bawah: ringkas tombol + status =====
        With lblStatus
            .Location = New Point(14, 510)
            .Size = New Size(980, 20)
            .Font = New Font("Segoe UI", 9.0!, FontStyle.Bold)
            .ForeColor = Color.DarkGreen
        End With
        Controls.Add(lblStatus)

        ' Buttons are laid out from the right edge: Tutup at 1010 - 14 - 96 = 900, the JPG button
        ' at 900 - 8 - 130 = 762, and WA at 762 - 8 - 130 = 624, each with an 8-pixel gap.
        Dim bWa As New Button With {.Text = "Bagikan ke WA", .Size = New Size(130, 36),
                                    .Location = New Point(ClientSize.Width - 14 - 96 - 8 - 130 - 8 - 130, 548)}
        Dim bDownload As New Button With {.Text = "BUAT QSL (JPG)", .Size = New Size(130, 36),
                                          .Location = New Point(ClientSize.Width - 14 - 96 - 8 - 130, 548)}
        Dim bTutup As New Button With {.Text = "Tutup", .Size = New Size(96, 36),
                                       .Location = New Point(ClientSize.Width - 14 - 96, 548)}
        GayaTombol(bDownload, True)
        GayaTombol(bTutup, False)
        GayaTombol(bWa, True)
        bWa.BackColor = Color.FromArgb(37, 211, 102)
        bWa.FlatAppearance.BorderColor = Color.FromArgb(18, 140, 126)
        bWa.FlatAppearance.MouseOverBackColor = Color.FromArgb(18, 140, 126)
        ' Clicking Tutup or pressing Esc sets DialogResult to Cancel, which closes a modal dialog.
        ' FormClosing then saves the settings.
        bTutup.DialogResult = DialogResult.Cancel
        CancelButton = bTutup
        For Each k As Button In New Button() {bWa, bDownload, bTutup}
            Controls.Add(k)
        Next
        tip.SetToolTip(bWa, "Kartu QSO yang dipilih disalin, lalu WhatsApp dibuka: pilih chat lalu tekan Ctrl+V")

        AddHandler bDownload.Click, AddressOf BuatQsl
        AddHandler bWa.Click, AddressOf BagikanWa
        ' Runs on every kind of close, so the latest control values are pulled in and stored for
        ' this activity before the form goes away.
        AddHandler FormClosing, Sub()
                                    AmbilSetelan()
                                    setelan.Simpan(kegiatan)
                                End Sub
    End Sub

    ''' <summary>
    ''' Copies every field, trimmed, from the controls into setelan. It is called before each render
    ''' and save, so the preview, the exported files and the stored settings all match what is on
    ''' screen.
    ''' </summary>
    Private Sub AmbilSetelan()
        setelan.Judul1 = txtJudul1.Text.Trim()
        setelan.Judul2 = txtJudul2.Text.Trim()
        setelan.SubJudul = txtSub.Text.Trim()
        setelan.Logo1 = txtLogo1.Text.Trim()
        setelan.Logo2 = txtLogo2.Text.Trim()
        setelan.RemarksBawaan = txtRemarks.Text.Trim()
        setelan.Pesan = txtPesan.Text.Trim()
        setelan.LinkQr = txtLinkQr.Text.Trim()
        setelan.TulisHeader = chkHeader.Checked
        setelan.TampilQr = chkQr.Checked
    End Sub

    ''' <summary>
    ''' Restarting the timer on each change delays the redraw until input pauses for one interval. A
    ''' burst of keystrokes therefore produces one redraw.
    ''' </summary>
    Private Sub MintaPratinjau()
        If sedangMemuat Then Exit Sub
        tmrPratinjau.Stop()
        tmrPratinjau.Start()
    End Sub

    Private Sub tmrPratinjau_Tick(sender As Object, e As EventArgs) Handles tmrPratinjau.Tick
        ' The timer is stopped first, so each burst of changes produces only one tick.
        tmrPratinjau.Stop()
        PerbaruiPratinjau()
    End Sub

    ''' <summary>
    ''' Picks the record shown in the preview and shared to WhatsApp: the selected QSO, else the
    ''' last QSO in the list, else a sample built with the station callsign and the current UTC date
    ''' and time.
    ''' </summary>
    Private Function Contoh() As DataQsl
        If terpilih IsNot Nothing Then Return terpilih
        If semua.Count > 0 Then Return semua(semua.Count - 1)
        Return New DataQsl With {.StasiunCall = stasiun, .KeCall = "YB0ABC", .Nama = "Contoh Nama",
                                 .Kegiatan = kegiatan, .Tanggal = Date.UtcNow.ToString("yyyy-MM-dd"),
                                 .Jam = Date.UtcNow.ToString("HH:mm:ss"), .Band = "2M",
                                 .Freq = "145.000", .Mode = "FM", .Rst = "59"}
    End Function

    ''' <summary>
    ''' Sets the card message on the given record from the current settings and returns that record,
    ''' so it can be passed inline to QslCard.Gambar.
    ''' </summary>
    Private Function Siapkan(d As DataQsl) As DataQsl
        d.Pesan = setelan.Pesan
        Return d
    End Function

    Private Sub PerbaruiPratinjau()
        AmbilSetelan()
        Dim lt As String = QslCard.PathLatar()
        Dim lg As String = QslCard.PathLogoKanan()
        ' An empty path from QslCard stands for the built-in design or no logo. Otherwise only the
        ' file name is shown.
        lblLatar.Text = "Latar: " & If(lt = "", "desain bawaan (tema kayu)", Path.GetFileName(lt)) &
                        "     ·     Logo kanan: " & If(lg = "", "tidak ada", Path.GetFileName(lg))
        Try
            ' The old image is disposed only after the new one is assigned, so the PictureBox
            ' never displays a disposed image. If Gambar throws, the old preview stays and the
            ' error appears in the status line.
            Dim lama = picPratinjau.Image
            picPratinjau.Image = QslCard.Gambar(Siapkan(Contoh()), setelan)
            lama?.Dispose()
        Catch ex As Exception
            lblStatus.Text = "Gagal membuat pratinjau: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Lets the user choose an image file and stores it under the fixed name for its kind, then
    ''' refreshes the preview. Cancelling the dialog changes nothing.
    ''' </summary>
    Private Sub PilihGambar(jenis As String)
        Using dlg As New OpenFileDialog
            dlg.Title = If(jenis = "latar",
                           "Pilih gambar latar QSL (paling pas 1400 x 900 piksel)",
                           "Pilih logo kanan (PNG transparan paling bagus)")
            dlg.Filter = "Gambar (*.jpg;*.jpeg;*.png;*.bmp)|*.jpg;*.jpeg;*.png;*.bmp"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Try
                ' The loaded image is copied into a new Bitmap, and the copy is what gets saved.
                ' Both are disposed at the end of the Using blocks.
                Using asal As Image = Image.FromFile(dlg.FileName)
                    Using bm As New Bitmap(asal)
                        ' All existing files of this kind are deleted before saving. This way a
                        ' new PNG background never sits beside an older JPG one.
                        QslCard.ResetLatar()
                        HapusFile(jenis)
                        If jenis = "latar" Then
                            ' A PNG background is kept as PNG and any other format is saved
                            ' through QslCard.SimpanJpg. A logo is always written as PNG.
                            If IO.Path.GetExtension(dlg.FileName).ToLower = ".png" Then
                                bm.Save(IO.Path.Combine(Application.StartupPath, "qsl_latar.png"),
                                        Imaging.ImageFormat.Png)
                            Else
                                QslCard.SimpanJpg(bm, IO.Path.Combine(Application.StartupPath, "qsl_latar.jpg"))
                            End If
                        Else
                            bm.Save(IO.Path.Combine(Application.StartupPath, "qsl_logo.png"),
                                    Imaging.ImageFormat.Png)
                        End If
                    End Using
                End Using
                PerbaruiPratinjau()
            Catch ex As Exception
                MessageBox.Show("Gagal memasang gambar: " & ex.Message, "QSL Card",
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Deletes the files of one kind and redraws. The preview is refreshed even when the deletion
    ''' failed and a warning was shown.
    ''' </summary>
    Private Sub HapusGambar(jenis As String)
        Try
            QslCard.ResetLatar()
            HapusFile(jenis)
        Catch ex As Exception
            MessageBox.Show("Gagal menghapus: " & ex.Message, "QSL Card",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        PerbaruiPratinjau()
    End Sub

    Private Sub HapusFile(jenis As String)
        ' The background list covers three names, including .jpeg, which PilihGambar never writes
        ' itself. Files that do not exist are skipped.
        Dim daftar As String() = If(jenis = "latar",
                                    New String() {"qsl_latar.jpg", "qsl_latar.png", "qsl_latar.jpeg"},
                                    New String() {"qsl_logo.png"})
        For Each nm As String In daftar
            Dim tujuan = IO.Path.Combine(Application.StartupPath, nm)
            If File.Exists(tujuan) Then File.Delete(tujuan)
        Next
    End Sub

    ''' <summary>
    ''' Saves the settings, then writes one JPG per chosen QSO into a QSL_ subfolder of a folder the
    ''' user picks. It stops early when there are no QSOs or the folder dialog is cancelled.
    ''' </summary>
    Private Sub BuatQsl(sender As Object, e As EventArgs)
        AmbilSetelan()
        setelan.Simpan(kegiatan)

        Dim daftar As New List(Of DataQsl)
        ' The single-QSO path needs both the radio button and a non-Nothing selection; otherwise
        ' the whole activity list is used.
        If rdoTerpilih.Checked AndAlso terpilih IsNot Nothing Then
            daftar.Add(terpilih)
        Else
            daftar.AddRange(semua)
        End If
        If daftar.Count = 0 Then
            MessageBox.Show("Belum ada QSO di kegiatan ini.", "QSL Card",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim induk As String
        Using dlgFolder As New FolderBrowserDialog
            dlgFolder.Description = "Pilih folder untuk menyimpan QSL Card"
            If dlgFolder.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            induk = dlgFolder.SelectedPath
        End Using
        ' Each run of non-alphanumeric characters becomes one underscore, and edge underscores are
        ' trimmed. For example, "Lomba HUT #1" gives "QSL_Lomba_HUT_1". An activity name with no
        ' letters or digits leaves "QSL_" and falls back to the station callsign.
        Dim namaFolder As String = "QSL_" & Regex.Replace(kegiatan, "[^A-Za-z0-9]+", "_").Trim("_"c)
        If namaFolder = "QSL_" Then namaFolder = "QSL_" & stasiun
        Dim folder As String = IO.Path.Combine(induk, namaFolder)

        Cursor = Cursors.WaitCursor
        Try
            Directory.CreateDirectory(folder)
            ' Cards are rendered on the UI thread, so Refresh forces the status label to repaint
            ' between cards.
            For i = 0 To daftar.Count - 1
                ' Each bitmap is disposed right after it is saved, so only one card image is held
                ' at a time.
                Using bm = QslCard.Gambar(Siapkan(daftar(i)), setelan)
                    QslCard.SimpanJpg(bm, IO.Path.Combine(folder, QslCard.NamaFile(daftar(i))))
                End Using
                lblStatus.Text = "Membuat kartu " & (i + 1) & " dari " & daftar.Count & "..."
                lblStatus.Refresh()
            Next
            ' Evaluated once and reused for the status text, so the message matches what was
            ' actually written.
            Dim buatWeb As Boolean = chkWeb.Checked AndAlso rdoSemua.Checked
            If buatWeb Then QslCard.TulisHalamanWeb(folder, stasiun, kegiatan, daftar)

            lblStatus.Text = daftar.Count & " QSL Card dibuat" &
                             If(buatWeb, " + halaman download web.", ".")
            If MessageBox.Show(lblStatus.Text & Environment.NewLine & Environment.NewLine &
                               "Disimpan di:" & Environment.NewLine & folder & Environment.NewLine &
                               Environment.NewLine & "Buka foldernya sekarang?",
                               "QSL Card", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                ' The folder path is wrapped in quotes so Explorer receives paths containing
                ' spaces as a single argument.
                Process.Start("explorer.exe", """" & folder & """")
            End If
        Catch ex As Exception
            MessageBox.Show("Gagal membuat QSL Card: " & ex.Message, "QSL Card",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' The cursor is restored whether export succeeded, failed or the user declined to open
            ' the folder.
            Cursor = Cursors.Default
        End Try
    End Sub

    ' ---------- Bagikan ke WA: salin kartu + buka WhatsApp ----------
    Private Sub BagikanWa(sender As Object, e As EventArgs)
        AmbilSetelan()
        setelan.Simpan(kegiatan)
        ' Contoh returns a sample record when there are no QSOs, so the emptiness check below
        ' tests terpilih and semua directly instead of dataKartu.
        Dim dataKartu As DataQsl = Contoh()
        If terpilih Is Nothing AndAlso semua.Count = 0 Then
            MessageBox.Show("Belum ada QSO di kegiatan ini.", "Bagikan ke WA",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Dim folder As String, tujuan As String
        Try
            ' The copy for sharing goes to a fixed subfolder of the user's Pictures folder, using
            ' the same file name that QslCard.NamaFile gives in exports.
            folder = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyPictures), "SYRENIX Logger")
            Directory.CreateDirectory(folder)
            tujuan = IO.Path.Combine(folder, QslCard.NamaFile(dataKartu))
            Using bm = QslCard.Gambar(Siapkan(dataKartu), setelan)
                QslCard.SimpanJpg(bm, tujuan)
                ' The clipboard is filled while the bitmap is still alive inside the Using block.
                Clipboard.SetImage(bm)
            End Using
        Catch ex As Exception
            MessageBox.Show("Gagal menyiapkan kartu: " & ex.Message, "Bagikan ke WA",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End Try

        MessageBox.Show("QSL Card " & dataKartu.KeCall & " sudah DISALIN dan disimpan di:" & Environment.NewLine &
                        tujuan & Environment.NewLine & Environment.NewLine &
                        "Setelah WhatsApp terbuka:" & Environment.NewLine &
                        "1. Pilih chat " & dataKartu.KeCall & " / grup" & Environment.NewLine &
                        "2. Klik kotak ketik pesan, tekan Ctrl+V" & Environment.NewLine &
                        "3. Tulis keterangan (kalau perlu) lalu Kirim",
                        "Bagikan ke WA", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' The desktop app's URI scheme is tried first, then the web client. A hint to paste
        ' manually appears only if both launches throw.
        Try
            Process.Start("whatsapp://")
        Catch
            Try
                Process.Start("https://web.whatsapp.com/")
            Catch ex As Exception
                MessageBox.Show("WhatsApp tidak bisa dibuka otomatis. Buka WhatsApp sendiri lalu tekan " &
                                "Ctrl+V di chat.", "Bagikan ke WA", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Try
        End Try
    End Sub
End Class
