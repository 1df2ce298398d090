Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.IO.Ports
Imports System.Text
Imports System.Threading

Public Class CatRadio
    Implements IDisposable

    ' --- Thread polling dan antrian QSY
    Private thread As System.Threading.Thread
    Private running As Boolean
    Private ReadOnly qsyQueue As New ConcurrentQueue(Of Long)
    ' Alamat CI-V milik PC (controller).
    Private Const IcomPc As Byte = &HE0

    Public Delegate Sub RadioChangedEventHandler(ByVal hz As Long, ByVal mode As String)
    Public Event RadioChanged As RadioChangedEventHandler

    Public Delegate Sub StatusChangedEventHandler(ByVal ok As Boolean, ByVal pesan As String)
    Public Event StatusChanged As StatusChangedEventHandler


    ' State koneksi
    Private ReadOnly cfg As CatSettings

    Private port As SerialPort
    ' Lebar digit frekuensi Yaesu ASCII: 9 (FT-817/857) atau 11 (FT-991+).
    ' Dipelajari dari jawaban FA; saat polling.
    Private yaesuDigits As Integer = 9

    ' Byte mentah respons terakhir dari radio (untuk diagnosa).
    Private lastRx As Byte()


    Public Connected As Boolean
    Public LastHz As Long
    Public LastMode As String = ""

    ''' <summary>
    ''' The instance works on the result of Clone, never on the passed object.
    ''' </summary>
    Public Sub New(ByVal settings As CatSettings)
        cfg = settings.Clone()
    End Sub


    ' ---------------- Hidup / mati loop di background -------------

    Public Sub Start()
        ' running blocks a second polling thread. Disabled settings never start one.
        If running Then Return
        If Not cfg.Enabled Then Return
        running = True
        thread = New System.Threading.Thread(AddressOf Putar)
        thread.IsBackground = True
        thread.Name = "CAT"
        thread.Start()
    End Sub

    Public Sub [Stop]()
        running = False
        ' This waits at most 2 s for the loop. The port is closed and Connected cleared whether or
        ' not the thread has ended.
        If thread IsNot Nothing AndAlso thread.IsAlive Then thread.Join(2000)
        thread = Nothing
        TutupPort()
        Connected = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

    ' Antrikan perintah set-frequency; dikirim oleh thread polling.
    Public Sub SetFrequency(ByVal hz As Long)
        If hz <= 0 Then Return
        qsyQueue.Enqueue(hz)
    End Sub


    ' ---------------- Test komunikasi (sekali, blocking) ----------
    ' Dipanggil untuk tombol "Test". Mengembalikan Nothing jika berhasil,
    ' atau teks penjelasan jika gagal.

    Public Shared Function Test(ByVal settings As CatSettings, ByRef hz As Long, ByRef mode As String) As String
        hz = 0
        mode = ""
        Dim radio As New CatRadio(settings)
        Try
            Try
                radio.BukaPort()
                Dim i As Integer = 0
                Do
                    ' At most two polls are made, 200 ms apart. Nothing means success.
                    If radio.Poll(hz, mode) Then Return Nothing
                    Thread.Sleep(200)
                    i += 1
                Loop While i <= 1
                Return "Port terbuka, tapi radio tidak menjawab. " & Diagnosa(radio.lastRx) & vbCrLf & "Cek: baud rate sama dengan setting di radio, " & If(settings.Protocol = CatProtocols.Icom, "alamat CI-V benar, CI-V Transceive ON, ", "") & "kabel CAT/USB terpasang, radio menyala."
            Catch eLock As UnauthorizedAccessException
                Return "Port " & settings.Port & " sedang dipakai program lain (N1MM, WSJT-X, Flrig, dll)." & vbCrLf & "Tutup program itu dulu."
            Catch ex As Exception
                ' Exceptions thrown while polling also land here and are reported with the same
                ' open-failure text.
                Return "Gagal membuka " & settings.Port & ": " & ex.Message
            End Try
        Finally
            ' The port is closed even on success, so Test never leaves it held.
            radio.TutupPort()
        End Try
    End Function


    ' ---------------- Loop utama (background thread) -------------
    ' Tiap iterasi berusaha membuka port jika belum, lalu polling.
    ' Port dibuka ulang dengan jeda setiap kali gagal (= retry).
    ' Perintah QSY dari antrian dikirim didahulukan.
    Private Sub Putar()
        Dim hz As Long

        ' Status terakhir yang dilaporkan, agar pesan tidak diulang terus.
        Dim gagal As Integer = 0
        Dim statusTerakhir As String = Nothing
        While running
            Try
                ' Port belum ada/tertutup: coba buka lagi
                If port Is Nothing OrElse Not port.IsOpen Then
                    BukaPort()

                    ' The failure count restarts with each newly opened port.
                    gagal = 0
                End If

                ' Kirim semua QSY yang antri (jika ada)
                Dim perintah As Long
                While qsyQueue.TryDequeue(perintah)
                    KirimFrekuensi(perintah)

                    ' A short gap keeps back-to-back QSY commands from running together.
                    Thread.Sleep(60)
                End While

                ' Laporkan hanya kalau ada perubahan.
                Dim md As String = ""
                If Poll(hz, md) Then
                    gagal = 0
                    ' StatusChanged and RadioChanged are raised on the CAT thread. Windows Forms
                    ' handlers must marshal to the UI thread themselves.
                    If Not Connected OrElse statusTerakhir <> "ok" Then
                        Connected = True
                        statusTerakhir = "ok"
                        RaiseEvent StatusChanged(True, "Terhubung " & cfg.Display)
                    End If
                    ' LastHz and LastMode survive Stop and Start, so after a restart RadioChanged
                    ' is not raised until the radio changes.
                    If hz <> LastHz OrElse md <> LastMode Then
                        LastHz = hz
                        LastMode = md
                        RaiseEvent RadioChanged(hz, md)
                    End If

                Else

                    ' Port terbuka tapi tidak ada jawaban: radio mati / setting salah.
                    gagal += 1
                    ' No-reply is reported only after three consecutive failed polls, and only
                    ' once until the status changes.
                    If gagal >= 3 AndAlso statusTerakhir <> "noreply" Then
                        Connected = False
                        statusTerakhir = "noreply"
                        RaiseEvent StatusChanged(False, cfg.Port & " terbuka, radio tidak menjawab")
                    End If
                End If

                Tidur(cfg.PollMs)
            Catch ex As UnauthorizedAccessException
                ' Port dipakai program lain.
                GagalTunggu(statusTerakhir, "busy", cfg.Port & " dipakai program lain")
            Catch ex As Exception
                ' Port tidak ada / rusak / dll: tunggu lebih lama sebelum coba lagi.
                GagalTunggu(statusTerakhir, "err", cfg.Port & ": " & ex.Message)
            End Try

        End While
        TutupPort()

    End Sub


    ''' <summary>
    ''' This handles exceptions from BukaPort, KirimFrekuensi and Poll alike. Closing the port makes
    ''' the next pass reopen it.
    ''' </summary>
    Private Sub GagalTunggu(ByRef statusTerakhir As String, ByVal kode As String, ByVal pesan As String)
        TutupPort()
        Connected = False
        If statusTerakhir <> kode Then

            statusTerakhir = kode
            RaiseEvent StatusChanged(False, pesan)

        End If


        ' After an error the loop waits up to 3 s before reopening. Stop or a new QSY cuts the
        ' wait short.
        Tidur(3000)
    End Sub

    ' Tidur dipotong-potong agar Stop() dan QSY baru tidak harus menunggu.
    Private Sub Tidur(ByVal ms As Integer)

        Dim w As Integer = 0
        ' The wait runs in 50 ms steps, so Stop is noticed within about 50 ms. An ms of 0 or less
        ' returns at once.
        While running AndAlso w < ms
            Thread.Sleep(50)
            w += 50
            ' A queued QSY cuts the wait short, so it is sent on the next loop pass.
            If Not qsyQueue.IsEmpty Then Return
        End While

    End Sub


    ' ---------------- Port serial -------------------------------

    Private Sub BukaPort()
        TutupPort()
        Dim p As New SerialPort(cfg.Port, cfg.Baud, Parity.None, 8, If(cfg.StopBits = 2, StopBits.Two, StopBits.One))
        p.Handshake = Handshake.None

        ' Timeout baca sengaja singkat: pembacaan diatur oleh polling
        p.ReadTimeout = 300
        p.WriteTimeout = 500
        p.Open()

        ' DTR/RTS diatur SETELAH open.
        Try
            ' DTR and RTS are written only when they differ. A failure is ignored and the port is
            ' still used.
            If p.DtrEnable <> cfg.Dtr Then p.DtrEnable = cfg.Dtr
        Catch
        End Try
        Try
            If p.RtsEnable <> cfg.Rts Then p.RtsEnable = cfg.Rts
        Catch
        End Try
        ' port is set before BuangMasuk because BuangMasuk works on the field. If Open throws,
        ' port stays Nothing, so the loop retries the open.
        port = p

        ' Tunggu sebentar agar jalur menetap, lalu buang isi buffer masuk.
        Thread.Sleep(100)

        BuangMasuk()
    End Sub
    Private Sub TutupPort()
        Dim p As SerialPort = port
        port = Nothing
        If p Is Nothing Then Return
        Try
            If p.IsOpen Then p.Close()
        Catch
        End Try
        Try
            p.Dispose()
        Catch
        End Try

    End Sub

    ' Membersihkan sisa byte agar baca berikutnya bersih.
    Private Sub BuangMasuk()
        Try
            port.DiscardInBuffer()
        Catch

        End Try


    End Sub

    ' ---------------- Dispatcher polling per protokol -----------
    ' Polling satu kali: True jika radio menjawab dan Hz-nya terisi.

    Private Function Poll(ByRef hz As Long, ByRef mode As String) As Boolean
        hz = 0
        mode = ""
        Select Case cfg.Protocol
            Case CatProtocols.Icom : Return IcomPoll(hz, mode)
            Case CatProtocols.Kenwood : Return AsciiPoll(False, hz, mode)
            Case CatProtocols.YaesuNew : Return AsciiPoll(True, hz, mode)
            Case CatProtocols.YaesuOld : Return Yaesu5Poll(hz, mode)
            Case CatProtocols.Yaesu747 : Return Yaesu747Poll(hz, mode)
        End Select
        Return False

    End Function

    ' ---------------- Pengiriman frekuensi (dari QSY) --------

    Private Sub KirimFrekuensi(ByVal hz As Long)
        Select Case cfg.Protocol
            ' Five bytes carry ten digits, least significant pair first. Example: 14,074,000 Hz
            ' becomes 00 40 07 14 00. The reply is not checked.
            Case CatProtocols.Icom
                ' Hz ke BCD 10-digit, byte awal = digit terkecil.
                IcomExchange(5, ToBcdLE(hz, 5), 400)
            Case CatProtocols.Kenwood
                TulisAscii("FA" & hz.ToString("D11") & ";")
            Case CatProtocols.YaesuNew
                ' The width follows the last FA reply. Until one arrives, 9 digits are sent.
                TulisAscii("FA" & hz.ToString("D" & yaesuDigits.ToString()) & ";")
            Case CatProtocols.Yaesu747
                ' The FT-747 takes 10 Hz steps, so the units digit is dropped. Example: 14,074,000
                ' Hz becomes 00 74 40 01, sent with command 0A.
                Dim b747() As Byte = ToBcdLE(hz \ 10, 4)
                TulisPelan(New Byte() {b747(0), b747(1), b747(2), b747(3), &HA})
            Case CatProtocols.YaesuOld
                ' Same 10 Hz steps, in big-endian order. Example: 14,074,000 Hz becomes 01 40 74
                ' 00, sent with command 01.
                Dim b5() As Byte = ToBcdBE(hz \ 10, 4)
                TulisByte(New Byte() {b5(0), b5(1), b5(2), b5(3), &H1})
        End Select
    End Sub

    ' ================= ICOM CI-V (Hz 5-byte LE BCD) -------------

    ' Polling frekuensi (cmd &H3) lalu mode (cmd &H4).
    ' --------------------------------------------------------

    Private Function IcomPoll(ByRef hz As Long, ByRef mode As String) As Boolean

        ' Command 03 carries no data. The reply holds five BCD bytes, least significant first.
        Dim frek() As Byte = IcomExchange(3, New Byte(-1) {}, 400)
        If frek Is Nothing OrElse frek.Length < 5 Then Return False

        hz = FromBcdLE(frek, 0, 5)

        ' Same fallback as the ASCII poll. A frequency without a mode still counts as a successful
        ' poll.
        Dim m() As Byte = IcomExchange(4, New Byte(-1) {}, 400)
        If m IsNot Nothing AndAlso m.Length >= 1 Then
            mode = IcomMode(m(0))
        Else
            ' Gagal baca mode: pakai yang terakhir jika ada
            mode = If(LastMode, "")
        End If
        Return hz > 0

    End Function

    ' Kirim perintah CI-V dan menunggu frame balasan. Echo dari PC sendiri
    ' dilewati. Mengembalikan data balasan, atau Nothing jika gagal/timeout.

    Private Function IcomExchange(ByVal cmd As Byte, ByVal data() As Byte, ByVal timeoutMs As Integer) As Byte()


        Dim req As New List(Of Byte)
        req.AddRange(New Byte() {&HFE, &HFE, cfg.CivAddress, IcomPc, cmd})
        req.AddRange(data)
        req.Add(&HFD)
        ' Stale bytes are discarded before each command, so an old frame does not answer it.
        BuangMasuk()
        TulisByte(req.ToArray())

        Dim pool As New List(Of Byte)
        Dim sw As Stopwatch = Stopwatch.StartNew()
        While sw.ElapsedMilliseconds < timeoutMs
            Dim avail As Integer = port.BytesToRead
            If avail <= 0 Then
                Thread.Sleep(10)
                Continue While

            End If
            Dim tmp(avail - 1) As Byte
            Dim dibaca As Integer = port.Read(tmp, 0, avail)
            For i As Integer = 0 To dibaca - 1
                pool.Add(tmp(i))
            Next
            ' Kept for Diagnosa when Test gets no usable reply.
            lastRx = pool.ToArray()
            ' Urai semua frame lengkap yang mungkin sudah terkumpul.

            Do
                Dim awal As Integer = AwalFrame(pool)
                If awal < 0 Then
                    ' A trailing FE may be the first preamble byte of a frame still arriving.
                    pool.RemoveRange(0, If(pool.Count > 0 AndAlso pool(pool.Count - 1) = &HFE, pool.Count - 1, pool.Count))

                    Exit Do

                End If

                ' awal points at the last FE pair of the preamble, so the end marker is searched
                ' from the first byte after it. Example: FE FE FE E0 94 03 FD gives awal 1, and
                ' the search starts at index 3.
                Dim akhir As Integer = pool.IndexOf(&HFD, awal + 2)
                If akhir < 0 Then
                    If awal > 0 Then pool.RemoveRange(0, awal)
                    Exit Do
                End If


                Dim frame() As Byte = pool.GetRange(awal, akhir - awal + 1).ToArray()
                ' Everything up to and including this frame is dropped, along with any stray bytes
                ' before the preamble, so the next pass starts at fresh data.
                pool.RemoveRange(0, akhir + 1)
                If frame.Length < 6 Then Continue Do
                ' Frames with source E0 are the PC's own echo on the shared CI-V line. Destination
                ' 00 is the radio's transceive broadcast. It is accepted so that commands 00 and
                ' 01 can stand in for replies to 03 and 04.
                Dim tujuan As Byte = frame(2)
                Dim sumber As Byte = frame(3)
                Dim perintah As Byte = frame(4)

                ' Lewati echo dari PC dan frame yang bukan untuk PC.
                If sumber = IcomPc OrElse (tujuan <> IcomPc AndAlso tujuan <> &H0) Then Continue Do

                ' Tentukan apakah frame ini jawaban atas perintah yang dikirim.
                If perintah = &HFA Then Return Nothing ' balasan gagal

                ' An FA reply is the radio's NG and ends the exchange with Nothing. FB counts as
                ' success only for set-frequency, and is marked by an empty array rather than
                ' Nothing.
                If perintah = &HFB AndAlso cmd = 5 Then Return New Byte(-1) {} ' set-freq sukses

                Dim cocok As Boolean = (perintah = cmd) _
                        OrElse (cmd = 3 AndAlso perintah = 0) _
                        OrElse (cmd = 4 AndAlso perintah = 1)

                If Not cocok Then Continue Do
                ' Buang header lima byte dan penutup akhir.
                Dim isi(frame.Length - 7) As Byte
                ' A bare 6-byte frame has no data and yields an empty array.
                Array.Copy(frame, 5, isi, 0, isi.Length)
                Return isi
            Loop

        End While
        Return Nothing

    End Function


    ' Menemukan awal frame CI-V (FE FE, preamble berulang dilewati).
    ' Mengembalikan indeks awalnya, atau -1 jika tak ada.

    Private Shared Function AwalFrame(ByVal b As List(Of Byte)) As Integer

        For i As Integer = 0 To b.Count - 2
            If b(i) = &HFE AndAlso b(i + 1) = &HFE Then

                ' Runs of more than two FE are collapsed, so the returned index always has exactly
                ' two FE before the address byte. A lone FE at the end returns -1.
                Do While i + 2 < b.Count AndAlso b(i + 2) = &HFE


                    i += 1
                Loop

                Return i
            End If
        Next

        Return -1

    End Function


    Private Shared Function IcomMode(ByVal m As Byte) As String
        Select Case m

            Case 0 : Return "LSB"
            Case 1 : Return "USB"
            Case 2 : Return "AM"
            Case 3 : Return "CW"
            Case 4 : Return "RTTY"
            Case 5 : Return "FM"
            Case 6 : Return "WFM"
            Case 7 : Return "CW-R"

            Case 8 : Return "RTTY-R"
            Case 23 : Return "DV"
            Case Else : Return "MODE-" & m.ToString("X2")

        End Select
    End Function

    ' ================= KENWOOD & YAESU ASCII =======================

    ' Poll Kenwood & Yaesu modern.
    Private Function AsciiPoll(ByVal yaesu As Boolean, ByRef hz As Long, ByRef mode As String) As Boolean
        Dim frek As String = AsciiQuery("FA;", "FA", 400)
        If frek Is Nothing Then Return False
        Dim digits As String = frek.Substring(2).Trim()

        ' Example: a reply of FA014074000 leaves 9 digits, so later QSY commands are padded to 9.
        If digits.Length = 0 OrElse Not Long.TryParse(digits, hz) Then Return False
        ' Pelajari lebar digit Yaesu (9 = FT-817/857, 11 = FT-991+) untuk QSY.
        If yaesu Then yaesuDigits = digits.Length

        ' If the mode read fails, the last reported mode is reused. LastMode only changes in the
        ' polling loop, so during Test it stays empty.
        Dim md As String = If(yaesu, AsciiQuery("MD0;", "MD0", 400), AsciiQuery("MD;", "MD", 400))


        ' Yaesu replies MD0x with the mode at index 3. Kenwood replies MDx with the mode at index
        ' 2.
        If md IsNot Nothing AndAlso md.Length >= (If(yaesu, 4, 3)) Then

            mode = If(yaesu, YaesuMode(md(3)), KenwoodMode(md(2)))


        Else

            ' Baca mode gagal, pakai yang terakhir jika ada
            mode = If(LastMode, "")
        End If
        Return hz > 0


    End Function


    ' Mengirim perintah ASCII dan menunggu jawaban berawalan prefix.
    ' Jawaban "?" berarti perintah ditolak. Timeout mengembalikan Nothing.

    Private Function AsciiQuery(ByVal cmd As String, ByVal prefix As String, ByVal timeoutMs As Integer) As String

        ' Stale bytes are discarded before sending, so an earlier reply is not taken as the
        ' answer.
        BuangMasuk()
        TulisAscii(cmd)
        Dim pool As String = ""
        Dim sw As Stopwatch = Stopwatch.StartNew()

        While sw.ElapsedMilliseconds < timeoutMs

            Dim avail As Integer = port.BytesToRead
            If avail <= 0 Then
                Thread.Sleep(10)

                Continue While

            End If
            Dim tmp(avail - 1) As Byte
            Dim dibaca As Integer = port.Read(tmp, 0, avail)
            lastRx = tmp

            pool &= Encoding.ASCII.GetString(tmp, 0, dibaca)

            ' Ambil tiap perintah yang diakhiri ';'.
            Dim akhir As Integer = pool.IndexOf(";"c)
            Do While akhir >= 0

                Dim perintah As String = pool.Substring(0, akhir).Trim(ControlChars.Cr, ControlChars.Lf, " "c)
                pool = pool.Substring(akhir + 1)
                ' Other replies ending in ; are skipped until one starts with the prefix or time
                ' runs out.
                If perintah = "?" Then Return Nothing ' radio menolak perintah
                If perintah.StartsWith(prefix) Then Return perintah
                akhir = pool.IndexOf(";"c)
            Loop
        End While
        Return Nothing

    End Function

    Private Shared Function KenwoodMode(ByVal c As Char) As String

        Select Case c
            Case "1"c : Return "LSB"
            Case "2"c : Return "USB"
            Case "3"c : Return "CW"
            Case "4"c : Return "FM"
            Case "5"c : Return "AM"

            Case "6"c : Return "RTTY"
            Case "7"c : Return "CW-R"
            Case "9"c : Return "RTTY-R"
            Case Else : Return "MODE-" & c
        End Select
    End Function

    Private Shared Function YaesuMode(ByVal c As Char) As String
        Select Case Char.ToUpperInvariant(c)

            Case "1"c : Return "LSB"
            Case "2"c : Return "USB"
            Case "3"c : Return "CW"
            Case "4"c : Return "FM"
            Case "5"c : Return "AM"
            Case "6"c : Return "RTTY"
            Case "7"c : Return "CW-R"
            Case "8"c : Return "DATA-L"

            Case "9"c : Return "RTTY-R"
            Case "A"c : Return "DATA-FM"
            Case "B"c : Return "FM"
            Case "C"c : Return "DATA-U"
            Case "D"c : Return "AM"
            Case "E"c : Return "FM"
            Case Else : Return "MODE-" & c
        End Select
    End Function

    ' ================= YAESU CAT (5-byte biner, model lama) --------

    ' Poll frekuensi-mode Yaesu CAT lawas (perintah &H03, jawaban 5 byte).

    Private Function Yaesu5Poll(ByRef hz As Long, ByRef mode As String) As Boolean
        BuangMasuk()
        TulisByte(New Byte() {&H0, &H0, &H0, &H0, &H3})

        Dim r() As Byte = BacaPas(5, 500)
        If r Is Nothing Then Return False

        ' Four BCD bytes hold the frequency in 10 Hz steps. The fifth byte is the mode.
        hz = FromBcdBE(r, 0, 4) * 10


        mode = Yaesu5Mode(r(4))


        Return hz > 0

    End Function

    Private Shared Function Yaesu5Mode(ByVal b As Byte) As String
        ' The top bit is masked off before matching.
        Select Case b And &H7F
            Case 0 : Return "LSB"
            Case 1 : Return "USB"
            Case 2 : Return "CW"
            Case 3 : Return "CW-R"
            Case 4 : Return "AM"
            Case 6 : Return "WFM"
            Case 8 : Return "FM"
            Case 10, 12 : Return "DATA-U"
            Case Else : Return "MODE-" & b.ToString("X2")
        End Select


    End Function

    ' ================= YAESU FT-747 CAT (perintah &H10 - status 345 byte) ========

    Private Const Ft747StatusLen As Integer = 345
    Private Const Ft747ModeOffset As Integer = 24

    ' Poll frekuensi-mode FT-747: perintah &H10 lalu baca blok status.
    ' Frekuensi dicoba pada beberapa posisi BCD sampai masuk rentang wajar.

    Private Function Yaesu747Poll(ByRef hz As Long, ByRef mode As String) As Boolean
        BuangMasuk()
        TulisPelan(New Byte() {&H0, &H0, &H0, &H0, &H10})
        ' Tunggu sampai blok status 345 byte diterima.
        Dim s() As Byte = BacaSampai(Ft747StatusLen, 2500)
        ' BacaSampai can return a short block. At least 25 bytes are needed so the mode byte at
        ' offset 24 exists.
        If s.Length <= Ft747ModeOffset Then Return False


        hz = FromBcdBE(s, 1, 5)
        ' The status block is tried as ten digits from byte 1, then eight digits ×10 from byte 1,
        ' then eight digits ×10 from byte 2. The first result between 100 kHz and 60 MHz wins.
        If hz < 100000 OrElse hz > 60000000 Then hz = FromBcdBE(s, 1, 4) * 10

        If hz < 100000 OrElse hz > 60000000 Then hz = FromBcdBE(s, 2, 4) * 10
        If hz < 100000 OrElse hz > 60000000 Then
            hz = 0
            Return False
        End If

        mode = Yaesu747Mode(s(Ft747ModeOffset))

        Return True

    End Function

    Private Shared Function Yaesu747Mode(ByVal b As Byte) As String
        ' Bits are tested from 10 down to 01, so the highest set bit decides the mode.
        If (b And &H10) <> 0 Then Return "LSB"
        If (b And &H8) <> 0 Then Return "USB"
        If (b And &H4) <> 0 Then Return "CW"
        If (b And &H2) <> 0 Then Return "AM"
        If (b And &H1) <> 0 Then Return "FM"
        Return "MODE-" & b.ToString("X2")
    End Function


    ' Kirim byte satu per satu dengan jeda (untuk radio CAT lama).

    Private Sub TulisPelan(ByVal b() As Byte)

        For i As Integer = 0 To b.Length - 1
            port.Write(b, i, 1)


            ' There is no pause after the last byte. The delay is Shared, so changing it affects
            ' every instance, and 0 turns it off.
            If i < b.Length - 1 AndAlso Ft747ByteDelayMs > 0 Then Thread.Sleep(Ft747ByteDelayMs)

        Next
    End Sub

    ' Jeda antar byte saat menulis ke FT-747.

    Public Shared Ft747ByteDelayMs As Integer = 5

    ' Membaca sampai count byte, timeout, atau data berhenti mengalir
    ' lebih dari 300 ms setelah data pertama diterima.

    Private Function BacaSampai(ByVal count As Integer, ByVal timeoutMs As Integer) As Byte()

        Dim s As New List(Of Byte)
        Dim mulai As Stopwatch = Stopwatch.StartNew()
        Dim sejakData As Stopwatch = Stopwatch.StartNew()
        Dim tmp(511) As Byte
        While s.Count < count AndAlso mulai.ElapsedMilliseconds < timeoutMs
            Dim avail As Integer = port.BytesToRead
            If avail <= 0 Then
                ' Once data has started, 300 ms of silence ends the read. Before the first byte,
                ' only timeoutMs applies. A short block is returned, not Nothing.
                If s.Count > 0 AndAlso sejakData.ElapsedMilliseconds > 300 Then Exit While
                Thread.Sleep(10)

                Continue While

            End If
            ' Reads are capped at the remaining count and the 512-byte buffer, so at most count
            ' bytes are kept.
            Dim dibaca As Integer = port.Read(tmp, 0, Math.Min(avail, Math.Min(tmp.Length, count - s.Count)))
            For i As Integer = 0 To dibaca - 1
                s.Add(tmp(i))
            Next

            sejakData.Restart()
        End While
        lastRx = s.ToArray()
        Return lastRx

    End Function

    ' Membaca tepat count byte; Nothing jika kurang sampai timeout.

    Private Function BacaPas(ByVal count As Integer, ByVal timeoutMs As Integer) As Byte()
        Dim blok(count - 1) As Byte
        Dim got As Integer = 0
        Dim mulai As Stopwatch = Stopwatch.StartNew()

        While got < count AndAlso mulai.ElapsedMilliseconds < timeoutMs
            If port.BytesToRead <= 0 Then
                Thread.Sleep(10)

                Continue While

            End If
            got += port.Read(blok, got, Math.Min(count - got, port.BytesToRead))

        End While

        Dim nyata() As Byte = New Byte(got - 1) {}
        Array.Copy(blok, nyata, got)


        lastRx = nyata
        ' The partial bytes stay in lastRx for Diagnosa even when Nothing is returned.
        If got <> count Then Return Nothing

        Return blok

    End Function


    ' ---------------- Diagnosa ----------------------------------
    ' Teks singkat tentang byte yang diterima dari radio.

    Private Shared Function Diagnosa(ByVal rx() As Byte) As String
        If rx Is Nothing OrElse rx.Length = 0 Then Return "Tidak ada 1 byte pun yang diterima dari radio."
        Dim hex As New StringBuilder

        ' Only the first 16 bytes are shown, followed by an ellipsis.
        For i As Integer = 0 To Math.Min(rx.Length, 16) - 1
            hex.Append(rx(i).ToString("X2")).Append(" "c)
        Next

        If rx.Length > 16 Then hex.Append("...")
        Return "Diterima " & rx.Length & " byte: " & hex.ToString().Trim() & " (data ada tapi tidak bisa dibaca)."
    End Function

    ' ---------------- Penulisan ke port -------------------------

    Private Sub TulisAscii(ByVal s As String)
        Dim b() As Byte = Encoding.ASCII.GetBytes(s)
        port.Write(b, 0, b.Length)
    End Sub

    Private Sub TulisByte(ByVal b() As Byte)
        port.Write(b, 0, b.Length)
    End Sub

    ' ---------------- Konversi BCD <-> Hz -----------------------
    ' LE: byte awal berisi dua digit terkecil.
    ' BE: byte awal berisi dua digit terbesar.
    Public Shared Function FromBcdLE(ByVal b() As Byte, ByVal start As Integer, ByVal len As Integer) As Long
        Dim hasil As Long = 0
        Dim kali As Long = 1
        For i As Integer = 0 To len - 1
            Dim nilai As Integer = b(start + i)
            ' Example: 00 40 07 14 00 decodes to 14,074,000.
            hasil += ((nilai And &HF) + 10 * (nilai >> 4)) * kali

            kali *= 100
        Next
        Return hasil
    End Function

    ''' <summary>
    ''' Only the lowest len*2 digits are kept. v must not be negative. SetFrequency keeps queued
    ''' values positive by rejecting hz &lt;= 0.
    ''' </summary>
    Public Shared Function ToBcdLE(ByVal v As Long, ByVal len As Integer) As Byte()

        Dim b(len - 1) As Byte
        For i As Integer = 0 To len - 1
            Dim pasang As Integer = CInt(v Mod 100)
            b(i) = CByte(((pasang \ 10) << 4) Or (pasang Mod 10))

            v \= 100

        Next
        Return b

    End Function

    Public Shared Function FromBcdBE(ByVal b() As Byte, ByVal start As Integer, ByVal len As Integer) As Long
        Dim hasil As Long = 0
        For i As Integer = 0 To len - 1
            Dim nilai As Integer = b(start + i)
            ' Nibbles above 9 are not rejected; each adds its raw value.
            hasil = hasil * 100 + (nilai >> 4) * 10 + (nilai And &HF)
        Next
        Return hasil

    End Function

    ''' <summary>
    ''' Example: 1,407,400 with len 4 gives 01 40 74 00.
    ''' </summary>
    Public Shared Function ToBcdBE(ByVal v As Long, ByVal len As Integer) As Byte()
        Dim b() As Byte = ToBcdLE(v, len)
        Array.Reverse(b)
        Return b
    End Function


    ' ================= Pemetaan ke logger -----------------------
    ' Mode radio CAT ke mode logger (SSB, CW, RTTY, FM, AM).
    ' Nothing berarti mode logger tidak diubah.

    Public Shared Function KeModeLogger(ByVal modeRadio As String, ByVal modeSekarang As String) As String
        Select Case modeRadio

            ' On LSB or USB, a data mode already set in the logger is kept. Nothing tells the
            ' caller to leave the logger mode alone, and DATA and unknown modes also map to
            ' Nothing.
            Case "LSB", "USB"
                ' Mode data digital berjalan di atas SSB: biarkan.
                If modeSekarang = "FT8" OrElse modeSekarang = "FT4" OrElse modeSekarang = "PSK31" OrElse modeSekarang = "RTTY" Then Return Nothing
                Return "SSB"

            Case "CW", "CW-R" : Return "CW"
            Case "RTTY", "RTTY-R" : Return "RTTY"
            Case "FM" : Return "FM"
            Case "AM" : Return "AM"
            Case Else : Return Nothing


        End Select
    End Function

    ' Band amatir dari frekuensi. Nothing bila di luar band.

    Public Shared Function KeBand(ByVal hz As Long) As String
        ' Both band edges are inclusive. Example: 14,074,000 Hz is 14074 kHz, which is 20m.
        ' 5,357,000 Hz falls between bands and returns Nothing.
        Dim khz As Double = hz / 1000.0
        If khz >= 1800 AndAlso khz <= 2000 Then Return "160m"
        If khz >= 3500 AndAlso khz <= 4000 Then Return "80m"
        If khz >= 7000 AndAlso khz <= 7300 Then Return "40m"

        If khz >= 10100 AndAlso khz <= 10150 Then Return "30m"

        If khz >= 14000 AndAlso khz <= 14350 Then Return "20m"

        If khz >= 18068 AndAlso khz <= 18168 Then Return "17m"
        If khz >= 21000 AndAlso khz <= 21450 Then Return "15m"
        If khz >= 24890 AndAlso khz <= 24990 Then Return "12m"
        If khz >= 28000 AndAlso khz <= 29700 Then Return "10m"

        If khz >= 50000 AndAlso khz <= 54000 Then Return "6m"
        If khz >= 144000 AndAlso khz <= 148000 Then Return "2m"
        If khz >= 420000 AndAlso khz <= 450000 Then Return "70cm"
        If khz >= 1240000 AndAlso khz <= 1300000 Then Return "23cm"

        If khz >= 2300000 AndAlso khz <= 2450000 Then Return "13cm"
        If khz >= 10000000 AndAlso khz <= 10500000 Then Return "3cm"


        Return Nothing
    End Function

    ' Format frekuensi dalam MHz untuk ditampilkan.

    Public Shared Function KeTeksMHz(ByVal hz As Long) As String

        ' Three to six decimals, with a dot in any culture. Example: 14,074,000 gives 14.074 and
        ' 14,074,500 gives 14.0745.
        Return (hz / 1000000.0).ToString("0.000###", CultureInfo.InvariantCulture)

    End Function

    ' Teks frekuensi ke Hz: di bawah 1000 dianggap MHz, selain itu kHz.
    Public Shared Function DariTeks(ByVal teks As String) As Long

        ' Commas become dots, so 14,074 is read as 14.074 MHz, not as a thousands separator.
        Dim t As String = If(teks, "").Trim().Replace(","c, "."c)

        Dim d As Double
        If Not Double.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, d) OrElse d <= 0 Then Return 0
        ' Example: 14.074 gives 14,074,000 Hz, and 7000 is taken as kHz, giving 7,000,000 Hz. A
        ' result of 0 means unreadable or not positive, and SetFrequency ignores it.
        If d < 1000 Then Return CLng(Math.Round(d * 1000000.0))

        Return CLng(Math.Round(d * 1000.0))

    End Function



End Class

' Hasil pencarian data callsign.
Public Class HasilDx

    Public Ditemukan As Boolean
    Public Callsign As String = ""
    Public Nama As String = ""
    Public Kota As String = ""
    Public Negara As String = ""
    Public State As String = ""
    Public Grid As String = ""
    Public Sumber As String = ""

    Public Pesan As String = ""

    Public ReadOnly Property Wilayah() As String
        Get
            ' With both filled this gives "State, Negara". Otherwise it gives whichever one is not
            ' empty.
            If State <> "" AndAlso Negara <> "" Then Return State & ", " & Negara
            Return If(Negara = "", State, Negara)
        End Get
    End Property


End Class
