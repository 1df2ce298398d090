' Pencarian callsign dan sinkronisasi Callbook; butuh stand-in stubs/callbook berjalan.
Public Class CallbookTests

    ''' <summary>
    ''' xUnit builds a new instance of the class for every test, so DatabaseBaru runs before each
    ''' one and every test starts from empty QSO, Kegiatan and CallbookLocal tables.
    ''' </summary>
    Public Sub New()
        DatabaseBaru()
    End Sub

    <Fact>
    Public Sub CallsignOnlineDitemukanLaluTersimpanLokal()
        ' The input is lowercase, and all eight fields are expected from the online answer; the
        ' second lookup, in uppercase, expects Sumber "LOKAL" with Kota and Tingkat intact, so the
        ' first hit must have been stored in the local callbook.
        Dim h = CallbookService.CariCallsign("yc1stb")
        Assert.True(h.Ditemukan)
        Assert.Equal("Stand-in Dua", h.Nama)
        Assert.Equal("JAWA BARAT", h.Provinsi)
        Assert.Equal("KAB. BOGOR", h.Kota)
        Assert.Equal("OI33LK", h.Grid)
        Assert.Equal("PENEGAK", h.Tingkat)
        Assert.Equal("AKTIF", h.StatusIzin)
        Assert.Equal("2027-11-30", h.MasaBerlaku)

        Dim lagi = CallbookService.CariCallsign("YC1STB")
        Assert.Equal("LOKAL", lagi.Sumber)
        Assert.Equal("KAB. BOGOR", lagi.Kota)
        Assert.Equal("PENEGAK", lagi.Tingkat)
    End Sub

    <Fact>
    Public Sub DataLokalYangKurangDilengkapiTanpaDitimpa()
        ' The local row has only a name and a province; the test expects the lookup to keep the
        ' local name, fill Kota, Grid and Tingkat from online, and write the filled Grid back to
        ' the local row.
        Database.UpsertCallbookLocal("YB3STB", "Nama Lokal", "JATIM", "", "", "MANUAL")
        Dim h = CallbookService.CariCallsign("YB3STB")
        Assert.Equal("Nama Lokal", h.Nama)
        Assert.Equal("SURABAYA", h.Kota)
        Assert.Equal("OI62AB", h.Grid)
        Assert.Equal("PENGGALANG", h.Tingkat)
        Assert.Equal("OI62AB", Database.GetCallbookLocal("YB3STB")("Grid"))
    End Sub

    <Fact>
    Public Sub CallsignTakDikenalTidakDitemukan()
        ' An unknown callsign is expected to leave no local row behind, and AmbilKotaOnline
        ' returns "" for it rather than Nothing.
        Assert.False(CallbookService.CariCallsign("YB7ZZZ").Ditemukan)
        Assert.Null(Database.GetCallbookLocal("YB7ZZZ"))
        Assert.Equal("", CallbookService.AmbilKotaOnline("YB7ZZZ"))
        Assert.Equal("KOTA SEMARANG", CallbookService.AmbilKotaOnline("YD2STB"))
    End Sub

    <Fact>
    Public Sub PaksaOfflineHanyaMencariLokal()
        Assert.False(CallbookService.CariCallsignLokalSaja("YB0STB").Ditemukan)
        ' The fifth argument fills the Alamat column (see DatabaseTests); here it holds "Key:
        ' value | ..." text, and the lookup is expected to parse Tingkat and MasaBerlaku out of
        ' it.
        Database.UpsertCallbookLocal("YB0STB", "Nama Lokal", "", "", "Tingkat: SIAGA | Status: AKTIF | Berlaku s/d: 2030-01-01", "MANUAL")
        Dim h = CallbookService.CariCallsignLokalSaja("yb0stb")
        Assert.True(h.Ditemukan)
        Assert.Equal("LOKAL", h.Sumber)
        Assert.Equal("SIAGA", h.Tingkat)
        Assert.Equal("2030-01-01", h.MasaBerlaku)
    End Sub

    <Fact>
    Public Sub SinkronCsvDariServer()
        ' The sync is expected to report 5 rows, keep an empty Grid where the CSV has none, and
        ' describe the source host and how many rows carry a Grid in InfoSyncTerakhir.
        Assert.Equal(5, CallbookService.SinkronCallbookDariServer())
        Dim r = Database.GetCallbookLocal("YC1STB")
        Assert.Equal("Stand-in Dua", r("Nama"))
        Assert.Equal("KAB. BOGOR", r("Kota"))
        Assert.Equal("OI33LK", r("Grid"))
        Assert.Equal("", Convert.ToString(Database.GetCallbookLocal("YB9STB")("Grid")))
        Assert.StartsWith("Sumber: lookup2.callbook.example", CallbookService.InfoSyncTerakhir)
        Assert.Contains("berisi Grid: 4", CallbookService.InfoSyncTerakhir)
    End Sub

End Class
