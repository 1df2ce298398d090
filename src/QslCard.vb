' Renders a 1400×900 QSL card bitmap from a QSO record and its settings, saves it as a JPEG, and
' writes a static download page listing the cards. Gambar chooses the layout on every call. A
' background image file beside the program sends it to GambarDenganLatar, which scales that image
' to cover the card and overlays a header and a report panel. Otherwise GambarBawaan paints a
' procedural wood-and-sunset card. Both layouts share IsiKolom, IsiQr and GambarQr, the
' text-fitting helpers and KotakBulat. Wood texture, logos and background live in module-level
' caches reused across renders, and ResetLatar drops only the background and right-logo caches.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Public Module QslCard

    ' Ukuran gambar kartu (3:2, kartu pos)
    Public Const LEBAR As Integer = 1400
    ''' <summary>
    ''' LEBAR and TINGGI fix the output size in pixels. The layout coordinates in both drawing
    ''' routines are absolute numbers worked out for this size: the paper card spans 44..1356 by
    ''' 40..860, and the photo-layout panel spans 40..1360 by 500..860. Changing these constants
    ''' alone therefore misplaces everything drawn.
    ''' </summary>
    Public Const TINGGI As Integer = 900

    ' Warna tema
    Public ReadOnly WarnaTua As Color = Color.FromArgb(78, 46, 22)      ' cokelat tua
    Public ReadOnly WarnaPanel As Color = Color.FromArgb(250, 243, 230) ' krem hangat

    ' Cache (sekadar hemat waktu; objek tidak dibuang pemakai)
    Private kayuCache As Image = Nothing
    ''' <summary>
    ''' Each cache hands back the same Image instance on every call. A call site that disposed it
    ''' would leave the next render drawing with a dead object.
    ''' </summary>
    Private logoCache As Image = Nothing
    ''' <summary>
    ''' This flag separates "searched and found nothing" from "not searched yet". A missing logo is
    ''' therefore looked for once, and the Nothing result is kept for the rest of the process.
    ''' ResetLatar does not clear this flag.
    ''' </summary>
    Private logoSudahDicari As Boolean = False

    ''' <summary>
    ''' latarCachePath records which file the cached background came from. VB string comparison
    ''' treats Nothing as equal to "". So after ResetLatar sets it to Nothing, a reload happens only
    ''' when a background file actually exists; with no file the cache simply stays Nothing.
    ''' </summary>
    Private latarCache As Image = Nothing       ' gambar latar QSL buatan sendiri
    Private latarCachePath As String = Nothing

    ''' <summary>
    ''' Uses the same path-keyed scheme as the background cache, for the right-hand logo read by
    ''' AmbilLogoKanan.
    ''' </summary>
    Private logoKananCache As Image = Nothing
    Private logoKananPath As String = Nothing

#Region " Bahan tekstur kayu "

    ''' <summary>Tekstur kayu buatan prosedural.</summary>
    Public Function GambarKayu() As Image
        ' The texture is built once on first use and kept for the process. The 512×512 tile is
        ' painted through TextureBrush, which repeats it, so the strand drawing in BuatSeratKayu
        ' is made to join seamlessly at all four edges.
        If kayuCache Is Nothing Then kayuCache = BuatSeratKayu(512, 512)
        Return kayuCache
    End Function

    ''' <summary>
    ''' Paints a brown vertical gradient, then 141 wavy grain strands, then faint horizontal bands.
    ''' All randomness comes from a seeded Random, so the texture is identical on every run and
    ''' every tile repeat matches.
    ''' </summary>
    Private Function BuatSeratKayu(lebarBmp As Integer, tinggiBmp As Integer) As Bitmap
        Dim bmp As New Bitmap(lebarBmp, tinggiBmp)
        Dim rnd As New Random(718)   ' seed tetap -> serat selalu sama
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.AntiAlias
            ' Warna dasar kayu: gradasi vertikal
            Using br As New LinearGradientBrush(
                  New Rectangle(0, 0, lebarBmp, tinggiBmp),
                  Color.FromArgb(158, 104, 56), Color.FromArgb(136, 86, 44), 90.0F)
                g.FillRectangle(br, 0, 0, lebarBmp, tinggiBmp)
            End Using
            ' Serat: garis-garis mengalun yang agak terang/gelap
            For i As Integer = 0 To 140
                ' Each strand gets a random baseline anywhere in the height, an amplitude of 2 to
                ' 8 px, a phase of 0 to 2π, and a two-in-three chance of being dark. Next(3)
                ' returns 0, 1 or 2, and only 0 gives a light strand.
                Dim y0 As Single = CSng(rnd.NextDouble() * tinggiBmp)
                Dim amplitudo As Single = CSng(2 + rnd.NextDouble() * 6)
                Dim frek As Double = rnd.NextDouble() * Math.PI * 2
                Dim gelap As Boolean = rnd.Next(3) > 0
                Dim a As Integer = rnd.Next(30, 90)
                ' Alpha runs 30..89, and light strands use half of it so highlights stay subtler
                ' than the dark grain. The pen width below runs from 0.6 to 2.4 px.
                Dim warna As Color = If(gelap,
                    Color.FromArgb(a, 70, 40, 15),
                    Color.FromArgb(a \ 2, 220, 170, 110))
                Using pen As New Pen(warna, CSng(0.6 + rnd.NextDouble() * 1.8))
                    Dim titik As New List(Of PointF)
                    For x As Integer = 0 To lebarBmp Step 8
                        ' The sine period equals the bitmap width. At x = 0 and x = lebarBmp the
                        ' curve evaluates sin(frek) and sin(2π + frek), which give the same y, so
                        ' each strand lines up across the left/right tile seam. Points are sampled
                        ' every 8 px and DrawCurve smooths them back into a wave.
                        Dim y As Single = y0 + amplitudo * CSng(Math.Sin(x * 2 * Math.PI / lebarBmp + frek))
                        titik.Add(New PointF(x, y))
                    Next
                    g.DrawCurve(pen, titik.ToArray())
                    ' gambar ulang bergeser satu tinggi ke bawah dan ke atas agar tile mulus
                    g.TranslateTransform(0, tinggiBmp)
                    ' A strand whose baseline sits near the top or bottom spills past the edge.
                    ' Drawing copies one height lower and one height higher makes the spilled part
                    ' reappear on the opposite edge, matching the neighbouring vertical tile.
                    g.DrawCurve(pen, titik.ToArray())
                    ' Transforms accumulate, so −2×height after +height leaves a net shift of one
                    ' height upward.
                    g.TranslateTransform(0, -2 * tinggiBmp)
                    g.DrawCurve(pen, titik.ToArray())
                    ' The transform is reset before the next strand. Without this, the −height
                    ' offset would carry into the following iteration.
                    g.ResetTransform()
                End Using
            Next
            ' Serat mendatar tipis (ciri kayu melintang)
            Using penH As New Pen(Color.FromArgb(90, 50, 28, 10), 2)
                ' Bands fall at y = 0, 128, 256, 384 and 512. Because 128 divides 512 evenly, the
                ' band at 512 coincides with the next tile's band at 0, and the spacing stays
                ' regular across tiles.
                For y As Integer = 0 To tinggiBmp Step 128
                    g.DrawLine(penH, 0, y, lebarBmp, y)
                Next
            End Using
        End Using
        Return bmp
    End Function

#End Region

#Region " Logo kru QSL (opsional) "

    ''' <summary>
    ''' Cari logo QSL ("orari") di folder program, lalu naik hingga beberapa tingkat
    ''' folder induk (mis. dari bin\Debug ke folder proyek).
    ''' </summary>
    Public Function AmbilLogoQsl() As Image
        ' After the first call, this returns the cached outcome, including a cached Nothing.
        If logoSudahDicari Then Return logoCache
        logoSudahDicari = True

        ' The search starts in the executable's folder and moves to the parent after each
        ' unsuccessful pass. naik runs 0..3, so up to four folders are checked in total, stopping
        ' early at a filesystem root.
        Dim dir As String = Application.StartupPath
        For naik As Integer = 0 To 3
            If String.IsNullOrEmpty(dir) Then Exit For
            ' Within a folder, names are tried in this order, and the first that exists and loads
            ' wins. A file in a lower folder therefore beats any file higher up.
            For Each nama As String In {"orari.png", "orari.png.png", "orari.jpg",
                                        "orari.gif", "orari.bmp", "orari.ico"}
                Dim f As String = Path.Combine(dir, nama)
                If File.Exists(f) Then
                    Try
                        ' Image.FromFile keeps the file locked until the image is disposed.
                        ' Copying into a new Bitmap and disposing the loaded image keeps the
                        ' pixels in memory while releasing the file.
                        Using tmp As Image = Image.FromFile(f)
                            logoCache = New Bitmap(tmp)
                        End Using
                        Return logoCache
                    Catch
                        ' A file that exists but fails to load is skipped, and the next name is
                        ' tried.
                        Continue For   ' file rusak? coba yang berikutnya
                    End Try
                End If
            Next
            ' GetParent returns Nothing at a root, which ends the climb.
            Dim induk As DirectoryInfo = Directory.GetParent(dir)
            If induk Is Nothing Then Exit For
            dir = induk.FullName
        Next
        ' The flag was already set, so this Nothing is what every later call returns. The card
        ' then lays out its text without a left logo.
        Return Nothing   ' logo tidak ditemukan -> mode polos
    End Function

#End Region

#Region " Gaya tombol "

    ''' <summary>Tombol datar bertema kayu; utama = tombol aksi utama.</summary>
    Public Sub GayaTombol(b As Button, utama As Boolean)
        ' FlatAppearance colours such as MouseOverBackColor only take effect with FlatStyle.Flat.
        ' This setting must stay for the hover colours below to show.
        b.FlatStyle = FlatStyle.Flat
        b.FlatAppearance.BorderColor = WarnaTua
        b.FlatAppearance.BorderSize = 1
        b.Cursor = Cursors.Hand
        ' Primary buttons are dark with white text and lighten on hover. Secondary buttons are
        ' light cream with dark text and darken on hover.
        If utama Then
            b.BackColor = Color.FromArgb(128, 79, 36)
            b.ForeColor = Color.White
            b.FlatAppearance.MouseOverBackColor = Color.FromArgb(160, 102, 48)
        Else
            b.BackColor = Color.FromArgb(236, 214, 178)
            b.ForeColor = WarnaTua
            b.FlatAppearance.MouseOverBackColor = Color.FromArgb(222, 192, 146)
        End If
    End Sub

#End Region

#Region " Gambar kartu "

    ''' <summary>Buat gambar kartu QSL 1400x900.</summary>
    Public Function Gambar(d As DataQsl, s As SetelanQsl) As Bitmap
        ' The returned Bitmap belongs to the caller, who must dispose it; it is not cached.
        Dim bmp As New Bitmap(LEBAR, TINGGI)
        Using g As Graphics = Graphics.FromImage(bmp)
            ' These quality settings are set once on this Graphics and apply to everything the
            ' layout routines and helpers draw. GambarQr turns smoothing off temporarily and puts
            ' it back.
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            ' The background file is checked on every render. Adding or removing one beside the
            ' program therefore switches layouts on the next call without a restart.
            Dim latar As Image = AmbilLatar()
            If latar IsNot Nothing Then
                GambarDenganLatar(g, d, latar, s)
            Else
                GambarBawaan(g, d, s)
            End If
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Paints the built-in card in numbered layers, and order matters because each layer covers the
    ''' previous ones. The layers are: wood margin, lifted paper card, sunset panel with header
    ''' text, lower addressee block, table, message, stamp, QR, caption, and corner screws.
    ''' </summary>
    Private Sub GambarBawaan(g As Graphics, d As DataQsl, s As SetelanQsl)
        ' The right logo is fetched first because its presence changes the layout. It replaces the
        ' tower silhouette and sets how much width the header text gets.
        Dim logoKanan As Image = AmbilLogoKanan()

        ' Warna
        Dim tua As Color = WarnaTua
        Dim emas As Color = Color.FromArgb(232, 184, 72)
        Dim krem As Color = Color.FromArgb(252, 244, 226)

        ' --- 1. Latar: kayu + overlay gelap agar teks mudah terbaca ---
        Using kayu As New TextureBrush(GambarKayu())
            ' The 512×512 wood tile repeats across the full 1400×900 area. The paper card later
            ' covers everything except a margin of roughly 40 px.
            g.FillRectangle(kayu, 0, 0, LEBAR, TINGGI)
        End Using
        ' Overlay gelap tipis keseluruhan
        Using ov As New SolidBrush(Color.FromArgb(70, 40, 20, 5))
            g.FillRectangle(ov, 0, 0, LEBAR, TINGGI)
        End Using
        ' Vignette: tepi lebih gelap
        Using pv As New GraphicsPath()
            ' The ellipse reaches beyond every card edge. The gradient runs from a transparent
            ' centre to dark brown at the rim. FocusScales widens the fully transparent core to
            ' 72% × 62% of the ellipse, so only the outer band darkens.
            pv.AddEllipse(-260, -220, 1920, 1340)
            Using br As New PathGradientBrush(pv)
                br.CenterColor = Color.FromArgb(0, 0, 0, 0)
                br.SurroundColors = {Color.FromArgb(150, 20, 10, 2)}
                br.FocusScales = New PointF(0.72F, 0.62F)
                g.FillPath(br, pv)
            End Using
        End Using

        ' --- 2. Bayang kanan-bawah kartu yang 'terangkat' ---
        Dim area As New Rectangle(44, 40, 1312, 820)
        ' This fills the same rectangle ten times, offset 6 px right and 10 px down, with the
        ' corner radius growing from 19 to 28. The straight body is covered by all ten alpha-9
        ' layers, while the corners get fewer. The result is a darker shadow that fades toward the
        ' rounded corners.
        For ofs As Integer = 1 To 10
            Dim retang As New Rectangle(area.X + 6, area.Y + 10, area.Width, area.Height)
            Using bay As GraphicsPath = KotakBulat(retang, 18 + ofs)
                Using br As New SolidBrush(Color.FromArgb(9, 0, 0, 0))
                    g.FillPath(br, bay)
                End Using
            End Using
        Next

        ' Kartu utama (panel kertas)
        Using p As GraphicsPath = KotakBulat(area, 18)
            Using g1 As New LinearGradientBrush(area,
                        Color.FromArgb(253, 247, 232),
                        Color.FromArgb(240, 226, 196), 90.0F)
                g.FillPath(g1, p)
            End Using
            ' bintik-bintik halus pada kertas
            Dim rnd As New Random(73)
            ' Speckles are clipped to the rounded card so none fall on the corner wood. The
            ' previous clip is saved here and restored after the loop, so later drawing is not
            ' confined. Seed 73 gives the same pattern on every card, and the loop count follows
            ' LEBAR, giving 1401 dots.
            Dim oldClip As Region = g.Clip
            g.SetClip(p)
            For i As Integer = 0 To LEBAR
                Dim x As Single = CSng(area.X + rnd.NextDouble() * area.Width)
                Dim y As Single = CSng(area.Y + rnd.NextDouble() * area.Height)
                Using bt As New SolidBrush(Color.FromArgb(rnd.Next(8, 22), 120, 80, 30))
                    g.FillEllipse(bt, x, y,
                                  CSng(1 + rnd.NextDouble() * 3),
                                  CSng(1 + rnd.NextDouble() * 2))
                End Using
            Next
            g.Clip = oldClip
            ' bingkai tebal
            Using pen As New Pen(tua, 4)
                g.DrawPath(pen, p)
            End Using
        End Using

        ' --- 3. Panel pemandangan senja di bagian atas kartu ---
        Dim rPanel As New Rectangle(area.X + 22, area.Y + 22, area.Width - 44, 300)
        ' The panel spans 66..1334 horizontally and 62..362 vertically, 22 px inside the card and
        ' 300 px tall. All header text, the sun, the hills and the tower are positioned from this
        ' rectangle.
        Using pPanel As GraphicsPath = KotakBulat(rPanel, 12)
            Dim oldClip As Region = g.Clip
            g.SetClip(pPanel)

            ' Langit senja berlapis gradien (ungu gelap -> merah gelap -> oranye hangat)
            Using br As New LinearGradientBrush(rPanel,
                  Color.FromArgb(46, 24, 30),
                  Color.FromArgb(214, 108, 38), 90.0F)
                ' InterpolationColors replaces the two constructor colours with four stops. GDI+
                ' requires the positions to start at 0 and end at 1. The stops at 0.42 and 0.78
                ' set where purple turns red and where red turns orange.
                Dim blend As New ColorBlend(4)
                blend.Colors = {Color.FromArgb(38, 22, 44),
                                Color.FromArgb(112, 46, 52),
                                Color.FromArgb(206, 96, 40),
                                Color.FromArgb(246, 178, 76)}
                blend.Positions = New Single() {0.0F, 0.42F, 0.78F, 1.0F}
                br.InterpolationColors = blend
                g.FillRectangle(br, rPanel)
            End Using

            ' Bintang bertebaran
            Dim rndS As New Random(9)
            For i As Integer = 0 To 70
                Dim bx As Single = CSng(rPanel.X + rndS.NextDouble() * rPanel.Width)
                ' Stars are confined to the top 45% of the panel, about 135 px, above the bright
                ' horizon. Seed 9 keeps their placement fixed.
                Dim by As Single = CSng(rPanel.Y + rndS.NextDouble() * rPanel.Height * 0.45)
                Dim bSz As Single = CSng(0.8 + rndS.NextDouble() * 1.8)
                Using br As New SolidBrush(Color.FromArgb(rndS.Next(90, 220), 255, 244, 220))
                    g.FillEllipse(br, bx, by, bSz, bSz)
                End Using
            Next

            ' Sinar matahari terbenam
            Dim pusat As New PointF(rPanel.Right - 330, rPanel.Bottom - 40)
            ' The sun centre is (1004, 322), 40 px above the panel bottom. The 230-radius glow and
            ' the 70-radius disc extend below the panel edge and are cut off by the clip. The
            ' hills drawn next cover the disc's lower part.
            Using pg As New GraphicsPath()
                pg.AddEllipse(pusat.X - 230, pusat.Y - 230, 460, 460)
                Using br As New PathGradientBrush(pg)
                    br.CenterColor = Color.FromArgb(170, 255, 214, 120)
                    br.SurroundColors = {Color.FromArgb(0, 255, 200, 100)}
                    g.FillPath(br, pg)
                End Using
            End Using
            ' Matahari (setengah tenggelam di balik bukit)
            Using br As New SolidBrush(Color.FromArgb(255, 252, 206, 110))
                g.FillEllipse(br, pusat.X - 70, pusat.Y - 70, 140, 140)
            End Using

            ' Dua lapis bukit siluet
            Dim warnaSiluet As Color = Color.FromArgb(52, 26, 18)     ' coklat tua hampir hitam
            ' lapis belakang (samar)
            Using br As New SolidBrush(Color.FromArgb(150, 90, 40, 30))
                ' The back range is tall (70 px), long-waved and translucent. The front range is
                ' lower (38 px), shorter-waved and opaque, so it overlaps both the back range and
                ' the sun.
                g.FillPolygon(br, Bukit(rPanel, 70, 0.006, 1.2))
            End Using
            ' lapis depan
            Using br As New SolidBrush(warnaSiluet)
                g.FillPolygon(br, Bukit(rPanel, 38, 0.011, 0.3))
            End Using
            ' The tower stands at the panel's right side only when no right logo is present, since
            ' the logo takes that spot.
            If logoKanan Is Nothing Then
                ' Kanan bawah: siluet menara + halo cahaya
                GambarMenara(g, New PointF(rPanel.Right - 170, rPanel.Bottom - 26), 196, warnaSiluet)
            End If

            ' The clip is restored before stroking the gold frame. This keeps the full pen width
            ' visible, rather than only the half that falls inside the path.
            g.Clip = oldClip
            ' Bingkai emas panel
            Using penP As New Pen(emas, 3)
                g.DrawPath(penP, pPanel)
            End Using
        End Using

        ' A second gold outline, thinner and semi-transparent, is inset 8 px. It uses a smaller
        ' corner radius so it follows the outer frame's curve.
        Using penDalam As New Pen(Color.FromArgb(160, emas), 1.5F)
            Dim ktrDalam As New Rectangle(rPanel.X + 8, rPanel.Y + 8,
                                          rPanel.Width - 16, rPanel.Height - 16)
            Using pDalam As GraphicsPath = KotakBulat(ktrDalam, 8)
                g.DrawPath(penDalam, pDalam)
            End Using
        End Using

        ' Logo kanan di sisi kanan pemandangan (tengah vertikal panel)
        If logoKanan IsNot Nothing Then
            ' batas logo 270x250 px, proporsi terjaga
            Dim skalaK As Single = Math.Min(270.0F / logoKanan.Width, 250.0F / logoKanan.Height)
            ' The scale uses the smaller of the two ratios, so the logo fits within 270×250 while
            ' keeping its aspect, and small images are enlarged. A 540×250 logo gives min(0.5,
            ' 1.0) = 0.5, so it is drawn at 270×125. A 100×100 image gives min(2.7, 2.5) = 2.5, so
            ' it is drawn at 250×250. The logo is right-aligned 30 px from the panel edge and
            ' centred vertically.
            Dim wK As Single = logoKanan.Width * skalaK
            Dim hK As Single = logoKanan.Height * skalaK
            g.DrawImage(logoKanan, rPanel.Right - 30 - wK, rPanel.Y + (rPanel.Height - hK) / 2.0F, wK, hK)
        End If

        ' --- 4. Header: callsign stasiun besar ---
        Dim xTeks As Integer = rPanel.X + 40
        ' Logo kru QSL di samping callsign (opsional)
        Dim logo As Image = AmbilLogoQsl()
        ' The left logo is fitted inside 190×200, and the text start moves past it. A 400×400
        ' image scales by min(0.475, 0.5) = 0.475 to 190×190. xTeks then becomes 66 + 40 + 190 +
        ' 34 = 330 instead of the default 106.
        If logo IsNot Nothing Then
            ' batas logo 190x200 px, proporsi terjaga
            Dim skala As Single = Math.Min(190.0F / logo.Width, 200.0F / logo.Height)
            Dim wl As Single = logo.Width * skala
            Dim hl As Single = logo.Height * skala
            Dim yl As Single = rPanel.Y + (rPanel.Height - hl) / 2.0F
            g.DrawImage(logo, rPanel.X + 40, yl, wl, hl)
            xTeks = CInt(rPanel.X + 40 + wl + 34.0F)
        End If
        ' This reserves 320 px at the right for the logo, or 330 px for the sun and tower. With
        ' neither a left logo nor a right logo, the text gets 1334 − 330 − 106 = 898 px.
        Dim lebarTeks As Integer = rPanel.Right - If(logoKanan IsNot Nothing, 320, 330) - xTeks
        Dim yh As Single = rPanel.Y + 22
        Dim warnaJudul As Color = Color.FromArgb(250, 228, 190)

        ' Baris logo teks (Logo1 · Logo2), dilewati bila keduanya kosong
        Dim teksLogo As String = String.Join("  ·  ",
            New String() {s.Logo1, s.Logo2}.Where(Function(t) t <> "").Select(Function(t) t.ToUpper()))
        ' Nothing values are dropped in the join too, since VB treats Nothing <> "" as False. When
        ' both parts are empty, the join is empty, and this line and its 26 px advance are
        ' skipped.
        If teksLogo <> "" Then
            Using fl As New Font("Segoe UI", 22, FontStyle.Bold, GraphicsUnit.Pixel)
                TulisPas(g, teksLogo, fl, warnaJudul,
                         New RectangleF(xTeks + 6, yh, lebarTeks, 30))
            End Using
            yh += 26
        End If

        ' Callsign diperkecil bila Judul2 dan SubJudul sama-sama diisi
        Dim callsignDiperkecil As Boolean = (s.Judul2 <> "" AndAlso s.SubJudul <> "")
        Using fCall As New Font("Arial Black", If(callsignDiperkecil, 88, 98), FontStyle.Bold, GraphicsUnit.Pixel)
            ' TeksTimbul shrinks the callsign font when it is wider than lebarTeks.
            TeksTimbul(g, d.StasiunCall, fCall,
                       krem, Color.FromArgb(150, 0, 0, 0),
                       xTeks, yh, lebarTeks)
        End Using
        yh += If(callsignDiperkecil, 104, 114)
        If s.Judul1 <> "" Then
            Using fj As New Font("Georgia", 34, FontStyle.Bold Or FontStyle.Italic, GraphicsUnit.Pixel)
                TulisPas(g, s.Judul1, fj, emas,
                         New RectangleF(xTeks + 4, yh, lebarTeks, 44))
            End Using
            yh += 42
        End If
        If s.Judul2 <> "" Then
            Using fj2 As New Font("Georgia", 27, FontStyle.Italic, GraphicsUnit.Pixel)
                TulisPas(g, s.Judul2, fj2, emas,
                         New RectangleF(xTeks + 4, yh, lebarTeks, 36))
            End Using
            yh += 34
        End If

        ' Sub-judul & info operator di bawah callsign
        Using fi As New Font("Segoe UI", 22, FontStyle.Bold, GraphicsUnit.Pixel)
            If s.SubJudul <> "" Then
                TulisPas(g, s.SubJudul, fi, warnaJudul,
                         New RectangleF(xTeks + 6, yh, lebarTeks, 30))
                yh += 28
            End If
            ' Optional parts appear only when filled. OpCall alone gives "Op: X". With a name and
            ' a grid, the line becomes "Op: X (name)   ·   Grid: G".
            Dim infoOp As String = "Op: " & d.OpCall &
                If(d.OpNama <> "", " (" & d.OpNama & ")", "") &
                If(d.Grid <> "", "   ·   Grid: " & d.Grid, "")
            ' When earlier lines have pushed yh too low, the info line is skipped rather than
            ' spilling onto the panel's bottom frame.
            If yh + 26 <= rPanel.Bottom - 6 Then
                TulisPas(g, infoOp, fi, warnaJudul,
                         New RectangleF(xTeks + 6, yh, lebarTeks, 30))
            End If
        End Using

        ' --- 5. Bagian bawah: To Radio + callsign tujuan ---
        Dim yb As Integer = rPanel.Bottom + 26
        ' The lower block starts 26 px below the panel, at y = 388, and everything below is placed
        ' relative to yb.
        Using fto As New Font("Georgia", 32, FontStyle.Italic, GraphicsUnit.Pixel),
              brTo As New SolidBrush(Color.FromArgb(130, 88, 48))
            g.DrawString("To Radio", fto, brTo,
                         area.X + 60, yb + 30)
        End Using

        ' Callsign tujuan besar dengan bayangan timbul
        Dim fKe As New Font("Arial Black", 90, FontStyle.Bold, GraphicsUnit.Pixel)
        ' The addressee call starts at x = 274 and may be at most area.Width − 560 = 752 px wide.
        ' It therefore ends by x = 1026 and clears the stamp, whose ring begins near x = 1114.
        ' TeksTimbul shrinks the 90 px font in 4 px steps until the call fits.
        TeksTimbul(g, d.KeCall, fKe, tua, Color.FromArgb(200, 255, 255, 255),
                   area.X + 230, yb - 8, area.Width - 560)
        Dim lebarKe As Single = g.MeasureString(d.KeCall, fKe).Width
        lebarKe = Math.Min(lebarKe, area.Width - 560)
        fKe.Dispose()

        ' Nama peserta, miring, di bawah callsign
        If d.Nama <> "" Then
            Using fn As New Font("Georgia", 30, FontStyle.Italic, GraphicsUnit.Pixel)
                TulisPas(g, d.Nama, fn, Color.FromArgb(110, 72, 38),
                         New RectangleF(area.X + 240, yb + 100, area.Width - 600, 42))
            End Using
        End If

        ' Garis pembagi horizontal
        Using penGaris As New Pen(Color.FromArgb(150, 196, 150, 80), 2)
            ' The divider sits at y = 540 and runs from x = 104 to 1026. This is the same right
            ' limit as the callsign, so it stops short of the stamp.
            g.DrawLine(penGaris, area.X + 60, yb + 152, area.Right - 330, yb + 152)
        End Using

        ' The table occupies (100, 560) to (1300, 710), between the divider and the closing
        ' message.
        GambarTabelKayu(g, d, s, New Rectangle(area.X + 56, yb + 172, area.Width - 112, 150),
                        tua, emas)

        ' Pesan penutup
        Dim lebarPesan As Single = (area.Width - 112) - If(s.TampilQr, 200, 0)
        ' With the QR shown, 200 px are taken off the message width, so the message ends at x =
        ' 1100. This leaves room for the "SCAN VERIFY" label at 1116..1198 and the QR square at
        ' 1206..1322, both of which share the message's vertical band.
        Using fsis As New Font("Georgia", 38, FontStyle.Bold Or FontStyle.Italic, GraphicsUnit.Pixel)
            TulisPas(g, "Confirming our QSO.  " & d.Pesan, fsis, tua,
                     New RectangleF(area.X + 56, area.Bottom - 122, lebarPesan, 56))
        End Using

        ' --- 6. Cap stempel merah ---
        Dim pusatCap As New PointF(area.Right - 150, yb + 70)
        ' The stamp is centred at (1206, 458) with radius 92, to the right of the addressee call.
        Stempel(g, pusatCap, 92, Color.FromArgb(178, 40, 30))

        ' --- 7. Kaki: QR & keterangan ---
        If s.TampilQr Then
            ' QR di dalam bingkai tebal kartu
            Dim kaki As New RectangleF(area.Right - 34 - 116, area.Bottom - 20 - 116, 116, 116)
            ' The QR is a 116 px square inset 34 px from the card's right edge and 20 px from its
            ' bottom, inside the thick frame.
            GambarQr(g, kaki, IsiQr(d, s))
            ' Teks "scan verify" di sebelah kiri QR
            Using fScan As New Font("Segoe UI", 15, FontStyle.Bold, GraphicsUnit.Pixel)
                ' The label is right-aligned and vertically centred in an 82 px box ending 8 px
                ' left of the QR, so it hugs the code.
                Using sfScan As New StringFormat(), brScan As New SolidBrush(Color.FromArgb(150, 110, 70))
                    sfScan.Alignment = StringAlignment.Far
                    sfScan.LineAlignment = StringAlignment.Center
                    g.DrawString("SCAN" & Environment.NewLine & "VERIFY", fScan,
                                 brScan,
                                 New RectangleF(kaki.X - 90, kaki.Y, 82, kaki.Height), sfScan)
                End Using
            End Using
        End If
        Using fc As New Font("Segoe UI", 19, FontStyle.Regular, GraphicsUnit.Pixel),
              brCap As New SolidBrush(Color.FromArgb(150, 110, 70))
            Dim cap As String = "QSL Card dibuat dengan SYRENIX Logger · EVVOVEL"
            g.DrawString(cap, fc, brCap,
                         area.X + 58, area.Bottom - 50)
        End Using

        ' --- 8. Sekrup emas di keempat sudut ---
        For Each titikSekrup As PointF In {New PointF(22, 20), New PointF(LEBAR - 22, 20),
                                           New PointF(22, TINGGI - 20), New PointF(LEBAR - 22, TINGGI - 20)}
            ' Screws sit 22 px and 20 px in from the bitmap corners, in the wood margin outside
            ' the paper card.
            Sekrup(g, titikSekrup, 11)
        Next

    End Sub

    ' Bukit siluet: poligon dari dasar mengikuti garis sinus
    Private Function Bukit(r As Rectangle, tinggiB As Single, frek As Double,
                           fase As Double) As PointF()
        ' Returns a closed polygon: the bottom-left corner, a crest sampled every 8 px, then the
        ' bottom-right corner. The crest height oscillates between 0.1 and 1.0 of tinggiB, plus 6
        ' px, above the bottom. frek is in radians per pixel, so 0.011 gives a period of about 571
        ' px and 0.006 about 1047 px. For tinggiB = 38, the crest lies 9.8 to 44 px above the
        ' bottom.
        Dim titik As New List(Of PointF)
        titik.Add(New PointF(r.X, r.Bottom))
        For x As Integer = r.X To r.Right Step 8
            Dim y As Double = r.Bottom - tinggiB * (0.55 + 0.45 *
                              Math.Sin((x - r.X) * frek + fase)) - 6
            titik.Add(New PointF(x, CSng(y)))
        Next
        titik.Add(New PointF(r.Right, r.Bottom))
        Return titik.ToArray()
    End Function

    ' Menara komunikasi siluet: tower dengan halo cahaya di puncak
    Private Sub GambarMenara(g As Graphics, kaki As PointF,
                             tinggiM As Single, warna As Color)
        ' kaki is the base centre and tinggiM is the height to the top. The legs run from a 46 px
        ' wide base to a 10 px wide top 20 px below the peak, leaving that 20 px for the mast.
        Dim puncak As New PointF(kaki.X, kaki.Y - tinggiM)
        Dim w As Single = 46, bawahW As Single = 10
        Using pen As New Pen(warna, 4)
            Dim k1 As New PointF(kaki.X - w / 2, kaki.Y)
            Dim k2 As New PointF(kaki.X + w / 2, kaki.Y)
            Dim p1 As New PointF(puncak.X - bawahW / 2, puncak.Y + 20)
            Dim p2 As New PointF(puncak.X + bawahW / 2, puncak.Y + 20)
            ' dua kaki penyangga
            g.DrawLine(pen, k1, p1)
            g.DrawLine(pen, k2, p2)
            ' silang-menyilang (lattice)
            Using pn As New Pen(warna, 2)
                Dim seg As Integer = 9
                ' The legs are cut into 9 equal steps with Lerp. Each step gets both diagonals,
                ' forming an X, and a horizontal rung at its upper end, which together make the
                ' lattice.
                For i As Integer = 0 To seg - 1
                    Dim t1 As Single = CSng(i / seg), t2 As Single = CSng((i + 1) / seg)
                    Dim a1 As PointF = Lerp(k1, p1, t1), b1 As PointF = Lerp(k2, p2, t1)
                    Dim a2 As PointF = Lerp(k1, p1, t2), b2 As PointF = Lerp(k2, p2, t2)
                    g.DrawLine(pn, a1, b2)
                    g.DrawLine(pn, b1, a2)
                    g.DrawLine(pn, a2, b2)
                Next
            End Using
            ' tiang vertikal tengah
            g.DrawLine(pen, puncak.X, puncak.Y + 20, puncak.X, puncak.Y - 16)
            ' antena di puncak: batang mendatar + elemen tegak
            Using pt As New Pen(warna, 3.5F)
                g.DrawLine(pt, puncak.X - 90, puncak.Y - 4, puncak.X + 90, puncak.Y - 4)
                ' Six elements sit at offsets −80, −48, −16, 16, 48 and 80 px along a 180 px boom.
                ' Their half-heights, 30 − 3|b − 1|, come out as 27, 30, 27, 24, 21 and 18. The
                ' second element is therefore tallest, and the rest taper toward the right.
                For b As Integer = 0 To 5
                    Dim bx As Single = puncak.X - 80 + b * 32
                    Dim hb As Single = 30 - (Math.Abs(b - 1) * 3)
                    g.DrawLine(pt, bx, puncak.Y - 4 - hb, bx, puncak.Y - 4 + hb)
                Next
            End Using
        End Using
        ' ujung bercahaya merah di puncak
        Using br As New SolidBrush(Color.FromArgb(255, 255, 80, 60))
            g.FillEllipse(br, puncak.X - 5, puncak.Y - 24, 10, 10)
        End Using
        ' halo cahaya
        For h As Integer = 1 To 3
            Dim r As Single = 40 + h * 30
            Using pH As New Pen(Color.FromArgb(200 - h * 45, 255, 226, 150), 3)
                g.DrawArc(pH, puncak.X + 60 - r, puncak.Y - 4 - r, r * 2, r * 2, -40, 80)
                g.DrawArc(pH, puncak.X - 60 - r, puncak.Y - 4 - r, r * 2, r * 2, 140, 80)
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Linear interpolation: t = 0 returns a, t = 1 returns b, and 0.5 returns the midpoint.
    ''' </summary>
    Private Function Lerp(a As PointF, b As PointF, t As Single) As PointF
        Return New PointF(a.X + (b.X - a.X) * t, a.Y + (b.Y - a.Y) * t)
    End Function

    ''' <summary>
    ''' Menggambar teks dengan bayangan samar agar tampak timbul. Font otomatis
    ''' diperkecil bila teks melebihi lebar maks.
    ''' </summary>
    Private Sub TeksTimbul(g As Graphics, teks As String, f As Font, warna As Color,
                           warnaBayang As Color, x As Single, y As Single, maks As Single)
        ' The font shrinks by 4 px while the text is too wide and the size is above 20. The final
        ' size can therefore drop just below 20; a 90 px font stops at 18, and the text may still
        ' overflow if that is not enough. New fonts are built from f.Size in pixel units, so the
        ' caller's font must also be in pixels.
        If String.IsNullOrEmpty(teks) Then Exit Sub
        Dim ft As Font = f
        Dim ukuran As Single = f.Size
        While g.MeasureString(teks, ft).Width > maks AndAlso ukuran > 20
            ukuran -= 4
            If ft IsNot f Then ft.Dispose()        ' jangan buang font milik pemanggil
            ft = New Font(f.FontFamily, ukuran, f.Style, GraphicsUnit.Pixel)
        End While
        ' Bayangan
        Using b As New SolidBrush(warnaBayang)
            ' The shadow is drawn first, offset 4 px right and 5 px down. The fill then covers it,
            ' so only the lower-right edge shows.
            g.DrawString(teks, ft, b, x + 4, y + 5)
        End Using
        ' Isi
        Using b As New SolidBrush(warna)
            g.DrawString(teks, ft, b, x, y)
        End Using
        If ft IsNot f Then ft.Dispose()
    End Sub

#End Region

#Region " Latar belakang buatan sendiri (file qsl_latar.jpg/png/jpeg) "

    Public Function PathLatar() As String
        ' File latar buatan pengguna yang menggantikan latar bawaan:
        '   qsl_latar.jpg
        '   qsl_latar.png
        '   qsl_latar.jpeg
        ' Yang pertama ditemukan (urut jpg, png, jpeg) dipakai.
        ' Jika tidak ada, kembalikan "" -> GambarBawaan dipakai sebagai gantinya.
        For Each nama As String In {"qsl_latar.jpg", "qsl_latar.png", "qsl_latar.jpeg"}
            ' Only the executable's own folder is checked, unlike the left-logo search, which
            ' climbs parent folders.
            Dim f As String = Path.Combine(Application.StartupPath, nama)
            If File.Exists(f) Then Return f
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Memuat latar buatan pengguna (qsl_latar.jpg/png/jpeg) ke memori (di-cache),
    ''' atau mengembalikan Nothing jika tidak ada.
    ''' </summary>
    Private Function AmbilLatar() As Image
        Dim lokasi As String = PathLatar()
        ' The background is reloaded only when the found path differs from the cached one. A file
        ' replaced under the same name is not noticed until ResetLatar clears the path.
        If lokasi <> latarCachePath Then
            latarCachePath = lokasi
            latarCache = Nothing
            If lokasi <> "" Then
                Try
                    ' The image is copied into a new Bitmap so the file is released. A file that
                    ' fails to load leaves Nothing cached for that path, so it is not retried on
                    ' each render and the built-in layout is used.
                    Using tmp As Image = Image.FromFile(lokasi)
                        latarCache = New Bitmap(tmp)
                    End Using
                Catch
                    latarCache = Nothing
                End Try
            End If
        End If
        Return latarCache
    End Function

    ''' <summary>
    ''' Hapus cache latar dan logo kanan agar berkasnya dibaca ulang dari
    ''' disk pada render berikutnya.
    ''' </summary>
    Public Sub ResetLatar()
        ' Clearing the paths forces AmbilLatar and AmbilLogoKanan to re-read any files that exist.
        ' The left logo and the wood texture stay cached.
        latarCachePath = Nothing
        latarCache = Nothing
        logoKananPath = Nothing
        logoKananCache = Nothing
    End Sub

    ''' <summary>
    ''' Kartu QSL di atas gambar latar buatan pengguna. Latar diskalakan menutupi
    ''' seluruh kartu (aspek tetap); header opsional dan panel laporan (callsign
    ''' tujuan, tabel, QR, pesan) ditumpangkan di atasnya.
    ''' </summary>
    Private Sub GambarDenganLatar(g As Graphics, d As DataQsl, latar As Image, s As SetelanQsl)
        ' Latar: cover penuh, di tengah, aspek tetap
        Dim skala As Single = Math.Max(CSng(LEBAR) / latar.Width, CSng(TINGGI) / latar.Height)
        ' Cover scaling takes the larger ratio, so the image fills both dimensions and the
        ' overflow is cropped evenly. A 1920×1080 image gives max(0.729, 0.833) = 0.833 and is
        ' drawn at 1600×900 with x = −100.
        Dim lw As Single = latar.Width * skala, lh As Single = latar.Height * skala
        g.DrawImage(latar, (LEBAR - lw) / 2.0F, (TINGGI - lh) / 2.0F, lw, lh)

        Dim tua As Color = WarnaTua
        ' Header lines stack downward from y = 30, between the logos. Each TeksGaris call returns
        ' the drawn bounds, and the next line starts at that bottom plus a gap: 16 px after the
        ' logo text and callsign, 8 px after the titles.
        If s.TulisHeader Then
            ' Header bergaris tepi: dibatasi logo kiri (bila ada) dan logo kanan (bila ada)
            Dim xKiri As Single = 40
            Dim logoKiri As Image = AmbilLogoQsl()
            If logoKiri IsNot Nothing Then
                ' The left logo is fitted to 150×190 at (34, 28). Text then starts 22 px to its
                ' right, or at x = 40 when there is no logo.
                Dim k As Single = Math.Min(150.0F / logoKiri.Width, 190.0F / logoKiri.Height)
                g.DrawImage(logoKiri, 34, 28, logoKiri.Width * k, logoKiri.Height * k)
                xKiri = 34 + logoKiri.Width * k + 22
            End If
            Dim logoKanan As Image = AmbilLogoKanan()
            Dim xKanan As Single = 1360
            If logoKanan IsNot Nothing Then
                ' The right logo is fitted to 260×230 with its right edge at 1366. The text limit
                ' moves to 20 px left of it, or stays at x = 1360 when there is no logo.
                Dim k As Single = Math.Min(260.0F / logoKanan.Width, 230.0F / logoKanan.Height)
                Dim lk As Single = logoKanan.Width * k
                g.DrawImage(logoKanan, 1366 - lk, 28, lk, logoKanan.Height * k)
                xKanan = 1366 - lk - 20      ' 20px jeda di kiri logo kanan
            End If
            Dim lebarMaks As Single = xKanan - xKiri
            Dim baris As Single = 30
            ' baris logo teks (Logo1 · Logo2)
            Dim teksLogo As String = String.Join("  ·  ",
                New String() {s.Logo1, s.Logo2}.Where(Function(t) t <> "").Select(Function(t) t.ToUpper()))
            If teksLogo <> "" Then baris = TeksGaris(g, teksLogo, "Segoe UI", FontStyle.Bold, 30, xKiri, baris, Color.FromArgb(206, 22, 32), Color.White, 6, lebarMaks).Bottom + 16
            baris = TeksGaris(g, d.StasiunCall, "Arial Black", FontStyle.Bold, 96, xKiri, baris, Color.FromArgb(252, 244, 226), tua, 10, lebarMaks).Bottom + 16
            If s.Judul1 <> "" Then baris = TeksGaris(g, s.Judul1, "Georgia", FontStyle.Bold Or FontStyle.Italic, 44, xKiri, baris, Color.FromArgb(232, 184, 72), tua, 7, lebarMaks).Bottom + 8
            If s.Judul2 <> "" Then baris = TeksGaris(g, s.Judul2, "Georgia", FontStyle.Bold Or FontStyle.Italic, 34, xKiri, baris, Color.FromArgb(232, 184, 72), tua, 6, lebarMaks).Bottom + 8
            ' SubJudul is the last header line, so its returned bounds are not needed.
            If s.SubJudul <> "" Then TeksGaris(g, s.SubJudul, "Segoe UI", FontStyle.Bold, 26, xKiri, baris, Color.White, tua, 5, lebarMaks)
        End If

        ' ---- Panel laporan QSL di bagian bawah ----
        Dim kartu As New Rectangle(40, 500, 1320, 360)
        ' The report panel runs from (40, 500) to (1360, 860). It is mostly opaque cream so the
        ' data stays readable over any photo.
        Using br As New SolidBrush(Color.FromArgb(225, 255, 252, 245))
            Using p As GraphicsPath = KotakBulat(kartu, 22)
                g.FillPath(br, p)
                Using pen As New Pen(tua, 3)
                    g.DrawPath(pen, p)
                End Using
            End Using
        End Using

        ' Callsign tujuan
        Using fsm As New Font("Segoe UI", 30, FontStyle.Regular, GraphicsUnit.Pixel),
              brSm As New SolidBrush(Color.FromArgb(110, 75, 40))
            ' The station call and intro text sit at (70, 526), above the 70 px addressee call at
            ' (64, 562). The addressee call is drawn at full size without shrinking.
            g.DrawString(d.StasiunCall & "  confirming QSO with",
                         fsm, brSm, kartu.X + 30, kartu.Y + 26)
        End Using
        Using fke As New Font("Arial Black", 70, FontStyle.Bold, GraphicsUnit.Pixel), brKe As New SolidBrush(tua)
            g.DrawString(d.KeCall, fke, brKe, kartu.X + 24, kartu.Y + 62)
            If d.Nama <> "" Then
                Using fn As New Font("Segoe UI", 28, FontStyle.Italic, GraphicsUnit.Pixel)
                    ' The name starts 16 px after the measured end of the call: the call is drawn
                    ' at X + 24 and the name at X + 40 plus the call's width. TulisPas shrinks the
                    ' name to fit the remaining width, up to 30 px from the panel's right edge.
                    Dim lb As Single = kartu.X + 40 +
                        g.MeasureString(d.KeCall, fke).Width
                    TulisPas(g, d.Nama, fn, Color.FromArgb(110, 75, 40),
                             New RectangleF(lb, kartu.Y + 92, kartu.Right - lb - 30, 40))
                End Using
            End If
        End Using

        ' Tabel data band, freq, dst + RST
        Dim lbTab As Integer = (kartu.Width - 60) - If(s.TampilQr, 170, 0)
        ' The table is 1260 px wide, or 1090 px with the QR, which leaves a 20 px gap before the
        ' 150 px QR square at x = 1180. Both start at y = 660.
        GambarTabel(g, d, s, New Rectangle(kartu.X + 30, kartu.Y + 160, lbTab, 150), tua)
        If s.TampilQr Then GambarQr(g, New RectangleF(kartu.Right - 30 - 150, kartu.Y + 160, 150, 150), IsiQr(d, s))

        ' Pesan penutup + info operator
        Using fpes As New Font("Segoe UI", 22, FontStyle.Bold, GraphicsUnit.Pixel)
            ' The message, operator and grid are joined into one line, fitted to the panel width
            ' at y = 814.
            Dim teksP As String = d.Pesan & "   ·   Op: " & d.OpCall &
                If(d.OpNama <> "", " (" & d.OpNama & ")", "") &
                If(d.Grid <> "", "   ·   Grid: " & d.Grid, "")
            TulisPas(g, teksP, fpes, tua,
                     New RectangleF(kartu.X + 30, kartu.Bottom - 46, kartu.Width - 60, 32))
        End Using

    End Sub

    ''' <summary>
    ''' Judul, isi, dan bobot lebar kolom tabel, dipakai bersama oleh
    ''' GambarTabelKayu dan GambarTabel. Remarks memakai RemarksBawaan
    ''' bila Remarks kosong.
    ''' </summary>
    Private Sub IsiKolom(d As DataQsl, s As SetelanQsl,
                         ByRef judul() As String, ByRef isi() As String,
                         ByRef bobot() As Single)
        ' The three arrays are parallel by index, so adding or removing a column must change all
        ' three. GambarTabel and GambarTabelKayu loop over judul.Length and index isi and bobot
        ' the same way.
        judul = {"DATE (UTC)", "TIME (UTC)", "BAND", "FREQ (MHz)", "MODE", "UR RST", "REMARKS"}
        ' VB's <> "" treats Nothing as empty, so a missing remark also falls back to
        ' RemarksBawaan.
        isi = {d.Tanggal, d.Jam, d.Band, d.Freq, d.Mode, d.Rst,
               If(d.Remarks <> "", d.Remarks, s.RemarksBawaan)}
        ' The weights sum to 7.0, and each column gets width × weight ÷ 7. On the 1200 px table,
        ' DATE is about 231 px wide and BAND about 129 px.
        bobot = {1.35F, 0.95F, 0.75F, 1.05F, 0.8F, 0.8F, 1.3F}
    End Sub

    ''' <summary>Isi QR: tautan Setelan bila diisi, bila kosong ringkasan data QSO.</summary>
    Public Function IsiQr(d As DataQsl, s As SetelanQsl) As String
        ' Tautan dari Setelan: {CALL} diganti callsign tujuan, atau callsign
        ' ditambahkan sebagai parameter "call".
        Dim link As String = If(s.LinkQr, "").Trim()
        ' If(s.LinkQr, "") turns Nothing into "" before Trim, so a missing link takes the summary
        ' branch.
        If link <> "" Then
            ' Every {CALL} occurrence is replaced with the URL-escaped addressee call. Without the
            ' placeholder, the call is appended as a query parameter, using & when the link
            ' already contains ? and ? otherwise.
            If link.Contains("{CALL}") Then
                Return link.Replace("{CALL}", Uri.EscapeDataString(d.KeCall))
            End If
            Return link &
                   (If(link.Contains("?"), "&", "?")) &
                   "call=" & Uri.EscapeDataString(d.KeCall)
        End If
        ' With no link, the QR carries a plain-text summary: the calls, date and time with UTC,
        ' band, frequency (MHz is added only when a frequency is present), mode and RST. The parts
        ' are separated by " | ", and a fixed program tag ends the text.
        Return "QSL " & d.StasiunCall & " > " & d.KeCall & " | " & d.Tanggal & " " & d.Jam &
               " UTC | " & d.Band & " " & d.Freq & If(d.Freq <> "", " MHz", "") & " " & d.Mode &
               " | RST " & d.Rst & " | SYRENIX Logger"
    End Function

#End Region

    ''' <summary>Gambar kode QR dari teks di dalam kotak putih.</summary>
    Private Sub GambarQr(g As Graphics, kotak As RectangleF, teks As String)
        ' Buat's result is indexed (row, column) and treated as square, with its size taken from
        ' the first dimension. A Nothing result draws nothing at all, not even the white box.
        Dim pola As Boolean(,) = QrKode.Buat(teks)
        If pola Is Nothing Then Exit Sub
        g.FillRectangle(Brushes.White, kotak)
        Using pen As New Pen(Color.FromArgb(160, WarnaTua), 2)
            g.DrawRectangle(pen, kotak.X, kotak.Y, kotak.Width, kotak.Height)
        End Using
        ' Cells fill the box minus a 10 px margin on each side. A 150 px box with a 25-module grid
        ' gives 130 ÷ 25 = 5.2 px cells, and the 116 px box gives 3.84 px. Only the width is used,
        ' so the box must be square.
        Dim n As Integer = pola.GetLength(0)
        ' Margin 10px; sel diperbesar 0.4px agar tidak muncul garis putih antar sel
        ' pada ukuran sel pecahan. SmoothingMode dimatikan agar tepi tajam.
        Dim sel As Single = (kotak.Width - 20.0F) / n
        Dim modeAntialias As SmoothingMode = g.SmoothingMode
        g.SmoothingMode = SmoothingMode.None
        For y As Integer = 0 To n - 1
            For x As Integer = 0 To n - 1
                If pola(y, x) Then
                    g.FillRectangle(Brushes.Black, kotak.X + 10 + x * sel,
                                    kotak.Y + 10 + y * sel, sel + 0.4F, sel + 0.4F)
                End If
            Next
        Next
        ' The caller's smoothing mode is restored so the rest of the card stays anti-aliased.
        g.SmoothingMode = modeAntialias
    End Sub

#Region " Logo kanan (qsl_logo.png) "

    Public Function PathLogoKanan() As String
        ' File logo kanan "qsl_logo.png" di folder program; "" bila tidak ada.
        Dim f As String = Path.Combine(Application.StartupPath, "qsl_logo.png")
        If File.Exists(f) Then Return f
        Return ""
    End Function

    ''' <summary>
    ''' Uses the same path-keyed caching as AmbilLatar and reloads only when the path changes. A
    ''' failed load is swallowed, leaving Nothing cached, so the layouts draw without a right logo.
    ''' </summary>
    Private Function AmbilLogoKanan() As Image
        ' Muat logo kanan (di-cache per lokasi file)
        Dim lokasi As String = PathLogoKanan()
        If lokasi <> logoKananPath Then
            logoKananPath = lokasi
            logoKananCache = Nothing
            If lokasi <> "" Then
                Try
                    Using tmp As Image = Image.FromFile(lokasi)
                        logoKananCache = New Bitmap(tmp)
                    End Using
                Catch
                End Try
            End If
        End If
        Return logoKananCache
    End Function

    ''' <summary>
    ''' Draws text as an outlined GraphicsPath. Empty text returns a zero-size rectangle at (x, y),
    ''' so callers stacking lines simply continue from y.
    ''' </summary>
    Private Function TeksGaris(g As Graphics, teks As String, namaFont As String,
                               gaya As FontStyle, ukuran As Single, x As Single, y As Single,
                               isi As Color, garis As Color, tebal As Single,
                               maks As Single) As RectangleF
        ' Gambar teks bergaris tepi, diperkecil bila melebihi lebar maks; kembalikan batas teks
        If String.IsNullOrEmpty(teks) Then Return New RectangleF(x, y, 0, 0)
        Dim famili As FontFamily
        ' An unknown font name makes the FontFamily constructor throw, so the generic sans-serif
        ' family is used instead.
        Try
            famili = New FontFamily(namaFont)
        Catch
            famili = New FontFamily(GenericFontFamilies.SansSerif)
        End Try
        ' If the family lacks the requested style, Bold is used when available, otherwise Regular.
        If Not famili.IsStyleAvailable(gaya) Then
            gaya = If(famili.IsStyleAvailable(FontStyle.Bold), FontStyle.Bold, FontStyle.Regular)
        End If
        Using jalurTeks As New GraphicsPath()
            ' ukuran is the em size in path units, which are pixels here. The path is built at the
            ' origin and measured before it is placed.
            jalurTeks.AddString(teks, famili, CInt(gaya), ukuran, New PointF(0, 0), StringFormat.GenericTypographic)
            famili.Dispose()
            Dim b As RectangleF = jalurTeks.GetBounds()
            ' The text only shrinks, never enlarges. Bounds 1500 px wide with maks 1200 give k =
            ' 0.8, and the outline pen width scales with it, so 10 becomes 8.
            Dim k As Single = If(b.Width > maks, maks / b.Width, 1.0F)
            Using mat As New Matrix()
                ' Matrix operations prepend by default, so points are scaled by k first and then
                ' translated. The bounds' top-left corner (b.X, b.Y) therefore lands exactly at
                ' (x, y).
                mat.Translate(x - b.X * k, y - b.Y * k)
                mat.Scale(k, k)
                jalurTeks.Transform(mat)
            End Using
            Using pn As New Pen(garis, tebal * k)
                pn.LineJoin = LineJoin.Round
                ' The stroke is drawn first and the fill second. The fill covers the inner half of
                ' the outline, so only the outer half shows as a border.
                g.DrawPath(pn, jalurTeks)
            End Using
            Using br As New SolidBrush(isi)
                g.FillPath(br, jalurTeks)
            End Using
            ' Returns the placed path's bounds, which exclude the outer half of the stroke;
            ' callers add their own gap below.
            Return jalurTeks.GetBounds()
        End Using
    End Function

    Private Sub GambarTabel(g As Graphics, d As DataQsl, s As SetelanQsl, r As Rectangle, tua As Color)
        ' Tabel polos untuk kartu berlatar: baris judul gelap, baris isi putih.
        Dim judul As String() = Nothing, isi As String() = Nothing,
            bobot As Single() = Nothing
        ' Column texts and weights come from the same IsiKolom data as the wood table, and total
        ' is the weight sum, 7.0.
        IsiKolom(d, s, judul, isi, bobot)
        Dim total As Single = 0
        For Each bb As Single In bobot : total += bb : Next

        ' Ukuran font mengikuti tinggi baris judul/isi
        Dim tinggiJudul As Integer = CInt(r.Height * 0.38)

        ' Latar judul: gelap
        Using br As New SolidBrush(tua)
            ' The header height is 38% of the table height. With the 150 px table, that is
            ' CInt(57) = 57 px, and the body row gets the remaining 93 px.
            g.FillRectangle(br, r.X, r.Y, r.Width, tinggiJudul)
        End Using
        ' Latar isi: putih agar terbaca
        Using br As New SolidBrush(Color.White)
            g.FillRectangle(br, r.X, r.Y + tinggiJudul, r.Width, r.Height - tinggiJudul)
        End Using

        ' Judul, isi, dan garis pemisah kolom
        Using sfJ As New StringFormat(), fj As New Font("Segoe UI", CSng(tinggiJudul * 0.42), FontStyle.Bold, GraphicsUnit.Pixel),
              fi As New Font("Consolas", CSng((r.Height - tinggiJudul) * 0.5), FontStyle.Bold, GraphicsUnit.Pixel),
              pn As New Pen(Color.FromArgb(200, 170, 130), 2)
            ' Font sizes follow the rows: the header font is 57 × 0.42 ≈ 23.9 px, and the body
            ' font is 93 × 0.5 = 46.5 px Consolas, which TulisPasTengah shrinks per cell as
            ' needed.
            sfJ.Alignment = StringAlignment.Center : sfJ.LineAlignment = StringAlignment.Center
            Dim xk As Single = r.X
            For i As Integer = 0 To judul.Length - 1
                ' Each column's width is r.Width × bobot ÷ total, and cell text is inset 4 px on
                ' each side.
                Dim lbk As Single = r.Width * bobot(i) / total
                g.DrawString(judul(i), fj, Brushes.White,
                             New RectangleF(xk, r.Y, lbk, tinggiJudul), sfJ)
                TulisPasTengah(g, isi(i), fi, tua,
                               New RectangleF(xk + 4, r.Y + tinggiJudul, lbk - 8, r.Height - tinggiJudul))
                ' A separator is drawn at each column's left edge except the first, so separators
                ' fall only between columns. They are inset from the header and the bottom.
                If i > 0 Then g.DrawLine(pn, xk, r.Y + tinggiJudul + 8, xk, r.Bottom - 8)
                xk += lbk
            Next
        End Using
        ' bingkai tabel
        Using pen As New Pen(tua, 3)
            g.DrawRectangle(pen, r)
        End Using
    End Sub

    Private Sub GambarTabelKayu(g As Graphics, d As DataQsl, s As SetelanQsl, r As Rectangle,
                                tua As Color, emas As Color)
        ' Tabel kartu bawaan: baris judul bertekstur kayu, baris isi krem, sudut membulat.
        Dim judul As String() = Nothing, isi As String() = Nothing,
            bobot As Single() = Nothing
        IsiKolom(d, s, judul, isi, bobot)
        Dim total As Single = 0
        For Each bb As Single In bobot : total += bb : Next

        ' The header here is a fixed 52 px, unlike GambarTabel's proportional one.
        Dim tinggiJudul As Integer = 52
        Using p As GraphicsPath = KotakBulat(r, 12)
            Dim oldClip As Region = g.Clip
            ' Fills are clipped to the rounded outline, so the wood header and cream body take on
            ' the rounded corners. The old clip is restored before the gold line, text and frame
            ' so those are not cut.
            g.SetClip(p)
            ' Latar judul: kayu + overlay gelap
            Using kayu As New TextureBrush(GambarKayu())
                g.FillRectangle(kayu, r.X, r.Y, r.Width, tinggiJudul)
            End Using
            Using br As New SolidBrush(Color.FromArgb(110, 40, 20, 5))
                g.FillRectangle(br, r.X, r.Y, r.Width, tinggiJudul)
            End Using
            ' Latar isi: krem
            Using br As New SolidBrush(Color.FromArgb(255, 255, 252, 244))
                g.FillRectangle(br, r.X, r.Y + tinggiJudul, r.Width, r.Height - tinggiJudul)
            End Using
            g.Clip = oldClip
            ' Garis emas di bawah judul
            Using pen As New Pen(emas, 3)
                g.DrawLine(pen, r.X, r.Y + tinggiJudul, r.Right, r.Y + tinggiJudul)
            End Using

            Dim sfJ As New StringFormat()
            sfJ.Alignment = StringAlignment.Center
            sfJ.LineAlignment = StringAlignment.Center
            Dim xk As Single = r.X
            Using fj As New Font("Segoe UI", 19, FontStyle.Bold, GraphicsUnit.Pixel),
                  fi As New Font("Consolas", 38, FontStyle.Bold, GraphicsUnit.Pixel),
                  pn As New Pen(Color.FromArgb(200, 170, 130), 2),
                  brJ As New SolidBrush(Color.FromArgb(255, 246, 214, 140))
                For i As Integer = 0 To judul.Length - 1
                    ' Uses the same weight-based column widths and between-column separators as
                    ' GambarTabel. Body text starts at 38 px Consolas and shrinks per cell.
                    Dim lbk As Single = r.Width * bobot(i) / total
                    g.DrawString(judul(i), fj, brJ,
                                 New RectangleF(xk, r.Y, lbk, tinggiJudul), sfJ)
                    TulisPasTengah(g, isi(i), fi, tua,
                                   New RectangleF(xk + 4, r.Y + tinggiJudul, lbk - 8, r.Height - tinggiJudul))
                    If i > 0 Then g.DrawLine(pn, xk, r.Y + tinggiJudul + 10, xk, r.Bottom - 10)
                    xk += lbk
                Next
            End Using
            ' bingkai tabel
            Using pen As New Pen(tua, 3)
                g.DrawPath(pen, p)
            End Using
        End Using
    End Sub

#End Region

    Private Sub TulisDenganBayangan(g As Graphics, teks As String, f As Font,
                                    warna As Color, x As Single, y As Single)
        ' Bayangan
        Using b As New SolidBrush(Color.FromArgb(110, 0, 0, 0))
            g.DrawString(teks, f, b, x + 4, y + 4)
        End Using
        ' Isi
        Using b As New SolidBrush(warna)
            g.DrawString(teks, f, b, x, y)
        End Using
    End Sub

    ' Font dikecilkan perlahan bila teks lebih lebar dari batas (lebar kolom)
    Private Sub TulisPas(g As Graphics, teks As String, f As Font, warna As Color, r As RectangleF)
        ' The font shrinks by 2 px while the text is too wide and the size is above 10 px. The
        ' text is then drawn left-aligned at r.X and vertically centred using the font's line
        ' height. Only width is checked, and text still too wide at the floor size runs past r.
        If String.IsNullOrEmpty(teks) Then Exit Sub
        Dim ukuran As Single = f.Size
        Dim ft As Font = f
        While g.MeasureString(teks, ft).Width > r.Width AndAlso ukuran > 10
            ukuran -= 2
            If ft IsNot f Then ft.Dispose()        ' jangan buang font milik pemanggil
            ft = New Font(f.FontFamily, ukuran, f.Style, GraphicsUnit.Pixel)
        End While
        Using b As New SolidBrush(warna)
            g.DrawString(teks, ft, b, r.X, r.Y + (r.Height - ft.GetHeight(g)) / 2)
        End Using
        If ft IsNot f Then ft.Dispose()
    End Sub

    ' Rata tengah: font dikecilkan perlahan bila terlalu lebar; tanpa bayangan
    Private Sub TulisPasTengah(g As Graphics, teks As String, f As Font,
                               warna As Color, r As RectangleF)
        ' Shrinks the font the same way as TulisPas, but draws the text centred inside r using a
        ' layout rectangle. Text still too wide at the floor size therefore wraps or is cut within
        ' the cell instead of spilling into the next column.
        If String.IsNullOrEmpty(teks) Then Exit Sub
        Dim ukuran As Single = f.Size
        Dim ft As Font = f
        While g.MeasureString(teks, ft).Width > r.Width AndAlso ukuran > 10
            ukuran -= 2
            If ft IsNot f Then ft.Dispose()
            ft = New Font(f.FontFamily, ukuran, f.Style, GraphicsUnit.Pixel)
        End While
        Using br As New SolidBrush(warna)
            Dim lurus As New StringFormat
            lurus.Alignment = StringAlignment.Center : lurus.LineAlignment = StringAlignment.Center
            g.DrawString(teks, ft, br, r, lurus)
        End Using
        If ft IsNot f Then ft.Dispose()
    End Sub

#Region " Stempel & sekrup "

    Private Sub Stempel(g As Graphics, pusat As PointF, r As Single, warna As Color)
        ' The full graphics state is saved, so the translation and the −14° tilt apply only to the
        ' stamp and are undone at the end.
        Dim simpan As GraphicsState = g.Save()
        g.TranslateTransform(pusat.X, pusat.Y)
        g.RotateTransform(-14)
        ' Lingkaran luar tebal & dalam
        Dim c As Color = Color.FromArgb(200, warna)
        Using pen As New Pen(c, 5)
            g.DrawEllipse(pen, -r, -r, r * 2, r * 2)
        End Using
        Using pen2 As New Pen(c, 2)
            ' The inner ring sits 12 px inside the outer one, and the circular text runs in the
            ' band between them.
            g.DrawEllipse(pen2, -r + 12, -r + 12, (r - 12) * 2, (r - 12) * 2)
        End Using
        ' Teks melingkar
        Dim teks As String = "★ CONFIRMED ★ TNX QSO 73 "
        Using f As New Font("Arial", 17, FontStyle.Bold, GraphicsUnit.Pixel),
              br As New SolidBrush(c)
            ' The 25-character text is spread over 360°, giving 14.4° per character. The trailing
            ' space keeps a gap where the text ends and begins again.
            Dim sudut As Single = 360.0F / teks.Length
            For i As Integer = 0 To teks.Length - 1
                ' Each character is rotated from the stamp's base orientation, and the state is
                ' restored afterward, so rotations do not accumulate. The character is drawn
                ' centred at the top, 1 px inside the outer ring, and the rotation carries it
                ' around the circle.
                Dim sim As GraphicsState = g.Save()
                g.RotateTransform(i * sudut)
                Dim w As SizeF = g.MeasureString(teks(i).ToString(), f)
                g.DrawString(teks(i).ToString(), f, br, -w.Width / 2, -r + 1)
                g.Restore(sim)
            Next
        End Using
        ' Teks tengah: QSL
        Using f As New Font("Georgia", 44, FontStyle.Bold Or FontStyle.Italic, GraphicsUnit.Pixel),
              br As New SolidBrush(c), sf As New StringFormat()
            sf.Alignment = StringAlignment.Center : sf.LineAlignment = StringAlignment.Center
            g.DrawString("QSL", f, br, New RectangleF(-r, -r, r * 2, r * 2), sf)
        End Using
        g.Restore(simpan)
    End Sub

    Private Sub Sekrup(g As Graphics, p As PointF, r As Single)
        ' Lingkaran emas bergradien dengan garis alur gelap
        Using lingkar As New GraphicsPath()
            lingkar.AddEllipse(p.X - r, p.Y - r, r * 2, r * 2)
            Using br As New PathGradientBrush(lingkar)
                ' Offsetting the gradient centre up-left by 0.35 of the radius gives a highlight
                ' as if lit from the upper left. The dark outline and diagonal slot are then drawn
                ' over it.
                br.CenterPoint = New PointF(p.X - r * 0.35F, p.Y - r * 0.35F)
                br.CenterColor = Color.FromArgb(255, 250, 226, 150)
                br.SurroundColors = {Color.FromArgb(255, 140, 96, 30)}
                g.FillPath(br, lingkar)
            End Using
        End Using
        Using pn As New Pen(Color.FromArgb(200, 80, 50, 15), 2.2F)
            g.DrawEllipse(pn, p.X - r, p.Y - r, r * 2, r * 2)
            g.DrawLine(pn, p.X - r * 0.6F, p.Y + r * 0.35F, p.X + r * 0.6F, p.Y - r * 0.35F)
        End Using
    End Sub

#End Region

    ''' <summary>
    ''' Adds four corner arcs clockwise from the top-left, which the path joins with straight edges.
    ''' rad must be at most half the shorter side, or the arcs overlap. A radius-18 card uses 36 px
    ''' arc squares. The caller owns and disposes the returned path.
    ''' </summary>
    Private Function KotakBulat(r As Rectangle, rad As Integer) As GraphicsPath
        Dim p As New GraphicsPath()
        Dim d As Integer = rad * 2
        p.AddArc(r.X, r.Y, d, d, 180, 90)
        p.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        p.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        p.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        p.CloseFigure()
        Return p
    End Function

#Region " Nama file & simpan JPG "

    Public Function NamaFile(d As DataQsl) As String
        ' The call is uppercased with every non-alphanumeric character turned into "_", so "/P"
        ' becomes "_P". Date and time are reduced to digits. The same call, date and time always
        ' give the same name, and TulisHalamanWeb writes this name into data.js for the page to
        ' link.
        Dim c As String = Regex.Replace(d.KeCall.ToUpper(), "[^A-Z0-9]", "_")
        Dim tgl As String = Regex.Replace(d.Tanggal, "[^0-9]", "")
        Dim jam As String = Regex.Replace(d.Jam, "[^0-9]", "")
        Return c & "_" & tgl & "_" & jam & ".jpg"
    End Function

    Public Sub SimpanJpg(bmp As Bitmap, file As String)
        Dim encJpg As Imaging.ImageCodecInfo = Nothing
        ' Looks for the JPEG encoder by MIME type. Without one, the default Save is used at
        ' default quality; otherwise the image is saved at quality 90.
        For Each c As Imaging.ImageCodecInfo In Imaging.ImageCodecInfo.GetImageEncoders()
            If c.MimeType = "image/jpeg" Then encJpg = c
        Next
        If encJpg Is Nothing Then
            bmp.Save(file, Imaging.ImageFormat.Jpeg)
            Exit Sub
        End If
        Using p As New Imaging.EncoderParameters(1)
            p.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.Quality, 90L)
            bmp.Save(file, encJpg, p)
        End Using
    End Sub

#End Region

#Region " Halaman web statis (data.js + index.html) "

    ''' <summary>Literal string JavaScript (diapit tanda kutip).</summary>
    Private Function Js(s As String) As String
        ' Builds a double-quoted JavaScript string literal, treating Nothing as empty. Quotes and
        ' backslashes are escaped, and control characters such as newlines become spaces, so the
        ' literal stays on one line.
        Dim sb As New StringBuilder("""")
        For Each c As Char In If(s, "")
            Select Case c
                Case """"c : sb.Append("\""")
                Case "\"c : sb.Append("\\")
                Case "<"c : sb.Append("<")
                Case ">"c : sb.Append(">")
                Case Else : If Char.IsControl(c) Then sb.Append(" ") Else sb.Append(c)
            End Select
        Next
        sb.Append("""")
        Return sb.ToString()
    End Function

    ''' <summary>Isi folder dengan data.js dan index.html halaman unduh QSL.</summary>
    Public Sub TulisHalamanWeb(folder As String, stasiun As String, kegiatan As String,
                               kartu As List(Of DataQsl))

        ' --- data.js: data kartu untuk halaman HTML ---
        Dim isiJs As New StringBuilder()
        ' data.js assigns one global object, window.QSL_DATA, which index.html reads after loading
        ' the script. Each card becomes one object with call, date, time, band, mode and the
        ' NamaFile name. The JPGs must be saved under those names in the same folder for the
        ' page's links to work.
        isiJs.AppendLine("// Dibuat otomatis oleh SYRENIX Logger - jangan diubah manual")
        isiJs.AppendLine("window.QSL_DATA = {")
        isiJs.AppendLine("  ""event"": " & Js(kegiatan) & ",")
        isiJs.AppendLine("  ""station"": " & Js(stasiun) & ",")
        isiJs.AppendLine("  ""cards"": [")
        For i As Integer = 0 To kartu.Count - 1
            Dim dd As DataQsl = kartu(i)
            isiJs.Append("    {""call"": " & Js(dd.KeCall) & ", ""date"": " & Js(dd.Tanggal) &
                      ", ""time"": " & Js(dd.Jam) & ", ""band"": " & Js(dd.Band) &
                      ", ""mode"": " & Js(dd.Mode) & ", ""file"": " & Js(NamaFile(dd)) & "}")
            ' A comma follows every entry except the last, which keeps the array valid. An empty
            ' card list gives an empty array.
            isiJs.AppendLine(If(i < kartu.Count - 1, ",", ""))
        Next
        isiJs.AppendLine("  ]")
        isiJs.AppendLine("};")
        ' UTF8Encoding(False) writes the file without a byte-order mark.
        File.WriteAllText(Path.Combine(folder, "data.js"), isiJs.ToString(), New UTF8Encoding(False))

        ' index.html is the same fixed text every time; only data.js changes between exports.
        File.WriteAllText(Path.Combine(folder, "index.html"), HalamanHtml(), New UTF8Encoding(False))
    End Sub

    ''' <summary>
    ''' Builds the fixed download page. The page loads data.js, falls back to empty data if that
    ''' script is missing, and titles itself from the station and event. A search normalizes the
    ''' input and the stored calls the same way (uppercase, keeping only A–Z, digits and "/") and
    ''' shows exact matches. Each match gets an image and a download link built through DOM calls
    ''' and textContent.
    ''' </summary>
    Private Function HalamanHtml() As String
        Dim h As New StringBuilder()
        h.AppendLine("<!DOCTYPE html>")
        h.AppendLine("<html lang=""id"">")
        h.AppendLine("<head>")
        h.AppendLine("<meta charset=""UTF-8"">")
        h.AppendLine("<meta name=""viewport"" content=""width=device-width, initial-scale=1.0"">")
        h.AppendLine("<title>Download QSL Card</title>")
        h.AppendLine("<style>")
        h.AppendLine("  * { box-sizing: border-box; }")
        h.AppendLine("  body {")
        h.AppendLine("    margin: 0; min-height: 100vh;")
        h.AppendLine("    font-family: ""Segoe UI"", Arial, sans-serif; color: #3c2412;")
        h.AppendLine("    background-color: #8b5a2b;")
        h.AppendLine("    background-image: repeating-linear-gradient(0deg, rgba(0,0,0,.06) 0 2px, transparent 2px 9px),")
        h.AppendLine("                      linear-gradient(180deg, #9e6838, #7a4a22);")
        h.AppendLine("    background-attachment: fixed;")
        h.AppendLine("  }")
        h.AppendLine("  .wrap { width: min(980px, 94%); margin: 0 auto; padding: 34px 0 40px; }")
        h.AppendLine("  .card { background: #faf3e6; border: 2px solid #4e2e16; border-radius: 14px; overflow: hidden;")
        h.AppendLine("          box-shadow: 0 18px 50px rgba(0,0,0,.35); }")
        h.AppendLine("  .head { background: #4e2e16; color: #fff; padding: 26px 30px; }")
        h.AppendLine("  .head h1 { margin: 0; font-size: clamp(24px, 5vw, 36px); letter-spacing: .5px; }")
        h.AppendLine("  .head p { margin: 6px 0 0; color: #f1d9b0; }")
        h.AppendLine("  .isi { padding: 26px 30px 30px; }")
        h.AppendLine("  .cari { display: flex; gap: 10px; flex-wrap: wrap; }")
        h.AppendLine("  .cari input { flex: 1 1 220px; font-size: 20px; padding: 12px 14px; border: 2px solid #8a5a2c;")
        h.AppendLine("                border-radius: 10px; text-transform: uppercase; background: #fff; color: #3c2412; }")
        h.AppendLine("  .cari button { font-size: 17px; font-weight: 700; padding: 12px 26px; border: 0; border-radius: 10px;")
        h.AppendLine("                 background: #80502a; color: #fff; cursor: pointer; }")
        h.AppendLine("  .cari button:hover { background: #a06630; }")
        h.AppendLine("  .info { margin: 16px 0 0; color: #6b4a2c; min-height: 22px; }")
        h.AppendLine("  .hasil { display: grid; grid-template-columns: repeat(auto-fill, minmax(280px, 1fr)); gap: 18px; margin-top: 18px; }")
        h.AppendLine("  .qsl { background: #fff; border: 1px solid #e1cba6; border-radius: 10px; overflow: hidden; }")
        h.AppendLine("  .qsl img { display: block; width: 100%; height: auto; cursor: zoom-in; }")
        h.AppendLine("  .qsl .ket { padding: 10px 12px; font-size: 14px; display: flex; justify-content: space-between; align-items: center; gap: 8px; }")
        h.AppendLine("  .qsl a { background: #80502a; color: #fff; text-decoration: none; font-weight: 700; padding: 8px 12px;")
        h.AppendLine("           border-radius: 8px; white-space: nowrap; }")
        h.AppendLine("  .qsl a:hover { background: #a06630; }")
        h.AppendLine("  footer { text-align: center; color: #f6e6c8; font-size: 13px; margin-top: 18px; }")
        h.AppendLine("  @media (max-width: 600px) { .head, .isi { padding: 20px; } }")
        h.AppendLine("</style>")
        h.AppendLine("</head>")
        h.AppendLine("<body>")
        h.AppendLine("<div class=""wrap"">")
        h.AppendLine("  <div class=""card"">")
        h.AppendLine("    <div class=""head"">")
        h.AppendLine("      <h1 id=""judul"">QSL Card</h1>")
        h.AppendLine("      <p id=""subjudul"">Ketik callsign Anda untuk mengunduh QSL Card.</p>")
        h.AppendLine("    </div>")
        h.AppendLine("    <div class=""isi"">")
        h.AppendLine("      <form class=""cari"" onsubmit=""cari(); return false;"">")
        h.AppendLine("        <input id=""callsign"" placeholder=""Callsign Anda, mis. YD1ABC"" autocomplete=""off"" autofocus>")
        h.AppendLine("        <button type=""submit"">Cari QSL</button>")
        h.AppendLine("      </form>")
        h.AppendLine("      <p class=""info"" id=""info""></p>")
        h.AppendLine("      <div class=""hasil"" id=""hasil""></div>")
        h.AppendLine("    </div>")
        h.AppendLine("  </div>")
        h.AppendLine("  <footer id=""kaki"">QSL Card dibuat dengan SYRENIX Logger &middot; EVVOVEL</footer>")
        h.AppendLine("</div>")
        h.AppendLine("")
        h.AppendLine("<script src=""data.js""></script>")
        h.AppendLine("<script>")
        h.AppendLine("  var data = window.QSL_DATA || { event: """", station: """", cards: [] };")
        h.AppendLine("  if (data.station) {")
        h.AppendLine("    document.getElementById(""judul"").textContent = ""QSL Card "" + data.station;")
        h.AppendLine("    document.title = ""QSL Card "" + data.station + (data.event ? "" - "" + data.event : """");")
        h.AppendLine("  }")
        h.AppendLine("  if (data.event) {")
        h.AppendLine("    document.getElementById(""subjudul"").textContent = data.event + "" — ketik callsign Anda untuk mengunduh QSL Card."";")
        h.AppendLine("  }")
        h.AppendLine("")
        h.AppendLine("  function bersih(s) { return (s || """").toUpperCase().replace(/[^A-Z0-9\/]/g, """"); }")
        h.AppendLine("")
        h.AppendLine("  function cari() {")
        h.AppendLine("    var cs = bersih(document.getElementById(""callsign"").value);")
        h.AppendLine("    var info = document.getElementById(""info"");")
        h.AppendLine("    var hasil = document.getElementById(""hasil"");")
        h.AppendLine("    hasil.innerHTML = """";")
        ' Input shorter than 3 characters after normalizing is refused with a message, and any
        ' earlier results are already cleared.
        h.AppendLine("    if (cs.length < 3) { info.textContent = ""Masukkan callsign minimal 3 karakter.""; return; }")
        h.AppendLine("")
        h.AppendLine("    var cocok = data.cards.filter(function (c) { return bersih(c.call) === cs; });")
        h.AppendLine("    if (cocok.length === 0) {")
        h.AppendLine("      info.textContent = ""QSL untuk "" + cs + "" belum ada. Pastikan callsign benar, atau hubungi "" + (data.station || ""operator"") + ""."";")
        h.AppendLine("      return;")
        h.AppendLine("    }")
        h.AppendLine("    info.textContent = ""Ditemukan "" + cocok.length + "" QSL Card untuk "" + cs + "". Terima kasih atas QSO-nya, 73!"";")
        h.AppendLine("")
        h.AppendLine("    cocok.forEach(function (c) {")
        h.AppendLine("      var kotak = document.createElement(""div"");")
        h.AppendLine("      kotak.className = ""qsl"";")
        h.AppendLine("")
        h.AppendLine("      var img = document.createElement(""img"");")
        ' c.file is a relative path, so each JPG has to sit beside index.html.
        h.AppendLine("      img.src = c.file; img.alt = ""QSL "" + c.call;")
        h.AppendLine("      img.onclick = function () { window.open(c.file, ""_blank""); };")
        h.AppendLine("      kotak.appendChild(img);")
        h.AppendLine("")
        h.AppendLine("      var ket = document.createElement(""div"");")
        h.AppendLine("      ket.className = ""ket"";")
        h.AppendLine("      var teks = document.createElement(""span"");")
        h.AppendLine("      teks.textContent = c.date + "" "" + c.time + "" UTC · "" + c.band + "" "" + c.mode;")
        h.AppendLine("      ket.appendChild(teks);")
        h.AppendLine("")
        h.AppendLine("      var a = document.createElement(""a"");")
        h.AppendLine("      a.href = c.file; a.download = c.file; a.textContent = ""⬇ Download"";")
        h.AppendLine("      ket.appendChild(a);")
        h.AppendLine("")
        h.AppendLine("      kotak.appendChild(ket);")
        h.AppendLine("      hasil.appendChild(kotak);")
        h.AppendLine("    });")
        h.AppendLine("  }")
        h.AppendLine("")
        h.AppendLine("  // Bisa langsung dibuka dengan ?call=YD1ABC")
        ' A ?call= parameter pre-fills the box and searches immediately. IsiQr appends the same
        ' parameter name when the settings link has no {CALL} placeholder, so a QR pointing at
        ' this page opens on the matching card.
        h.AppendLine("  var q = new URLSearchParams(location.search).get(""call"");")
        h.AppendLine("  if (q) { document.getElementById(""callsign"").value = q; cari(); }")
        h.AppendLine("</script>")
        h.AppendLine("</body>")
        h.AppendLine("</html>")
        Return h.ToString()
    End Function

#End Region

End Module
