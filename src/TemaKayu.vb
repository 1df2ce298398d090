' Gives every form a shared wood-brown look: fixed colours, a tiled wood background, flat button
' and grid styles, and a Paint handler that draws panel borders. The icon, wood image and logo are
' each searched for by file name in the startup folder and up to three parent folders, then kept
' in module fields so later calls reuse the same object. When no wood image file loads, a 512×512
' texture is drawn from a fixed random seed instead, so it looks the same on every run. A form
' calls Pasang, and each grid or button is passed to its own styling routine.
Imports System.Drawing.Drawing2D

Public Module TemaKayu
    Public ReadOnly Tua As Color = Color.FromArgb(78, 46, 22)
    Public ReadOnly Tombol As Color = Color.FromArgb(128, 79, 36)
    Public ReadOnly TombolHover As Color = Color.FromArgb(160, 102, 48)
    Public ReadOnly TombolMuda As Color = Color.FromArgb(236, 214, 178)
    Public ReadOnly TombolMudaHover As Color = Color.FromArgb(222, 192, 146)
    Public ReadOnly Panel As Color = Color.FromArgb(250, 243, 230)
    Public ReadOnly BarisSelang As Color = Color.FromArgb(246, 236, 218)
    Public ReadOnly Pilih As Color = Color.FromArgb(232, 196, 140)

    ''' <summary>
    ''' Nothing means the wood image is not built yet; no separate flag is needed because
    ''' AmbilGambarKayu always ends with an image, using the drawn fallback if no file loads.
    ''' </summary>
    Private gambarKayu As Image = Nothing
    Private ikonApp As Icon = Nothing
    ''' <summary>
    ''' Records that the icon search has run, so a failed search leaves ikonApp Nothing and is not
    ''' repeated for every form.
    ''' </summary>
    Private ikonSudahDicari As Boolean = False
    Private logoOrari As Image = Nothing
    Private logoSudahDicari As Boolean = False

    Public Sub Pasang(ByVal f As Form)
        PasangIkon(f)
        f.BackColor = Color.FromArgb(150, 98, 52)
        f.BackgroundImage = AmbilGambarKayu()
        f.BackgroundImageLayout = ImageLayout.Tile
        ' DoubleBuffered is a protected member of Control, so it is set through reflection; if the
        ' lookup returns Nothing the step is skipped and the form stays unbuffered.
        Dim p = GetType(Control).GetProperty("DoubleBuffered", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        If p IsNot Nothing Then p.SetValue(f, True, Nothing)
    End Sub

    Public Function AmbilIkon() As Icon
        If ikonSudahDicari Then Return ikonApp
        ikonSudahDicari = True
        ' The outer loop runs over names, so the first name is tried in all four folders before
        ' the second name is tried anywhere.
        Dim kandidat() As String = {"syrenix.ico", "syrenix.ico.ico", "SYRENIX.ico", "qso2 (2).ico", "qso2.ico"}
        For Each nama In kandidat
            Dim dir As String = Application.StartupPath
            ' Iterations 0 to 3 cover the startup folder and up to three of its ancestors,
            ' stopping early at the drive root.
            For i = 0 To 3
                If String.IsNullOrEmpty(dir) Then Exit For
                Dim path As String = IO.Path.Combine(dir, nama)
                If IO.File.Exists(path) Then
                    ' A file that exists but cannot be opened as an icon is ignored and the search
                    ' goes on to the next folder.
                    Try
                        ikonApp = New Icon(path)
                        Return ikonApp
                    Catch
                    End Try
                End If
                Dim parent = IO.Directory.GetParent(dir)
                If parent Is Nothing Then Exit For
                dir = parent.FullName
            Next
        Next
        ' ikonSudahDicari is already True here, so every later call returns Nothing at once
        ' without searching again.
        Return Nothing
    End Function

    Public Sub PasangIkon(ByVal f As Form)
        Dim ikon = AmbilIkon()
        ' When no icon was found, the form keeps the icon it already had.
        If ikon IsNot Nothing Then f.Icon = ikon
    End Sub

    Public Function AmbilGambarKayu() As Image
        If gambarKayu IsNot Nothing Then Return gambarKayu

        Dim dir As String = Application.StartupPath
        For i = 0 To 3
            If String.IsNullOrEmpty(dir) Then Exit For
            ' Here folders form the outer loop and names the inner one, so the nearest folder
            ' wins: kayu.png in the startup folder beats kayu.jpg in its parent.
            Dim kandidat() As String = {"kayu.jpg", "kayu.png", "kayu.jpeg", "kayu.bmp"}
            For Each nama In kandidat
                Dim path As String = IO.Path.Combine(dir, nama)
                If IO.File.Exists(path) Then
                    Try
                        ' Image.FromFile keeps the file locked while the image lives, so the
                        ' pixels are copied into a new Bitmap and the original is disposed to
                        ' release the file.
                        Using asal As Image = Image.FromFile(path)
                            gambarKayu = New Bitmap(asal)
                        End Using
                        Return gambarKayu
                    Catch
                    End Try
                End If
            Next
            Dim parent = IO.Directory.GetParent(dir)
            If parent Is Nothing Then Exit For
            dir = parent.FullName
        Next

        gambarKayu = BuatSeratKayu(512, 512)
        Return gambarKayu
    End Function

    Private Function BuatSeratKayu(ByVal lebar As Integer, ByVal tinggi As Integer) As Bitmap
        Dim bmp As New Bitmap(lebar, tinggi)
        ' The fixed seed makes the random sequence, and therefore the texture, identical on every
        ' run.
        Dim acak As New Random(718)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.AntiAlias
            ' Warna dasar kayu yang sedikit bervariasi
            Using gradien As New LinearGradientBrush(New Rectangle(0, 0, lebar, tinggi), _
                Color.FromArgb(158, 104, 56), Color.FromArgb(136, 86, 44), 90.0F)
                g.FillRectangle(gradien, 0, 0, lebar, tinggi)
            End Using
            ' Serat-serat kayu: garis-garis halus bergelombang
            For i As Integer = 0 To 140
                Dim yDasar As Single = CSng(acak.NextDouble() * tinggi)
                Dim amplitudo As Single = CSng(2 + acak.NextDouble() * 6)
                Dim fase As Double = acak.NextDouble() * Math.PI * 2
                ' Next(3) returns 0, 1 or 2, so about two grains in three are dark; light grains
                ' use half the alpha, for example 60 becomes 30.
                Dim gelap As Boolean = acak.Next(3) > 0
                Dim alpha As Integer = acak.Next(30, 90)
                Dim warna As Color = If(gelap, Color.FromArgb(alpha, 70, 40, 15), Color.FromArgb(alpha \ 2, 220, 170, 110))
                Using pena As New Pen(warna, CSng(0.6 + acak.NextDouble() * 1.8))
                    Dim titik As New List(Of PointF)
                    For x As Integer = 0 To lebar Step 8
                        ' One sine period spans the full width, so the curve has the same height
                        ' at x = 0 and x = lebar and tiles join side by side; with Step 8 and
                        ' width 512 this gives 65 points.
                        Dim y As Single = yDasar + amplitudo * CSng(Math.Sin(x * 2 * Math.PI / lebar + fase))
                        titik.Add(New PointF(x, y))
                    Next
                    g.DrawCurve(pena, titik.ToArray())
                    ' Gambar juga versi geser ke bawah agar mengisi seluruh gambar (seamless)
                    g.TranslateTransform(0, tinggi)
                    g.DrawCurve(pena, titik.ToArray())
                    g.TranslateTransform(0, -2 * tinggi)
                    g.DrawCurve(pena, titik.ToArray())
                    g.ResetTransform()
                End Using
            Next
            ' Sedikit garis-garis horisontal tipis gelap (celah papan)
            Using pena As New Pen(Color.FromArgb(90, 50, 28, 10), 2)
                ' Board gaps come every 128 px, so a 512-px tile holds four boards.
                For y As Integer = 0 To tinggi Step 128
                    g.DrawLine(pena, 0, y, lebar, y)
                Next
            End Using
        End Using
        Return bmp
    End Function

    Public Function AmbilLogo() As Image
        ' Like the icon, a failed search is cached through the flag, so a missing logo returns
        ' Nothing without searching the folders again.
        If logoSudahDicari Then Return logoOrari
        logoSudahDicari = True
        Dim dir As String = Application.StartupPath
        For i = 0 To 3
            If String.IsNullOrEmpty(dir) Then Exit For
            Dim kandidat() As String = {"orari.png", "orari.png.png", "orari.jpg", "orari.gif", "orari.bmp", "orari.ico"}
            For Each nama In kandidat
                Dim path As String = IO.Path.Combine(dir, nama)
                If IO.File.Exists(path) Then
                    Try
                        Using asal As Image = Image.FromFile(path)
                            logoOrari = New Bitmap(asal)
                        End Using
                        Return logoOrari
                    Catch
                    End Try
                End If
            Next
            Dim parent = IO.Directory.GetParent(dir)
            If parent Is Nothing Then Exit For
            dir = parent.FullName
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A Paint handler; the sender must be a Control. It draws the left, right and bottom edges,
    ''' plus a top edge at y = 8 that leaves a gap for the caption. For example, caption text 60 px
    ''' wide gives a gap from x = 8 to x = 76.
    ''' </summary>
    Public Sub GambarBorderPanel(ByVal sender As Object, ByVal e As PaintEventArgs)
        Dim p = DirectCast(sender, Control)
        Dim teks = p.Text
        Dim radius As Integer = 8
        Dim lebarTeks As Integer = TextRenderer.MeasureText(teks, p.Font).Width + 8
        Dim xKiri As Integer = 8
        Dim xKanan As Integer = xKiri + lebarTeks
        Using pena As New Pen(Tua, 1.5F)
            ' Insetting to 1 and Width − 2 keeps the 1.5-px pen inside the visible area.
            e.Graphics.DrawLine(pena, 1, p.Height - 2, 1, radius)
            e.Graphics.DrawLine(pena, p.Width - 2, radius, p.Width - 2, p.Height - 2)
            e.Graphics.DrawLine(pena, 1, p.Height - 2, p.Width - 2, p.Height - 2)
            e.Graphics.DrawLine(pena, 1, radius, xKiri, radius)
            e.Graphics.DrawLine(pena, xKanan, radius, p.Width - 2, radius)
        End Using
    End Sub

    ''' <summary>
    ''' utama picks a dark fill with white text, otherwise a light fill with dark text; each variant
    ''' has its own hover colour.
    ''' </summary>
    Public Sub GayaTombol(ByVal b As Button, ByVal utama As Boolean)
        b.FlatStyle = FlatStyle.Flat
        b.FlatAppearance.BorderColor = Tua
        b.FlatAppearance.BorderSize = 1
        b.Cursor = Cursors.Hand
        If utama Then
            b.BackColor = Tombol
            b.ForeColor = Color.White
            b.FlatAppearance.MouseOverBackColor = TombolHover
        Else
            b.BackColor = TombolMuda
            b.ForeColor = Tua
            b.FlatAppearance.MouseOverBackColor = TombolMudaHover
        End If
    End Sub

    ''' <summary>
    ''' Makes the grid a read-only list that selects one whole row at a time, with columns stretched
    ''' to fill the width and alternating row shading.
    ''' </summary>
    Public Sub GayaTabel(ByVal dgv As DataGridView)
        dgv.ReadOnly = True
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.AllowUserToResizeRows = False
        dgv.MultiSelect = False
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        dgv.RowHeadersVisible = False
        dgv.BackgroundColor = Panel
        dgv.BorderStyle = BorderStyle.FixedSingle
        dgv.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        dgv.GridColor = Color.FromArgb(225, 205, 170)
        dgv.EnableHeadersVisualStyles = False
        dgv.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
        dgv.ColumnHeadersDefaultCellStyle.BackColor = Tua
        dgv.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgv.ColumnHeadersDefaultCellStyle.SelectionBackColor = Tua
        dgv.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
        dgv.ColumnHeadersDefaultCellStyle.Padding = New Padding(4, 0, 0, 0)
        dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgv.ColumnHeadersHeight = 30
        dgv.RowTemplate.Height = 24
        dgv.DefaultCellStyle.Font = New Font("Segoe UI", 9.0F)
        dgv.DefaultCellStyle.Padding = New Padding(4, 0, 2, 0)
        dgv.DefaultCellStyle.BackColor = Color.White
        dgv.DefaultCellStyle.ForeColor = Color.FromArgb(50, 30, 15)
        dgv.DefaultCellStyle.SelectionBackColor = Pilih
        dgv.DefaultCellStyle.SelectionForeColor = Color.FromArgb(50, 30, 15)
        dgv.AlternatingRowsDefaultCellStyle.BackColor = BarisSelang
        ' Uses the same reflection step as Pasang to enable double buffering, which reduces
        ' flicker while scrolling.
        Dim p = GetType(DataGridView).GetProperty("DoubleBuffered", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        If p IsNot Nothing Then p.SetValue(dgv, True, Nothing)
    End Sub
End Module
