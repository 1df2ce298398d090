' Data satu kartu QSL: stasiun sendiri, kegiatan, dan QSO dengan lawan.
Public Class DataQsl

    Public OpNama As String = ""
    Public Remarks As String = ""
    Public StasiunCall As String = ""
    Public OpCall As String = ""
    Public Grid As String = ""
    Public Kegiatan As String = ""
    Public KeCall As String = ""
    Public Nama As String = ""
    Public Band As String = ""
    Public Freq As String = ""
    Public Mode As String = ""
    Public Rst As String = ""
    Public Tanggal As String = ""
    Public Jam As String = ""
    Public Pesan As String = ""

End Class
