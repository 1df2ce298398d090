Imports QRCoder

' Pola modul kode QR untuk GambarQr di QslCard, dari paket QRCoder.
Public Module QrKode

    ' Matriks modul (baris, kolom), True = hitam, tanpa zona tenang; Nothing bila teks kosong.
    Public Function Buat(teks As String) As Boolean(,)
        If String.IsNullOrEmpty(teks) Then Return Nothing
        Using gen As New QRCodeGenerator()
            Using data As QRCodeData = gen.CreateQrCode(teks, QRCodeGenerator.ECCLevel.M)
                ' ModuleMatrix includes a 4-module quiet zone on every side; GambarQr draws its own
                ' white margin, so the zone is left out here.
                Const tepi As Integer = 4
                Dim n As Integer = data.ModuleMatrix.Count - 2 * tepi
                Dim pola(n - 1, n - 1) As Boolean
                For y As Integer = 0 To n - 1
                    For x As Integer = 0 To n - 1
                        pola(y, x) = data.ModuleMatrix(y + tepi)(x + tepi)
                    Next
                Next
                Return pola
            End Using
        End Using
    End Function

End Module
