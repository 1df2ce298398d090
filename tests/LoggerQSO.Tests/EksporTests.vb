Imports System.Text

' Ekspor ADIF dan Cabrillo dari QSO yang disimpan lewat Database.
Public Class EksporTests

    ''' <summary>
    ''' The GUID gives each test instance its own temporary folder, so export files from different
    ''' tests never collide.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "loggerqso-tes-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        DatabaseBaru()
        Directory.CreateDirectory(folder)
    End Sub

    <Fact>
    Public Sub AdifSatuRecordPerQsoUrutWaktu()
        Dim a = Kegiatan("Lomba")
        Qso(a, "YD3XYZ", "20m", "CW", "2026-12-15", "09:30:00", "14.025", "OI62AB", "José")
        Qso(a, "YC2ABC", "40m", "SSB", "2026-12-15", "07:11:05", freq:="")
        Qso(a, "YB2FT", "40m", "FT4", "2026-12-15", "10:00:00")
        Qso(a, "YB3PSK", "10m", "PSK31", "2026-12-15", "11:00:00")
        Dim berkas = Path.Combine(folder, "log.adi")
        ' The station call and grid are passed in lowercase, and the fields below expect them in
        ' uppercase.
        ExportLog.EksporAdif(a, "yb1tes", "oi33aw", berkas)

        Dim isi = File.ReadAllText(berkas, Encoding.UTF8)
        Dim eoh = isi.IndexOf("<EOH>")
        ' The ADIF length prefix counts characters: "SYRENIX Logger" has 14.
        Assert.Contains("<PROGRAMID:14>SYRENIX Logger", isi.Substring(0, eoh))
        ' The records start 5 characters after "<EOH>"; splitting on "<EOR>" leaves a trailing
        ' blank piece, which is dropped.
        Dim rekaman = isi.Substring(eoh + 5).Split({"<EOR>"}, StringSplitOptions.None).
                      Where(Function(x) x.Trim() <> "").ToList()
        ' The QSOs were inserted out of order; sorting by time gives YC2ABC at 07:11, YD3XYZ at
        ' 09:30, FT4 at 10:00 and PSK31 at 11:00.
        Assert.Equal(4, rekaman.Count)
        ' FT4 and PSK31 are expected as MODE MFSK and PSK, each with a SUBMODE, while CW in record
        ' 1 has no SUBMODE field.
        Assert.Contains("<MODE:4>MFSK <SUBMODE:3>FT4 ", rekaman(2))
        Assert.Contains("<MODE:3>PSK <SUBMODE:5>PSK31 ", rekaman(3))
        Assert.DoesNotContain("<SUBMODE:", rekaman(1))

        Assert.Contains("<CALL:6>YC2ABC ", rekaman(0))
        Assert.Contains("<QSO_DATE:8>20261215 ", rekaman(0))
        Assert.Contains("<TIME_ON:6>071105 ", rekaman(0))
        ' An empty frequency, name or grid is expected to drop the whole field rather than write a
        ' zero length.
        Assert.DoesNotContain("<FREQ:", rekaman(0))
        Assert.DoesNotContain("<NAME:", rekaman(0))
        Assert.DoesNotContain("<GRIDSQUARE:", rekaman(0))

        ' "José" is expected as NAME:4, a character count; its UTF-8 encoding is 5 bytes.
        For Each field In {"<CALL:6>YD3XYZ", "<BAND:3>20m", "<FREQ:6>14.025", "<MODE:2>CW", "<RST_SENT:2>59",
                           "<RST_RCVD:2>57", "<STX:3>001", "<SRX:3>012", "<GRIDSQUARE:6>OI62AB", "<NAME:4>José",
                           "<QTH:7>BANDUNG", "<STATION_CALLSIGN:6>YB1TES", "<MY_GRIDSQUARE:6>OI33AW"}
            Assert.Contains(field & " ", rekaman(1))
        Next
    End Sub

    <Fact>
    Public Sub CabrilloHeaderDanBarisQso()
        Dim a = Kegiatan("Lomba")
        ' mode logger, frekuensi tersimpan, band -> mode dan frekuensi Cabrillo
        Dim kasus = {({"SSB", "14,074", "20m", "PH", "14074"}), ({"AM", "", "2m", "PH", "144"}),
                     ({"FM", "145.5", "2m", "FM", "144"}), ({"CW", "7.0212", "40m", "CW", "7021"}),
                     ({"RTTY", "", "80m", "RY", "3500"}), ({"FT8", "7074", "40m", "DG", "7074"}),
                     ({"FT4", "", "23cm", "DG", "1.2G"}), ({"PSK31", "28.120", "10m", "DG", "28120"})}
        ' Each case gets its own callsign, YC0ABC to YC7ABC, and time, 07:10 to 07:17, so the time
        ' sort keeps the order of the table.
        For i = 0 To kasus.Length - 1
            Qso(a, "YC" & i & "ABC", kasus(i)(2), kasus(i)(0), "2026-12-15", "07:1" & i & ":00", kasus(i)(1))
        Next
        ' Only three info fields are set, so the expected SINGLE-OP, ALL, HIGH and SSB headers
        ' must come from defaults.
        Dim info As New InfoCabrillo With {.NamaKontes = "HUT RI", .NamaOperator = "Budi", .Klub = "ORARI Lokal"}
        Dim berkas = Path.Combine(folder, "log.log")
        ExportLog.EksporCabrillo(a, "yb1tes", info, berkas)

        Dim baris = File.ReadAllLines(berkas)
        Assert.Equal("START-OF-LOG: 3.0", baris.First())
        Assert.Equal("END-OF-LOG:", baris.Last())
        For Each kepala In {"CALLSIGN: YB1TES", "CONTEST: HUT RI", "CATEGORY-OPERATOR: SINGLE-OP", "CATEGORY-BAND: ALL",
                            "CATEGORY-POWER: HIGH", "CATEGORY-MODE: SSB", "NAME: Budi", "CLUB: ORARI Lokal",
                            "ADDRESS-COUNTRY: Indonesia"}
            Assert.Contains(kepala, baris)
        Next
        Dim barisQso = baris.Where(Function(b) b.StartsWith("QSO:")).ToList()
        Assert.Equal(kasus.Length, barisQso.Count)
        ' Fixed-width columns: the frequency is padded to 5, and in the expected line each
        ' callsign fills 13 characters and each RST 3 before the next field.
        Assert.Equal("QSO: 14074 PH 2026-12-15 0710 YB1TES        59  001    YC0ABC        57  012", barisQso(0))
        For i = 0 To kasus.Length - 1
            ' PadLeft(5) turns "144" into "  144" and "1.2G" into " 1.2G"; with an empty
            ' frequency, the table expects the band's Cabrillo value instead.
            Assert.StartsWith("QSO: " & kasus(i)(4).PadLeft(5) & " " & kasus(i)(3) & " 2026-12-15 071" & i & " ", barisQso(i))
        Next
    End Sub

    <Fact>
    Public Sub InfoCabrilloMenolakNamaKontesKosong()
        ' The dialog is expected to open with the event name already in the first TextBox.
        Using dlg As New FrmCabrilloInfo("Lomba HUT")
            dlg.Show()
            Dim nama = Semua(Of TextBox)(dlg).First()
            Assert.Equal("Lomba HUT", nama.Text)
            nama.Text = " "
            Dim judul As String = Nothing
            ' The validation MessageBox is modal and blocks Tekan, so the pressing is done by
            ' DenganDialog's timer handler, which also records the dialog's title.
            DenganDialog(Sub() Tekan(dlg, "OK"), Sub(f)
                                                     judul = f.Text
                                                     Tekan(f, "OK")
                                                 End Sub)
            Assert.Equal("Validasi", judul)
            Assert.NotEqual(DialogResult.OK, dlg.DialogResult)

            nama.Text = "CQ Merdeka"
            ' The third ComboBox is taken to be power; the test expects QRP there and SINGLE-OP
            ' left as the operator default.
            Semua(Of ComboBox)(dlg)(2).SelectedItem = "QRP"
            Tekan(dlg, "OK")
            Assert.Equal(DialogResult.OK, dlg.DialogResult)
            Assert.Equal("CQ Merdeka", dlg.Hasil.NamaKontes)
            Assert.Equal("QRP", dlg.Hasil.KategoriPower)
            Assert.Equal("SINGLE-OP", dlg.Hasil.KategoriOperator)
        End Using
    End Sub

End Class
