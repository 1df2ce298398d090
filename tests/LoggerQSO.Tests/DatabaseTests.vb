' Jalur Database yang dipakai jendela utama: simpan, dupe, serial, edit/hapus, Callbook Lokal.
Public Class DatabaseTests

    ''' <summary>
    ''' This runs before every test through xUnit's per-test instance, so the ids and counts below
    ''' start from empty tables.
    ''' </summary>
    Public Sub New()
        DatabaseBaru()
    End Sub

    <Fact>
    Public Sub QsoTersimpanDanTerbacaUntukKegiatannya()
        ' Two events make sure GetQsoByKegiatan filters by event: only the QSO of a is expected,
        ' with its callsign uppercased and Kota "BANDUNG" taken from Bantu.Qso.
        Dim a = Kegiatan("Lomba A"), b = Kegiatan("Lomba B")
        Dim id = Qso(a, "yc2abc", "40m", "SSB", nama:="Budi")
        Qso(b, "YD3XYZ", "20m", "CW")

        Assert.Equal(1, Database.GetQsoByKegiatan(a).Rows.Count)
        Dim r = Database.GetQsoById(id)
        Assert.Equal("YC2ABC", r("Callsign"))
        Assert.Equal("Budi", r("Nama"))
        Assert.Equal("BANDUNG", r("Kota"))
        ' KegiatanId comes back as a Long, hence CLng on the Integer id; an unknown id is expected
        ' to give Nothing rather than an empty row.
        Assert.Equal(CLng(a), r("KegiatanId"))
        Assert.Null(Database.GetQsoById(id + 100))
    End Sub

    <Fact>
    Public Sub DupeHanyaUntukCallsignBandModeDanKegiatanYangSama()
        Dim a = Kegiatan("Lomba A"), b = Kegiatan("Lomba B")
        Qso(a, "YC2ABC", "40m", "SSB")

        ' A dupe needs the same event, band and mode; the callsign match is expected to ignore
        ' case.
        Assert.True(Database.IsDupeQso(a, "yc2abc", "40m", "SSB"))
        Assert.False(Database.IsDupeQso(a, "YC2ABC", "20m", "SSB"))
        Assert.False(Database.IsDupeQso(a, "YC2ABC", "40m", "CW"))
        Assert.False(Database.IsDupeQso(b, "YC2ABC", "40m", "SSB"))
    End Sub

    <Fact>
    Public Sub SerialBerikutnyaDihitungPerKegiatan()
        Dim a = Kegiatan("Lomba A"), b = Kegiatan("Lomba B")
        ' The serial is the event's QSO count plus one, padded to three digits: a has 2 QSOs,
        ' giving "003", and b has 1, giving "002".
        Assert.Equal("001", Database.GetNextSerial(a))
        Qso(a, "YC2ABC", "40m", "SSB")
        Qso(a, "YD3XYZ", "40m", "SSB")
        Qso(b, "YD3XYZ", "40m", "SSB")
        Assert.Equal("003", Database.GetNextSerial(a))
        Assert.Equal("002", Database.GetNextSerial(b))
    End Sub

    <Fact>
    Public Sub QsoDiubahLaluDihapus()
        Dim a = Kegiatan("Lomba A")
        Dim id = Qso(a, "YC2ABC", "40m", "SSB")
        ' UpdateQso is expected to uppercase the callsign and grid ("oi33" becomes "OI33") and to
        ' leave KegiatanId unchanged.
        Database.UpdateQso(id, "yb9new", "20m", "14.200", "", "CW", "", "", "2026-12-16", "08:00:00",
                           "599", "579", "001", "", "oi33", "Ani", "PAPUA", "catat", "JAYAPURA")
        Dim r = Database.GetQsoById(id)
        Assert.Equal("YB9NEW", r("Callsign"))
        Assert.Equal("CW", r("Mode"))
        Assert.Equal("OI33", r("Grid"))
        Assert.Equal("JAYAPURA", r("Kota"))
        Assert.Equal(CLng(a), r("KegiatanId"))

        Database.DeleteQso(CInt(id))
        Assert.Null(Database.GetQsoById(id))
    End Sub

    <Fact>
    Public Sub UpdateDiJendelaUtamaMenjagaTanggalDanJamQso()
        Dim a = Kegiatan("Lomba A")
        Dim id = Qso(a, "YC2ABC", "40m", "SSB", nama:="Budi")
        Using utama As New FrmMain
            ' Showing FrmMain opens FrmKegiatan as a modal dialog; DenganDialog presses its PILIH
            ' button so that Show can return.
            DenganDialog(Sub() utama.Show(), Sub(f) If TypeOf f Is FrmKegiatan Then Tekan(f, "PILIH"))
            ' The first context-menu item is expected to load the selected QSO into the edit
            ' fields, which is how the "Budi" TextBox can be found next.
            Semua(Of DataGridView)(utama).Single().ContextMenuStrip.Items(0).PerformClick()
            Semua(Of TextBox)(utama).Single(Function(t) t.Text = "Budi").Text = "Budi Santoso"
            Tekan(utama, "UPDATE")
        End Using
        Dim r = Database.GetQsoById(id)
        Assert.Equal("Budi Santoso", r("Nama"))
        ' Only the name changed; the stored UTC date and time must still be the values inserted by
        ' Bantu.Qso.
        Assert.Equal(("2026-12-15", "07:11:05"), (CStr(r("TanggalUTC")), CStr(r("WaktuUTC"))))
    End Sub

    <Fact>
    Public Sub HapusKegiatanIkutMenghapusQsonya()
        Dim a = Kegiatan("Lomba A"), b = Kegiatan("Lomba B")
        Qso(a, "YC2ABC", "40m", "SSB")
        Qso(a, "YD3XYZ", "40m", "SSB")
        Qso(b, "YD3XYZ", "40m", "SSB")

        ' Deleting an event is expected to remove its QSOs too, while b's QSO and the event row
        ' for b remain.
        Database.DeleteKegiatan(a)
        Assert.Equal(0, Database.GetQsoByKegiatan(a).Rows.Count)
        Assert.Equal(1, Database.GetQsoByKegiatan(b).Rows.Count)
        Assert.Equal("Lomba B", Database.GetKegiatanList().Rows.Cast(Of DataRow).Single()("NamaKegiatan"))
    End Sub

    <Fact>
    Public Sub CallbookLokalMenyimpanNilaiLamaBilaNilaiBaruKosong()
        ' The second upsert passes empty values and omits the optional Kota; every old value is
        ' expected to survive, and only Sumber takes the new "ONLINE".
        Database.UpsertCallbookLocal("yc2abc", "Budi", "JAWA TENGAH", "OI52", "alamat", "MANUAL", "SEMARANG")
        Database.UpsertCallbookLocal("YC2ABC", "", "", "", "", "ONLINE")

        Dim r = Database.GetCallbookLocal("YC2ABC")
        Assert.Equal("Budi", r("Nama"))
        Assert.Equal("JAWA TENGAH", r("Provinsi"))
        Assert.Equal("OI52", r("Grid"))
        Assert.Equal("SEMARANG", r("Kota"))
        Assert.Equal("alamat", r("Alamat"))
        Assert.Equal("ONLINE", r("Sumber"))
    End Sub

End Class
