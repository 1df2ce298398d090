' Stores a contact log in a SQLite file beside the executable. It holds Kegiatan rows, QSO rows
' tied to a Kegiatan by KegiatanId, and a CallbookLocal table keyed by callsign that every
' Kegiatan shares. InitializeDatabase must run first, because it creates the file and the tables
' and adds columns that older files lack. Every other public method opens its own connection
' through OpenConn, runs parameterised statements and closes it, so no connection or transaction
' is held between calls. The callbook writers differ in which stored values an empty incoming
' field keeps and which it clears.
Imports System.IO
Imports System.Data.SQLite

Module Database
    ''' <summary>
    ''' Worked out on each read from the application's startup folder, so the database file always
    ''' sits next to the executable.
    ''' </summary>
    Public ReadOnly Property DbPath As String
        Get
            Return Path.Combine(Application.StartupPath, "qsolog.db")
        End Get
    End Property

    Public Sub InitializeDatabase()
        ' SQLiteConnection.CreateFile makes an empty database file; the tables are then created
        ' below, so this step only matters on a first run.
        If Not File.Exists(DbPath) Then SQLiteConnection.CreateFile(DbPath)
        Using conn As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
            conn.Open()
            ' One batch of three CREATE TABLE IF NOT EXISTS statements runs through a single
            ' ExecuteNonQuery. On an existing file none of them changes a table that is already
            ' there, which is why the column additions follow.
            Dim q As String =
                "CREATE TABLE IF NOT EXISTS Kegiatan (" &
                "Id INTEGER PRIMARY KEY AUTOINCREMENT," &
                "NamaKegiatan TEXT NOT NULL," &
                "CallsignStasiun TEXT," &
                "CallsignOperator TEXT," &
                "GridLocator TEXT," &
                "TanggalDibuat TEXT);" &
                "CREATE TABLE IF NOT EXISTS QSO (" &
                "Id INTEGER PRIMARY KEY AUTOINCREMENT," &
                "KegiatanId INTEGER NOT NULL," &
                "Callsign TEXT NOT NULL," &
                "Band TEXT," &
                "Freq TEXT," &
                "FreqRx TEXT," &
                "Mode TEXT," &
                "PropMode TEXT," &
                "Satellite TEXT," &
                "TanggalUTC TEXT," &
                "WaktuUTC TEXT," &
                "RSTSent TEXT," &
                "RSTRcvd TEXT," &
                "SerialSent TEXT," &
                "SerialRcvd TEXT," &
                "Grid TEXT," &
                "Nama TEXT," &
                "Provinsi TEXT," &
                "Kota TEXT," &
                "Catatan TEXT," &
                "FOREIGN KEY(KegiatanId) REFERENCES Kegiatan(Id));" &
                "CREATE TABLE IF NOT EXISTS CallbookLocal (" &
                "Callsign TEXT PRIMARY KEY," &
                "Nama TEXT," &
                "Provinsi TEXT," &
                "Kota TEXT," &
                "Grid TEXT," &
                "Alamat TEXT," &
                "Sumber TEXT," &
                "TerakhirUpdate TEXT);"
            Using cmd As New SQLiteCommand(q, conn)
                cmd.ExecuteNonQuery()
            End Using
            ' tambah kolom jika tabel sudah ada dari versi lama
            CobaTambahKolom(conn, "QSO", "SerialSent", "TEXT")
            CobaTambahKolom(conn, "QSO", "SerialRcvd", "TEXT")
            CobaTambahKolom(conn, "QSO", "Kota", "TEXT")
            ' On a freshly created file all four columns already exist in the CREATE statements,
            ' so each of these calls fails and the error is ignored.
            CobaTambahKolom(conn, "CallbookLocal", "Kota", "TEXT")
        End Using
    End Sub

    ''' <summary>
    ''' Runs ALTER TABLE ... ADD COLUMN and swallows any exception. SQLite rejects a duplicate
    ''' column name, so a column that already exists leaves the schema unchanged instead of stopping
    ''' startup. Table, column and type are joined into the SQL text because identifiers cannot be
    ''' bound as parameters.
    ''' </summary>
    Private Sub CobaTambahKolom(conn As SQLiteConnection, tabel As String, kolom As String, tipe As String)
        Try
            Using cmd As New SQLiteCommand("ALTER TABLE " & tabel & " ADD COLUMN " & kolom & " " & tipe, conn)
                cmd.ExecuteNonQuery()
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns a connection that is already open; the caller owns it and disposes it with Using,
    ''' which closes it.
    ''' </summary>
    Private Function OpenConn() As SQLiteConnection
        Dim c As New SQLiteConnection("Data Source=" & DbPath & ";Version=3;")
        c.Open()
        Return c
    End Function

    ' ===== KEGIATAN =====

    Public Function GetKegiatanList() As DataTable
        Dim dt As New DataTable()
        Using conn = OpenConn()
            ' Ordering by Id DESC puts the most recently inserted Kegiatan first, and SELECT *
            ' makes the DataTable's columns mirror the table schema.
            Using cmd As New SQLiteCommand("SELECT * FROM Kegiatan ORDER BY Id DESC", conn)
                Using adp As New SQLiteDataAdapter(cmd)
                    adp.Fill(dt)
                End Using
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Inserts a Kegiatan and returns its new Id. Both statements run in one command, and
    ''' ExecuteScalar returns the last_insert_rowid value from the second one. Both callsigns and
    ''' the grid are uppercased, so none of those three arguments may be Nothing.
    ''' </summary>
    Public Function InsertKegiatan(nama As String, callsignStasiun As String, callsignOperator As String, grid As String) As Long
        Using conn = OpenConn()
            Dim q = "INSERT INTO Kegiatan (NamaKegiatan, CallsignStasiun, CallsignOperator, GridLocator, TanggalDibuat) VALUES (@nama, @cs, @co, @grid, @tgl); SELECT last_insert_rowid();"
            Using cmd As New SQLiteCommand(q, conn)
                cmd.Parameters.AddWithValue("@nama", nama)
                cmd.Parameters.AddWithValue("@cs", callsignStasiun.ToUpper())
                cmd.Parameters.AddWithValue("@co", callsignOperator.ToUpper())
                cmd.Parameters.AddWithValue("@grid", grid.ToUpper())
                ' TanggalDibuat is local time stored as yyyy-MM-dd HH:mm:ss text, which sorts
                ' correctly as a plain string.
                cmd.Parameters.AddWithValue("@tgl", Date.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                Return Convert.ToInt64(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Overwrites the name, both callsigns and the grid for the given Id, with the same uppercasing
    ''' as InsertKegiatan; TanggalDibuat keeps its first value. An Id with no matching row updates
    ''' nothing and raises no error.
    ''' </summary>
    Public Sub UpdateKegiatan(id As Integer, nama As String, callsignStasiun As String, callsignOperator As String, grid As String)
        Using conn = OpenConn()
            Dim q = "UPDATE Kegiatan SET NamaKegiatan=@nama, CallsignStasiun=@cs, CallsignOperator=@co, GridLocator=@grid WHERE Id=@id"
            Using cmd As New SQLiteCommand(q, conn)
                cmd.Parameters.AddWithValue("@nama", nama)
                cmd.Parameters.AddWithValue("@cs", callsignStasiun.ToUpper())
                cmd.Parameters.AddWithValue("@co", callsignOperator.ToUpper())
                cmd.Parameters.AddWithValue("@grid", grid.ToUpper())
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub DeleteKegiatan(id As Integer)
        Using conn = OpenConn()
            ' The Kegiatan's QSO rows are deleted before the Kegiatan itself, so no QSO is left
            ' with a KegiatanId pointing at a removed row. The single @id parameter serves both
            ' statements.
            Using cmd As New SQLiteCommand("DELETE FROM QSO WHERE KegiatanId=@id; DELETE FROM Kegiatan WHERE Id=@id", conn)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' ===== QSO =====

    Public Function GetQsoByKegiatan(kegiatanId As Integer) As DataTable
        Dim dt As New DataTable()
        Using conn = OpenConn()
            ' Returns the newest QSO first by Id; an unknown kegiatanId gives an empty table.
            Using cmd As New SQLiteCommand("SELECT * FROM QSO WHERE KegiatanId=@id ORDER BY Id DESC", conn)
                cmd.Parameters.AddWithValue("@id", kegiatanId)
                Using adp As New SQLiteDataAdapter(cmd)
                    adp.Fill(dt)
                End Using
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' A contact is a duplicate when the same Kegiatan already has that callsign on the same band
    ''' and mode. Both sides of the callsign comparison are uppercased, so case never matters there,
    ''' but Band and Mode must match exactly: 40m and 40M count as different bands here.
    ''' </summary>
    Public Function IsDupeQso(kegiatanId As Integer, callsign As String, band As String, mode As String) As Boolean
        Using conn = OpenConn()
            Dim q = "SELECT COUNT(*) FROM QSO WHERE KegiatanId=@id AND UPPER(Callsign)=@cs AND Band=@band AND Mode=@mode"
            Using cmd As New SQLiteCommand(q, conn)
                cmd.Parameters.AddWithValue("@id", kegiatanId)
                cmd.Parameters.AddWithValue("@cs", callsign.ToUpper())
                cmd.Parameters.AddWithValue("@band", band)
                cmd.Parameters.AddWithValue("@mode", mode)
                Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The next serial is the Kegiatan's QSO count plus one, padded to at least three digits: 4
    ''' QSOs give 005, and 999 give 1000. It comes from the row count, not from stored SerialSent
    ''' values.
    ''' </summary>
    Public Function GetNextSerial(kegiatanId As Integer) As String
        Using conn = OpenConn()
            Using cmd As New SQLiteCommand("SELECT COUNT(*) FROM QSO WHERE KegiatanId=@id", conn)
                cmd.Parameters.AddWithValue("@id", kegiatanId)
                Dim n = Convert.ToInt32(cmd.ExecuteScalar()) + 1
                Return n.ToString("000")
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Inserts one QSO and returns its new row Id through last_insert_rowid, as InsertKegiatan
    ''' does. Callsign and grid are uppercased, so they must not be Nothing. All other text is
    ''' stored as given, and a Nothing kota becomes an empty string.
    ''' </summary>
    Public Function InsertQso(kegiatanId As Integer, callsign As String, band As String, freq As String, freqRx As String,
                               mode As String, propMode As String, satellite As String,
                               tanggalUtc As String, waktuUtc As String,
                               rstSent As String, rstRcvd As String,
                               serialSent As String, serialRcvd As String,
                               grid As String, nama As String, provinsi As String, catatan As String,
                               Optional kota As String = "") As Long
        Using conn = OpenConn()
            Dim q = "INSERT INTO QSO (KegiatanId, Callsign, Band, Freq, FreqRx, Mode, " &
                    "PropMode, Satellite, TanggalUTC, WaktuUTC, RSTSent, RSTRcvd, " &
                    "SerialSent, SerialRcvd, Grid, Nama, Provinsi, Kota, Catatan) " &
                    "VALUES (@kid, @cs, @band, @freq, @freqrx, @mode, @prop, @sat, @tgl, @waktu, " &
                    "@rsts, @rstr, @sers, @serr, @grid, @nama, @prov, @kota, @cat); " &
                    "SELECT last_insert_rowid();"
            Using cmd As New SQLiteCommand(q, conn)
                cmd.Parameters.AddWithValue("@kid", kegiatanId)
                cmd.Parameters.AddWithValue("@cs", callsign.ToUpper())
                cmd.Parameters.AddWithValue("@band", band)
                cmd.Parameters.AddWithValue("@freq", freq)
                cmd.Parameters.AddWithValue("@freqrx", freqRx)
                cmd.Parameters.AddWithValue("@mode", mode)
                cmd.Parameters.AddWithValue("@prop", propMode)
                cmd.Parameters.AddWithValue("@sat", satellite)
                cmd.Parameters.AddWithValue("@tgl", tanggalUtc)
                cmd.Parameters.AddWithValue("@waktu", waktuUtc)
                cmd.Parameters.AddWithValue("@rsts", rstSent)
                cmd.Parameters.AddWithValue("@rstr", rstRcvd)
                cmd.Parameters.AddWithValue("@sers", serialSent)
                cmd.Parameters.AddWithValue("@serr", serialRcvd)
                cmd.Parameters.AddWithValue("@grid", grid.ToUpper())
                cmd.Parameters.AddWithValue("@nama", nama)
                cmd.Parameters.AddWithValue("@prov", provinsi)
                cmd.Parameters.AddWithValue("@kota", If(kota, ""))
                cmd.Parameters.AddWithValue("@cat", catatan)
                Return Convert.ToInt64(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Rewrites every editable column of the QSO with this Id using the same rules as InsertQso.
    ''' KegiatanId is not in the SET list, so a QSO always stays in its Kegiatan.
    ''' </summary>
    Public Sub UpdateQso(id As Long, callsign As String, band As String, freq As String, freqRx As String,
                          mode As String, propMode As String, satellite As String,
                          tanggalUtc As String, waktuUtc As String,
                          rstSent As String, rstRcvd As String,
                          serialSent As String, serialRcvd As String,
                          grid As String, nama As String, provinsi As String, catatan As String,
                          Optional kota As String = "")
        Using conn = OpenConn()
            Dim q = "UPDATE QSO SET Callsign=@cs, Band=@band, Freq=@freq, FreqRx=@freqrx, Mode=@mode, " &
                    "PropMode=@prop, Satellite=@sat, TanggalUTC=@tgl, WaktuUTC=@waktu, " &
                    "RSTSent=@rsts, RSTRcvd=@rstr, SerialSent=@sers, SerialRcvd=@serr, " &
                    "Grid=@grid, Nama=@nama, Provinsi=@prov, Kota=@kota, Catatan=@cat WHERE Id=@id"
            Using cmd As New SQLiteCommand(q, conn)
                cmd.Parameters.AddWithValue("@cs", callsign.ToUpper())
                cmd.Parameters.AddWithValue("@band", band)
                cmd.Parameters.AddWithValue("@freq", freq)
                cmd.Parameters.AddWithValue("@freqrx", freqRx)
                cmd.Parameters.AddWithValue("@mode", mode)
                cmd.Parameters.AddWithValue("@prop", propMode)
                cmd.Parameters.AddWithValue("@sat", satellite)
                cmd.Parameters.AddWithValue("@tgl", tanggalUtc)
                cmd.Parameters.AddWithValue("@waktu", waktuUtc)
                cmd.Parameters.AddWithValue("@rsts", rstSent)
                cmd.Parameters.AddWithValue("@rstr", rstRcvd)
                cmd.Parameters.AddWithValue("@sers", serialSent)
                cmd.Parameters.AddWithValue("@serr", serialRcvd)
                cmd.Parameters.AddWithValue("@grid", grid.ToUpper())
                cmd.Parameters.AddWithValue("@nama", nama)
                cmd.Parameters.AddWithValue("@prov", provinsi)
                cmd.Parameters.AddWithValue("@kota", If(kota, ""))
                cmd.Parameters.AddWithValue("@cat", catatan)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Id is the primary key, so there is at most one row; Nothing comes back when no QSO has that
    ''' Id.
    ''' </summary>
    Public Function GetQsoById(id As Long) As DataRow
        Dim dt As New DataTable()
        Using conn = OpenConn()
            Using cmd As New SQLiteCommand("SELECT * FROM QSO WHERE Id=@id", conn)
                cmd.Parameters.AddWithValue("@id", id)
                Using adp As New SQLiteDataAdapter(cmd)
                    adp.Fill(dt)
                End Using
            End Using
        End Using
        If dt.Rows.Count > 0 Then Return dt.Rows(0)
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes a single QSO by Id; an Id with no row changes nothing.
    ''' </summary>
    Public Sub DeleteQso(id As Integer)
        Using conn = OpenConn()
            Using cmd As New SQLiteCommand("DELETE FROM QSO WHERE Id=@id", conn)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' ===== CALLBOOK LOKAL =====
    ' Data callsign disimpan sekali, dipakai semua kegiatan.

    Public Function GetCallbookLocal(callsign As String) As DataRow
        Dim dt As New DataTable()
        Using conn = OpenConn()
            ' Callsign is the primary key, so this is an exact match on the uppercased argument.
            ' The argument is not trimmed, so surrounding spaces cause a miss, and Nothing is
            ' returned when no row matches.
            Using cmd As New SQLiteCommand("SELECT * FROM CallbookLocal WHERE Callsign=@cs", conn)
                cmd.Parameters.AddWithValue("@cs", callsign.ToUpper())
                Using adp As New SQLiteDataAdapter(cmd)
                    adp.Fill(dt)
                End Using
            End Using
        End Using
        If dt.Rows.Count > 0 Then Return dt.Rows(0)
        Return Nothing
    End Function

    ''' <summary>
    ''' Saves only a grid for a callsign: it tries an UPDATE first and runs an INSERT only when no
    ''' row changed. Callsign and grid are trimmed and uppercased. A new row gets empty Nama,
    ''' Provinsi and Alamat, Sumber MANUAL, and no Kota value, so its Kota stays NULL.
    ''' </summary>
    Public Sub SimpanGridCallbook(callsign As String, grid As String)
        Using conn = OpenConn()
            Dim cs = callsign.Trim().ToUpper()
            ' update dulu, insert kalau callsign belum ada
            Dim affected As Integer
            Using cmdU As New SQLiteCommand("UPDATE CallbookLocal SET Grid=@grid, TerakhirUpdate=@tgl WHERE Callsign=@cs", conn)
                cmdU.Parameters.AddWithValue("@cs", cs)
                cmdU.Parameters.AddWithValue("@grid", grid.Trim().ToUpper())
                cmdU.Parameters.AddWithValue("@tgl", Date.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                affected = cmdU.ExecuteNonQuery()
            End Using
            ' ExecuteNonQuery returns the number of rows changed, so 0 means the callsign had no
            ' row yet.
            If affected = 0 Then
                Using cmdI As New SQLiteCommand("INSERT INTO CallbookLocal (Callsign, Nama, Provinsi, Grid, Alamat, Sumber, TerakhirUpdate) VALUES (@cs, '', '', @grid, '', 'MANUAL', @tgl)", conn)
                    cmdI.Parameters.AddWithValue("@cs", cs)
                    cmdI.Parameters.AddWithValue("@grid", grid.Trim().ToUpper())
                    cmdI.Parameters.AddWithValue("@tgl", Date.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                    cmdI.ExecuteNonQuery()
                End Using
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Returns the trimmed Kota for a callsign. It returns an empty string when there is no row,
    ''' the column is absent, the value is NULL, or anything throws, so callers never get Nothing.
    ''' </summary>
    Public Function GetKotaCallbook(callsign As String) As String
        Try
            Dim row = GetCallbookLocal(callsign)
            If row Is Nothing OrElse Not row.Table.Columns.Contains("Kota") OrElse row.IsNull("Kota") Then Return ""
            Return Convert.ToString(row("Kota")).Trim()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Inserts or updates one callsign, choosing the path with a COUNT check. On update, NULLIF
    ''' turns an empty argument into NULL and COALESCE then keeps the stored value, so empty fields
    ''' never erase data. For example, an empty nama and provinsi P on a row holding Nama N leaves
    ''' Nama N and sets Provinsi P. Sumber and TerakhirUpdate are always overwritten. On insert
    ''' every argument is stored as given, and a Nothing kota becomes empty.
    ''' </summary>
    Public Sub UpsertCallbookLocal(callsign As String, nama As String, provinsi As String,
                                    grid As String, alamat As String, sumber As String,
                                    Optional kota As String = Nothing)
        Using conn = OpenConn()
            Dim q As String
            ' cek apakah callsign sudah ada
            Dim exists As Boolean
            ' The callsign is uppercased but not trimmed, here and below, which matches how
            ' GetCallbookLocal looks it up.
            Using cmdCek As New SQLiteCommand("SELECT COUNT(*) FROM CallbookLocal WHERE Callsign=@cs", conn)
                cmdCek.Parameters.AddWithValue("@cs", callsign.ToUpper())
                exists = Convert.ToInt32(cmdCek.ExecuteScalar()) > 0
            End Using
            If exists Then
                ' UPDATE: hanya timpa nilai tidak kosong
                q = "UPDATE CallbookLocal SET " &
                    "Nama=COALESCE(NULLIF(@nama, ''), Nama), " &
                    "Provinsi=COALESCE(NULLIF(@prov, ''), Provinsi), " &
                    "Grid=COALESCE(NULLIF(@grid, ''), Grid), " &
                    "Kota=COALESCE(NULLIF(@kota, ''), Kota), " &
                    "Alamat=COALESCE(NULLIF(@alamat, ''), Alamat), " &
                    "Sumber=@sumber, TerakhirUpdate=@tgl " &
                    "WHERE Callsign=@cs"
            Else
                ' INSERT: semua nilai langsung masuk
                q = "INSERT INTO CallbookLocal (Callsign, Nama, Provinsi, Kota, Grid, Alamat, Sumber, TerakhirUpdate) " &
                    "VALUES (@cs, @nama, @prov, @kota, @grid, @alamat, @sumber, @tgl)"
            End If
            Using cmd As New SQLiteCommand(q, conn)
                cmd.Parameters.AddWithValue("@cs", callsign.ToUpper())
                cmd.Parameters.AddWithValue("@nama", nama)
                cmd.Parameters.AddWithValue("@prov", provinsi)
                cmd.Parameters.AddWithValue("@kota", If(kota, ""))
                cmd.Parameters.AddWithValue("@grid", grid)
                cmd.Parameters.AddWithValue("@alamat", alamat)
                cmd.Parameters.AddWithValue("@sumber", sumber)
                cmd.Parameters.AddWithValue("@tgl", Date.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' Simpan massal lengkap (cs, nama, prov, kota, grid)
    Public Function SyncCallbookMassalLengkap(daftar As List(Of String())) As Integer
        Dim cnt = 0
        Using conn = OpenConn()
            ' All rows run in one transaction. If any row throws, Commit is never reached and
            ' disposing the uncommitted transaction rolls back every row.
            Using tx = conn.BeginTransaction()
                ' INSERT OR REPLACE removes any row with the same Callsign and inserts a new one,
                ' but the subqueries in VALUES read the old row first, so an empty incoming field
                ' keeps the stored value. With no old row, Nama and Provinsi fall back to an empty
                ' string, Kota and Grid become NULL, and Alamat is carried over or set empty.
                ' Example: {cs, "", "P", "", ""} over a row with Nama N and Grid G gives Nama N,
                ' Provinsi P, Grid G and the old Kota.
                Dim sql = "INSERT OR REPLACE INTO CallbookLocal (Callsign, Nama, Provinsi, Kota, Grid, Alamat, Sumber, TerakhirUpdate) " &
                          "VALUES (@cs, COALESCE(NULLIF(@nama, ''), (SELECT Nama FROM CallbookLocal WHERE Callsign=@cs), ''), " &
                          "COALESCE(NULLIF(@prov, ''), (SELECT Provinsi FROM CallbookLocal WHERE Callsign=@cs), ''), " &
                          "COALESCE(NULLIF(@kota, ''), (SELECT Kota FROM CallbookLocal WHERE Callsign=@cs)), " &
                          "COALESCE(NULLIF(@grid, ''), (SELECT Grid FROM CallbookLocal WHERE Callsign=@cs)), " &
                          "COALESCE((SELECT Alamat FROM CallbookLocal WHERE Callsign=@cs), ''), @sumber, @tgl)"
                Using cmd As New SQLiteCommand(sql, conn, tx)
                    ' The parameters are created once and only their values change per row, so one
                    ' command serves the whole list.
                    Dim pCs = cmd.Parameters.Add("@cs", DbType.String)
                    Dim pNama = cmd.Parameters.Add("@nama", DbType.String)
                    Dim pProv = cmd.Parameters.Add("@prov", DbType.String)
                    Dim pKota = cmd.Parameters.Add("@kota", DbType.String)
                    Dim pGrid = cmd.Parameters.Add("@grid", DbType.String)
                    Dim pSum = cmd.Parameters.Add("@sumber", DbType.String)
                    Dim pTgl = cmd.Parameters.Add("@tgl", DbType.String)
                    ' One timestamp is taken for the whole batch, so every synced row gets the
                    ' same TerakhirUpdate.
                    Dim tgl = Date.Now.ToString("yyyy-MM-dd HH:mm:ss")
                    For Each row As String() In daftar
                        ' Each array needs at least the callsign, and shorter arrays are padded
                        ' with empty strings. A two-element array therefore updates Nama only and
                        ' keeps the other stored fields. The callsign is stored as given, not
                        ' uppercased.
                        pCs.Value = row(0)
                        pNama.Value = If(row.Length > 1, row(1), "")
                        pProv.Value = If(row.Length > 2, row(2), "")
                        pKota.Value = If(row.Length > 3, row(3), "")
                        pGrid.Value = If(row.Length > 4, row(4), "")
                        pSum.Value = "SYNC-SERVER"
                        pTgl.Value = tgl
                        cmd.ExecuteNonQuery()
                        ' This counts executed rows, so a callsign listed twice is counted twice.
                        cnt += 1
                    Next
                End Using
                tx.Commit()
            End Using
        End Using
        Return cnt
    End Function

    ' Simpan massal: 3 kolom (cs, nama, provinsi)
    Public Function SyncCallbookMassal(daftar As List(Of Tuple(Of String, String, String))) As Integer
        Dim cnt = 0
        Using conn = OpenConn()
            ' Same single-transaction pattern as SyncCallbookMassalLengkap: nothing is saved
            ' unless the loop finishes and Commit runs.
            Using tx = conn.BeginTransaction()
                ' Here Nama and Provinsi are always written as given, so an empty value clears
                ' them. Kota is read only from the old row, so it is NULL for a new callsign. Grid
                ' is passed empty, so the stored Grid is kept. Alamat is passed as an empty
                ' string, so any stored Alamat is replaced by an empty one.
                Dim sql = "INSERT OR REPLACE INTO CallbookLocal " &
                          "(Callsign, Nama, Provinsi, Kota, Grid, Alamat, Sumber, TerakhirUpdate) " &
                          "VALUES (@cs, @nama, @prov, " &
                          "(SELECT Kota FROM CallbookLocal WHERE Callsign=@cs), " &
                          "COALESCE(NULLIF(@grid, ''), (SELECT Grid FROM CallbookLocal WHERE Callsign=@cs)), " &
                          "@alamat, @sumber, @tgl)"
                Using cmd As New SQLiteCommand(sql, conn, tx)
                    Dim pCs    = cmd.Parameters.Add("@cs",    DbType.String)
                    Dim pNama  = cmd.Parameters.Add("@nama",  DbType.String)
                    Dim pProv  = cmd.Parameters.Add("@prov",  DbType.String)
                    Dim pGrid  = cmd.Parameters.Add("@grid",  DbType.String)
                    Dim pAlamat= cmd.Parameters.Add("@alamat",DbType.String)
                    Dim pSum   = cmd.Parameters.Add("@sumber",DbType.String)
                    Dim pTgl   = cmd.Parameters.Add("@tgl",   DbType.String)
                    Dim tgl = Date.Now.ToString("yyyy-MM-dd HH:mm:ss")
                    ' Item1 is the callsign, Item2 Nama and Item3 Provinsi; the callsign is stored
                    ' without uppercasing.
                    For Each item In daftar
                        pCs.Value    = item.Item1
                        pNama.Value  = item.Item2
                        pProv.Value  = item.Item3
                        pGrid.Value  = ""
                        pAlamat.Value= ""
                        pSum.Value   = "SYNC-SERVER"
                        pTgl.Value   = tgl
                        cmd.ExecuteNonQuery()
                        cnt += 1
                    Next
                End Using
                tx.Commit()
            End Using
        End Using
        Return cnt
    End Function

End Module
