<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Pembantu tes: database sendiri di folder tes, pencarian kontrol, dan penanganan dialog modal.
Friend Module Bantu

    ' Setiap tes mulai dari tabel kosong di qsolog.db milik tes: Application.StartupPath di sini adalah
    ' folder test host, bukan folder program pengguna.
    Friend Sub DatabaseBaru()
        Database.InitializeDatabase()
        Using conn As New System.Data.SQLite.SQLiteConnection("Data Source=" & Database.DbPath & ";Version=3;")
            conn.Open()
            Using cmd As New System.Data.SQLite.SQLiteCommand("DELETE FROM QSO; DELETE FROM Kegiatan; DELETE FROM CallbookLocal;", conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Friend Function Kegiatan(nama As String, Optional stasiun As String = "YB1TES", Optional grid As String = "OI33AW") As Integer
        Return CInt(Database.InsertKegiatan(nama, stasiun, "YD1OPR", grid))
    End Function

    Friend Function Qso(kegiatanId As Integer, callsign As String, band As String, mode As String,
                        Optional tanggal As String = "2026-12-15", Optional waktu As String = "07:11:05",
                        Optional freq As String = "7.085", Optional grid As String = "", Optional nama As String = "") As Long
        Return Database.InsertQso(kegiatanId, callsign, band, freq, "", mode, "", "", tanggal, waktu,
                                  "59", "57", "001", "012", grid, nama, "JAWA BARAT", "", "BANDUNG")
    End Function

    Friend Function Semua(Of T As Control)(induk As Control) As List(Of T)
        Dim hasil As New List(Of T)
        For Each c As Control In induk.Controls
            If TypeOf c Is T Then hasil.Add(CType(c, T))
            hasil.AddRange(Semua(Of T)(c))
        Next
        Return hasil
    End Function

    Friend Function Tombol(induk As Control, teks As String) As Button
        Return Semua(Of Button)(induk).Single(Function(b) b.Text = teks)
    End Function

    ' Menjalankan aksi; setiap form modal lain yang muncul selama itu diberikan ke penangan.
    Friend Sub DenganDialog(aksi As Action, penangan As Action(Of Form))
        Dim sudah As New HashSet(Of Form)
        Using t As New Timer With {.Interval = 50}
            AddHandler t.Tick, Sub()
                                   For Each f In Application.OpenForms.Cast(Of Form).ToList()
                                       If f.Modal AndAlso sudah.Add(f) Then penangan(f)
                                   Next
                               End Sub
            t.Start()
            aksi()
        End Using
    End Sub

    ' Menekan tombol berteks itu pada form dialog (MessageBox juga).
    Friend Sub Tekan(f As Form, teks As String)
        Tombol(f, teks).PerformClick()
    End Sub

End Module
