' Dialog that edits and saves the radio CAT connection settings held in a CatSettings object, with
' every control built and placed in code. The constructor builds the controls through
' SusunTampilan and then fills them from the saved settings through MuatSetelan. While loading,
' the memuat flag stops a model change from applying its preset. Choosing a model copies its
' protocol, CI-V address, baud rate and stop bits from the Preset table. Choosing a protocol shows
' or hides the CI-V address field and enables or disables the other controls. OK checks the inputs
' and saves them, and Test runs CatRadio.Test on a background thread and shows the result on the
' UI thread.
Imports System.Drawing
Imports System.Globalization
Imports System.IO.Ports
Imports System.Windows.Forms

Partial Public Class FrmRadio

    ' Preset model radio umum di komunitas Indonesia:
    ' model, protokol, alamat CI-V (0 = tak berlaku), baud pabrik.
    Private Shared ReadOnly Preset As Object()() = {
        New Object() {"IC-7300", CatProtocols.Icom, &H94, 19200},
        New Object() {"IC-705", CatProtocols.Icom, &HA4, 19200},
        New Object() {"IC-7610", CatProtocols.Icom, &H98, 19200},
        New Object() {"IC-9700", CatProtocols.Icom, &HA2, 19200},
        New Object() {"IC-7100", CatProtocols.Icom, &H88, 19200},
        New Object() {"IC-7000", CatProtocols.Icom, &H70, 19200},
        New Object() {"IC-7200", CatProtocols.Icom, &H76, 19200},
        New Object() {"IC-7410", CatProtocols.Icom, &H80, 19200},
        New Object() {"IC-7600", CatProtocols.Icom, &H7A, 19200},
        New Object() {"IC-746PRO", CatProtocols.Icom, &H66, 9600},
        New Object() {"IC-756PRO III", CatProtocols.Icom, &H6E, 9600},
        New Object() {"IC-718", CatProtocols.Icom, &H5E, 9600},
        New Object() {"FT-991 / FT-991A", CatProtocols.YaesuNew, 0, 38400},
        New Object() {"FT-891", CatProtocols.YaesuNew, 0, 38400},
        New Object() {"FT-710", CatProtocols.YaesuNew, 0, 38400},
        New Object() {"FTDX10", CatProtocols.YaesuNew, 0, 38400},
        New Object() {"FTDX101", CatProtocols.YaesuNew, 0, 38400},
        New Object() {"FTDX3000", CatProtocols.YaesuNew, 0, 38400},
        New Object() {"FT-450 / FT-450D", CatProtocols.YaesuNew, 0, 4800},
        New Object() {"FT-817 / FT-818", CatProtocols.YaesuOld, 0, 9600},
        New Object() {"FT-857 / FT-897", CatProtocols.YaesuOld, 0, 9600},
        New Object() {"FT-80C", CatProtocols.Yaesu747, 0, 4800},
        New Object() {"FT-747GX", CatProtocols.Yaesu747, 0, 4800},
        New Object() {"TS-590S / SG", CatProtocols.Kenwood, 0, 115200},
        New Object() {"TS-890 / TS-990", CatProtocols.Kenwood, 0, 115200},
        New Object() {"TS-480", CatProtocols.Kenwood, 0, 57600},
        New Object() {"TS-2000", CatProtocols.Kenwood, 0, 57600},
        New Object() {"Elecraft K3 / KX3 / KX2", CatProtocols.Kenwood, 0, 38400},
        New Object() {"Lainnya (atur manual)", "", 0, 0}
    }

    ''' <summary>
    ''' Baud choices stored as text; PilihTeks matches this text exactly, so a saved or preset baud
    ''' rate that is not in this list falls back to 9600.
    ''' </summary>
    Private Shared ReadOnly DaftarBaud As Integer() = {1200, 2400, 4800, 9600, 19200, 38400, 57600, 115200}

    ''' <summary>
    ''' True only while MuatSetelan fills the controls, so that the cboModel change event does not
    ''' run PakaiPreset and overwrite the saved protocol, baud rate, stop bits and CI-V address with
    ''' preset values.
    ''' </summary>
    Private memuat As Boolean

    ''' <summary>
    ''' The order matters: SusunTampilan must create and fill the combo boxes before MuatSetelan can
    ''' select the saved values in them.
    ''' </summary>
    Public Sub New()
        Text = "Radio / CAT"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(540, 470)
        Font = New Font("Segoe UI", 9.0!, FontStyle.Regular)
        TemaKayu.Pasang(Me)

        SusunTampilan()
        MuatSetelan()
    End Sub

    ''' <summary>
    ''' Creates a themed GroupBox and adds it straight to the form; the two leading spaces keep the
    ''' title away from the border drawn by the Paint handler.
    ''' </summary>
    Private Function BuatPanel(judul As String, x As Integer, y As Integer, w As Integer,
                               h As Integer) As GroupBox
        Dim g As New GroupBox With {.Text = "  " & judul, .Location = New Point(x, y),
            .Size = New Size(w, h), .BackColor = TemaKayu.Panel, .ForeColor = TemaKayu.Tua,
            .Font = New Font(Font, FontStyle.Bold)}
        AddHandler g.Paint, AddressOf TemaKayu.GambarBorderPanel
        Controls.Add(g)
        Return g
    End Function

    ''' <summary>
    ''' Adds a label and a DropDownList combo box on row y, then moves y down by 30 so the next call
    ''' stacks below; callers save y beforehand when they need to put an extra control on the same
    ''' row.
    ''' </summary>
    Private Function Isian(g As GroupBox, judul As String, ByRef y As Integer,
                           lebar As Integer) As ComboBox
        Dim lbl As New Label With {.Text = judul, .Location = New Point(12, y + 4),
            .Size = New Size(110, 18),
            .Font = New Font(Font, FontStyle.Regular), .ForeColor = TemaKayu.Tua}
        Dim c As New ComboBox With {.Location = New Point(125, y), .Width = lebar,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font(Font, FontStyle.Regular)}
        g.Controls.Add(lbl)
        g.Controls.Add(c)
        y += 30
        Return c
    End Function

    Private Sub SusunTampilan()
        Dim pSet = BuatPanel("Koneksi radio ke komputer (CAT / CI-V)", 12, 10, 516, 262)
        Dim y = 26
        ' Models are added in Preset order, so cboModel.SelectedIndex is also the row index into
        ' Preset, which both PakaiPreset and DariForm depend on; the last row is the manual entry.
        cboModel = Isian(pSet, "Model radio", y, 230)
        For Each m In Preset
            cboModel.Items.Add(m(0))
        Next
        AddHandler cboModel.SelectedIndexChanged, AddressOf cboModel_Berubah
        cboProtokol = Isian(pSet, "Protokol", y, 330)
        ' The item order here must match CatProtocols.Codes, because MuatSetelan, DariForm and
        ' AturTampil convert between the selected index and the code by position.
        cboProtokol.Items.AddRange(CatProtocols.Names)
        AddHandler cboProtokol.SelectedIndexChanged, AddressOf cboProtokol_Berubah

        ' Row position saved before Isian moves y, so the Refresh button lines up with the port
        ' combo box.
        Dim yPort = y
        cboPort = Isian(pSet, "Port", y, 110)
        ' Switched to DropDown so a port name that is not listed can be typed in.
        cboPort.DropDownStyle = ComboBoxStyle.DropDown
        Dim btnRefresh = New Button With {.Text = "Refresh", .Location = New Point(242, yPort - 1),
            .Size = New Size(76, 25)}
        TemaKayu.GayaTombol(btnRefresh, False)
        btnRefresh.Font = New Font(Font, FontStyle.Regular)
        AddHandler btnRefresh.Click, AddressOf btnRefresh_Click
        pSet.Controls.Add(btnRefresh)

        cboBaud = Isian(pSet, "Baud rate", y, 110)
        For Each b In DaftarBaud
            cboBaud.Items.Add(b.ToString())
        Next
        Dim yStop = y
        cboStop = Isian(pSet, "Stop bit", y, 60)
        cboStop.Items.AddRange(New Object() {"1", "2"})
        Dim lblData As New Label With {.Text = "Data bit 8, Parity None",
            .Location = New Point(195, yStop + 4), .AutoSize = True,
            .Font = New Font(Font, FontStyle.Regular), .ForeColor = Color.DimGray}
        pSet.Controls.Add(lblData)

        ' lblCiv and txtCiv are form fields rather than locals because AturTampil shows them only
        ' for the Icom protocol; uppercase input and two characters at most hold one hex byte.
        lblCiv.Text = "Alamat CI-V (hex)"
        lblCiv.Location = New Point(12, y + 4)
        lblCiv.Size = New Size(110, 18)
        lblCiv.Font = New Font(Font, FontStyle.Regular)
        lblCiv.ForeColor = TemaKayu.Tua
        txtCiv.Location = New Point(125, y)
        txtCiv.Width = 60
        txtCiv.CharacterCasing = CharacterCasing.Upper
        txtCiv.MaxLength = 2
        txtCiv.Font = New Font(Font, FontStyle.Regular)
        pSet.Controls.Add(lblCiv)
        pSet.Controls.Add(txtCiv)
        y += 30

        chkDtr.Text = "DTR on"
        chkDtr.Location = New Point(125, y)
        chkDtr.AutoSize = True
        chkRts.Text = "RTS on"
        chkRts.Location = New Point(215, y)
        chkRts.AutoSize = True
        Dim lblPerangkat As New Label With {
            .Text = "Biasanya OFF. Kalau ON bisa memicu PTT/CW pada sebagian radio.",
            .Location = New Point(125, y + 22), .AutoSize = True,
            .ForeColor = Color.DimGray}
        For Each c As Control In New Control() {chkDtr, chkRts, lblPerangkat}
            c.Font = New Font(Font, FontStyle.Regular)
            pSet.Controls.Add(c)
        Next

        ' ===== Pemakaian di logger =====
        Dim pPakai = BuatPanel("Pemakaian", 12, 280, 516, 104)
        ' The doubled ampersand shows a literal "&" instead of marking a keyboard mnemonic.
        chkIkut.Text = "Freq, Band && Mode di logger mengikuti radio"
        chkIkut.Location = New Point(12, 24)
        chkIkut.AutoSize = True
        chkQsy.Text = "Ketik Freq di logger (mis. 7.085 atau 7085) + Enter = radio ikut pindah (QSY)"
        chkQsy.Location = New Point(12, 48)
        chkQsy.AutoSize = True
        Dim lblPoll As New Label With {.Text = "Baca radio tiap",
            .Location = New Point(12, 76), .AutoSize = True}
        cboPoll.DropDownStyle = ComboBoxStyle.DropDownList
        cboPoll.Location = New Point(112, 72)
        cboPoll.Width = 70
        ' Poll intervals in milliseconds; DariForm uses 500 when the text does not parse.
        cboPoll.Items.AddRange(New Object() {"250", "500", "1000", "2000"})
        Dim lblMs As New Label With {.Text = "milidetik", .Location = New Point(188, 76), .AutoSize = True}
        For Each c As Control In New Control() {chkIkut, chkQsy, lblPoll, cboPoll, lblMs}
            c.Font = New Font(Font, FontStyle.Regular)
            c.ForeColor = TemaKayu.Tua
            pPakai.Controls.Add(c)
        Next

        btnTest.Text = "Test Koneksi"
        btnTest.Location = New Point(12, 394)
        btnTest.Size = New Size(110, 30)
        TemaKayu.GayaTombol(btnTest, False)
        AddHandler btnTest.Click, AddressOf btnTest_Click
        Controls.Add(btnTest)
        lblHasil.Location = New Point(130, 390)
        lblHasil.Size = New Size(398, 38)
        lblHasil.BackColor = TemaKayu.Panel
        lblHasil.Padding = New Padding(4, 2, 4, 2)
        lblHasil.Font = New Font(Font, FontStyle.Bold)
        ' Stays hidden until Hasil is given non-empty text.
        lblHasil.Visible = False
        Controls.Add(lblHasil)

        Dim btnOk As New Button With {.Text = "OK", .Location = New Point(352, 432),
            .Size = New Size(84, 30)}
        Dim btnBatal As New Button With {.Text = "Batal", .Location = New Point(444, 432),
            .Size = New Size(84, 30)}
        TemaKayu.GayaTombol(btnOk, True)
        TemaKayu.GayaTombol(btnBatal, False)
        ' Batal closes the dialog with Cancel and saves nothing, while OK has no DialogResult of
        ' its own so that btnOk_Click can keep the dialog open when validation or saving fails.
        btnBatal.DialogResult = DialogResult.Cancel
        AddHandler btnOk.Click, AddressOf btnOk_Click
        Controls.Add(btnOk)
        Controls.Add(btnBatal)
        AcceptButton = btnOk
        CancelButton = btnBatal
    End Sub

    ''' <summary>
    ''' The dialog returns OK only after the checks pass and Simpan completes; a save exception is
    ''' shown and the dialog stays open.
    ''' </summary>
    Private Sub btnOk_Click(sender As Object, e As EventArgs)
        If Not CekIsian() Then Return
        Try
            DariForm().Simpan()
        Catch ex As Exception
            MessageBox.Show(Me, "Gagal menyimpan setelan CAT: " & ex.Message, "Radio / CAT",
                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End Try
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub btnTest_Click(sender As Object, e As EventArgs)
        TestKoneksi()
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As EventArgs)
        MuatPort(cboPort.Text)
    End Sub

    Private Sub cboModel_Berubah(sender As Object, e As EventArgs)
        PakaiPreset()
    End Sub

    Private Sub cboProtokol_Berubah(sender As Object, e As EventArgs)
        AturTampil()
    End Sub

    ''' <summary>
    ''' A saved model that is not in the list selects the last, manual row, and an unknown protocol
    ''' selects index 0. The CI-V byte is shown as two hex digits, so 10 becomes "0A". AturTampil
    ''' runs again once memuat is cleared so that visibility and enabled state follow the loaded
    ''' protocol.
    ''' </summary>
    Private Sub MuatSetelan()
        memuat = True
        Dim c = CatSettings.Muat()
        Dim iM = cboModel.FindStringExact(c.Model)
        cboModel.SelectedIndex = If(iM >= 0, iM, cboModel.Items.Count - 1)
        Dim iP = Array.IndexOf(CatProtocols.Codes, c.Protocol)
        cboProtokol.SelectedIndex = If(iP >= 0, iP, 0)
        MuatPort(c.Port)
        PilihTeks(cboBaud, c.Baud.ToString(), "9600")
        PilihTeks(cboStop, c.StopBits.ToString(), "1")
        txtCiv.Text = c.CivAddress.ToString("X2")
        chkDtr.Checked = c.Dtr
        chkRts.Checked = c.Rts
        PilihTeks(cboPoll, c.PollMs.ToString(), "500")
        chkIkut.Checked = c.Follow
        chkQsy.Checked = c.Qsy
        memuat = False
        AturTampil()
    End Sub

    ''' <summary>
    ''' Builds a new CatSettings from the controls. Model is stored as empty for the manual row or
    ''' when nothing is selected. Baud rate and CI-V address keep the CatSettings defaults when
    ''' their text is invalid. The CI-V address is accepted only from 1 to 223: "A4" gives 164 and
    ''' is stored, while "E0" gives 224 and is ignored.
    ''' </summary>
    Private Function DariForm() As CatSettings
        Dim c As New CatSettings()
        c.Protocol = CatProtocols.Codes(Math.Max(0, cboProtokol.SelectedIndex))
        c.Model = If(cboModel.SelectedIndex >= 0 AndAlso cboModel.SelectedIndex < Preset.Length - 1,
            cboModel.Text, "")
        ' The port is trimmed and uppercased, so typing " com3" is stored as "COM3".
        c.Port = cboPort.Text.Trim().ToUpperInvariant()
        Dim n As Integer
        If Integer.TryParse(cboBaud.Text, n) Then c.Baud = n
        c.StopBits = If(cboStop.Text = "2", 2, 1)
        c.Dtr = chkDtr.Checked
        c.Rts = chkRts.Checked
        If Integer.TryParse(txtCiv.Text.Trim(), NumberStyles.HexNumber, CultureInfo.InvariantCulture, n) AndAlso
           n > 0 AndAlso n < 224 Then c.CivAddress = CByte(n)
        c.PollMs = If(Integer.TryParse(cboPoll.Text, n), n, 500)
        c.Follow = chkIkut.Checked
        c.Qsy = chkQsy.Checked
        Return c
    End Function

    ''' <summary>
    ''' Returns False after showing the reason in lblHasil. Protocol None skips every check so CAT
    ''' can be turned off without a port. Icom re-parses txtCiv here because DariForm would quietly
    ''' keep the default address on bad input.
    ''' </summary>
    Private Function CekIsian() As Boolean
        Dim c = DariForm()
        If c.Protocol = CatProtocols.None Then Return True
        If c.Port.Length = 0 Then
            Hasil("Pilih Port COM radio dulu.", True)
            Return False
        End If
        If c.Protocol = CatProtocols.Icom Then
            Dim n As Integer
            If Not Integer.TryParse(txtCiv.Text.Trim(), NumberStyles.HexNumber,
                                    CultureInfo.InvariantCulture, n) OrElse
               n <= 0 OrElse n >= 224 Then
                Hasil("Alamat CI-V harus hex 01-DF, mis. 94 untuk IC-7300, 5E untuk IC-718.", True)
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Does nothing while loading or when the index falls outside Preset. The manual row has an
    ''' empty protocol, so it leaves all fields as the user set them.
    ''' </summary>
    Private Sub PakaiPreset()
        If memuat Then Return
        Dim i = cboModel.SelectedIndex
        If i < 0 OrElse i >= Preset.Length Then Return
        Dim m = Preset(i)
        Dim proto = CStr(m(1))
        ' Preset "Lainnya" tidak membawa proto: biarkan pengguna atur sendiri.
        If proto.Length = 0 Then Return
        cboProtokol.SelectedIndex = Array.IndexOf(CatProtocols.Codes, proto)
        ' Only presets with an address above zero overwrite txtCiv, so picking a non-Icom model
        ' keeps whatever address was typed.
        If CInt(m(2)) > 0 Then txtCiv.Text = CInt(m(2)).ToString("X2")
        PilihTeks(cboBaud, m(3).ToString(), "9600")
        ' YAESU5, YAESU747 dan FT-450: stop bit 2.
        Dim dua = proto = CatProtocols.YaesuOld OrElse proto = CatProtocols.Yaesu747 OrElse
                  cboModel.Text.StartsWith("FT-450")
        PilihTeks(cboStop, If(dua, "2", "1"), "1")
        If proto = CatProtocols.Yaesu747 Then
            Hasil("4800 baud tetap. Kabel USB-TTL 5V ke colokan CAT 6-pin DIN (+ resistor 5,6k pin 2 ke GND).", False)
        Else
            Hasil("Baud rate && alamat di atas = setelan pabrik. Samakan dengan menu radio.", False)
        End If
    End Sub

    ''' <summary>
    ''' Math.Max maps "no selection" (-1) to the first code. Protocol None disables every connection
    ''' and usage control, including Test.
    ''' </summary>
    Private Sub AturTampil()
        Dim proto = CatProtocols.Codes(Math.Max(0, cboProtokol.SelectedIndex))
        Dim pakai = Not (proto = CatProtocols.None)
        lblCiv.Visible = (proto = CatProtocols.Icom)
        txtCiv.Visible = (proto = CatProtocols.Icom)
        For Each c As Control In New Control() {cboPort, cboBaud, cboStop, chkDtr, chkRts, chkIkut, chkQsy,
                                  cboPoll, btnTest}
            c.Enabled = pakai
        Next
    End Sub

    ''' <summary>
    ''' Port names are de-duplicated and sorted by number, and an enumeration failure gives an empty
    ''' list. A requested port that is not present is inserted at the top so the saved choice
    ''' survives a missing cable. With no ports found, a red hint is shown.
    ''' </summary>
    Private Sub MuatPort(pilih As String)
        Dim daftar As String()
        Try
            Dim l As New List(Of String)
            For Each p In SerialPort.GetPortNames()
                If Not l.Contains(p) Then l.Add(p)
            Next
            ' Numeric order puts COM3 before COM10, where plain string order would put COM10
            ' first.
            l.Sort(AddressOf BandingPort)
            daftar = l.ToArray()
        Catch
            daftar = New String() {}
        End Try
        cboPort.Items.Clear()
        cboPort.Items.AddRange(daftar)
        If Not String.IsNullOrEmpty(pilih) Then
            If cboPort.FindStringExact(pilih) < 0 Then cboPort.Items.Insert(0, pilih)
            cboPort.Text = pilih
        ElseIf daftar.Length > 0 Then
            cboPort.SelectedIndex = 0
        End If
        If daftar.Length = 0 Then
            Hasil("Tidak ada port COM. Pasang kabel USB radio & driver-nya, lalu klik Refresh.", True)
        End If
    End Sub

    Private Shared Function BandingPort(a As String, b As String) As Integer
        Return UrutPort(a).CompareTo(UrutPort(b))
    End Function

    ''' <summary>
    ''' Joins every digit in the name, so "COM12" gives 12. A name with no digits, or digits too
    ''' long for an Integer, gets 999 and sorts last.
    ''' </summary>
    Private Shared Function UrutPort(p As String) As Integer
        Dim digit = ""
        For Each c In p
            If Char.IsDigit(c) Then digit &= c
        Next
        Dim n As Integer
        If Not Integer.TryParse(digit, n) Then Return 999
        Return n
    End Function

    ''' <summary>
    ''' Tries an exact match for teks, then for cadangan, then the first item, and leaves no
    ''' selection when the list is empty.
    ''' </summary>
    Private Shared Sub PilihTeks(c As ComboBox, teks As String, cadangan As String)
        Dim i = c.FindStringExact(teks)
        If i < 0 Then i = c.FindStringExact(cadangan)
        c.SelectedIndex = If(i >= 0, i, If(c.Items.Count > 0, 0, -1))
    End Sub

    ''' <summary>
    ''' Empty text hides the label; otherwise the text is red when salah is True and green
    ''' otherwise.
    ''' </summary>
    Private Sub Hasil(teks As String, salah As Boolean)
        lblHasil.Visible = teks.Length > 0
        lblHasil.Text = teks
        lblHasil.ForeColor = If(salah, Color.FromArgb(192, 40, 30), Color.FromArgb(30, 110, 50))
    End Sub

    ''' <summary>
    ''' Holds the settings passed to CatRadio.Test and the values read back by TestSelesai; a Pesan
    ''' of Nothing counts as success.
    ''' </summary>
    Private Class UjiCat
        Public Setelan As CatSettings
        Public Hz As Long
        Public Mode As String = ""
        Public Pesan As String

        Public Sub New(c As CatSettings)
            Setelan = c
        End Sub

        Public Sub Jalankan()
            Pesan = CatRadio.Test(Setelan, Hz, Mode)
        End Sub
    End Class

    ''' <summary>
    ''' Replaced on every test. btnTest stays disabled until TestSelesai runs, so two tests cannot
    ''' share this field at once.
    ''' </summary>
    Private uji As UjiCat

    ' Test Koneksi: CatRadio.Test memblokir, jadi dijalankan di thread latar agar dialog tetap
    ' tergambar; hasilnya ditampilkan kembali di thread UI.
    Private Sub TestKoneksi()
        If Not CekIsian() Then Return
        uji = New UjiCat(DariForm())
        btnTest.Enabled = False
        Hasil("Menguji koneksi ke radio...", False)
        ' The blocking call runs off the UI thread, and BeginInvoke hands the result back to it;
        ' if the dialog has already closed, the resulting InvalidOperationException is swallowed.
        Dim t As New Threading.Thread(Sub()
                                          uji.Jalankan()
                                          Try
                                              BeginInvoke(New Action(AddressOf TestSelesai))
                                          Catch ex As InvalidOperationException
                                              ' Dialog sudah ditutup.
                                          End Try
                                      End Sub)
        ' A background thread does not keep the process alive if the radio call is still blocking
        ' when the application exits.
        t.IsBackground = True
        t.Start()
    End Sub

    ''' <summary>
    ''' Runs on the UI thread through BeginInvoke; it re-enables Test and shows the frequency in MHz
    ''' and the mode on success, or the error message in red.
    ''' </summary>
    Private Sub TestSelesai()
        btnTest.Enabled = True
        If uji.Pesan Is Nothing Then
            Hasil("Berhasil! Radio menjawab: " & CatRadio.KeTeksMHz(uji.Hz) & " MHz  " & uji.Mode, False)
        Else
            Hasil(uji.Pesan, True)
        End If
    End Sub

End Class
