Imports System.IO
Imports System.Text

' Setelan kartu QSL satu kegiatan, disimpan di file qsl_<kegiatan>.ini
' di samping EXE (format plain Key=Value, seperti cat.ini).
Public Class SetelanQsl
    Public Judul1 As String = ""
    Public Judul2 As String = ""
    Public SubJudul As String = ""
    Public Logo1 As String = ""
    Public Logo2 As String = ""
    Public RemarksBawaan As String = ""
    Public Pesan As String = ""
    Public LinkQr As String = ""
    Public TulisHeader As Boolean = True
    Public TampilQr As Boolean = True

    ' Nama file setelan untuk satu kegiatan; karakter yang tidak sah untuk nama file menjadi "_".
    Private Shared Function FileIni(kegiatan As String) As String
        Dim nama As String = If(kegiatan, "")
        For Each c In Path.GetInvalidFileNameChars()
            nama = nama.Replace(c, "_"c)
        Next
        Return Path.Combine(Application.StartupPath, "qsl_" & nama & ".ini")
    End Function

    ' Muat setelan kegiatan. File gak ada / corrupt -> default.
    Public Shared Function Baca(kegiatan As String) As SetelanQsl
        Dim s As New SetelanQsl()
        Try
            Dim namaFile As String = FileIni(kegiatan)
            If Not File.Exists(namaFile) Then Return s
            For Each ln As String In File.ReadAllLines(namaFile, Encoding.UTF8)
                ' The value is everything after the first "=", so a value may itself hold "=".
                Dim eq As Integer = ln.IndexOf("="c)
                If eq <= 0 Then Continue For
                Dim val As String = ln.Substring(eq + 1).Trim()
                Select Case ln.Substring(0, eq).Trim().ToUpperInvariant()
                    Case "JUDUL1" : s.Judul1 = val
                    Case "JUDUL2" : s.Judul2 = val
                    Case "SUBJUDUL" : s.SubJudul = val
                    Case "LOGO1" : s.Logo1 = val
                    Case "LOGO2" : s.Logo2 = val
                    Case "REMARKSBAWAAN" : s.RemarksBawaan = val
                    Case "PESAN" : s.Pesan = val
                    Case "LINKQR" : s.LinkQr = val
                    Case "TULISHEADER" : s.TulisHeader = (val <> "0")
                    Case "TAMPILQR" : s.TampilQr = (val <> "0")
                End Select
            Next
        Catch
            ' Pakai default.
        End Try
        Return s
    End Function

    Public Sub Simpan(kegiatan As String)
        Dim sb As New StringBuilder()
        sb.AppendLine("; SYRENIX Logger - setelan QSL Card: " & kegiatan)
        sb.AppendLine("Judul1=" & Judul1)
        sb.AppendLine("Judul2=" & Judul2)
        sb.AppendLine("SubJudul=" & SubJudul)
        sb.AppendLine("Logo1=" & Logo1)
        sb.AppendLine("Logo2=" & Logo2)
        sb.AppendLine("RemarksBawaan=" & RemarksBawaan)
        sb.AppendLine("Pesan=" & Pesan)
        sb.AppendLine("LinkQr=" & LinkQr)
        sb.AppendLine("TulisHeader=" & If(TulisHeader, "1", "0"))
        sb.AppendLine("TampilQr=" & If(TampilQr, "1", "0"))
        Try
            File.WriteAllText(FileIni(kegiatan), sb.ToString(), New UTF8Encoding(False))
        Catch
            ' FrmQsl saves while closing; a folder that cannot be written keeps only this session's settings.
        End Try
    End Sub
End Class
