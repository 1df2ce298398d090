' Rekap log dan peta QSO.
Public Class RekapPetaTests

    Public Sub New()
        DatabaseBaru()
    End Sub

    <Fact>
    Public Sub RekapMenghitungQsoCallsignDanBandMode()
        ' There are four QSOs from two callsigns. The CW one, on 2026-12-14 at 23:59, is the
        ' earliest although it is added last, so "first" and "last" must come from date and time,
        ' not from insert order.
        Dim a = Kegiatan("Lomba")
        Qso(a, "YC2ABC", "40m", "SSB", "2026-12-15", "07:00:00")
        Qso(a, "YC2ABC", "20m", "SSB", "2026-12-15", "08:00:00")
        Qso(a, "YD3XYZ", "40m", "SSB", "2026-12-16", "01:00:00")
        Qso(a, "YD3XYZ", "40m", "CW", "2026-12-14", "23:59:00")

        Using frm As New FrmRekap(a, "Lomba", "YB1TES", "YD1OPR")
            Dim teks = Semua(Of Label)(frm).Select(Function(l) l.Text).ToList()
            Assert.Contains("Jumlah QSO: 4", teks)
            Assert.Contains("Callsign berbeda: 2", teks)
            Assert.Contains("QSO pertama: 2026-12-14 23:59:00 UTC", teks)
            Assert.Contains("QSO terakhir: 2026-12-16 01:00:00 UTC", teks)
            Dim tabel = Semua(Of DataGridView)(frm).Single()
            Dim baris = tabel.Rows.Cast(Of DataGridViewRow).ToDictionary(Function(r) CStr(r.Cells("Band").Value))
            ' The expected rows, in order, are 40m, then 20m, then a closing Total row.
            Assert.Equal({"40m", "20m", "Total"}, baris.Keys.ToArray())
            ' Worked numbers: the 40m SSB contacts are YC2ABC at 07:00 and YD3XYZ at 01:00, giving
            ' 2; 40m CW is 1; 20m CW is 0, not empty. The boxed values must be Integer for these
            ' Equal checks to pass.
            Assert.Equal(2, baris("40m").Cells("SSB").Value)
            Assert.Equal(1, baris("40m").Cells("CW").Value)
            Assert.Equal(0, baris("20m").Cells("CW").Value)
            Assert.Equal(3, baris("Total").Cells("SSB").Value)
            Assert.Equal(4, baris("Total").Cells("Total").Value)
        End Using

        ' With no QSOs the count is 0, and the grid has no rows at all, not even Total.
        Using frm As New FrmRekap(Kegiatan("Kosong"), "Kosong", "YB1TES", "")
            Assert.Contains("Jumlah QSO: 0", Semua(Of Label)(frm).Select(Function(l) l.Text))
            Assert.Equal(0, Semua(Of DataGridView)(frm).Single().Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub PetaMemakaiGridQsoLaluGridCallbook()
        Dim a = Kegiatan("Lomba")
        ' YC2ABC carries its own grid in lowercase. YD3XYZ gets a grid only from the callbook
        ' entry below. YB9AAA has none, so it must be left out of the list.
        Qso(a, "YC2ABC", "40m", "SSB", grid:="oi52")
        Qso(a, "YD3XYZ", "40m", "SSB")
        Qso(a, "YB9AAA", "40m", "SSB")
        Database.UpsertCallbookLocal("YD3XYZ", "Siti", "", "OI62AB", "", "MANUAL")

        Dim daftar = PetaGeo.DariTabel(Database.GetQsoByKegiatan(a), AddressOf Database.GetCallbookLocal)
        ' The list is sorted before comparing, so the order that DariTabel returns does not
        ' matter.
        Assert.Equal({"YC2ABC OI52", "YD3XYZ OI62AB"}, daftar.Select(Function(q) q.Callsign & " " & q.Grid).OrderBy(Function(x) x).ToArray())
    End Sub

    <Fact>
    Public Sub GridStasiunDariKegiatanLaluStasiunLaluOperator()
        Database.UpsertCallbookLocal("YB1TES", "", "", "OI33JR", "", "MANUAL")
        Database.UpsertCallbookLocal("YD1OPR", "", "", "OI33LK", "", "MANUAL")
        Dim cb As Func(Of String, DataRow) = AddressOf Database.GetCallbookLocal
        ' The order of lookup is: the activity grid in upper case, then the station's callbook
        ' grid, then the operator's, and otherwise an empty string.
        Assert.Equal("OI33AW", PetaGeo.GridStasiun("oi33aw", "YB1TES", "YD1OPR", cb))
        Assert.Equal("OI33JR", PetaGeo.GridStasiun("", "YB1TES", "YD1OPR", cb))
        Assert.Equal("OI33LK", PetaGeo.GridStasiun("", "YB9NON", "YD1OPR", cb))
        Assert.Equal("", PetaGeo.GridStasiun("", "YB9NON", "", cb))
    End Sub

    <Fact>
    Public Sub PosisiDanJarakGrid()
        Dim lat, lon As Double
        Assert.True(PetaGeo.KePosisi("OI33", lat, lon))
        Assert.Equal(-6.5, lat, 6)
        Assert.Equal(107.0, lon, 6)
        Assert.True(PetaGeo.KePosisi("oi33aw", lat, lon))
        ' The subsquare "aw" adds 22·2.5′ + 1.25′ to -7, giving -6.0625, and 0·5′ + 2.5′ to 106,
        ' giving 106.041667.
        Assert.Equal(-6.0625, lat, 6)
        Assert.Equal(106.041667, lon, 5)
        ' Z lies outside the A–R range of field letters, so the conversion fails.
        Assert.False(PetaGeo.KePosisi("ZZ99", lat, lon))

        ' OI33 (Jakarta) - PM95 (Tokyo)
        Assert.Equal(5745.1, PetaGeo.JarakKm(-6.5, 107, 35.5, 139), 1)
    End Sub

End Class
