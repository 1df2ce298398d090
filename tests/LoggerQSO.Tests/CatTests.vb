' CAT radio: setelan cat.ini, tes koneksi tanpa radio, dan konversi band/mode/frekuensi/BCD.
Public Class CatTests

    <Fact>
    Public Sub SetelanCatTersimpanDanCadangannya()
        ' Rts and Qsy are not set here, so the expected False and True after Muat are the defaults
        ' surviving a save and reload.
        Dim c As New CatSettings With {.Protocol = "ICOM", .Model = "IC-705", .Port = "COM3", .Baud = 19200, .StopBits = 2,
                                       .Dtr = True, .CivAddress = &HA4, .PollMs = 250, .Follow = False}
        c.Simpan()
        Dim m = CatSettings.Muat()
        Assert.Equal(("ICOM", "IC-705", "COM3", 19200, 2), (m.Protocol, m.Model, m.Port, m.Baud, m.StopBits))
        Assert.Equal((True, False, CByte(&HA4), 250, False, True), (m.Dtr, m.Rts, m.CivAddress, m.PollMs, m.Follow, m.Qsy))

        ' The broken file holds an unknown protocol, a non-numeric Baud, Civ=E5 and PollMs=50;
        ' each rejected value is expected to fall back (None, 9600, &H94, 500), while Port=COM4 is
        ' kept and Enabled is False.
        File.WriteAllText(CatSettings.FileIni, "Protocol=FOO" & vbLf & "Port=COM4" & vbLf & "Baud=abc" & vbLf & "Civ=E5" & vbLf & "PollMs=50")
        m = CatSettings.Muat()
        Assert.Equal((CatProtocols.None, "COM4", 9600, CByte(&H94), 500), (m.Protocol, m.Port, m.Baud, m.CivAddress, m.PollMs))
        Assert.False(m.Enabled)
        ' cat.ini sits in the test host folder; deleting it keeps the next test from loading these
        ' values.
        File.Delete(CatSettings.FileIni)
    End Sub

    <Fact>
    Public Sub TestKoneksiPadaPortYangTidakAda()
        ' hz starts at 1, so asserting 0 afterwards proves that Test clears the frequency when the
        ' port fails to open.
        Dim hz As Long = 1, mode As String = Nothing
        Dim pesan = CatRadio.Test(New CatSettings With {.Protocol = "KENWOOD", .Port = "/dev/ttyTIDAKADA"}, hz, mode)
        Assert.StartsWith("Gagal membuka /dev/ttyTIDAKADA", pesan)
        Assert.Equal(0, hz)
    End Sub

    <Fact>
    Public Sub DialogRadioMengujiTanpaMembeku()
        ' The port is saved in uppercase, so the result label found below must start with that
        ' same uppercase text.
        Call New CatSettings With {.Protocol = "KENWOOD", .Port = "/DEV/TTYTIDAKADA"}.Simpan()
        Using dlg As New FrmRadio
            dlg.Show()
            Dim tombolTes = Tombol(dlg, "Test Koneksi")
            tombolTes.PerformClick()
            ' The button is disabled as soon as the click returns, which shows the test runs off
            ' the UI thread.
            Assert.False(tombolTes.Enabled)   ' hasil datang lewat antrean UI, bukan di dalam klik
            Dim batas = Date.Now.AddSeconds(10)
            Dim hasil As Label = Nothing
            ' The loop pumps the message queue with DoEvents for up to 10 seconds until the
            ' failure label appears, then expects the button to be enabled again.
            Do While hasil Is Nothing AndAlso Date.Now < batas
                Application.DoEvents()
                hasil = Semua(Of Label)(dlg).FirstOrDefault(Function(l) l.Text.StartsWith("Gagal membuka /DEV/TTYTIDAKADA"))
            Loop
            Assert.NotNull(hasil)
            Assert.True(tombolTes.Enabled)
        End Using
        File.Delete(CatSettings.FileIni)
    End Sub

    <Fact>
    Public Sub DialogRadioMenampilkanAlamatCivTersimpan()
        ' CivAddress &H5E is expected to appear as the two hex digits "5E" in a visible TextBox
        ' once the dialog opens with ICOM settings.
        Call New CatSettings With {.Protocol = "ICOM", .Model = "IC-718", .Port = "COM7", .CivAddress = &H5E}.Simpan()
        Using dlg As New FrmRadio
            dlg.Show()
            Assert.True(Semua(Of TextBox)(dlg).Single(Function(t) t.Text = "5E").Visible)
        End Using
        File.Delete(CatSettings.FileIni)
    End Sub

    <Fact>
    Public Sub BandDanModeDariRadio()
        ' Both band edges are inclusive: 1,800,000 and 2,000,000 give "160m", but 2,000,001 gives
        ' Nothing, as does 5,357,000, which lies outside every band KeBand knows.
        Assert.Equal("160m", CatRadio.KeBand(1800000))
        Assert.Equal("160m", CatRadio.KeBand(2000000))
        Assert.Null(CatRadio.KeBand(2000001))
        Assert.Equal("20m", CatRadio.KeBand(14074000))
        Assert.Null(CatRadio.KeBand(5357000))
        Assert.Equal("70cm", CatRadio.KeBand(432100000))

        ' The reverse variants CW-R and RTTY-R fold into their base modes; USB becomes "SSB",
        ' while LSB with FT8 and DATA-U are expected to give Nothing.
        Assert.Equal("SSB", CatRadio.KeModeLogger("USB", "CW"))
        Assert.Null(CatRadio.KeModeLogger("LSB", "FT8"))
        Assert.Equal("CW", CatRadio.KeModeLogger("CW-R", "SSB"))
        Assert.Equal("RTTY", CatRadio.KeModeLogger("RTTY-R", "SSB"))
        Assert.Null(CatRadio.KeModeLogger("DATA-U", "SSB"))
    End Sub

    <Fact>
    Public Sub FrekuensiTeksDanBcd()
        ' A dot or a comma makes the text MHz (14.074 gives 14,074,000 Hz); text with no separator
        ' is read as kHz (7085 gives 7,085,000); non-numeric or negative text gives 0.
        Assert.Equal(14074000L, CatRadio.DariTeks("14.074"))
        Assert.Equal(14074000L, CatRadio.DariTeks("14,074"))
        Assert.Equal(7085000L, CatRadio.DariTeks("7085"))
        Assert.Equal(0L, CatRadio.DariTeks("abc"))
        Assert.Equal(0L, CatRadio.DariTeks("-7.1"))
        ' Trailing zeros are dropped: 14,074,000 Hz gives "14.074" and 14,074,500 gives "14.0745".
        Assert.Equal("14.074", CatRadio.KeTeksMHz(14074000))
        Assert.Equal("14.0745", CatRadio.KeTeksMHz(14074500))

        ' Packed BCD, two digits per byte: 14,074,000 as ten digits is 0014074000, stored low pair
        ' first as 00 40 07 14 00; big-endian 1407400 in eight digits is 01407400, stored as 01 40
        ' 74 00.
        Dim le As Byte() = {&H0, &H40, &H7, &H14, &H0}
        Assert.Equal(14074000L, CatRadio.FromBcdLE(le, 0, 5))
        Assert.Equal(le, CatRadio.ToBcdLE(14074000, 5))
        Dim be As Byte() = {&H1, &H40, &H74, &H0}
        Assert.Equal(be, CatRadio.ToBcdBE(1407400, 4))
        Assert.Equal(1407400L, CatRadio.FromBcdBE(be, 0, 4))
    End Sub

End Class
