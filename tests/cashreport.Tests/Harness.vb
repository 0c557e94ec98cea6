''' <summary>
''' Starts cashreport.exe as a user does: a working folder with the D:/stk settings and the licence
''' record, a fresh PostgreSQL database, the reports service stand-in, MONO_IOMAP and http_proxy,
''' in a culture that writes dates day first (en_GB).
''' </summary>
Module Harness
    Public Const SaPassword As String = "test-sa-2026"
    Private ReadOnly TestDir As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)
    Private ReadOnly Root As String = Path.GetFullPath(Path.Combine(TestDir, "..", "..", "..", "..", ".."))
    Private ReadOnly Config As String = Path.GetFileName(Path.GetDirectoryName(TestDir))

    ''' <summary>What one run left: its exit code, log, the cash_rep rows (Nothing without the table) and the service's state.</summary>
    Public Class Result
        Public ExitCode As Integer
        Public Log As String
        Public Rows As DataTable
        Public Service As JObject
    End Class

    ''' <summary>The settings' encoding, as decod_txt reads it: key, three fillers, the text shifted up by the key, three fillers.</summary>
    Public Function Encode(ByVal text As String) As String
        Return Chr(5) & "abc" & String.Concat(text.Select(Function(c) ChrW(AscW(c) + 5))) & "xyz"
    End Function

    ''' <summary>A new database holding the T-SQL stand-in and the POS tables; returns its connection string.</summary>
    Public Function NewDatabase() As String
        Dim name As String = "cr_" & Guid.NewGuid().ToString("N")
        Dim psql As New ProcessStartInfo("su", "postgres -c ""psql -q -v ON_ERROR_STOP=1""") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .WorkingDirectory = "/tmp"}
        Using p As Process = Process.Start(psql)
            p.StandardInput.Write("DO $$ BEGIN IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'sa') THEN CREATE ROLE sa LOGIN; END IF; END $$;" &
                                  "ALTER ROLE sa PASSWORD '" & SaPassword & "'; CREATE DATABASE " & name & " OWNER sa;")
            p.StandardInput.Close()
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
        Dim cs As String = "Host=127.0.0.1;Pooling=false;Username=sa;Password=" & SaPassword & ";Database=" & name
        Exec(cs, File.ReadAllText(Path.Combine(Root, "stubs", "sqlserver.sql")) & File.ReadAllText(Path.Combine(Root, "src", "pos_tables.sql")))
        Return cs
    End Function

    Public Sub Exec(ByVal cs As String, ByVal sql As String, ByVal ParamArray values() As Object)
        Using c As New NpgsqlConnection(cs)
            c.Open()
            Using cmd As New NpgsqlCommand(sql, c)
                For Each v As Object In values
                    cmd.Parameters.Add(New NpgsqlParameter() With {.Value = If(v, DBNull.Value)})
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Adds one row to table, its values as parameters in the table's column order.</summary>
    Public Sub Insert(ByVal cs As String, ByVal table As String, ByVal ParamArray values() As Object)
        Exec(cs, "INSERT INTO " & table & " VALUES (" & String.Join(", ", values.Select(Function(v, i) "$" & (i + 1))) & ")", values)
    End Sub

    ''' <summary>
    ''' Runs the program for report in its own copy of the build, with the settings pointing at cs.
    ''' Without bian3, the report number file is left out.
    ''' </summary>
    Public Function Run(ByVal cs As String, ByVal report As Short, Optional ByVal password As String = SaPassword, Optional ByVal bian3 As Boolean = True) As Result
        Dim work As String = Path.Combine(Path.GetTempPath(), "cr_" & Guid.NewGuid().ToString("N"))
        Dim bin As String = Path.Combine(work, "bin")
        Dim build As String = Path.Combine(Root, "src", "bin", Config, "net48")
        For Each f As String In Directory.GetFiles(build, "*", SearchOption.AllDirectories)
            If f.Contains(Path.DirectorySeparatorChar & "logs" & Path.DirectorySeparatorChar) Then Continue For
            Dim target As String = Path.Combine(bin, f.Substring(build.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(f, target)
        Next
        Dim stk As String = Path.Combine(work, "D:", "stk")
        Directory.CreateDirectory(stk)
        If bian3 Then File.WriteAllBytes(Path.Combine(stk, "bian3.FIL"), BitConverter.GetBytes(report))
        Dim database As String = New NpgsqlConnectionStringBuilder(cs).Database
        Put(Path.Combine(stk, "datacon" & (report + 1) & ".stk"), New Module1.ztype With {
            .xserver = Encode("TESTPC\SQLEXPRESS"), .xdata = Encode(database), .xip = Encode("127.0.0.1")})
        Put(Path.Combine(stk, "rep_d.dat"), New Module1.rep_data With {.xver = password, .ccode = "12", .cocode = "34"})
        Dim sys As String = Path.Combine(work, "C:", "Windows", "system32")
        Directory.CreateDirectory(sys)
        Put(Path.Combine(sys, "TmKOK" & Format(report + 1, "000") & ".dll"), New Module1.Nrec_ With {
            .net_name = "Test Shop", .coname = "Test Company", .pc_no = "7"})

        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim state As String = Path.Combine(work, "service.json")
        Dim serviceExe As String = Path.Combine(Root, "stubs", "ReportsService", "bin", Config, "net48", "ReportsService.exe")
        Dim exitCode As Integer
        Using service As Process = Start("""" & serviceExe & """ " & port & " """ & state & """", work, port)
            service.StandardOutput.ReadLine()
            Dim program As Process = Start("""" & Path.Combine(bin, "cashreport.exe") & """", work, port)
            Assert.True(program.WaitForExit(180000), "cashreport did not end")
            exitCode = program.ExitCode
            service.Kill()
        End Using

        Dim r As New Result With {.ExitCode = exitCode,
            .Log = File.ReadAllText(Path.Combine(bin, "logs", "cas_rep_Log.txt")),
            .Service = If(File.Exists(state), JObject.Parse(File.ReadAllText(state)), New JObject())}
        Try
            Using a As New NpgsqlDataAdapter("SELECT * FROM cash_rep ORDER BY stcode, cash_c", cs)
                r.Rows = New DataTable()
                a.Fill(r.Rows)
            End Using
        Catch ex As PostgresException
            r.Rows = Nothing
        End Try
        Directory.Delete(work, True)
        Return r
    End Function

    Private Function Start(ByVal args As String, ByVal work As String, ByVal port As Integer) As Process
        Dim info As New ProcessStartInfo("mono", args) With {.UseShellExecute = False, .WorkingDirectory = work, .RedirectStandardOutput = True}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("http_proxy") = "http://127.0.0.1:" & port
        info.EnvironmentVariables("LANG") = "en_GB.UTF-8"
        Return Process.Start(info)
    End Function

    Private Sub Put(Of T As Structure)(ByVal file As String, ByVal record As T)
        Dim f As Integer = FreeFile()
        FileOpen(f, file, OpenMode.Random, , , Len(record))
        FilePut(f, record, 1)
        FileClose(f)
    End Sub

    ''' <summary>The row of till cash.</summary>
    Public Function Till(ByVal r As Result, ByVal cash As Integer) As DataRow
        Return r.Rows.Select("cash_c = " & cash).Single()
    End Function

    ''' <summary>Figure valN of a row, to the cent.</summary>
    Public Function Fig(ByVal row As DataRow, ByVal n As Integer) As Decimal
        Return Math.Round(CDec(row("val" & n)), 2)
    End Function

    ''' <summary>The service holds the till's report of this report number: count figures, each with the row's value and label.</summary>
    Public Sub AssertSent(ByVal r As Result, ByVal row As DataRow, ByVal count As Integer, ByVal report As Short)
        Dim fd As JArray = CType(r.Service("reports")("12/34/" & report & "/" & row("cash_c")), JObject)("fd")
        Assert.Equal(count, fd.Count)
        For Each f As JToken In fd
            Dim key As String = CStr(f("Key"))
            Assert.Equal(Fig(row, CInt(key.Substring(3))), CDec(f("Value")))
            Assert.NotEqual("", CStr(f("Name")))
            Assert.Equal(CStr(row(key & "N")), CStr(f("Name")))
        Next
    End Sub
End Module
