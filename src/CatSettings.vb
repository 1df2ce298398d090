' Defines the supported radio CAT protocol codes with their display names, and a settings object
' that is stored in a plain Key=Value cat.ini file. Muat starts from defaults and overwrites each
' field whose line parses and passes its check. Simpan writes every field back in the same key
' format that Muat reads. Both locate the file through FileIni, which uses the program folder when
' a probe write succeeds and an AppData subfolder otherwise.
Imports System.Globalization
Imports System.IO
Imports System.Text

' Protokol CAT yang didukung. Kode ini disimpan di cat.ini.
Public Module CatProtocols
    Public Const None As String = "NONE"
    Public Const Icom As String = "ICOM"
    Public Const Kenwood As String = "KENWOOD"
    Public Const YaesuNew As String = "YAESU"    ' FT-450, FT-891, FT-991, FT-710...
    Public Const YaesuOld As String = "YAESU5"   ' FT-817, FT-857, FT-897 gen lama
    Public Const Yaesu747 As String = "YAESU747" ' FT-747GX, FT-80C

    ''' <summary>
    ''' Codes and Names are parallel arrays: a code's index in Codes gives its label in Names, so
    ''' both must keep the same order and length.
    ''' </summary>
    Public ReadOnly Codes() As String = {None, Icom, Kenwood, YaesuNew, YaesuOld, Yaesu747}
    Public ReadOnly Names() As String = {
        "(Tidak pakai CAT)",
        "Icom CI-V",
        "Kenwood / Elecraft",
        "Yaesu (FT-450, FT-991, FT-891, FT-710, FTDX10/101...)",
        "Yaesu lama (FT-817/818/857/897)",
        "Yaesu FT-747GX / FT-80C"}
End Module

' Setelan CAT radio.
Public Class CatSettings
    Public Protocol As String = CatProtocols.None
    Public Model As String = ""       ' label yang pengguna pilih
    Public Port As String = ""        ' "COM3" biasanya
    Public Baud As Integer = 9600
    Public StopBits As Integer = 1    ' 1 atau 2
    Public Dtr As Boolean = False
    Public Rts As Boolean = False
    Public CivAddress As Byte = &H94  ' alamat radio Icom (0x94 = IC-7300)
    Public PollMs As Integer = 500
    Public Follow As Boolean = True   ' pita/mode ikut radio
    Public Qsy As Boolean = True      ' klik kartu = pindah freq radio

    ' CAT bisa dipakai?
    Public ReadOnly Property Enabled As Boolean
        Get
            ' CAT counts as usable only when a protocol other than None is chosen and a port name
            ' is set.
            Return Protocol <> CatProtocols.None AndAlso Not String.IsNullOrEmpty(Port)
        End Get
    End Property

    ' Teks satu baris untuk taskbar.
    Public ReadOnly Property Display As String
        Get
            ' The user's model label is preferred; with an empty Model, Protocol "ICOM" and Port
            ' "COM3", this gives "Icom CI-V COM3".
            Return If(Model.Length > 0, Model, ProtocolName) & " " & Port
        End Get
    End Property

    Public ReadOnly Property ProtocolName As String
        Get
            ' An unknown code is returned as the raw string, so the lookup never indexes Names out
            ' of range.
            Dim i As Integer = Array.IndexOf(CatProtocols.Codes, Protocol)
            If i < 0 Then Return Protocol
            Return CatProtocols.Names(i)
        End Get
    End Property

    Public Function Clone() As CatSettings
        ' Shallow copy; every field is a string or a value type, so reassigning fields on the copy
        ' leaves the original unchanged.
        Return CType(Me.MemberwiseClone(), CatSettings)
    End Function

    ' File setelan CAT, di samping EXE (atau di %AppData% kalau
    ' folder program read-only).
    Public Shared ReadOnly Property FileIni As String
        Get
            Dim local As String = Path.Combine(Application.StartupPath, "cat.ini")
            ' The probe runs on every read of FileIni, creating and deleting a temp file each
            ' time.
            If BisaTulis(Application.StartupPath) Then Return local
            Dim dataDir As String = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SYRENIX Logger")
            ' A failure to create the folder is swallowed; the path is still returned, and the
            ' later read or write succeeds or fails on its own.
            Try
                Directory.CreateDirectory(dataDir)
            Catch
            End Try
            Return Path.Combine(dataDir, "cat.ini")
        End Get
    End Property

    Private Shared Function BisaTulis(folder As String) As Boolean
        Try
            Dim test As String = Path.Combine(folder, "~cat.tmp")
            File.WriteAllText(test, "x")
            File.Delete(test)
            Return True
        Catch
            Return False
        End Try
    End Function

    ' Muat setelan dari file INI (format plain Key=Value).
    ' File gak ada / corrupt -> default.
    Public Shared Function Muat() As CatSettings
        Dim s As New CatSettings()
        Try
            Dim namaFile As String = FileIni
            If Not File.Exists(namaFile) Then Return s

            For Each ln As String In File.ReadAllLines(namaFile)
                Dim eq As Integer = ln.IndexOf("="c)
                ' Lines without '=' or starting with '=' are skipped, which also skips the ';'
                ' header line that Simpan writes.
                If eq <= 0 Then Continue For
                ' Keys are trimmed and matched case-insensitively, while values keep their case.
                ' Unknown keys are ignored, and for duplicate keys the last line wins.
                Dim key As String = ln.Substring(0, eq).Trim().ToUpperInvariant()
                Dim val As String = ln.Substring(eq + 1).Trim()
                Select Case key
                    Case "PROTOCOL" : s.Protocol = val
                    Case "MODEL" : s.Model = val
                    Case "PORT" : s.Port = val
                    Case "BAUD"
                        Dim b As Integer
                        ' A non-numeric or non-positive baud keeps the 9600 default.
                        If Integer.TryParse(val, b) AndAlso b > 0 Then s.Baud = b
                    ' Any value other than "2" gives 1 stop bit.
                    Case "STOPBITS" : s.StopBits = If(val = "2", 2, 1)
                    Case "DTR" : s.Dtr = (val = "1")
                    Case "RTS" : s.Rts = (val = "1")
                    Case "CIV"
                        Dim c As Integer
                        ' The value is read as hex without a prefix, matching the X2 format from
                        ' Simpan, so "94" gives &H94. Values of 0 or &HE0 and above keep the
                        ' default.
                        If Integer.TryParse(val, NumberStyles.HexNumber,
                                            CultureInfo.InvariantCulture, c) AndAlso c > 0 AndAlso c < &HE0 Then
                            s.CivAddress = CByte(c)
                        End If
                    Case "POLLMS"
                        Dim pm As Integer
                        ' Intervals below 100 ms are ignored and keep 500.
                        If Integer.TryParse(val, pm) AndAlso pm >= 100 Then s.PollMs = pm
                    ' Any value other than "0", including an empty one, leaves Follow and Qsy on.
                    Case "FOLLOW" : s.Follow = (val <> "0")
                    Case "QSY" : s.Qsy = (val <> "0")
                End Select
            Next

            ' An unrecognised protocol falls back to None, which also makes Enabled false.
            If Array.IndexOf(CatProtocols.Codes, s.Protocol) < 0 Then
                s.Protocol = CatProtocols.None
            End If
        Catch
            ' Pakai default.
        End Try
        Return s
    End Function

    Public Sub Simpan()
        Dim sb As New StringBuilder()
        sb.AppendLine("; SYRENIX Logger - setelan CAT radio")
        sb.AppendLine("Protocol=" & Protocol)
        sb.AppendLine("Model=" & Model)
        sb.AppendLine("Port=" & Port)
        sb.AppendLine("Baud=" & Baud.ToString())
        sb.AppendLine("StopBits=" & StopBits.ToString())
        sb.AppendLine("Dtr=" & If(Dtr, "1", "0"))
        sb.AppendLine("Rts=" & If(Rts, "1", "0"))
        sb.AppendLine("Civ=" & CivAddress.ToString("X2"))
        sb.AppendLine("PollMs=" & PollMs.ToString())
        sb.AppendLine("Follow=" & If(Follow, "1", "0"))
        sb.AppendLine("Qsy=" & If(Qsy, "1", "0"))
        ' Overwrites the whole file. Unlike Muat, there is no Try here, so I/O errors reach the
        ' caller.
        File.WriteAllText(FileIni, sb.ToString())
    End Sub

End Class
