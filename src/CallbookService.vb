Imports System.IO
Imports System.Net
Imports System.Text

Module CallbookService

    Private ReadOnly DomainUtama As String = "https://callbook.example/aa/proxy.php?callsign="
    Private ReadOnly DomainBackup As String = "https://radio-backup.example/aa/proxy.php?callsign="
    
    ' Menambahkan &ajax=1 agar server tidak mengembalikan tabel HTML penuh,
    ' tapi langsung data kotanya saja (AJAX).
    Private ReadOnly UrlDetail() As String = {
    "https://callbook.example/1xy/index.php?ajax=1&callsign=",
    "https://lookup2.callbook.example/lookup.php?callsign=",
    "https://lookup3.callbook.example/lookup.php?callsign="
}

    Public InfoSyncTerakhir As String = ""

    ' ===================== PENCARIAN & SINKRONISASI =====================

    ' Pembaca nilai yang aman (null-safe) dari hasil JSON.
    Private Function AmanKeString(ByVal nilai As Object) As String
        If nilai Is Nothing Then Return ""
        Return nilai.ToString()
    End Function

    ' Pencarian khusus tabel LOKAL (dipakai form Database Callsign).
    Public Function CariCallsignLokalSaja(ByVal callsign As String) As CallbookResult
        ' callsign must not be Nothing. It is trimmed and upper-cased so that lookups and stored
        ' keys share one form.
        callsign = callsign.Trim().ToUpper()
        Dim r As DataRow = Database.GetCallbookLocal(callsign)

        If r IsNot Nothing Then
            Dim hasil As New CallbookResult()
            hasil.Callsign = callsign
            ' A NULL database value turns into "" through DBNull.ToString.
            hasil.Nama = r("Nama").ToString()
            hasil.Provinsi = r("Provinsi").ToString()
            hasil.Grid = r("Grid").ToString()
            hasil.Alamat = r("Alamat").ToString()
            hasil.Kota = KotaDariBaris(r)
            hasil.Sumber = "LOKAL"
            hasil.Ditemukan = True
            Return BacaInfoIzin(hasil)
        End If

        Dim tidak As New CallbookResult()
        tidak.Callsign = callsign
        tidak.Ditemukan = False
        Return tidak
    End Function

    Public Function CariCallsign(ByVal callsign As String) As CallbookResult
        callsign = callsign.Trim().ToUpper()

        Dim hasilLokal As New CallbookResult()
        Dim rowLokal As DataRow = Database.GetCallbookLocal(callsign)

        If rowLokal IsNot Nothing Then
            hasilLokal.Callsign = callsign
            hasilLokal.Nama = rowLokal("Nama").ToString()
            hasilLokal.Provinsi = rowLokal("Provinsi").ToString()
            hasilLokal.Grid = rowLokal("Grid").ToString()
            hasilLokal.Alamat = rowLokal("Alamat").ToString()
            hasilLokal.Kota = KotaDariBaris(rowLokal) ' Ambil langsung dari kolom Kota

            hasilLokal.Sumber = "LOKAL"
            hasilLokal.Ditemukan = True

            ' BacaInfoIzin changes hasilLokal in place, so its return value is not needed here.
            BacaInfoIzin(hasilLokal)

            ' Jika data lokal kurang lengkap (Kota, Grid, Tingkat atau Status kosong), 
            ' diam-diam ambil sisanya dari server online tanpa menimpa data yang ada.
            If hasilLokal.Kota = "" OrElse hasilLokal.Grid = "" OrElse hasilLokal.Tingkat = "" OrElse hasilLokal.StatusIzin = "" Then
                Dim detailLengkap = AmbilDetailOnline(callsign)
                If detailLengkap IsNot Nothing Then
                    Dim adaUpdate As Boolean = False

                    ' Each field is filled only when the local value is empty, so local data is
                    ' never overwritten by online data.
                    If hasilLokal.Kota = "" AndAlso detailLengkap("kota") <> "" Then
                        hasilLokal.Kota = detailLengkap("kota") : adaUpdate = True
                    End If
                    If hasilLokal.Grid = "" AndAlso detailLengkap("grid") <> "" Then
                        hasilLokal.Grid = detailLengkap("grid") : adaUpdate = True
                    End If
                    If hasilLokal.Tingkat = "" AndAlso detailLengkap("tingkat") <> "" Then
                        hasilLokal.Tingkat = detailLengkap("tingkat") : adaUpdate = True
                    End If
                    If hasilLokal.StatusIzin = "" AndAlso detailLengkap("status") <> "" Then
                        hasilLokal.StatusIzin = detailLengkap("status") : adaUpdate = True
                    End If
                    If hasilLokal.MasaBerlaku = "" AndAlso detailLengkap("masa_berlaku") <> "" Then
                        hasilLokal.MasaBerlaku = detailLengkap("masa_berlaku") : adaUpdate = True
                    End If
                    If hasilLokal.Nama = "" AndAlso detailLengkap("nama") <> "" Then
                        hasilLokal.Nama = detailLengkap("nama") : adaUpdate = True
                    End If
                    If hasilLokal.Provinsi = "" AndAlso detailLengkap("provinsi") <> "" Then
                        hasilLokal.Provinsi = detailLengkap("provinsi") : adaUpdate = True
                    End If

                    ' Jika berhasil mendapatkan data tambahan secara silent, update database lokal
                    If adaUpdate Then
                        ' Alamat doubles as storage for the licence fields. It is rebuilt in the
                        ' exact TeksInfoIzin format so that BacaInfoIzin can split it back into
                        ' Tingkat, Status and Berlaku on the next local lookup. Changing either
                        ' format alone loses those fields.
                        hasilLokal.Alamat = TeksInfoIzin(hasilLokal)
                        hasilLokal.Sumber = "LOKAL + callbook.example/1xy"
                        ' The stored Sumber keeps the row's original value, not the "LOKAL + ..."
                        ' label. An empty city is passed as Nothing rather than "".
                        Database.UpsertCallbookLocal(
                        callsign, hasilLokal.Nama, hasilLokal.Provinsi,
                        hasilLokal.Grid, hasilLokal.Alamat, rowLokal("Sumber").ToString(),
                        If(hasilLokal.Kota = "", Nothing, hasilLokal.Kota))
                    End If
                End If
            End If

            Return hasilLokal
        End If

        ' This is reached only when the callsign has no local row.
        Dim hasilOnline = CariCallsignOnline(callsign)

        If hasilOnline.Ditemukan Then
            Dim detail = AmbilDetailOnline(callsign)
            If detail IsNot Nothing Then
                ' Kota is taken from the detail answer even when it is empty, since this endpoint
                ' never supplies one.
                hasilOnline.Kota = detail("kota")
                ' Jika Grid dari database eksternal tidak disertakan, coba ambil dari 1xy
                If String.IsNullOrEmpty(hasilOnline.Grid) Then
                    hasilOnline.Grid = detail("grid")
                End If
            End If
            ' Only found results are stored. A callsign that is not found is looked up online
            ' again on every call.
            Database.UpsertCallbookLocal(hasilOnline.Callsign, hasilOnline.Nama, hasilOnline.Provinsi,
                                     hasilOnline.Grid, hasilOnline.Alamat, "ONLINE",
                                     If(hasilOnline.Kota = "", Nothing, hasilOnline.Kota))
        End If

        Return hasilOnline
    End Function

    Private Function CariCallsignOnline(ByVal callsign As String) As CallbookResult
        Dim hasil As CallbookResult = AmbilDariEndpoint(DomainUtama & Uri.EscapeDataString(callsign),
                                  callsign, "ONLINE (callbook.example)")
        If hasil.Ditemukan Then Return hasil

        ' The backup is tried both when the primary server fails and when it answers "not found".
        hasil = AmbilDariEndpoint(DomainBackup & Uri.EscapeDataString(callsign),
                                  callsign, "ONLINE (radio-backup.example - backup)")
        Return hasil
    End Function

    Private Function AmbilDariEndpoint(ByVal urlEndpoint As String,
                                   ByVal callsign As String,
                                   ByVal labelSumber As String) As CallbookResult
        Dim hasil As New CallbookResult()
        hasil.Callsign = callsign
        hasil.Ditemukan = False

        Try
            ' This sets the process-wide protocol list to TLS 1.2 alone, which affects every later
            ' request in the process.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Using client As New WebClient()
                client.Headers.Add("User-Agent", "Mozilla/5.0 (2DSVLoger-Compatible Logger)")
                client.Headers.Add("Referer", "https://callbook.example/aa/")
                client.Encoding = Encoding.UTF8

                Dim jsonData As String = client.DownloadString(urlEndpoint)

                ' Langsung pakai Web.Script.Serialization (bawaan .NET, tanpa Newtonsoft)
                Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()
                ' Invalid JSON, such as an HTML error page, throws here. So does a "data" value
                ' that is not an object at the CType below. Both end in the catch, which reports
                ' the callsign as not found.
                Dim json As Dictionary(Of String, Object) = serializer.Deserialize(Of Dictionary(Of String, Object))(jsonData)

                Dim isFound As Boolean = (json IsNot Nothing AndAlso json.ContainsKey("found") AndAlso
                                  Convert.ToBoolean(json("found")))

                If isFound AndAlso json.ContainsKey("data") Then
                    Dim dataObj As Dictionary(Of String, Object) = CType(json("data"), Dictionary(Of String, Object))

                    hasil.Nama = If(dataObj.ContainsKey("nama"), AmanKeString(dataObj("nama")), "")
                    hasil.Provinsi = If(dataObj.ContainsKey("provinsi"), AmanKeString(dataObj("provinsi")), "")
                    hasil.Tingkat = If(dataObj.ContainsKey("tingkat"), AmanKeString(dataObj("tingkat")), "")
                    hasil.StatusIzin = If(dataObj.ContainsKey("status"), AmanKeString(dataObj("status")), "")
                    hasil.MasaBerlaku = If(dataObj.ContainsKey("masa_berlaku"), AmanKeString(dataObj("masa_berlaku")), "")
                    ' Grid is always empty from this endpoint, so after a lookup here the grid
                    ' comes only from AmbilDetailOnline.
                    hasil.Grid = ""
                    ' Same layout as TeksInfoIzin, so BacaInfoIzin can parse it after this result
                    ' is stored.
                    hasil.Alamat = $"Tingkat: {hasil.Tingkat} | Status: {hasil.StatusIzin} | Berlaku s/d: {hasil.MasaBerlaku}"
                    hasil.Sumber = labelSumber
                    hasil.Ditemukan = True
                End If
            End Using

        Catch ex As Exception
            hasil.Ditemukan = False
        End Try

        Return hasil
    End Function

    ' Mengambil nilai kolom "Kota" dari sebuah baris dengan aman.
    ' Mengembalikan string kosong bila kolom tidak ada atau nilainya NULL.
    Private Function KotaDariBaris(r As DataRow) As String
        ' Older tables may lack the Kota column, and this returns "" instead of throwing.
        If r Is Nothing OrElse Not r.Table.Columns.Contains("Kota") OrElse r.IsNull("Kota") Then Return ""
        Return r("Kota").ToString().Trim()
    End Function

    ' Detail callsign (kota, grid, izin) dari beberapa server, saling melengkapi.
    Public Function AmbilDetailOnline(ByVal callsign As String) As Dictionary(Of String, String)
        Dim hasilAkhir As Dictionary(Of String, String) = Nothing

        ' Iterasi melalui URL detail. Jika data penting masih kosong, coba URL berikutnya.
        For Each urlDasar In UrlDetail
            Dim data = AmbilDetailDari(urlDasar, callsign)
            If data IsNot Nothing Then
                ' Jika ada data, lengkapi kolom yang masih kosong
                If hasilAkhir Is Nothing Then
                    hasilAkhir = data
                Else
                    ' Hanya update jika di hasilAkhir masih kosong
                    For Each kunci In data.Keys
                        ' Every dictionary from AmbilDetailDari holds all seven keys, so this
                        ' indexing cannot miss.
                        If hasilAkhir(kunci) = "" AndAlso data(kunci) <> "" Then
                            hasilAkhir(kunci) = data(kunci)
                        End If
                    Next
                End If

                ' Berhenti mencoba jika SEMUA data penting sudah terisi (sinkronisasi lengkap)
                If hasilAkhir("grid") <> "" AndAlso hasilAkhir("kota") <> "" AndAlso hasilAkhir("tingkat") <> "" Then
                    Exit For
                End If
            End If
        Next
        Return hasilAkhir
    End Function

    ' Membaca detail JSON dari satu server.
    Private Function AmbilDetailDari(ByVal urlDasar As String, ByVal callsign As String) As Dictionary(Of String, String)
        Try
            ' Memaksa penggunaan protokol TLS 1.2 agar aman dan diterima oleh server HTTPS modern
            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12

            ' Bangun URL detail dari URL dasar dan callsign
            Dim urlDetail As String = urlDasar & Uri.EscapeDataString(callsign.Trim().ToUpper())
            Dim request As HttpWebRequest = CType(WebRequest.Create(urlDetail), HttpWebRequest)
            ' Both connect and read are limited to 4 seconds. A slow server ends in the catch, and
            ' the next URL is tried.
            request.Timeout = 4000
            request.ReadWriteTimeout = 4000
            request.UserAgent = "Mozilla/5.0 (SYRENIX-Logger)"

            Dim jsonData As String
            Using response As WebResponse = request.GetResponse()
                Using reader As StreamReader = New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                    jsonData = reader.ReadToEnd()
                End Using
            End Using

            ' Memanfaatkan System.Web.Script.Serialization bawaan Framework .NET
            Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()
            Dim json As Dictionary(Of String, Object) = serializer.Deserialize(Of Dictionary(Of String, Object))(jsonData)

            If json Is Nothing Then Return Nothing

            ' Normalisasi format lama & baru.
            ' Format jenis proxy detail root response: {"status": "exists", "message": {...}}
            ' Jika format lama mengembalikan "error":"Not Found", deteksi dan tolak.
            If json.ContainsKey("error") Then Return Nothing

            If json.ContainsKey("status") AndAlso json.ContainsKey("message") Then
                Dim apiStatus As String = AmanKeString(json("status")).ToLower()
                ' Jika status bukan "exists" atau "ok", tolak.
                If apiStatus <> "exists" AndAlso apiStatus <> "ok" Then
                    Return Nothing
                End If
            End If
            If json.ContainsKey("ok") AndAlso Not Convert.ToBoolean(json("ok")) Then Return Nothing

            ' Baca payload dari "data" jika ada (format V2), jika tidak, ambil dari root (format V1/Lama)
            Dim dataObj As Dictionary(Of String, Object) = json
            ' "data" is used only when it is a JSON object; otherwise the root object is read as
            ' the payload.
            If json.ContainsKey("data") AndAlso TypeOf json("data") Is Dictionary(Of String, Object) Then
                dataObj = CType(json("data"), Dictionary(Of String, Object))
            End If

            ' Cek flag found jika disertakan
            If dataObj.ContainsKey("found") AndAlso Not Convert.ToBoolean(dataObj("found")) Then Return Nothing

            Dim hasil As New Dictionary(Of String, String)()
            ' All seven keys are always present, even if empty, because callers index them without
            ' ContainsKey.
            For Each kunci In {"nama", "provinsi", "kota", "grid", "tingkat", "status", "masa_berlaku"}
                hasil(kunci) = If(dataObj.ContainsKey(kunci), AmanKeString(dataObj(kunci)).Trim(), "")
            Next

            ' Jika format lama menggunakan kunci "masa_laku", petakan (map) nilainya ke "masa_berlaku"
            If hasil("masa_berlaku") = "" AndAlso dataObj.ContainsKey("masa_laku") Then
                hasil("masa_berlaku") = AmanKeString(dataObj("masa_laku")).Trim()
            End If

            ' Rapikan kota & grid sebelum dipakai
            hasil("kota") = RapikanKota(hasil("kota"))
            hasil("grid") = RapikanGrid(hasil("grid"))

            ' Tolak data yang kosong melompong di semua kolom informatif utama
            If hasil("nama") = "" AndAlso hasil("kota") = "" AndAlso hasil("tingkat") = "" Then
                Return Nothing
            End If
            Return hasil

        Catch
            ' Any failure gives Nothing, which makes AmbilDetailOnline move on to the next URL.
            Return Nothing
        End Try
    End Function

    ' Wrapper supaya form lama (FormCallbookOnline Call to AmbilKotaOnline) tidak crash.
    ' Cukup mengembalikan nilai kunci "kota" dari AmbilDetailOnline.
    Public Function AmbilKotaOnline(ByVal callsign As String) As String
        Dim detail = AmbilDetailOnline(callsign)
        ' This returns "" when no detail URL gave a usable answer.
        Return If(detail IsNot Nothing, detail("kota"), "")
    End Function
    ' Menyusun teks singkat info izin: "Tingkat: X | Status: Y | Berlaku s/d: Z"
    Private Function TeksInfoIzin(ByVal h As CallbookResult) As String
        Return $"Tingkat: {AmanKeString(h.Tingkat)} | Status: {AmanKeString(h.StatusIzin)} | Berlaku s/d: {AmanKeString(h.MasaBerlaku)}"
    End Function

    ' Kebalikan dari TeksInfoIzin: membedah teks menjadi properti terpisah.
    Private Function BacaInfoIzin(ByVal h As CallbookResult) As CallbookResult
        ' The lazy groups stop at the first " | ", so "Tingkat: A | Status: B | Berlaku s/d: C"
        ' gives A, B and C. An Alamat that does not match leaves the three fields unchanged.
        Dim m = System.Text.RegularExpressions.Regex.Match(
        AmanKeString(h.Alamat),
        "Tingkat:\s*(.*?)\s*\|\s*Status:\s*(.*?)\s*\|\s*Berlaku s/d:\s*(.*)$")
        If m.Success Then
            h.Tingkat = m.Groups(1).Value.Trim()
            h.StatusIzin = m.Groups(2).Value.Trim()
            h.MasaBerlaku = m.Groups(3).Value.Trim()
        End If
        ' Null fields become "" so that later emptiness checks and text building see a plain
        ' string.
        If h.Tingkat Is Nothing Then h.Tingkat = ""
        If h.StatusIzin Is Nothing Then h.StatusIzin = ""
        If h.MasaBerlaku Is Nothing Then h.MasaBerlaku = ""
        Return h
    End Function

    ' Merapikan grid locator Maidenhead.
    Public Function RapikanGrid(ByVal grid As String) As String
        grid = If(grid, "").Trim().ToUpper()

        ' This is a 4- or 6-character Maidenhead locator, checked after upper-casing. For example
        ' " jo22ab " becomes "JO22AB", while "JO2" or "XX99" becomes "".
        If System.Text.RegularExpressions.Regex.IsMatch(grid, "^[A-R]{2}[0-9]{2}([A-X]{2})?$") Then
            Return grid
        End If

        Return "" ' Digugurkan jika acak/sampah
    End Function

    ' Merapikan nama kota: huruf besar, awalan "KABUPATEN " disingkat menjadi "KAB. ".
    Private Function RapikanKota(ByVal kota As String) As String
        ' This throws on Nothing. Callers pass trimmed strings that are never Nothing.
        kota = kota.Trim().ToUpper()
        If kota.StartsWith("KABUPATEN ") Then
            ' "KABUPATEN " is 10 characters, so "kabupaten bandung" becomes "KAB. BANDUNG".
            kota = "KAB. " & kota.Substring(10)
        End If
        Return kota
    End Function

    ' Sinkronisasi callbook dari file CSV server (spasi tiap kolom dibersihkan).
    Public Function SinkronCallbookDariServer() As Integer
        ' Server utama menyajikan data LENGKAP (callsign;nama;provinsi;kota;grid).
        ' File CSV kedua dipertahankan sebagai sumber cadangan jika server utama
        ' sempat tidak bisa dihubungi.
        Dim kandidatUrl() As String = {
        "https://lookup2.callbook.example/callbook_csv.php",
        "https://files.backup.example/db/callbook.csv"
    }

        Dim kontenCSV As String = Nothing
        Dim urlTerpakai As String = ""
        Dim errAkhir As Exception = Nothing

        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        ' Ambil file CSV dari server (fail-over jika server utama gagal).
        For Each urlCandidate As String In kandidatUrl
            Try
                Using client As New WebClient()
                    client.Headers.Add("User-Agent", "Mozilla/5.0 (SYRENIX Logger)")
                    client.Encoding = Encoding.UTF8
                    kontenCSV = client.DownloadString(urlCandidate)
                End Using

                ' Sukses bila isi berupa file CSV beneran (bukan halaman error/putus di tengah).
                If kontenCSV IsNot Nothing AndAlso kontenCSV.Length > 100 Then
                    urlTerpakai = urlCandidate
                    Exit For
                End If
            Catch ex As Exception
                errAkhir = ex
                kontenCSV = Nothing
            End Try
        Next

        If urlTerpakai = "" Then
            ' No server gave a full CSV: the last one threw or answered too short.
            Throw New Exception("Server callbook tidak bisa dihubungi" & If(errAkhir IsNot Nothing, ": " & errAkhir.Message, "."))
        End If

        ' Listing vbCrLf before vbLf keeps Windows line endings from leaving a stray CR. Blank
        ' lines are dropped.
        Dim barisCsv() As String = kontenCSV.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        If barisCsv.Length = 0 Then Return 0

        ' Petakan kolom berdasarkan header.
        ' Indeks default disesuaikan dengan format lama; header file akan membetulkan letaknya.
        Dim idxCallsign As Integer = 0
        Dim idxNama As Integer = 1
        Dim idxProvinsi As Integer = 2
        Dim idxKota As Integer = -1
        Dim idxGrid As Integer = -1
        Dim mulai As Integer = 0

        Dim header = PecahCsv(barisCsv(0))
        If header.Count > 0 AndAlso header(0).Trim().ToUpper() = "CALLSIGN" Then
            mulai = 1
            For i As Integer = 0 To header.Count - 1
                Select Case header(i).Trim().ToUpper()
                    Case "CALLSIGN" : idxCallsign = i
                    Case "NAMA" : idxNama = i
                    Case "PROVINSI" : idxProvinsi = i
                    Case "KOTA", "KOTA/KAB", "KABUPATEN" : idxKota = i
                    Case "GRID", "GRIDSQUARE", "LOCATOR" : idxGrid = i
                End Select
            Next
        End If

        ' Baca semua baris CSV; spasi tiap kolom dibersihkan di sini.
        Dim amanKe As Func(Of List(Of String), Integer, String) =
    Function(kol As List(Of String), i As Integer) As String
        ' An out-of-range index, either -1 or a short row, yields "" instead of throwing.
        Return If(i >= 0 AndAlso i < kol.Count, kol(i).Trim(), "")
    End Function

        Dim dataList As New List(Of String())()
        For i As Integer = mulai To barisCsv.Length - 1
            Dim kolom = PecahCsv(barisCsv(i))
            Dim sCall As String = amanKe(kolom, idxCallsign).ToUpper()
            ' This skips rows without a callsign and any repeated header lines inside the file.
            If sCall.Length = 0 OrElse sCall = "CALLSIGN" Then Continue For

            Dim sKota As String = amanKe(kolom, idxKota)
            If sKota <> "" Then sKota = RapikanKota(sKota)

            dataList.Add(New String() {sCall, amanKe(kolom, idxNama), amanKe(kolom, idxProvinsi), sKota, RapikanGrid(amanKe(kolom, idxGrid))})
        Next

        Dim barisBerisiKota As Integer = dataList.Where(Function(x) x(3) <> "").Count()
        Dim barisBerisiGrid As Integer = dataList.Where(Function(x) x(4) <> "").Count()

        ' InfoSyncTerakhir is updated only after a download succeeds. "#,0" prints a count such as
        ' 12345 with a group separator, e.g. "12,345".
        InfoSyncTerakhir =
        "Sumber: " & New Uri(urlTerpakai).Host &
        "  ·  berisi Kota: " & barisBerisiKota.ToString("#,0") &
        "  ·  berisi Grid: " & barisBerisiGrid.ToString("#,0")

        Return Database.SyncCallbookMassalLengkap(dataList)
    End Function

    ' Pemecah baris CSV sederhana yang aman terhadap kolom berisi koma
    ' (mendukung kutip bergaya RFC4180, termasuk tanda kutip ganda di dalam kutip).
    Private Function PecahCsv(ByVal baris As String) As List(Of String)
        Dim hasil As New List(Of String)()
        Dim cur As New StringBuilder()
        Dim inQuote As Boolean = False
        Dim i As Integer = 0
        ' Only commas separate fields. For example, A,"B, C","x ""y""" gives A, then B, C, then x
        ' "y".
        Dim s As String = If(baris, "").TrimEnd(ControlChars.Cr)
        While i < s.Length
            Dim ch As Char = s(i)
            If inQuote Then
                If ch = """"c Then
                    If i + 1 < s.Length AndAlso s(i + 1) = """"c Then
                        cur.Append(""""c) : i += 1 ' kutip di dalam kutip -> kutip literal
                    Else
                        inQuote = False ' kutip penutup
                    End If
                Else
                    cur.Append(ch)
                End If
            Else
                ' A quote anywhere outside quotes starts quoted mode, even in the middle of a
                ' field.
                If ch = """"c Then
                    inQuote = True
                ElseIf ch = ","c Then
                    hasil.Add(cur.ToString()) : cur.Clear()
                Else
                    cur.Append(ch)
                End If
            End If
            i += 1
        End While
        ' The last field is always added. An empty line gives one empty field, and a trailing
        ' comma gives an empty last field.
        hasil.Add(cur.ToString())
        Return hasil
    End Function

    End Module
