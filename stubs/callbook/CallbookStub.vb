' STAND-IN, not the real service: replaces the online callbook servers that CallbookService.vb
' calls (callbook.example, radio-backup.example, lookup2.callbook.example,
' lookup3.callbook.example, files.backup.example). It answers their paths over HTTPS on
' 127.0.0.1 from a made-up data file (callbook.csv in this folder) by real lookup; start.sh
' makes the certificate and points the five names here.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports System.Web.Script.Serialization

Module CallbookStub

    ' Callsign -> callsign, nama, provinsi, kota, grid, tingkat, status, berlaku.
    Private ReadOnly data As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)

    ' Arguments: data file, PFX certificate (empty password), optional port (default 443).
    Sub Main(args As String())
        For Each ln In File.ReadAllLines(args(0), Encoding.UTF8).Skip(1)
            Dim kolom = ln.Split(","c).Select(Function(k) k.Trim()).ToArray()
            If kolom.Length >= 8 Then data(kolom(0)) = kolom
        Next
        Dim cert As New X509Certificate2(args(1), "")
        Dim server As New TcpListener(IPAddress.Loopback, If(args.Length > 2, CInt(args(2)), 443))
        server.Start()
        Console.WriteLine("callbook stand-in: " & data.Count & " callsign, " & server.LocalEndpoint.ToString())
        While True
            Dim client = server.AcceptTcpClient()
            ThreadPool.QueueUserWorkItem(Sub() Layani(client, cert))
        End While
    End Sub

    Private Sub Layani(client As TcpClient, cert As X509Certificate2)
        Try
            Using ssl As New SslStream(client.GetStream(), False)
                ssl.AuthenticateAsServer(cert, False, SslProtocols.Tls12, False)
                Dim reader As New StreamReader(ssl, Encoding.ASCII)
                Dim permintaan As String = reader.ReadLine()   ' GET /path?query HTTP/1.1
                Do While reader.ReadLine() <> ""               ' header sampai baris kosong
                Loop
                Dim status As String = "200 OK", jenis As String = "application/json"
                Dim isi As String = Jawab(permintaan.Split(" "c)(1), status, jenis)
                Dim badan = Encoding.UTF8.GetBytes(isi)
                Dim kepala = Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf &
                    "Content-Type: " & jenis & "; charset=utf-8" & vbCrLf &
                    "Content-Length: " & badan.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                ssl.Write(kepala)
                ssl.Write(badan)
                ssl.Flush()
            End Using
            client.Close()
        Catch ex As Exception
            Console.Error.WriteLine("callbook stand-in: " & ex.Message)
        End Try
    End Sub

    Private Function Parameter(query As String, nama As String) As String
        For Each bagian In query.TrimStart("?"c).Split("&"c)
            Dim kv = bagian.Split(New Char() {"="c}, 2)
            If kv.Length = 2 AndAlso kv(0) = nama Then Return Uri.UnescapeDataString(kv(1).Replace("+", " ")).Trim()
        Next
        Return ""
    End Function

    Private Function Jawab(target As String, ByRef status As String, ByRef jenis As String) As String
        Dim tanya As Integer = target.IndexOf("?"c)
        Dim path As String = If(tanya < 0, target, target.Substring(0, tanya))
        Dim query As String = If(tanya < 0, "", target.Substring(tanya))
        Dim json As New JavaScriptSerializer()
        Dim baris As String() = Nothing
        data.TryGetValue(Parameter(query, "callsign"), baris)

        Select Case path
            Case "/aa/proxy.php"
                If baris Is Nothing Then Return json.Serialize(New Dictionary(Of String, Object) From {{"found", False}})
                Return json.Serialize(New Dictionary(Of String, Object) From {{"found", True}, {"data", New Dictionary(Of String, Object) From {
                    {"nama", baris(1)}, {"provinsi", baris(2)}, {"tingkat", baris(5)}, {"status", baris(6)}, {"masa_berlaku", baris(7)}}}})
            Case "/1xy/index.php", "/lookup.php"
                If baris Is Nothing Then Return json.Serialize(New Dictionary(Of String, Object) From {{"error", "Not Found"}})
                Return json.Serialize(New Dictionary(Of String, Object) From {
                    {"nama", baris(1)}, {"provinsi", baris(2)}, {"kota", baris(3)}, {"grid", baris(4)},
                    {"tingkat", baris(5)}, {"status", baris(6)}, {"masa_berlaku", baris(7)}})
            Case "/callbook_csv.php", "/db/callbook.csv"
                jenis = "text/csv"
                Return "CALLSIGN,NAMA,PROVINSI,KOTA,GRID" & vbCrLf &
                    String.Join(vbCrLf, data.Values.Select(Function(b) String.Join(",", b.Take(5)))) & vbCrLf
            Case Else
                status = "404 Not Found"
                Return json.Serialize(New Dictionary(Of String, Object) From {{"error", "unknown path"}})
        End Select
    End Function

End Module
