Partial Class FrmCallbook
    Inherits System.Windows.Forms.Form

    Private WithEvents txtCari As New System.Windows.Forms.TextBox
    Private WithEvents tmrDebounce As New System.Windows.Forms.Timer
    Private lblStatus As New System.Windows.Forms.Label
    Private WithEvents btnSyncServer As New System.Windows.Forms.Button   'sync data callbook dari server

    Private lblSyncStatus As New Label                       'Indikator: apakah data Callbook sudah hasil sync server

    Private lblNamaHasil As New Label
    Private lblKotaHasil As New Label
    Private lblProvinsiHasil As New Label
    Private WithEvents txtGrid As New TextBox                                    'Kolom input Grid Locator
    Private WithEvents btnSimpanGrid As New Button
    Private lblTingkatHasil As New Label
    Private lblStatusIzinHasil As New Label
    Private lblMasaBerlakuHasil As New Label
    Private lblSumberHasil As New Label

End Class
