Imports System.Drawing.Drawing2D
Imports System.Globalization

''' <summary>
''' Peta QSO: stasiun dan tiap lawan QSO (garis dari stasiun) di atas graticule lintang/bujur dengan
''' garis field Maidenhead, disesuaikan dengan titik-titiknya; di samping, daftar callsign, grid
''' dan jarak.
''' </summary>
Public Class FormPeta

    ' Tema dari program pemanggil; Nothing = tampilan standar.
    Public Shared AturForm As Action(Of Form)
    ''' <summary>
    ''' Both shared hooks are called with ?.Invoke, so leaving them Nothing simply skips them. The
    ''' Tutup button is passed with False.
    ''' </summary>
    Public Shared AturTombol As Action(Of Button, Boolean)

    ''' <summary>
    ''' This holds the caller's own list (the same reference), and the constructor writes JarakKm
    ''' into its items.
    ''' </summary>
    Private ReadOnly daftar As List(Of QsoPeta)
    Private ReadOnly callsignStasiun As String
    Private ReadOnly judulProgram As String
    Private ReadOnly adaStasiun As Boolean
    ''' <summary>
    ''' These are filled by PetaGeo.KePosisi and are meaningful only when adaStasiun is True.
    ''' </summary>
    Private latStasiun, lonStasiun As Double

    ' Batas peta (derajat), dihitung ulang tiap kali digambar.
    Private lonMin, lonMax, latMin, latMax As Double

    Public Sub New(daftarQso As List(Of QsoPeta), kegiatanNama As String, callsignStasiun As String,
                   gridStasiun As String, judulProgram As String)
        ' A Nothing list becomes an empty list, so Count and the loops below still work.
        daftar = If(daftarQso, New List(Of QsoPeta))
        Me.callsignStasiun = If(callsignStasiun, "").ToUpper()
        Me.judulProgram = If(judulProgram, "")
        ' The return value says whether the grid gave a position. The coordinates come back
        ' through latStasiun and lonStasiun.
        adaStasiun = PetaGeo.KePosisi(gridStasiun, latStasiun, lonStasiun)
        If adaStasiun Then
            For Each q In daftar
                ' Distances are written only when the station position is known; otherwise each
                ' JarakKm is left as it was.
                q.JarakKm = PetaGeo.JarakKm(latStasiun, lonStasiun, q.Lat, q.Lon)
            Next
        End If

        Text = "Peta QSO - " & kegiatanNama
        ClientSize = New Size(1000, 620)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)
        ' The theme hook runs after the form's size and font are set but before any child control
        ' is created.
        AturForm?.Invoke(Me)
        SusunTampilan()

        Dim pesan As New List(Of String)
        If adaStasiun Then
            pesan.Add("Stasiun " & Me.callsignStasiun & " di " & CallbookService.RapikanGrid(gridStasiun))
        Else
            pesan.Add("Grid stasiun belum ada (isi Grid di kegiatan atau Callbook Lokal): jarak tidak dihitung")
        End If
        ' Joined with a middle dot, e.g. "Stasiun YB0ABC di OI33  ·  12 QSO di peta".
        pesan.Add(If(daftar.Count = 0, "belum ada QSO dengan grid yang diketahui", daftar.Count & " QSO di peta"))
        lblStatus.Text = String.Join("  ·  ", pesan)
    End Sub

    Private Sub SusunTampilan()
        picPeta.Location = New Point(12, 12)
        picPeta.Size = New Size(720, 556)
        picPeta.BorderStyle = BorderStyle.FixedSingle
        picPeta.BackColor = Color.FromArgb(232, 241, 247)
        ' Bounds are recomputed on every Paint through HitungBatas, so KeTitik always uses the
        ' current picture size.
        AddHandler picPeta.Paint, AddressOf GambarPeta
        Controls.Add(picPeta)

        lvDaftar.Location = New Point(744, 12)
        lvDaftar.Size = New Size(244, 556)
        lvDaftar.View = View.Details
        lvDaftar.FullRowSelect = True
        lvDaftar.GridLines = True
        lvDaftar.Columns.Add("Callsign", 90)
        lvDaftar.Columns.Add("Grid", 62)
        lvDaftar.Columns.Add("Jarak (km)", 80, HorizontalAlignment.Right)
        For Each q In daftar
            lvDaftar.Items.Add(New ListViewItem(New String() {q.Callsign, q.Grid,
                If(q.JarakKm < 0, "-", q.JarakKm.ToString("#,0", CultureInfo.CurrentCulture))}))
        Next
        Controls.Add(lvDaftar)

        lblStatus.Location = New Point(12, 580)
        lblStatus.Size = New Size(870, 30)
        lblStatus.BackColor = Color.Transparent
        lblStatus.ForeColor = Color.White
        lblStatus.Font = New Font(Font, FontStyle.Bold)
        Controls.Add(lblStatus)

        btnTutup.Text = "Tutup"
        btnTutup.Location = New Point(903, 578)
        btnTutup.Size = New Size(85, 32)
        ' With DialogResult.Cancel and CancelButton set, both the button and the Esc key close the
        ' dialog.
        btnTutup.DialogResult = DialogResult.Cancel
        AturTombol?.Invoke(btnTutup, False)
        CancelButton = btnTutup
        Controls.Add(btnTutup)
    End Sub

    ' Batas peta dari semua titik (plus tepi), diperlebar agar skala bujur x cos(lintang) = skala lintang.
    Private Sub HitungBatas(lebar As Integer, tinggi As Integer)
        Dim lat As New List(Of Double)(daftar.Select(Function(q) q.Lat))
        Dim lon As New List(Of Double)(daftar.Select(Function(q) q.Lon))
        If adaStasiun Then lat.Add(latStasiun) : lon.Add(lonStasiun)
        ' With no points at all, the view falls back to longitude -180..180 and latitude -60..75.
        If lat.Count = 0 Then lat.AddRange({-60.0, 75.0}) : lon.AddRange({-180.0, 180.0})
        ' The margin is 15% of the span, but at least 2° of longitude and 1° of latitude. For
        ' example, QSOs between longitudes 106 and 112 span 6°; 15% is 0.9, so 2 is used and the
        ' range becomes 104..114.
        Dim tepiLon As Double = Math.Max(2.0, (lon.Max() - lon.Min()) * 0.15)
        Dim tepiLat As Double = Math.Max(1.0, (lat.Max() - lat.Min()) * 0.15)
        lonMin = lon.Min() - tepiLon : lonMax = lon.Max() + tepiLon
        ' Latitude is held within ±85 so the cosine in the next line stays well above zero.
        latMin = Math.Max(-85.0, lat.Min() - tepiLat) : latMax = Math.Min(85.0, lat.Max() + tepiLat)
        Dim cosLat As Double = Math.Cos((latMin + latMax) / 2 * Math.PI / 180)
        ' skala is pixels per degree of latitude. The smaller of the two fits keeps every point
        ' visible, and the other axis is then widened so the picture's aspect ratio is filled.
        ' Example: a 10° × 8° area near the equator on 720 × 556 pixels gives min(72, 69.5) =
        ' 69.5. The longitude span then grows to about 10.36° while latitude stays at 8°.
        Dim skala As Double = Math.Min(lebar / ((lonMax - lonMin) * cosLat), tinggi / (latMax - latMin))
        Dim tengahLon As Double = (lonMin + lonMax) / 2, tengahLat As Double = (latMin + latMax) / 2
        Dim spanLon As Double = lebar / (skala * cosLat), spanLat As Double = tinggi / skala
        lonMin = tengahLon - spanLon / 2 : lonMax = tengahLon + spanLon / 2
        latMin = tengahLat - spanLat / 2 : latMax = tengahLat + spanLat / 2
    End Sub

    ''' <summary>
    ''' The mapping is linear in both axes. Y is inverted so that latMax lands at the top edge.
    ''' </summary>
    Private Function KeTitik(lat As Double, lon As Double) As PointF
        Return New PointF(CSng((lon - lonMin) / (lonMax - lonMin) * picPeta.ClientSize.Width),
                          CSng((latMax - lat) / (latMax - latMin) * picPeta.ClientSize.Height))
    End Function

    Private Sub GambarPeta(sender As Object, e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        HitungBatas(picPeta.ClientSize.Width, picPeta.ClientSize.Height)

        ' Garis square (2° x 1°) bila peta cukup sempit, garis field (20° x 10°) selalu.
        Dim rapat As Boolean = (lonMax - lonMin) <= 40
        Using penSquare As New Pen(Color.FromArgb(205, 218, 228), 1), penField As New Pen(Color.FromArgb(120, 145, 170), 1.5F),
              fontKecil As New Font("Segoe UI", 7.5F), fontField As New Font("Segoe UI", 11.0F, FontStyle.Bold),
              kuasTeks As New SolidBrush(Color.FromArgb(90, 110, 130)), kuasField As New SolidBrush(Color.FromArgb(150, 120, 145, 170))
            ' The loop starts at the even degree at or below lonMin, so lon always holds whole
            ' numbers and CInt is exact. For example, lon 100 gives 280 Mod 20 = 0, a field line
            ' with a label; lon 102 is a square line.
            For lon As Double = Math.Floor(lonMin / 2) * 2 To lonMax Step 2
                Dim field As Boolean = (CInt(lon) + 180) Mod 20 = 0
                If Not field AndAlso Not rapat Then Continue For
                Dim x As Single = KeTitik(0, lon).X
                g.DrawLine(If(field, penField, penSquare), x, 0, x, picPeta.ClientSize.Height)
                If field Then g.DrawString(TeksDerajat(lon, "E", "W"), fontKecil, kuasTeks, x + 2, picPeta.ClientSize.Height - 16)
            Next
            ' A field line is drawn every 10° counted from -90, e.g. at -10, 0 and 10.
            For lat As Double = Math.Floor(latMin) To latMax Step 1
                Dim field As Boolean = (CInt(lat) + 90) Mod 10 = 0
                If Not field AndAlso Not rapat Then Continue For
                Dim y As Single = KeTitik(lat, 0).Y
                g.DrawLine(If(field, penField, penSquare), 0, y, picPeta.ClientSize.Width, y)
                If field Then g.DrawString(TeksDerajat(lat, "N", "S"), fontKecil, kuasTeks, 2, y - 14)
            Next
            ' Nama field di pojok kiri atas bagian field yang tampak.
            For fLon As Integer = CInt(Math.Floor((lonMin + 180) / 20)) To CInt(Math.Floor((lonMax + 180) / 20))
                For fLat As Integer = CInt(Math.Floor((latMin + 90) / 10)) To CInt(Math.Floor((latMax + 90) / 10))
                    ' Indices outside 0–17 are skipped; this happens when the view reaches past
                    ' ±180° or the poles.
                    If fLon < 0 OrElse fLon > 17 OrElse fLat < 0 OrElse fLat > 17 Then Continue For
                    ' The anchor is the field's north-west corner. It is clamped to 0 so a field
                    ' only partly in view still shows its name inside the picture.
                    Dim p = KeTitik(fLat * 10 - 90 + 10, fLon * 20 - 180)
                    g.DrawString(ChrW(AscW("A"c) + fLon) & ChrW(AscW("A"c) + fLat), fontField, kuasField,
                                 Math.Max(p.X, 0) + 4, Math.Max(p.Y, 0) + 4)
                Next
            Next
        End Using

        ' This is computed even when there is no station position, but it is used only when
        ' adaStasiun is True.
        Dim pS As PointF = KeTitik(latStasiun, lonStasiun)
        Using penGaris As New Pen(Color.FromArgb(170, 128, 79, 36), 1.5F), fontCall As New Font("Segoe UI", 8.25F, FontStyle.Bold),
              kuasQso As New SolidBrush(Color.FromArgb(30, 90, 170)), kuasStasiun As New SolidBrush(Color.FromArgb(200, 40, 30))
            ' Lines are drawn first so the dots and callsigns are painted over them.
            If adaStasiun Then
                For Each q In daftar
                    g.DrawLine(penGaris, pS, KeTitik(q.Lat, q.Lon))
                Next
            End If
            For Each q In daftar
                Dim p = KeTitik(q.Lat, q.Lon)
                g.FillEllipse(kuasQso, p.X - 4, p.Y - 4, 8, 8)
                g.DrawString(q.Callsign, fontCall, kuasQso, p.X + 6, p.Y - 7)
            Next
            If adaStasiun Then
                g.FillRectangle(kuasStasiun, pS.X - 6, pS.Y - 6, 12, 12)
                g.DrawString(callsignStasiun, fontCall, kuasStasiun, pS.X + 8, pS.Y - 8)
            End If
            ' The program title is right-aligned 6 pixels in from the top-right corner.
            g.DrawString(judulProgram, fontCall, Brushes.DimGray, picPeta.ClientSize.Width - g.MeasureString(judulProgram, fontCall).Width - 6, 6)
        End Using
    End Sub

    Private Shared Function TeksDerajat(nilai As Double, positif As String, negatif As String) As String
        ' "0" rounds to whole degrees, and the letter carries the sign. For example, -20 gives
        ' "20°W", and 0 counts as positive: "0°E" or "0°N".
        Return Math.Abs(nilai).ToString("0", CultureInfo.InvariantCulture) & "°" & If(nilai >= 0, positif, negatif)
    End Function

End Class
