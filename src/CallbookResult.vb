' Hasil pencarian callsign di Callbook (lokal atau online): HasilDx dengan data izin dan alamat.
Public Class CallbookResult
    Inherits HasilDx

    Public Provinsi As String = ""
    Public Alamat As String = ""
    Public Tingkat As String = ""
    Public StatusIzin As String = ""
    Public MasaBerlaku As String = ""

End Class
