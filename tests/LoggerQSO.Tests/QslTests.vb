' Kartu QSL, halaman unduh, kode QR dan setelan QSL per kegiatan.
Public Class QslTests

    ''' <summary>
    ''' Builds one fixed QSL record in which only the worked call and the time vary.
    ''' </summary>
    Private Shared Function Kartu(keCall As String, jam As String) As DataQsl
        Return New DataQsl With {.StasiunCall = "YB1TES", .OpCall = "YD1OPR", .KeCall = keCall, .Tanggal = "2026-12-15",
                                 .Jam = jam, .Band = "40m", .Freq = "7.085", .Mode = "SSB", .Rst = "59", .Kegiatan = "Lomba"}
    End Function

    ''' <summary>
    ''' Encodes the bitmap as PNG bytes, so that two images are compared by their content. xUnit
    ''' compares the arrays element by element.
    ''' </summary>
    Private Shared Function Png(bmp As Bitmap) As Byte()
        Using ms As New MemoryStream()
            bmp.Save(ms, Imaging.ImageFormat.Png)
            Return ms.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub KartuDenganQrDanHalamanUnduh()
        Dim d = Kartu("YD1ABC/P", "07:11")
        Dim denganQr As New SetelanQsl With {.Judul1 = "LOMBA HUT"}
        ' The two settings differ only in TampilQr, so any byte difference between the cards comes
        ' from the QR being drawn.
        Dim tanpaQr As New SetelanQsl With {.Judul1 = "LOMBA HUT", .TampilQr = False}
        Using bmp = QslCard.Gambar(d, denganQr), bmpTanpa = QslCard.Gambar(d, tanpaQr)
            Assert.Equal(New Size(1400, 900), bmp.Size)
            Assert.NotEqual(Png(bmpTanpa), Png(bmp))
        End Using
        ' The slash in the call becomes an underscore and the separators in the date and time are
        ' dropped: "YD1ABC/P", "2026-12-15", "07:11" gives YD1ABC_P_20261215_0711.jpg.
        Assert.Equal("YD1ABC_P_20261215_0711.jpg", QslCard.NamaFile(d))

        ' A GUID in "N" format (32 hex digits) keeps each run in its own temp folder.
        Dim folder = Path.Combine(Path.GetTempPath(), "loggerqso-qsl-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' data.js must keep the raw call with its slash in "call", while "file" holds the changed
        ' name.
        QslCard.TulisHalamanWeb(folder, "YB1TES", "Lomba", New List(Of DataQsl) From {d, Kartu("YC2ABC", "08:00")})
        Assert.True(File.Exists(Path.Combine(folder, "index.html")))
        Dim js = File.ReadAllText(Path.Combine(folder, "data.js"))
        Assert.Contains("""call"": ""YD1ABC/P""", js)
        Assert.Contains("""file"": ""YD1ABC_P_20261215_0711.jpg""", js)
        Assert.Contains("""file"": ""YC2ABC_20261215_0800.jpg""", js)
    End Sub

    <Fact>
    Public Sub QrTanpaZonaTenangDanKosongUntukTeksKosong()
        ' The result is a square Boolean matrix in which True means a dark module.
        Dim pola = QrKode.Buat(QslCard.IsiQr(Kartu("YD1ABC", "07:11"), New SetelanQsl()))
        Dim n = pola.GetLength(0)
        Assert.Equal(n, pola.GetLength(1))
        ' Pola pencari 7x7 tepat di pojok kiri atas: tepi gelap, cincin terang, inti gelap.
        Assert.True(pola(0, 0) AndAlso pola(0, 6) AndAlso pola(6, 0) AndAlso pola(2, 2) AndAlso pola(4, 4))
        ' pola(0, 7) is the light separator right after the finder, which shows the pattern starts
        ' at index 0 with no quiet zone.
        Assert.False(pola(1, 1) OrElse pola(1, 5) OrElse pola(5, 1) OrElse pola(0, 7))
        ' The top-right and bottom-left finders also reach the very edge.
        Assert.True(pola(0, n - 1) AndAlso pola(n - 1, 0))
        ' Empty text gives Nothing instead of a matrix.
        Assert.Null(QrKode.Buat(""))
    End Sub

    <Fact>
    Public Sub SetelanQslKembaliUntukKegiatannyaSaja()
        ' A random activity name keeps settings saved by other runs from showing up here.
        Dim kegiatan = "Lomba " & Guid.NewGuid().ToString("N")
        ' Values containing "=", "?" and spaces must come back unchanged.
        Dim s As New SetelanQsl With {.Judul1 = "A=B", .Pesan = "73 de YB1TES", .LinkQr = "https://qsl.example/?ev=1", .TampilQr = False}
        s.Simpan(kegiatan)

        Dim baca = SetelanQsl.Baca(kegiatan)
        Assert.Equal("A=B", baca.Judul1)
        ' Fields that were never set come back as defaults: Judul2 is empty and TulisHeader is
        ' True.
        Assert.Equal("", baca.Judul2)
        Assert.Equal("73 de YB1TES", baca.Pesan)
        Assert.Equal("https://qsl.example/?ev=1", baca.LinkQr)
        Assert.False(baca.TampilQr)
        Assert.True(baca.TulisHeader)

        ' A different activity name gets only defaults, so the settings are kept apart per exact
        ' activity name.
        Dim lain = SetelanQsl.Baca(kegiatan & " lain")
        Assert.Equal("", lain.Judul1)
        Assert.True(lain.TampilQr)
    End Sub

End Class
