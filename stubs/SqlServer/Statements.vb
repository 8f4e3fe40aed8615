' Stand-in for SQL Server: runs the statements that the program sends. BACKUP, RESTORE and KILL are
' done here on the files and sessions; the rest goes to SQLite, with the catalogs made from the
' server's own state.
Imports Mono.Data.Sqlite

Public Module Statements

    ' A value: N'literal', [name], @parameter or a bare word.
    Private Const V As String = "(N?'(?:[^']|'')*'|\[(?:[^\]]|\]\])*\]|@\w+|[^\s,;=']+)"
    Private Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    Public Sub Run(ByVal s As Session, ByVal sql As String, ByVal parameters As Dictionary(Of String, String), ByVal w As TokenWriter)
        Dim value = Function(token As String) As String
                        If token.StartsWith("@") Then Return parameters(token)
                        If token.StartsWith("[") Then Return token.Substring(1, token.Length - 2).Replace("]]", "]")
                        If token.EndsWith("'") Then Return token.Substring(token.IndexOf("'") + 1, token.Length - token.IndexOf("'") - 2).Replace("''", "'")
                        Return token
                    End Function
        Dim m As Match = Regex.Match(sql, "^\s*BACKUP\s+DATABASE\s+" & V & "\s+TO\s+DISK\s*=\s*" & V & "(?:\s+WITH\s+(NOINIT|INIT))?\s*;?\s*$", Opts)
        If m.Success Then
            Backup(s.Inst, s.Inst.FindDatabase(value(m.Groups(1).Value)), value(m.Groups(2).Value), m.Groups(3).Value.ToUpper() = "INIT")
            Return
        End If
        m = Regex.Match(sql, "^\s*RESTORE\s+HEADERONLY\s+FROM\s+DISK\s*=\s*" & V & "\s*;?\s*$", Opts)
        If m.Success Then
            Dim sets As List(Of BackupSet) = ReadSets(value(m.Groups(1).Value).TrimEnd())
            ' Only DatabaseName and Position come back for each set, whereas SQL Server's RESTORE
            ' HEADERONLY returns dozens of columns.
            w.Result({"DatabaseName", "Position"}, {False, True}, sets.Select(Function(b, i) New Object() {b.DatabaseName, i + 1}).ToList())
            Return
        End If
        m = Regex.Match(sql, "^\s*RESTORE\s+DATABASE\s+" & V & "\s+FROM\s+DISK\s*=\s*" & V & "\s+WITH\s+(.*)$", Opts)
        If m.Success Then
            Dim options As String = m.Groups(3).Value
            Dim moves As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each mv As Match In Regex.Matches(options, "MOVE\s+" & V & "\s+TO\s+" & V, Opts)
                moves(value(mv.Groups(1).Value)) = value(mv.Groups(2).Value).TrimEnd()
            Next
            Dim fileNo As Match = Regex.Match(options, "\bFILE\s*=\s*" & V, Opts)
            Dim stats As Match = Regex.Match(options, "\bSTATS\s*=\s*" & V, Opts)
            Restore(s, w, value(m.Groups(1).Value), value(m.Groups(2).Value).TrimEnd(), If(fileNo.Success, CInt(value(fileNo.Groups(1).Value)), 1),
                    moves, If(stats.Success, CInt(value(stats.Groups(1).Value)), 0))
            Return
        End If
        m = Regex.Match(sql, "^\s*KILL\s+(\d+)\s*;?\s*$", Opts)
        If m.Success Then
            Dim target As Session
            SyncLock Sessions
                target = Sessions.FirstOrDefault(Function(o) o.Spid = CInt(m.Groups(1).Value) AndAlso o.Inst Is s.Inst)
            End SyncLock
            If target Is Nothing Then Throw New ServerError(6106, "Process ID " & m.Groups(1).Value & " is not an active process ID.")
            ' A session may kill itself here, whereas SQL Server refuses that with error 6104.
            target.Kill()
            Return
        End If
        RunSqlite(s, sql, parameters, w)
    End Sub

    Private Sub RunSqlite(ByVal s As Session, ByVal sql As String, ByVal parameters As Dictionary(Of String, String), ByVal w As TokenWriter)
        sql = Regex.Replace(sql, "\[dbo\]\.|\bdbo\.|\bmaster\.\.", "", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bDB_ID\s*\(", "(SELECT dbid FROM sysdatabases WHERE name = ", RegexOptions.IgnoreCase)
        ' master is a new, empty in-memory database for each batch, so anything created in master
        ' is gone afterwards, unlike in SQL Server.
        Using cn As New SqliteConnection("Data Source=" & If(s.Database = "master", ":memory:", s.Inst.DataFile(s.Database)))
            cn.Open()
            MakeCatalogs(cn, s.Inst)
            Using cmd As SqliteCommand = cn.CreateCommand()
                cmd.CommandText = sql
                For Each p In parameters
                    cmd.Parameters.AddWithValue(p.Key, p.Value)
                Next
                Using rd As SqliteDataReader = cmd.ExecuteReader()
                    Do
                        If rd.FieldCount > 0 Then
                            Dim rows As New List(Of Object())
                            While rd.Read()
                                Dim row(rd.FieldCount - 1) As Object
                                rd.GetValues(row)
                                rows.Add(row)
                            End While
                            Dim names As New List(Of String), isInteger As New List(Of Boolean)
                            For i As Integer = 0 To rd.FieldCount - 1
                                Dim column As Integer = i
                                Dim values = rows.Select(Function(r) r(column)).Where(Function(x) Not IsDBNull(x))
                                names.Add(rd.GetName(i))
                                isInteger.Add(If(values.Any(), values.All(Function(x) TypeOf x Is Long OrElse TypeOf x Is Integer),
                                                 rd.GetDataTypeName(i).ToUpper().Contains("INT")))
                            Next
                            ' Columns come back only as 8-byte INTN or NVARCHAR, so a column that
                            ' SQL Server would type as int or datetime reaches the client as
                            ' bigint or string.
                            w.Result(names, isInteger, rows)
                        End If
                    Loop While rd.NextResult()
                    If rd.RecordsAffected >= 0 Then w.Done(&H11, rd.RecordsAffected)
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>sysservers, sysdatabases, sysprocesses and sys.master_files, in an attached database sys.</summary>
    Private Sub MakeCatalogs(ByVal cn As SqliteConnection, ByVal inst As Instance)
        Exec(cn, "ATTACH ':memory:' AS sys; CREATE TABLE sys.sysservers (srvname TEXT, srvproduct TEXT);" &
             "CREATE TABLE sys.sysdatabases (dbid INTEGER, name TEXT COLLATE NOCASE); CREATE TABLE sys.sysprocesses (spid INTEGER, dbid INTEGER);" &
             "CREATE TABLE sys.master_files (database_id INTEGER, file_id INTEGER, type INTEGER, name TEXT COLLATE NOCASE, physical_name TEXT)")
        Exec(cn, "INSERT INTO sys.sysservers VALUES (@p0, 'SQL Server')", Environment.MachineName & "\" & inst.Name)
        Dim dbs As Dictionary(Of String, Integer) = inst.Databases()
        For Each db In dbs
            Exec(cn, "INSERT INTO sys.sysdatabases VALUES (@p0, @p1)", db.Value, db.Key)
            If db.Value = 1 Then Continue For
            Dim files As KeyValuePair(Of String, String)() = inst.Files(db.Key)
            For i As Integer = 0 To files.Length - 1
                Exec(cn, "INSERT INTO sys.master_files VALUES (@p0, @p1, @p2, @p3, @p4)", db.Value, i + 1, i, files(i).Key, files(i).Value)
            Next
        Next
        SyncLock Sessions
            For Each o In Sessions.Where(Function(x) x.Inst Is inst)
                Exec(cn, "INSERT INTO sys.sysprocesses VALUES (@p0, @p1)", o.Spid, dbs(o.Database))
            Next
        End SyncLock
    End Sub

    Private Sub Exec(ByVal cn As SqliteConnection, ByVal sql As String, ByVal ParamArray values As Object())
        Using cmd As SqliteCommand = cn.CreateCommand()
            cmd.CommandText = sql
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>A backup set: the database's name and its files (logical name, content).</summary>
    Private Class BackupSet
        Public DatabaseName As String
        Public ReadOnly Files As New List(Of KeyValuePair(Of String, Byte()))
    End Class

    ''' <summary>Adds a set to the backup file (INIT: starts the file anew).</summary>
    Private Sub Backup(ByVal inst As Instance, ByVal db As String, ByVal file As String, ByVal init As Boolean)
        ' The file uses this stub's own layout of length-prefixed names and contents, not the
        ' Microsoft Tape Format that SQL Server writes, so neither can read the other's .bak
        ' files.
        Using bw As New BinaryWriter(New FileStream(file, If(init, FileMode.Create, FileMode.Append)))
            Dim files As KeyValuePair(Of String, String)() = inst.Files(db)
            bw.Write(db)
            bw.Write(files.Length)
            For Each f In files
                Dim content As Byte() = If(IO.File.Exists(f.Value), IO.File.ReadAllBytes(f.Value), New Byte() {})
                bw.Write(f.Key)
                bw.Write(content.Length)
                bw.Write(content)
            Next
        End Using
    End Sub

    Private Function ReadSets(ByVal file As String) As List(Of BackupSet)
        Dim sets As New List(Of BackupSet)
        Using br As New BinaryReader(IO.File.OpenRead(file))
            While br.BaseStream.Position < br.BaseStream.Length
                Dim b As New BackupSet With {.DatabaseName = br.ReadString()}
                For i As Integer = 1 To br.ReadInt32()
                    Dim name As String = br.ReadString()
                    b.Files.Add(New KeyValuePair(Of String, Byte())(name, br.ReadBytes(br.ReadInt32())))
                Next
                sets.Add(b)
            End While
        End Using
        Return sets
    End Function

    ''' <summary>Writes set fileNo's files to their MOVE targets, with an INFO every stats percent,
    ''' each sent at once.</summary>
    Private Sub Restore(ByVal s As Session, ByVal w As TokenWriter, ByVal db As String, ByVal file As String, ByVal fileNo As Integer,
                        ByVal moves As Dictionary(Of String, String), ByVal stats As Integer)
        SyncLock Sessions
            ' The restoring session itself is left out of this check, whereas SQL Server also
            ' refuses a restore of the database the restoring session is using.
            If Sessions.Any(Function(o) o IsNot s AndAlso o.Inst Is s.Inst AndAlso String.Equals(o.Database, db, StringComparison.OrdinalIgnoreCase)) Then
                Throw New ServerError(3101, "Exclusive access could not be obtained because the database is in use.")
            End If
        End SyncLock
        Dim sets As List(Of BackupSet) = ReadSets(file)
        If fileNo < 1 OrElse fileNo > sets.Count Then Throw New ServerError(3102, "The backup set " & fileNo & " is not in the file '" & file & "'.")
        Dim files As List(Of KeyValuePair(Of String, Byte())) = sets(fileNo - 1).Files
        For Each f In files
            ' Every file in the set needs a MOVE target here, whereas SQL Server restores files
            ' that have none to their recorded paths.
            If Not moves.ContainsKey(f.Key) Then Throw New ServerError(3234, "Logical file '" & f.Key & "' has no MOVE target.")
        Next
        Dim outs As List(Of FileStream) = files.Select(Function(f) New FileStream(moves(f.Key), FileMode.Create)).ToList()
        Try
            Dim total As Long = files.Sum(Function(f) CLng(f.Value.Length))
            Dim done As Long = 0
            Dim percent As Integer = 0
            Do
                percent = Math.Min(100, percent + If(stats > 0, stats, 100))
                Dim upto As Long = total * percent \ 100
                Dim start As Long = 0
                For i As Integer = 0 To files.Count - 1
                    Dim content As Byte() = files(i).Value
                    Dim fromPos As Long = Math.Max(done, start), toPos As Long = Math.Min(upto, start + content.Length)
                    If toPos > fromPos Then outs(i).Write(content, CInt(fromPos - start), CInt(toPos - fromPos))
                    start += content.Length
                Next
                done = upto
                If stats > 0 Then
                    w.Message(&HAB, 3211, 0, percent & " パーセント処理されました。")
                    s.Send(w.Take(), False)
                End If
            Loop Until percent = 100
        Finally
            ' No completion message 3014 follows the last percentage, unlike SQL Server.
            outs.ForEach(Sub(o) o.Close())
        End Try
    End Sub

End Module
