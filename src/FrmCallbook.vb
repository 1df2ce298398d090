' Builds a fixed-size dialog for looking up a callsign, showing its details, saving a grid locator
' for it and refreshing the local callbook from a server. Typing into the search box clears
' earlier results and restarts a 500 ms timer, so a lookup through CallbookService.CariCallsign
' runs only after typing pauses and the trimmed text has at least four characters. Results fill
' read-only labels plus an editable grid box, whose value is checked against the Maidenhead
' pattern before Database.SimpanGridCallbook stores it. The lookup, the grid save and the server
' sync all run synchronously on the UI thread, so the code forces repaints to show progress text
' first.
Imports System.Text.RegularExpressions

Public Class FrmCallbook

    Private ReadOnly WarnaTua As Color = TemaKayu.Tua
    Private ReadOnly WarnaPanel As Color = TemaKayu.Panel

    Public Sub New()
        Me.Text = "Callbook"
        Me.Width = 480
        Me.Height = 560
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False : Me.MinimizeBox = False
        TemaKayu.Pasang(Me)
        ' A 500 ms interval means a lookup starts half a second after the last keystroke, because
        ' each TextChanged restarts the timer.
        tmrDebounce.Interval = 500
        SusunTampilan()
    End Sub

    Private Sub SusunTampilan()

        Dim pnlCari As New GroupBox
        With pnlCari
            .Text = "  Cari Callsign"
            .Location = New Point(15, 15)
            .Size = New Size(430, 90)
            .BackColor = WarnaPanel
            .ForeColor = WarnaTua
            .Font = New Font(Me.Font, FontStyle.Bold)
            AddHandler .Paint, AddressOf GambarBorderTegas
        End With
        Me.Controls.Add(pnlCari)

        With pnlCari.Controls
            Dim lblCari As New Label
            lblCari.Text = "Ketik callsign (otomatis dicari):"
            lblCari.Location = New Point(10, 25)
            lblCari.AutoSize = True
            .Add(lblCari)

            With txtCari
                .Location = New Point(10, 45)
                .Width = 200
                .CharacterCasing = CharacterCasing.Upper
                .Font = New Font(Me.Font.FontFamily, 12)
            End With
            pnlCari.Controls.Add(txtCari)

            With lblStatus
                .Location = New Point(220, 50)
                .AutoSize = True
                .ForeColor = Color.DarkGreen
            End With
            pnlCari.Controls.Add(lblStatus)
        End With

        Dim pnlHasil As New GroupBox
        With pnlHasil
            .Text = "  Hasil"
            .Location = New Point(15, 115)
            .Size = New Size(430, 280)
            .BackColor = WarnaPanel
            .ForeColor = WarnaTua
            .Font = New Font(Me.Font, FontStyle.Bold)
            AddHandler .Paint, AddressOf GambarBorderTegas
        End With
        Me.Controls.Add(pnlHasil)

        ' Rows are 30 px apart: Nama, Kota and Provinsi land at 25, 55 and 85, the grid row at
        ' 115, and Tingkat through Sumber Data at 145 to 235, which fits inside the 280 px-high
        ' results box.
        Dim y As Integer = 25
        TambahBarisHasil(pnlHasil, "Nama", lblNamaHasil, y)
        y += 30
        TambahBarisHasil(pnlHasil, "Kota", lblKotaHasil, y)
        y += 30
        TambahBarisHasil(pnlHasil, "Provinsi", lblProvinsiHasil, y)
        y += 30
        With pnlHasil.Controls
            Dim lblGrid As New Label
            lblGrid.Text = "Grid Locator :"
            lblGrid.Location = New Point(10, y)
            lblGrid.Width = 100
            lblGrid.Font = New Font(Me.Font, FontStyle.Regular)
            .Add(lblGrid)
        End With

        With txtGrid
            ' The textbox is offset 3 px up and the button 4 px up so they line up with the row
            ' label placed at y.
            .Location = New Point(120, y - 3)
            .Width = 90
            .CharacterCasing = CharacterCasing.Upper
            ' Six characters is the longest form the save validation accepts, as in OI33AW.
            .MaxLength = 6
            .Font = New Font(Me.Font, FontStyle.Bold)
        End With
        pnlHasil.Controls.Add(txtGrid)

        btnSimpanGrid.Text = "Simpan Grid"
        btnSimpanGrid.Location = New Point(218, y - 4)
        btnSimpanGrid.Size = New Size(95, 25)
        btnSimpanGrid.Font = New Font(Me.Font, FontStyle.Regular)
        TemaKayu.GayaTombol(btnSimpanGrid, False)
        ' Starts disabled; BersihkanHasil enables it once the search box has at least three
        ' trimmed characters.
        btnSimpanGrid.Enabled = False
        pnlHasil.Controls.Add(btnSimpanGrid)

        Dim ttGrid As New ToolTip()
        ttGrid.SetToolTip(txtGrid, "Grid locator lawan, mis. OI33AW (4 atau 6 karakter)")

        y += 30
        TambahBarisHasil(pnlHasil, "Tingkat", lblTingkatHasil, y)
        y += 30
        TambahBarisHasil(pnlHasil, "Status Izin", lblStatusIzinHasil, y)
        y += 30
        TambahBarisHasil(pnlHasil, "Berlaku s/d", lblMasaBerlakuHasil, y)
        y += 30
        TambahBarisHasil(pnlHasil, "Sumber Data", lblSumberHasil, y)

        '--- AREA SINKRONISASI DATA SERVER ---
        btnSyncServer.Text = "Update Data dari Server"
        btnSyncServer.Location = New Point(15, 405)
        btnSyncServer.Size = New Size(200, 32)
        TemaKayu.GayaTombol(btnSyncServer, True)
        Me.Controls.Add(btnSyncServer)

        lblSyncStatus.Location = New Point(225, 412)
        lblSyncStatus.AutoSize = True
        lblSyncStatus.Visible = False
        ' A height of 0 leaves the height unlimited, so long sync messages wrap at 220 px and the
        ' label grows downward.
        lblSyncStatus.MaximumSize = New Size(220, 0)
        lblSyncStatus.BackColor = TemaKayu.Panel               'kotak panel terang, teks tertutup background asli
        lblSyncStatus.Padding = New Padding(4)
        Me.Controls.Add(lblSyncStatus)
        '--- END AREA ---

        Dim btnTutup As New Button
        btnTutup.Text = "Tutup"
        btnTutup.Location = New Point(360, 475)
        btnTutup.Size = New Size(85, 30)

        TemaKayu.GayaTombol(btnTutup, False)
        AddHandler btnTutup.Click, Sub() Me.Close()
        Me.Controls.Add(btnTutup)

        txtCari.Focus()
    End Sub

    ''' <summary>
    ''' Adds a caption label at x=10 and places the given result label at x=120 on the same row, so
    ''' every result row shares one column layout.
    ''' </summary>
    Private Sub TambahBarisHasil(parent As Control, label As String, lblIsi As Label, y As Integer)
        With parent.Controls
            Dim lblLabel As New Label
            lblLabel.Text = label & " :"
            lblLabel.Location = New Point(10, y)
            lblLabel.Width = 100
            lblLabel.Font = New Font(Me.Font, FontStyle.Regular)
            .Add(lblLabel)
        End With

        lblIsi.Location = New Point(120, y)
        lblIsi.AutoSize = True
        lblIsi.Font = New Font(Me.Font, FontStyle.Bold)
        lblIsi.ForeColor = WarnaTua
        ' Long values wrap at 290 px instead of running past the 430 px-wide group box.
        lblIsi.MaximumSize = New Size(290, 0)
        parent.Controls.Add(lblIsi)
    End Sub

    ' celah garis atas mengikuti lebar teks judul + sedikit padding
    Private Sub GambarBorderTegas(ByVal sender As Object, ByVal e As PaintEventArgs)
        ' Draws the sides and bottom, then the top line in two pieces so the title is not struck
        ' through. With a 90 px-wide title, the gap runs from x=8 to x=106.
        Dim ctrl As Control = CType(sender, Control)
        Dim yl As Integer = 8                                  'posisi Y garis border atas
        Dim xTeks As Integer = TextRenderer.MeasureText(ctrl.Text, ctrl.Font).Width + 8
        Dim xAwalRowongan As Integer = 8
        Dim xAkhirRowongan As Integer = xAwalRowongan + xTeks
        Using pnBorder As New Pen(WarnaTua, 1.2F)
            e.Graphics.DrawLine(pnBorder, 1, ctrl.Height - 2, 1, yl) 'Garis vertikal KIRI                    |_
            e.Graphics.DrawLine(pnBorder, ctrl.Width - 2, yl, ctrl.Width - 2, ctrl.Height - 2) 'KANAN    _|
            e.Graphics.DrawLine(pnBorder, 1, ctrl.Height - 2, ctrl.Width - 2, ctrl.Height - 2) 'Garis H bawah '__

            e.Graphics.DrawLine(pnBorder, 1, yl, xAwalRowongan, yl) 'Garis horizontal kiri atas-kiri     '|   __
            e.Graphics.DrawLine(pnBorder, xAkhirRowongan, yl, ctrl.Width - 2, yl) 'Garis horizontal kanan      __
        End Using
    End Sub

    Private Sub txtCari_TextChanged(ByVal sender As Object, ByVal e As EventArgs) _
                                               Handles txtCari.TextChanged
        ' Stopping first makes every keystroke restart the full 500 ms wait instead of letting an
        ' earlier countdown fire.
        tmrDebounce.Stop()
        ' Results are cleared on every change, so labels never show data for a callsign other than
        ' the one typed, and a grid typed but not yet saved is discarded.
        BersihkanHasil()

        ' Short input such as "YB0" clears the results but never searches; "YB0A" starts the
        ' timer.
        If txtCari.Text.Trim.Length >= 4 Then
            tmrDebounce.Start()
        End If
    End Sub

    Private Sub tmrDebounce_Tick(ByVal sender As Object, ByVal e As EventArgs) _
                                 Handles tmrDebounce.Tick
        ' The timer is stopped before searching so it fires once per pause, not every 500 ms.
        tmrDebounce.Stop()
        CariSekarang()
    End Sub

    Private Sub BersihkanHasil()
        lblNamaHasil.Text = ""
        lblKotaHasil.Text = ""
        lblProvinsiHasil.Text = ""
        txtGrid.Text = ""
        ' This uses a lower threshold than the search, so a three-character callsign can have a
        ' grid saved without a lookup.
        btnSimpanGrid.Enabled = (txtCari.Text.Trim.Length >= 3)
        lblTingkatHasil.Text = ""
        lblStatusIzinHasil.Text = ""
        lblMasaBerlakuHasil.Text = ""
        lblSumberHasil.Text = ""
        lblStatus.Text = ""
    End Sub

    Private Sub CariSekarang()
        Dim kunci As String = txtCari.Text.Trim
        If String.IsNullOrEmpty(kunci) Then Exit Sub

        lblStatus.ForeColor = Color.DarkBlue
        lblStatus.Text = "Mencari..."
        ' Forces "Mencari..." to paint now, since the lookup below blocks the UI thread until it
        ' returns.
        lblStatus.Refresh()

        Dim hasil As CallbookResult = CallbookService.CariCallsign(kunci)

        If hasil.Ditemukan Then
            lblNamaHasil.Text = hasil.Nama
            ' Only some fields go through Isi; Nama, Provinsi and Sumber show blank rather than
            ' "-" when empty.
            lblKotaHasil.Text = Isi(hasil.Kota)
            lblProvinsiHasil.Text = hasil.Provinsi
            ' If() turns a Nothing grid into an empty string before Trim, so a result without a
            ' grid leaves the box empty.
            txtGrid.Text = If(hasil.Grid, "").Trim.ToUpper
            lblTingkatHasil.Text = Isi(hasil.Tingkat)
            lblStatusIzinHasil.Text = Isi(hasil.StatusIzin)
            lblMasaBerlakuHasil.Text = Isi(hasil.MasaBerlaku)
            ' Red only when a status is present and does not start with "AKTIF" ("TIDAK AKTIF" is
            ' red); an empty status keeps the normal colour.
            lblStatusIzinHasil.ForeColor = If(Not String.IsNullOrEmpty(hasil.StatusIzin) AndAlso Not hasil.StatusIzin.Trim.ToUpper.StartsWith("AKTIF"), Color.DarkRed, WarnaTua)
            lblSumberHasil.Text = hasil.Sumber

            lblStatus.ForeColor = Color.DarkGreen
            lblStatus.Text = "Ditemukan"
        Else
            ' Clearing also blanks lblStatus, so the "not found" text must be set after this call.
            BersihkanHasil()
            lblStatus.ForeColor = Color.DarkRed
            lblStatus.Text = "Tidak ditemukan"
        End If
    End Sub

    Private Sub btnSimpanGrid_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSimpanGrid.Click
        Dim callsign As String = txtCari.Text.Trim.ToUpper
        Dim gridBaru As String = txtGrid.Text.Trim.ToUpper

        ' The same three-character minimum that enables the button is checked again here.
        If callsign.Length < 3 Then Exit Sub

        ' An empty grid skips validation and is passed to the save as is, which the status text
        ' reports as a deletion.
        If gridBaru <> "" Then
            ' The pattern needs two field letters A to R, two digits, and optionally two subsquare
            ' letters A to X. "OI33" and "OI33AW" pass, while "OI33A" and "SS12" are rejected.
            If Not Regex.IsMatch(gridBaru, "^[A-R]{2}[0-9]{2}([A-X]{2})?$") Then
                MessageBox.Show("Format Grid Locator tidak valid." & vbCrLf &
                                "Contoh benar: OI33 atau OI33AW.",
                                "Grid Locator", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtGrid.Focus() : Exit Sub
            End If
        End If

        Try
            Database.SimpanGridCallbook(callsign, gridBaru)
            lblStatus.ForeColor = Color.DarkGreen
            lblStatus.Text = If(gridBaru = "", "Grid dihapus", "Grid " & gridBaru & " tersimpan")
        Catch ex As Exception
            MessageBox.Show("Gagal menyimpan grid: " & ex.Message,
                            "Grid Locator", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub txtGrid_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) _
                                Handles txtGrid.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Suppressing the key stops the Enter keystroke from reaching the textbox, and Enter
            ' acts as a shortcut for the save button.
            e.SuppressKeyPress = True
            btnSimpanGrid.PerformClick()
        End If
    End Sub

    Private Function Isi(ByVal teks As String) As String
        ' Null, empty and whitespace-only text all become "-", so a row never looks blank when a
        ' value is missing.
        If Not String.IsNullOrWhiteSpace(teks) Then Return teks
        Return "-"
    End Function

    ''' <summary>
    ''' Tombol "Update Data dari Server" minta data callbook terbaru ke server,
    ''' lalu info sumber & isi sync terakhir ditampilkan lewat CallbookService.InfoSyncTerakhir.
    ''' </summary>
    Private Sub btnSyncServer_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSyncServer.Click
        ' Disabling the button blocks a second sync from being started while one is running.
        btnSyncServer.Enabled = False
        lblSyncStatus.Visible = True
        lblSyncStatus.ForeColor = Color.DarkBlue
        lblSyncStatus.Text = "Mengunduh & sinkronisasi... (bisa beberapa detik)"
        ' Forces the progress text to paint before the synchronous sync call blocks the UI thread.
        lblSyncStatus.Refresh()
        Me.Cursor = Cursors.WaitCursor
        Try
            Dim jumlahSinkron As Integer = CallbookService.SinkronCallbookDariServer()
            lblSyncStatus.ForeColor = Color.DarkGreen
            ' The "#,0" format adds group separators according to the current culture, so 12345
            ' shows as "12,345" or "12.345".
            lblSyncStatus.Text = "Berhasil! " & jumlahSinkron.ToString("#,0") & " callsign tersinkron ke database lokal." & vbCrLf &
                 CallbookService.InfoSyncTerakhir                'Info sumber & isi sync terakhir
        Catch ex As Exception
            lblSyncStatus.ForeColor = Color.DarkRed
            lblSyncStatus.Text = "Gagal sync: " & ex.Message
        Finally
            ' Runs on success and on failure alike, so the cursor and button are always restored
            ' even when the sync throws.
            Me.Cursor = Cursors.Default
            btnSyncServer.Enabled = True
        End Try
    End Sub

End Class
