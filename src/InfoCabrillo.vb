''' <summary>
''' Holds settings only and has no logic. The contest and category properties default to an empty
''' NamaKontes, SINGLE-OP, ALL, HIGH and SSB. The operator and location properties default to empty,
''' except Negara, which defaults to Indonesia.
''' </summary>
Public Class InfoCabrillo

    Public Property NamaKontes As String = ""
    Public Property KategoriOperator As String = "SINGLE-OP"
    Public Property KategoriBand As String = "ALL"
    Public Property KategoriPower As String = "HIGH"
    Public Property KategoriMode As String = "SSB"

    Public Property NamaOperator As String = ""
    Public Property Klub As String = ""
    Public Property Alamat As String = ""
    Public Property Kota As String = ""
    Public Property Provinsi As String = ""
    Public Property Negara As String = "Indonesia"

End Class
