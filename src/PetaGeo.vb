' Satu QSO di peta: callsign, grid Maidenhead, posisi pusat kotak grid dan jarak dari stasiun.
Public Class QsoPeta
    Public Callsign As String = ""
    Public Grid As String = ""
    Public Lat As Double
    Public Lon As Double
    Public JarakKm As Double = -1   ' -1 = grid stasiun tidak diketahui
End Class

' Perhitungan peta QSO dari grid Maidenhead (4 atau 6 karakter).
Public Module PetaGeo

    Private Const JariBumiKm As Double = 6371.0

    ' Pusat kotak grid: field 20° x 10°, square 2° x 1°, subsquare 5' x 2,5'.
    Public Function KePosisi(grid As String, ByRef lat As Double, ByRef lon As Double) As Boolean
        Dim g As String = CallbookService.RapikanGrid(grid)
        If g = "" Then Return False
        lon = (AscW(g(0)) - AscW("A"c)) * 20 - 180 + (AscW(g(2)) - AscW("0"c)) * 2
        lat = (AscW(g(1)) - AscW("A"c)) * 10 - 90 + (AscW(g(3)) - AscW("0"c))
        If g.Length = 6 Then
            lon += (AscW(g(4)) - AscW("A"c)) * 2 / 24.0 + 1 / 24.0
            lat += (AscW(g(5)) - AscW("A"c)) / 24.0 + 0.5 / 24.0
        Else
            lon += 1
            lat += 0.5
        End If
        Return True
    End Function

    ' Jarak lingkaran besar (haversine) dalam km.
    Public Function JarakKm(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As Double
        Dim rad As Double = Math.PI / 180
        Dim a As Double = Math.Sin((lat2 - lat1) * rad / 2) ^ 2 +
                          Math.Cos(lat1 * rad) * Math.Cos(lat2 * rad) * Math.Sin((lon2 - lon1) * rad / 2) ^ 2
        Return 2 * JariBumiKm * Math.Asin(Math.Min(1.0, Math.Sqrt(a)))
    End Function

    Private Function GridCallbook(callsign As String, cariCb As Func(Of String, DataRow)) As String
        If String.IsNullOrWhiteSpace(callsign) OrElse cariCb Is Nothing Then Return ""
        Dim r As DataRow = cariCb(callsign.Trim())
        If r Is Nothing OrElse Not r.Table.Columns.Contains("Grid") Then Return ""
        Return CallbookService.RapikanGrid(Convert.ToString(r("Grid")))
    End Function

    ' Satu QsoPeta per QSO yang gridnya diketahui: grid QSO, atau grid Callbook Lokal bila kosong.
    Public Function DariTabel(dt As DataTable, cariCb As Func(Of String, DataRow)) As List(Of QsoPeta)
        Dim hasil As New List(Of QsoPeta)
        For Each r As DataRow In dt.Rows
            Dim cs As String = Convert.ToString(r("Callsign")).Trim().ToUpper()
            Dim grid As String = CallbookService.RapikanGrid(Convert.ToString(r("Grid")))
            If grid = "" Then grid = GridCallbook(cs, cariCb)
            Dim q As New QsoPeta With {.Callsign = cs, .Grid = grid}
            If KePosisi(grid, q.Lat, q.Lon) Then hasil.Add(q)
        Next
        Return hasil
    End Function

    ' Grid stasiun: grid kegiatan, lalu grid Callbook Lokal callsign stasiun, lalu operator; "" bila tidak ada.
    Public Function GridStasiun(grid As String, callsignStasiun As String, callsignOperator As String,
                                cariCb As Func(Of String, DataRow)) As String
        Dim g As String = CallbookService.RapikanGrid(grid)
        If g = "" Then g = GridCallbook(callsignStasiun, cariCb)
        If g = "" Then g = GridCallbook(callsignOperator, cariCb)
        Return g
    End Function

End Module
