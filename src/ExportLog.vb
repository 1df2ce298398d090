Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

' Ekspor log satu kegiatan ke ADIF (.adi) dan Cabrillo 3.0 (.log).
Module ExportLog

    Private Const NamaProgram As String = "SYRENIX Logger"

    ' QSO kegiatan, urut waktu UTC (Id memutus urutan yang sama).
    Private Function QsoUrutWaktu(kegiatanId As Integer) As DataRow()
        ' Passing an empty filter to DataTable.Select returns every row of the activity. The sort
        ' string orders rows by UTC date, then UTC time, then Id, so two QSOs logged in the same
        ' second keep their insertion order.
        Return Database.GetQsoByKegiatan(kegiatanId).Select("", "TanggalUTC ASC, WaktuUTC ASC, Id ASC")
    End Function

    Private Function Teks(r As DataRow, kolom As String) As String
        ' A DBNull cell becomes "". Every value is trimmed, so a cell holding only spaces also
        ' ends up empty, and FieldAdif then leaves that field out.
        Return If(r.IsNull(kolom), "", Convert.ToString(r(kolom)).Trim())
    End Function

    ' "2026-12-15" -> "20261215", "07:11:05" -> "071105".
    Private Function Angka(s As String) As String
        ' Every non-digit is dropped, so the separator style does not matter. Empty or letter-only
        ' input gives "".
        Return Regex.Replace(s, "[^0-9]", "")
    End Function

    ' Satu field ADIF <NAMA:panjang>nilai; nilai kosong tidak ditulis.
    Private Sub FieldAdif(sb As StringBuilder, nama As String, nilai As String)
        ' An empty value writes nothing at all, rather than a zero-length tag such as <NAME:0>.
        If String.IsNullOrEmpty(nilai) Then Exit Sub
        ' The length is nilai.Length, formatted invariantly so it never gets digit grouping. For
        ' example, "YB0ABC" is written as "<CALL:6>YB0ABC " with a trailing space as the
        ' separator.
        sb.Append("<" & nama & ":" & nilai.Length.ToString(CultureInfo.InvariantCulture) & ">" & nilai & " ")
    End Sub

    Public Sub EksporAdif(kegiatanId As Integer, callsignStasiun As String, gridStasiun As String, namaFile As String)
        Dim sb As New StringBuilder()
        ' Text before the first tag is free header text that ADIF readers skip; the header itself
        ' ends at <EOH>.
        sb.AppendLine("ADIF export - " & NamaProgram)
        FieldAdif(sb, "ADIF_VER", "3.1.4")
        FieldAdif(sb, "PROGRAMID", NamaProgram)
        sb.AppendLine("<EOH>")
        ' Each row becomes one record closed by <EOR>. Station callsign and grid are repeated in
        ' every record.
        For Each r In QsoUrutWaktu(kegiatanId)
            FieldAdif(sb, "CALL", Teks(r, "Callsign"))
            FieldAdif(sb, "QSO_DATE", Angka(Teks(r, "TanggalUTC")))
            FieldAdif(sb, "TIME_ON", Angka(Teks(r, "WaktuUTC")))
            FieldAdif(sb, "BAND", Teks(r, "Band"))
            FieldAdif(sb, "FREQ", Teks(r, "Freq"))
            ' FT4 dan PSK31 adalah submode ADIF dari MFSK dan PSK.
            Dim mode As String = Teks(r, "Mode")
            ' FT4 becomes MODE MFSK with SUBMODE FT4, and PSK31 becomes MODE PSK with SUBMODE
            ' PSK31. Any other mode, e.g. FT8, keeps its own name as MODE; SUBMODE is then "" and
            ' so is not written.
            Dim induk As String = If(mode = "FT4", "MFSK", If(mode = "PSK31", "PSK", ""))
            FieldAdif(sb, "MODE", If(induk = "", mode, induk))
            FieldAdif(sb, "SUBMODE", If(induk = "", "", mode))
            FieldAdif(sb, "RST_SENT", Teks(r, "RSTSent"))
            FieldAdif(sb, "RST_RCVD", Teks(r, "RSTRcvd"))
            FieldAdif(sb, "STX", Teks(r, "SerialSent"))
            FieldAdif(sb, "SRX", Teks(r, "SerialRcvd"))
            FieldAdif(sb, "GRIDSQUARE", Teks(r, "Grid"))
            FieldAdif(sb, "NAME", Teks(r, "Nama"))
            FieldAdif(sb, "QTH", Teks(r, "Kota"))
            FieldAdif(sb, "COMMENT", Teks(r, "Catatan"))
            ' If the station callsign is Nothing it becomes "", so the field is left out instead
            ' of failing.
            FieldAdif(sb, "STATION_CALLSIGN", If(callsignStasiun, "").Trim().ToUpper())
            FieldAdif(sb, "MY_GRIDSQUARE", If(gridStasiun, "").Trim().ToUpper())
            sb.AppendLine("<EOR>")
        Next
        ' UTF8Encoding(False) writes no byte-order mark. An existing file with the same name is
        ' overwritten.
        File.WriteAllText(namaFile, sb.ToString(), New UTF8Encoding(False))
    End Sub

    ' Mode logger ke kode mode Cabrillo.
    Private Function ModeCabrillo(mode As String) As String
        ' Teks never returns Nothing, so ToUpper is safe here. The comparison is case-insensitive.
        Select Case mode.ToUpper()
            Case "CW" : Return "CW"
            Case "FM" : Return "FM"
            Case "RTTY" : Return "RY"
            Case "FT8", "FT4", "PSK31" : Return "DG"
            ' Every mode not listed, including an empty one, is reported as phone (PH).
            Case Else : Return "PH"   ' SSB, AM
        End Select
    End Function

    ' Frekuensi HF (di bawah 30 MHz) dalam kHz dari nilai MHz tersimpan; tanpa frekuensi atau
    ' dari 50 MHz ke atas, kode band Cabrillo.
    Private Function FrekCabrillo(freq As String, band As String) As String
        Dim hz As Long = CatRadio.DariTeks(freq)
        ' The check treats hz as hertz. For example, 14074000 gives 14074 kHz; a midpoint such as
        ' 14074.5 rounds to even and gives 14074. A value of zero or below, or one of 30 MHz and
        ' up, falls through to the band table.
        If hz > 0 AndAlso hz < 30000000 Then Return Math.Round(hz / 1000.0).ToString(CultureInfo.InvariantCulture)
        ' Band text is lower-cased before matching. A band with no entry, such as "30m" or an
        ' empty band, is returned unchanged.
        Select Case band.ToLower()
            Case "160m" : Return "1800"
            Case "80m" : Return "3500"
            Case "40m" : Return "7000"
            Case "20m" : Return "14000"
            Case "15m" : Return "21000"
            Case "10m" : Return "28000"
            Case "6m" : Return "50"
            Case "2m" : Return "144"
            Case "70cm" : Return "432"
            Case "23cm" : Return "1.2G"
            Case "13cm" : Return "2.3G"
            Case "3cm" : Return "10G"
            Case Else : Return band
        End Select
    End Function

    ''' <summary>
    ''' info is dereferenced for every header line, so it must not be Nothing. Its values are
    ''' written verbatim, empty ones included.
    ''' </summary>
    Public Sub EksporCabrillo(kegiatanId As Integer, callsignStasiun As String, info As InfoCabrillo, namaFile As String)
        Dim cs As String = If(callsignStasiun, "").Trim().ToUpper()
        Dim sb As New StringBuilder()
        sb.AppendLine("START-OF-LOG: 3.0")
        sb.AppendLine("CREATED-BY: " & NamaProgram)
        sb.AppendLine("CALLSIGN: " & cs)
        sb.AppendLine("CONTEST: " & info.NamaKontes)
        sb.AppendLine("CATEGORY-OPERATOR: " & info.KategoriOperator)
        sb.AppendLine("CATEGORY-BAND: " & info.KategoriBand)
        sb.AppendLine("CATEGORY-POWER: " & info.KategoriPower)
        sb.AppendLine("CATEGORY-MODE: " & info.KategoriMode)
        sb.AppendLine("NAME: " & info.NamaOperator)
        sb.AppendLine("CLUB: " & info.Klub)
        sb.AppendLine("ADDRESS: " & info.Alamat)
        sb.AppendLine("ADDRESS-CITY: " & info.Kota)
        sb.AppendLine("ADDRESS-STATE-PROVINCE: " & info.Provinsi)
        sb.AppendLine("ADDRESS-COUNTRY: " & info.Negara)
        For Each r In QsoUrutWaktu(kegiatanId)
            ' QSO: frek mo yyyy-mm-dd hhmm call-kirim rst exch call-terima rst exch
            Dim tgl As String = Angka(Teks(r, "TanggalUTC")).PadRight(8, "0"c)
            Dim jam As String = Angka(Teks(r, "WaktuUTC")).PadRight(4, "0"c)
            ' {0,5} right-aligns the frequency in five characters. The negative widths left-align
            ' callsign, RST and exchange columns. TrimEnd removes the padding left behind when the
            ' last exchange is empty.
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture,
                "QSO: {0,5} {1} {2}-{3}-{4} {5} {6,-13} {7,-3} {8,-6} {9,-13} {10,-3} {11,-6}",
                FrekCabrillo(Teks(r, "Freq"), Teks(r, "Band")), ModeCabrillo(Teks(r, "Mode")),
                tgl.Substring(0, 4), tgl.Substring(4, 2), tgl.Substring(6, 2), jam.Substring(0, 4),
                cs, Teks(r, "RSTSent"), Teks(r, "SerialSent"),
                Teks(r, "Callsign"), Teks(r, "RSTRcvd"), Teks(r, "SerialRcvd")).TrimEnd())
        Next
        sb.AppendLine("END-OF-LOG:")
        File.WriteAllText(namaFile, sb.ToString(), New UTF8Encoding(False))
    End Sub

End Module
