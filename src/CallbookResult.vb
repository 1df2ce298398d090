' Hasil pencarian callsign di Callbook (lokal atau online).
Public Class CallbookResult

    Public Ditemukan As Boolean
    Public Callsign As String = ""
    Public Nama As String = ""
    Public Provinsi As String = ""
    Public Kota As String = ""
    Public Grid As String = ""
    Public Alamat As String = ""
    Public Sumber As String = ""
    Public Tingkat As String = ""
    Public StatusIzin As String = ""
    Public MasaBerlaku As String = ""

End Class
