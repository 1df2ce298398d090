Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    '== Kontrol panel Pengaturan ==
    Private txtFreq As New TextBox
    Private WithEvents cboBand As New ComboBox
    Private WithEvents cboMode As New ComboBox
    ' ---------------- Panel jam ----------------
    Private lblJamUtc As New Label
    Private lblJudulLokal As New Label
    Private lblJamLokal As New Label
    Private WithEvents tmrJamUtc As New System.Windows.Forms.Timer
    Private lblKegiatanNama As New Label
    Private lblCallsignInfo As New Label
    ' ---------------- Tombol di panel kegiatan ----------------
    Private WithEvents btnGantiKegiatan As New Button
    Private WithEvents btnEksporAdif As New Button
    Private WithEvents btnEksporCabrillo As New Button
    Private WithEvents btnBukaCallbook As New Button
    Private WithEvents btnQsl As New Button
    Private WithEvents btnRekap As New Button
    Private WithEvents btnPeta As New Button
    ' ---------------- Timer online & status Online/Offline (baris kedua) ----------------
    Private WithEvents tmrBlink As New System.Windows.Forms.Timer
    Private WithEvents tmrCekOnline As New System.Windows.Forms.Timer
    Private lblDotOnline As New Label
    Private lblTeksOnline As New Label
    Private WithEvents chkPaksaOffline As New CheckBox    ' mode offline (paksa tanpa cek internet)

    ' ---------------- Debounce callsign (700 ms) ----------------
    Private WithEvents txtCallsignLawan As New TextBox
    Private WithEvents tmrDebounceCallsign As New System.Windows.Forms.Timer

    ' ---------------- Panel Input QSO ----------------
    Private txtRstTx As New TextBox
    Private txtRstRx As New TextBox
    Private txtNamaLawan As New TextBox
    Private txtProvinsiLawan As New TextBox
    Private txtKotaLawan As New TextBox
    Private txtCatatan As New TextBox
    Private lblSerialTx As New Label
    Private txtSerialRcvd As New TextBox
    Private WithEvents btnSimpanQso As New Button
    Private lblStatusCallbook As New Label
    Private lblDupeWarning As New Label
    Private lblJumlahQso As New Label
    Private txtGridLawan As New TextBox          ' grid-square lawan (diisi otomatis dari callbook / manual)

    ' ---------------- Logo (diisi di SusunTampilan) ----------------
    Private picLogo As New PictureBox
    Private tipLogo As New ToolTip

    ' ---------------- Tabel Log QSO ----------------
    Private dgvLog As New DataGridView

    ' ---------------- Suffix Mode ----------------
    Private lblSuffix As New Label
End Class
