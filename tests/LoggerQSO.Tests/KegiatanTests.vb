' Mulai program dan dialog kegiatan, dijalankan seperti oleh pengguna.
Public Class KegiatanTests

    ''' <summary>
    ''' xUnit creates a new instance of the test class for each fact, so DatabaseBaru runs again
    ''' before every test in this class.
    ''' </summary>
    Public Sub New()
        DatabaseBaru()
    End Sub

    <Fact>
    Public Sub MulaiMemintaKegiatanLaluMenampilkannya()
        Kegiatan("Lomba HUT", "YB1ABC", "OI33AW")
        Using utama As New FrmMain
            ' DenganDialog gets two things: the action that shows the main form, and a handler for
            ' the forms that appear. The handler answers only the activity dialog, by pressing
            ' PILIH, and leaves any other form alone.
            DenganDialog(Sub() utama.Show(), Sub(f) If TypeOf f Is FrmKegiatan Then Tekan(f, "PILIH"))
            ' Assert.Contains on a list of strings looks for an exact match, so each expected text
            ' must equal one whole label text, including the two spaces on each side of the pipes.
            Dim teks = Semua(Of Label)(utama).Select(Function(l) l.Text).ToList()
            Assert.Contains("Lomba HUT", teks)
            Assert.Contains("Stasiun: YB1ABC  |  Op: YD1OPR  |  Grid: OI33AW", teks)
            Assert.Contains("QSO: 0", teks)
        End Using
    End Sub

    <Fact>
    Public Sub BatalSaatMulaiMenutupProgram()
        Using utama As New FrmMain
            ' Pressing Batal on the activity dialog that opens at start must leave the main form
            ' hidden.
            DenganDialog(Sub() utama.Show(), Sub(f) If TypeOf f Is FrmKegiatan Then Tekan(f, "Batal"))
            ' DoEvents runs the pending window messages first, so Visible is read after the form
            ' has reacted to the cancel.
            Application.DoEvents()
            Assert.False(utama.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub KegiatanDibuatDiubahLaluDipilih()
        Using dlg As New FrmKegiatan
            dlg.Show()
            Dim kotak = Semua(Of TextBox)(dlg)
            ' The boxes are filled by index as name, station, operator and grid, so the order that
            ' Semua returns must stay like that. The lowercase input is expected back in upper
            ' case.
            kotak(0).Text = "Field Day" : kotak(1).Text = "yb1abc" : kotak(2).Text = "yd1xyz" : kotak(3).Text = "oi33aw"
            Tekan(dlg, "Buat Baru")
            kotak(0).Text = "Field Day 2026"
            Tekan(dlg, "Simpan Perubahan")
            ' Saving the change must update the row just created, so the grid still holds exactly
            ' one row after both steps.
            Assert.Equal(1, Semua(Of DataGridView)(dlg).Single().Rows.Count)

            Tekan(dlg, "PILIH")
            ' Only one activity exists, so the first row of the list is the one that was saved and
            ' chosen.
            Dim r = Database.GetKegiatanList().Rows(0)
            Assert.Equal(CInt(r("Id")), dlg.KegiatanTerpilihId)
            Assert.Equal("Field Day 2026", dlg.KegiatanTerpilihNama)
            Assert.Equal("YB1ABC", dlg.KegiatanTerpilihCallsignStasiun)
            Assert.Equal("YD1XYZ", dlg.KegiatanTerpilihCallsignOperator)
            Assert.Equal("OI33AW", dlg.KegiatanTerpilihGrid)
            Assert.Equal(DialogResult.OK, dlg.DialogResult)
        End Using
    End Sub

    <Fact>
    Public Sub NamaKosongTidakDisimpan()
        Using dlg As New FrmKegiatan
            dlg.Show()
            ' Only the station callsign is filled in and the name stays empty.
            Semua(Of TextBox)(dlg)(1).Text = "YB1ABC"
            Dim judul As String = Nothing
            ' Buat Baru should raise a box titled Validasi. The handler records its title and
            ' presses OK so the test does not hang on it.
            DenganDialog(Sub() Tekan(dlg, "Buat Baru"), Sub(f)
                                                           judul = f.Text
                                                           Tekan(f, "OK")
                                                       End Sub)
            Assert.Equal("Validasi", judul)
            Assert.Equal(0, Database.GetKegiatanList().Rows.Count)
        End Using
    End Sub

End Class
