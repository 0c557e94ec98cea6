' Builds a per-register cash report in a SQL Server database. hi reads a mode number from
' bian3.FIL, connection details from a datacon file (decoded with decod_txt), and a password and
' two codes from rep_d.dat. It then opens the shared ADODB connection db and makes sure table
' cash_rep and its stcode and cash_c columns exist. It calls ph_rep when the mode is 0 and
' dist_rep when it is 15. Each report routine first deletes earlier rows for the same ccode/cocode
' pair, then walks every store and every register, writing one row per register with an opening
' balance and period totals. Both routines depend on hi having set db, fcust and xcocode first.
Imports System.IO
Module get_cashes_prog
    ''' <summary>
    ''' Windows system folder path, filled by sa_pass from get_sys_dir; it ends in a backslash so a
    ''' file name can be appended directly.
    ''' </summary>
    Public SysdirN As String
    ''' <summary>
    ''' ANSI Windows API that writes the Windows folder path into the StringBuilder; get_sys_dir
    ''' passes the builder's capacity as the buffer size.
    ''' </summary>
    Private Declare Function GetWindowsDirectory Lib "kernel32.dll" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As System.Text.StringBuilder, ByVal nSize As Integer) As Integer

    Public Declare Function GetSystemDirectory Lib "kernel32" _
       Alias "GetSystemDirectoryA" (ByVal lpBuffer As String, _
       ByVal nSize As Long) As Long

    ''' <summary>
    ''' Changes one locale setting for the given locale ID; hi uses it to set the short date format
    ''' of the system default locale.
    ''' </summary>
    Public Declare Function SetLocaleInfo Lib "kernel32" _
   Alias "SetLocaleInfoA" (ByVal Locale As Integer, _
   ByVal LCType As Integer, ByVal lpLCData As String) As Boolean

    ''' <summary>
    ''' Returns the system default locale identifier, which hi passes to SetLocaleInfo.
    ''' </summary>
    Public Declare Function GetSystemDefaultLCID _
            Lib "kernel32" () As Integer
    ''' <summary>
    ''' Windows LCType value that selects the short date format string as the setting to change.
    ''' </summary>
    Public Const LOCALE_SSHORTDATE As Short = 31
    ''' <summary>
    ''' Shared connection opened once by hi; ph_rep and dist_rep run every query and insert through
    ''' it, so hi must succeed before either is called.
    ''' </summary>
    Public db As ADODB.Connection
    ''' <summary>
    ''' Database name used as Initial Catalog, taken from the decoded xdata field of the datacon
    ''' record.
    ''' </summary>
    Public xsqldata As String
    ''' <summary>
    ''' Decoded xip field of the datacon record; hi uses it as the host part of the server name.
    ''' </summary>
    Public xip As String

    ''' <summary>
    ''' Server name for Data Source: first the decoded server field, then rebuilt by hi as xip plus
    ''' any instance suffix.
    ''' </summary>
    Public xsqlserver As String
    ''' <summary>
    ''' Fixed-length record layout of the datacon file. The 50, 50 and 100 character widths fix the
    ''' record length that Len(X5) gives to FileOpen, so they must match the file's bytes exactly.
    ''' </summary>
    Public Structure ztype
        <VBFixedString(50)> Public xserver As String
        <VBFixedString(50)> Public xdata As String
        <VBFixedString(100)> Public xip As String
    End Structure

    ''' <summary>
    ''' Fixed-length record layout of rep_d.dat: xver carries the connection password, and ccode and
    ''' cocode carry numeric codes stored as text.
    ''' </summary>
    Public Structure rep_data
        <VBFixedString(50)> Public xver As String
        <VBFixedString(20)> Public ccode As String
        <VBFixedString(20)> Public cocode As String

    End Structure
    ''' <summary>
    ''' File-name prefix that sa_pass puts between the system folder and the three-digit number when
    ''' it looks for the password file.
    ''' </summary>
    Public Const xfs As String = "TmKOK"

    ''' <summary>
    ''' Password placed in the connection string; hi sets it from rep_d.dat, and sa_pass can set it
    ''' from the Nrec_ record instead.
    ''' </summary>
    Public xpass_net As String
    ''' <summary>
    ''' Numeric value of the command line; Val yields 0 when there are no arguments or the text does
    ''' not start with a number.
    ''' </summary>
    Public xdrive As Integer
    ''' <summary>
    ''' Declared as String but assigned the result of Val, so it holds number text such as "12".
    ''' That text goes straight into the delete statement and into the cocode column.
    ''' </summary>
    Dim xcocode As String

    ''' <summary>
    ''' Customer code from rep_d.dat; it is 0 when the stored text is blank or not numeric, and it
    ''' keys both the delete and the inserted rows.
    ''' </summary>
    Dim fcust As Integer
    ''' <summary>
    ''' Entry routine. It reads the three local data files in a fixed order, opens the database,
    ''' prepares cash_rep, and then picks a report by mode. A failure anywhere before the table
    ''' setup is logged, and End stops the whole process.
    ''' </summary>
    Sub hi()
        xdrive = Val(Command())

        Dim x As Short, Nchk As Short
        Dim x1 As Integer
        Dim X5 As ztype
        Dim x2 As Integer
        Dim rp As rep_data
        Try
            ' FreeFile returns an unused file number; each file gets a fresh one just before it is
            ' opened.
            x1 = FreeFile()
            Try
                ' Random access with a record length of Len(x), which is 2 bytes for a Short, so
                ' FileGet at record 1 reads the first two bytes as the mode number. Shared access
                ' lets other processes keep the file open.
                FileOpen(x1, My.Application.Info.DirectoryPath + "\bian3.FIL", OpenMode.Random, , OpenShare.Shared, Len(x))
                FileGet(x1, x, 1)
                FileClose(x1)
                ' Nchk picks both the datacon file and the report: mode 0 reads datacon1.stk and
                ' runs ph_rep, and mode 15 reads datacon16.stk and runs dist_rep.
                Nchk = x
            Catch ex As Exception
                ' If the mode file cannot be read, nothing else can run, so the error is logged
                ' and End terminates the process at once.
                write_log("END -- " & Err.Description)
                End
            End Try
            x1 = FreeFile()
            ' Str of a number puts a leading space before it (Str(1) gives " 1"), so Trim is
            ' needed to build the name datacon1.stk rather than "datacon 1.stk".
            FileOpen(x1, My.Application.Info.DirectoryPath + "\datacon" & Trim(Str(Nchk + 1)) & ".stk", OpenMode.Random, , , Len(X5))
            FileGet(x1, X5, 1)
            FileClose(x1)
            ' These raw values are replaced a few lines below by their decoded forms; only CLOC
            ' briefly uses the raw server text.
            xsqldata = X5.xdata
            xsqlserver = X5.xserver
            Dim CLOC As String = Trim(xsqlserver)
            ' Each field is trimmed of its fixed-length padding before decoding. A field that
            ' decod_txt cannot handle comes back as the text "error" and flows into the connection
            ' string.
            xsqldata = decod_txt(Trim(X5.xdata))
            xsqlserver = decod_txt(Trim(X5.xserver))
            xip = decod_txt(Trim(X5.xip))

            CLOC = Trim(xsqlserver)
            Dim i2 As Integer
            Dim nam, ip As String

            ' Keeps a named instance suffix while swapping the host for xip. For a decoded server
            ' "HOST\SQLEXPRESS", i2 is 5 and Mid takes 15-5+1 = 11 characters, giving
            ' "\SQLEXPRESS". With xip "SRV" the result is "SRV\SQLEXPRESS"; a server with no
            ' backslash becomes xip alone.
            If InStr(1, Trim(xsqlserver), "\", 0) > 0 Then
                i2 = InStr(1, Trim(xsqlserver), "\", 0)
                nam = Mid(Trim(xsqlserver), i2, Len(Trim(xsqlserver)) - i2 + 1)
            Else
                nam = ""
            End If
            ip = Trim(xip)
            xsqlserver = ip & nam

            ' Drops a trailing C or c from CLOC. If CLOC is empty, Substring throws, and the outer
            ' Catch logs the error and ends the process.
            If UCase(CLOC.Substring(CLOC.Length - 1, 1)) = "C" Then
                CLOC = Mid(Trim(CLOC), 1, Len(Trim(CLOC)) - 1)
            End If

            write_log("mdi >>>>> 2")
            write_log("mdi >>>>> " & xsqlserver)
            Dim Loc As Integer
            Loc = GetSystemDefaultLCID()

            ' Sets the system default locale's short date format to yyyy/MM/dd. The result is not
            ' acted on, so a failed call goes on silently.
            If SetLocaleInfo(Loc, LOCALE_SSHORTDATE, "yyyy/MM/dd") = False Then
            End If
            write_log("mdi >>>>> 3")
            x2 = FreeFile()
            ' Record 1 of rep_d.dat holds the password and the customer and company codes; its
            ' length comes from the fixed widths in rep_data.
            FileOpen(x2, My.Application.Info.DirectoryPath + "\rep_d.dat", OpenMode.Random, , , Len(rp))
            FileGet(x2, rp, 1)
            FileClose(x2)
            xpass_net = Trim(rp.xver)
            fcust = Val(Trim(rp.ccode))
            ' Val returns a Double, and assigning it to the String field stores its text; blank or
            ' non-numeric input gives "0".
            xcocode = Val(Trim(rp.cocode))
            write_log("mdi >>>>> 4")
            db = New ADODB.Connection
            ' A client-side cursor lets rs3.RecordCount report the real row count and allows
            ' MoveLast in the shift lookups; server-side cursors can report -1 instead.
            db.CursorLocation = ADODB.CursorLocationEnum.adUseClient


            ' A timeout of 0 means commands wait without limit, so the long aggregate queries over
            ' the sales tables are never cut off.
            db.CommandTimeout = 0
            xsqlserver = Trim(xsqlserver)
            write_log("mdi >>>>> 5")
            write_log("mdi >>>>> 5 " & xsqldata)
            write_log("mdi >>>>> 5 " & xsqlserver)
            ' The password, catalog and server are joined straight into the SQLOLEDB connection
            ' string; an error here goes to the Catch below, which logs it and ends the process.
            db.Open("Provider=SQLOLEDB.1;Password=" & xpass_net & ";Persist Security Info=True;User ID=sa;Initial Catalog= " & Trim(xsqldata) & ";Data Source=" & Trim(xsqlserver) & "")

            write_log("mdi >>>>> 6")

            ' Makes the server read the 'yyyy/MM/dd HH:mm:ss' strings that the report routines
            ' compare against as year, month, day, whatever the login's language setting is.
            db.Execute("set dateformat ymd")

        Catch ex As Exception
            write_log("cash_rep " & Err.Description)
            End
        End Try

        Try
            ' Runs on every start; once the table exists the statement fails and the empty Catch
            ' ignores it. The table has 26 real value columns plus ccode, cocode, d_from and d_to.
            db.Execute("CREATE TABLE [dbo].[cash_rep]([val1] real null,val2 real null,val3 real null,val4 real null,val5 real null,val6 real null,val7 real null,val8 real null,val9 real null,val10 real null,val11 real null,val12 real null,val13 real null,val14 real null,val15 real null,val16 real null,val17 real null,val18 real null,val19 real null,val20 real null,val21 real null,val22 real null,val23 real null,val24 real null,val25 real null,val26 real null,ccode real null,cocode real null,d_from datetime null,d_to datetime null) ON [PRIMARY]")

        Catch ex As Exception

        End Try


        Try
            ' Adds the store code column. The statement fails harmlessly when the column is
            ' already there, which is why it has its own empty Catch and is kept apart from the
            ' table creation.
            db.Execute("ALTER TABLE cash_rep ADD stcode int null")
        Catch ex As Exception

        End Try
        Try
            ' Adds the register code column under the same ignore-if-present pattern; it must run
            ' after the CREATE so the table exists.
            db.Execute("ALTER TABLE cash_rep ADD cash_c int null")
        Catch ex As Exception

        End Try

        Try
            ' Only modes 0 and 15 produce a report. Any other mode value skips both routines and
            ' still logs "done".
            If Nchk = 0 Then
                    ph_rep()
            ElseIf Nchk = 15 Then
                    dist_rep()

            End If


            write_log("done")

        Catch ex As Exception
            ' A failure inside a report is logged here. Rows already saved stay in cash_rep,
            ' because each Update writes its row at once and the earlier delete is not rolled
            ' back.
            write_log(Err.Description)
        End Try

    End Sub

    ''' <summary>
    ''' Report for mode 15. For each register it sums every movement up to the start of the last
    ''' shift into an opening balance, and sums each movement kind over the shift window into val1
    ''' to val21. It then derives the totals val10, val15, val22, val23 and val25. rs1 lists stores,
    ''' rs2 lists the registers of one store, rs3 is reused for each single-value query, and rs is
    ''' the updatable cash_rep recordset.
    ''' </summary>
    Sub dist_rep()
        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset
        ' Clears earlier rows for this customer and company pair so that a rerun replaces the
        ' report instead of duplicating it.
        db.Execute("delete from cash_rep where ccode = " & fcust & " and cocode = " & xcocode)

        rs1.Open("select * from stocks", db)

        ' A dynamic cursor with optimistic locking makes the recordset updatable, which AddNew and
        ' Update below need.
        rs.Open("select * from cash_rep ", db, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        ' s_date and e_date are strings in yyyy/MM/dd HH:mm:ss form. They are pasted into every
        ' query as literals and also stored in d_from and d_to.
        Dim s_date, e_date As String
        Dim stcode, cash_no As Integer
        Dim tot As Double
        ' Outer loop over every store; stcode filters every later query.
        While Not rs1.EOF
            stcode = rs1.Fields("code").Value
            ' Opened once per store and closed after the store's registers are done, because an
            ' open recordset cannot be opened again for the next store.
            rs2.Open("select * from cash where stcode = " & stcode, db)
            While Not rs2.EOF
                cash_no = rs2.Fields("code").Value
                tot = 0
                ' The new cash_rep row is started before its values are computed; fields are
                ' filled inside the With block and saved by Update at its end.
                rs.AddNew()

                ' Shifts for this store and register ordered by scode, so MoveLast lands on the
                ' shift with the highest scode. Its start and end set the report window.
                rs3.Open("select *,work_name FROM shift LEFT JOIN worker ON shift.man_ = worker.work_code where stcode =" & stcode & " AND cash_no = " & cash_no & "  ORDER BY shift.scode", db)
                ' With no shift, the window is the whole current day from 00:00:00 to 23:59:59.
                If rs3.RecordCount = 0 Then
                    s_date = Format(Now.Date, "yyyy/MM/dd") & " 00:00:00"
                    e_date = Format(Now.Date, "yyyy/MM/dd") & " 23:59:59"
                Else
                    rs3.MoveLast()
                    s_date = Format(rs3.Fields("s_date").Value, "yyyy/MM/dd HH:mm:ss")
                    ' A last shift with no end time is treated as still open, so the window runs
                    ' from its start to the end of today.
                    e_date = If(IsDBNull(rs3.Fields("e_date").Value), Format(Now.Date, "yyyy/MM/dd") & " 23:59:59", Format(rs3.Fields("e_date").Value, "yyyy/MM/dd HH:mm:ss"))
                End If
                rs3.Close()
                With rs3
                    ' The opening balance starts from the copen column of this register's row in
                    ' cash; a missing value counts as 0.
                    .Open("select sum(copen) as xtot from cash where stcode = " & stcode & " and code = " & cash_no, db)
                    tot += IIf(IsDBNull(rs3.Fields("xtot").Value), 0, rs3.Fields("xtot").Value)
                    rs3.Close()

                    ' The cast rebuilds a full datetime from the date column (style 101,
                    ' mm/dd/yyyy) and the time_ column (style 8, hh:mi:ss), and uses midnight when
                    ' time_ is null. Rows at or before s_date belong to the opening balance.
                    .Open("select sum(ptot) as xs from sales where ptype = " & cash_no & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 ", db)
                    ' Format rounds to two decimals and returns text, which the Double addition
                    ' converts back; for example 12.347 adds 12.35.
                    tot += Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '+ ΤΑΜΕΙΟ ΠΩΛΗΣΕΙΣ
                    rs3.Close()

                    ' From here on, each query removes one non-cash part of the earlier sales from
                    ' the opening balance: stype 1 on ptot, stype 2 and 3 on disboun, stype 4 with
                    ' safe = 0 on ptot, and returns (ctype 2 or 3).
                    .Open("select sum(ptot) as xs from sales where ptype = " & cash_no & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 1 ", db)
                    tot -= Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '- ΑΧΡΕΩΣΤΟ 
                    rs3.Close()

                    .Open("select sum(disboun) as xs from sales where ptype = " & cash_no & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 2 ", db)
                    tot -= Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '- ΚΑΡΤΑ
                    rs3.Close()

                    .Open("select sum(disboun) as xs from sales where ptype = " & cash_no & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 3 ", db)
                    tot -= Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '- ΚΑΡΤΑ2
                    rs3.Close()

                    .Open("select sum(ptot) as xs from sales where ptype = " & cash_no & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 4 and safe = 0 ", db)
                    tot -= Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '- ΠΙΣΤΗ
                    rs3.Close()

                    .Open("select sum(ptot) as xs from sales where ptype = " & cash_no & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "' and stcode = " & stcode & " and (ctype = 2 Or ctype = 3) and vcode = -1  ", db)
                    tot -= Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '- ΠΙΣΤΕΣ ΕΠΙΣΤΡΟΦΕΣ
                    rs3.Close()



                    ' One query gives both payment directions: ptype 2 amounts (a2) are added and
                    ' ptype 1 amounts (a1) are subtracted.
                    .Open("SELECT Sum(case when [ptype]=1 then [quan] else 0 end) AS a1, Sum(case when [ptype]=2 then [quan] else 0 end ) AS a2 From vencuspay WHERE  vencuspay.type=1 AND cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "' and cash_n = " & cash_no & " And stcode = " & stcode, db)
                    tot = tot + Format(IIf(IsDBNull(rs3.Fields("a2").Value), 0, rs3.Fields("a2").Value), "0.00") '+ δοσε πελατη
                    tot = tot - Format(IIf(IsDBNull(rs3.Fields("a1").Value), 0, rs3.Fields("a1").Value), "0.00") '- λαβε πελατη
                    rs3.Close()

                    ' btran rows with Type 1 lower the balance and rows with Type 0 raise it; both
                    ' must also have type1 = 1.
                    .Open("SELECT Sum(btran.quan) AS xs From btran Where cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "' and btran.Type = 1 And btran.type1 = 1  and cash_n = " & cash_no & " And stcode = " & stcode, db)
                    tot = tot - Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '- Δοσε πελατη
                    rs3.Close()

                    .Open("SELECT Sum(btran.quan) AS xs From btran Where cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "' and btran.Type = 0 And btran.type1 = 1  and cash_n = " & cash_no & " And stcode = " & stcode, db)
                    tot = tot + Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '+ λαβε πελατη
                    rs3.Close()


                    ' Transfers leave this register when it is the source (cfr/cash_nf) and arrive
                    ' when it is the target (cto/cash_nt), so the two queries subtract and add
                    ' respectively.
                    .Open("SELECT Sum(cach_t.caml) AS xs From cach_t WHERE cach_t.cfr=" & stcode & " and cach_t.cash_nf = " & cash_no & " and cast(convert(varchar,[cdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "'", db)
                    tot = tot - Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '- Μεταφορα Χρηματα
                    rs3.Close()

                    .Open("SELECT Sum(cach_t.caml) AS xs From cach_t WHERE cach_t.cto=" & stcode & " and cach_t.cash_nt =" & cash_no & " and cast(convert(varchar,[cdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "'", db)
                    tot = tot + Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '+ Μεταφορα Χρηματων
                    rs3.Close()

                    ' in_out rows with type1 = 0 lower the balance and rows with type1 = 1 raise
                    ' it.
                    .Open("SELECT Sum(case when[type1]=0 then [aml] else 0 end ) AS Expr1, Sum(case when [type1]=1 then [aml] else 0 end ) AS Expr2 From in_out WHERE cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "' and cash_n = " & cash_no & " And stcode = " & stcode, db)
                    tot = tot - Format(IIf(IsDBNull(rs3.Fields("expr1").Value), 0, rs3.Fields("expr1").Value), "0.00") + Format(IIf(IsDBNull(rs3.Fields("expr2").Value), 0, rs3.Fields("expr2").Value), "0.00") '-+ Παραγαραφικο
                    rs3.Close()

                    .Open(" select sum(value) as xs from dailyexp where cast(convert(varchar,[expdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "' and cash_n = " & cash_no & " And stcode = " & stcode, db)
                    tot = tot - Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '- ΕΞΟΔΑ ΜΕΡΑΣ
                    rs3.Close()

                    ' mor_les is added without the two-decimal Format, so its full precision
                    ' enters tot.
                    .Open("SELECT  sum(mor_les.aml) as xs FROM mor_les where cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "' and ptype = " & cash_no & " And stcode = " & stcode, db)
                    tot = tot + IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value) ' ΥΠΟΛΟΙΠΟ ΠΡΩΗΝ

                    rs3.Close()

                    ' From here the window is after s_date and up to and including e_date; a row
                    ' stamped exactly at s_date counts in the opening balance, not the period.
                    ' This turnover query has no ptype filter, so it covers all registers of the
                    ' store with vcode other than -1.
                    .Open("select sum(ptot) as xs from sales where  cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & "' and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode <> -1 ", db)
                    rs.Fields("val1").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") 'ΤΖΙΡΟΣ

                    rs3.Close()

                    .Open("select sum(ptot) as xs from sales where  cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & "' and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "' and stcode = " & stcode & " and (ctype = 2 Or ctype = 3) and vcode <> -1  ", db)
                    rs.Fields("val2").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") 'ΕΠΙΣΤΡΟΦΕΣ
                    rs3.Close()

                    ' val3 to val8 use the same sales filters as the opening balance, but limited
                    ' to the window, so each period figure lines up with one earlier subtraction.
                    .Open("select sum(ptot) as xs from sales where ptype = " & cash_no & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & "' and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1  ", db)
                    rs.Fields("val3").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") 'Μετρητα-εισπραξεις
                    rs3.Close()

                    .Open("select sum(ptot) as xs from sales where ptype = " & cash_no & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & "' and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 1 ", db)
                    rs.Fields("val4").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '- ΑΧΡΕΩΣΤΟ 
                    rs3.Close()

                    .Open("select sum(disboun) as xs from sales where ptype = " & cash_no & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & "' and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 2 ", db)
                    rs.Fields("val5").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '- ΚΑΡΤΑ
                    rs3.Close()

                    .Open("select sum(disboun) as xs from sales where ptype = " & cash_no & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & "' and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 3 ", db)
                    rs.Fields("val6").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '- ΚΑΡΤΑ2 
                    rs3.Close()

                    .Open("select sum(ptot) as xs from sales where ptype = " & cash_no & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & "' and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 4 and safe = 0 ", db)
                    rs.Fields("val7").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '- ΠΙΣΤΗ 
                    rs3.Close()

                    .Open("select sum(ptot) as xs from sales where ptype = " & cash_no & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & "' and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "' and stcode = " & stcode & " and (ctype = 2 Or ctype = 3) and vcode = -1  ", db)
                    rs.Fields("val8").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '- ΠΙΣΤΕΣ ΕΠΙΣΤΡΟΦΕΣ

                    rs3.Close()

                    ' a2 fills val11 on the incoming side and a1 fills val16 on the outgoing side
                    ' of the later totals.
                    .Open("SELECT Sum(case when [ptype]=1 then [quan] else 0 end ) AS a1, Sum(case when [ptype]=2 then [quan] else 0 end ) AS a2 From vencuspay WHERE  vencuspay.type=1 AND cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & "' and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "' and cash_n = " & cash_no & " And stcode = " & stcode, db)
                    rs.Fields("val11").Value = Format(IIf(IsDBNull(rs3.Fields("a2").Value), 0, rs3.Fields("a2").Value), "0.00") '+ δοσε πελατη
                    rs.Fields("val16").Value = Format(IIf(IsDBNull(rs3.Fields("a1").Value), 0, rs3.Fields("a1").Value), "0.00") '- λαβε πελατη
                    rs3.Close()

                    .Open("SELECT Sum(btran.quan) AS xs From btran Where cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & "' and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "' and btran.Type = 1 And btran.type1 = 1  and cash_n = " & cash_no & " And stcode = " & stcode, db)
                    rs.Fields("val18").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '- Δοσε πελατη
                    rs3.Close()

                    .Open("SELECT Sum(btran.quan) AS xs From btran Where cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & "' and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "' and btran.Type = 0 And btran.type1 = 1  and cash_n = " & cash_no & " And stcode = " & stcode, db)
                    rs.Fields("val13").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") ' λαβε πελατη
                    rs3.Close()

                    ' Money sent out goes to val17 (outgoing side) and money received goes to
                    ' val12 (incoming side).
                    .Open("SELECT Sum(cach_t.caml) AS xs From cach_t WHERE cach_t.cfr=" & stcode & " and cach_t.cash_nf = " & cash_no & " and cast(convert(varchar,[cdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & "' and cast(convert(varchar,[cdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "'", db)
                    rs.Fields("val17").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '- Μεταφορα Χρηματα

                    rs3.Close()

                    .Open("SELECT Sum(cach_t.caml) AS xs From cach_t WHERE cach_t.cto=" & stcode & " and cach_t.cash_nt =" & cash_no & " and cast(convert(varchar,[cdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & "' and cast(convert(varchar,[cdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "'", db)
                    rs.Fields("val12").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '+ Μεταφορα Χρηματων
                    rs3.Close()

                    .Open("SELECT Sum(case when [type1]=0 then [aml] else 0 end ) AS Expr1, Sum(case when [type1]=1 then [aml] else 0 end) AS Expr2 From in_out WHERE cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & "' and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "' and cash_n = " & cash_no & " And stcode = " & stcode, db)
                    rs.Fields("val20").Value = Format(IIf(IsDBNull(rs3.Fields("expr1").Value), 0, rs3.Fields("expr1").Value), "0.00") '- παραγαραφικο
                    rs.Fields("val14").Value = Format(IIf(IsDBNull(rs3.Fields("expr2").Value), 0, rs3.Fields("expr2").Value), "0.00") '+παραγαραφικο
                    rs3.Close()

                    .Open(" select sum(value) as xs from dailyexp where cast(convert(varchar,[expdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & "' and cast(convert(varchar,[expdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "' and cash_n = " & cash_no & " And stcode = " & stcode, db)
                    rs.Fields("val19").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") ' -ΕΞΟΔΑ ΜΕΡΑΣ

                    rs3.Close()

                    ' A net mor_les amount is split by sign: positive goes to val9 and counts as
                    ' incoming, negative goes to val21 as a positive outgoing figure. For example,
                    ' -40 gives val21 = 40.00 and val9 = 0.00, and null gives 0.00 in both.
                    .Open("select sum(aml) as xs from mor_les where ptype = " & cash_no & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & "' and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "' and stcode = " & stcode, db)
                    If IsDBNull(rs3.Fields("xs").Value) Then

                        rs.Fields("val9").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00")
                        rs.Fields("val21").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00")
                    Else
                        If rs3.Fields("xs").Value < 0 Then
                            rs.Fields("val21").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, Math.Abs(rs3.Fields("xs").Value)), "0.00")
                            rs.Fields("val9").Value = "0.00"
                        Else
                            rs.Fields("val9").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00")
                            rs.Fields("val21").Value = "0.00"
                        End If
                    End If

                    rs3.Close()

                    ' Cash position from sales: val3 minus the non-cash parts val4 to val8, plus
                    ' val9. For example, 500 - (50+100+0+20+10) + 30 = 350.
                    rs.Fields("val10").Value = Format(rs.Fields("val3").Value - (rs.Fields("val4").Value + rs.Fields("val5").Value + rs.Fields("val6").Value + rs.Fields("val7").Value + rs.Fields("val8").Value) + rs.Fields("val9").Value, "0.00")

                    ' val15 adds the incoming movements val11 to val14 to val10; val22 below
                    ' gathers the outgoing ones, val16 to val21.
                    rs.Fields("val15").Value = Format(rs.Fields("val10").Value + rs.Fields("val11").Value + rs.Fields("val12").Value + rs.Fields("val13").Value + rs.Fields("val14").Value, "0.00")

                    rs.Fields("val22").Value = Format(rs.Fields("val16").Value + rs.Fields("val17").Value + rs.Fields("val18").Value + rs.Fields("val19").Value + rs.Fields("val20").Value + rs.Fields("val21").Value, "0.00")

                    ' Net movement of the window; adding the opening balance val24 gives the
                    ' closing figure val25. For example, val23 = 200 and val24 = 150 give val25 =
                    ' 350.
                    rs.Fields("val23").Value = Format(rs.Fields("val15").Value - rs.Fields("val22").Value, "0.00")

                    rs.Fields("val24").Value = Format(tot, "0.00") 'ΕΝΑΡΞΗ

                    rs.Fields("val25").Value = Format(rs.Fields("val23").Value + rs.Fields("val24").Value, "0.00")

                    ' Keys that let the next run's delete find these rows and let readers pick a
                    ' store and register.
                    rs.Fields("ccode").Value = fcust
                    rs.Fields("cocode").Value = xcocode
                    ' The date strings are assigned to datetime columns and converted when the row
                    ' is saved.
                    rs.Fields("d_from").Value = s_date
                    rs.Fields("d_to").Value = e_date
                    rs.Fields("stcode").Value = stcode
                    rs.Fields("cash_c").Value = cash_no
                    ' Saves the row immediately, since the recordset uses optimistic locking
                    ' rather than batch updates.
                    rs.Update()


                End With

                rs2.MoveNext()
            End While

            rs1.MoveNext()

            ' Closed after MoveNext so that the Open at the top of the loop can reuse rs2 for the
            ' next store.
            rs2.Close()
        End While
        rs1.Close()
        rs.Close()
    End Sub
    ''' <summary>
    ''' Report for mode 0. It has the same store and register loops, shift window and
    ''' opening-balance idea as dist_rep, with a different set of movements and field layout. The
    ''' opening balance starts from salary1, val1 to val10 and val12 to val20 hold period movements,
    ''' and val24 and val25 hold outgoing amounts that are subtracted only in the final val26.
    ''' Several queries round each row to two decimals before summing.
    ''' </summary>
    Sub ph_rep()
        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset
        db.Execute("delete from cash_rep where ccode = " & fcust & " and cocode = " & xcocode)

        rs1.Open("select * from stocks", db)

        rs.Open("select * from cash_rep ", db, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        Dim s_date, e_date As String
        Dim stcode, cash_no As Integer
        Dim tot As Double
        While Not rs1.EOF
            stcode = rs1.Fields("code").Value
            rs2.Open("select * from cash where stcode = " & stcode, db)
            While Not rs2.EOF
                cash_no = rs2.Fields("code").Value
                tot = 0
                rs.AddNew()

                rs3.Open("select *,work_name FROM shift LEFT JOIN worker ON shift.man_ = worker.work_code where stcode =" & stcode & " AND cash_no = " & cash_no & "  ORDER BY shift.scode", db)
                If rs3.RecordCount = 0 Then
                    s_date = Format(Now.Date, "yyyy/MM/dd") & " 00:00:00"
                    e_date = Format(Now.Date, "yyyy/MM/dd") & " 23:59:59"
                Else
                    rs3.MoveLast()
                    s_date = Format(rs3.Fields("s_date").Value, "yyyy/MM/dd HH:mm:ss")
                    e_date = If(IsDBNull(rs3.Fields("e_date").Value), Format(Now.Date, "yyyy/MM/dd") & " 23:59:59", Format(rs3.Fields("e_date").Value, "yyyy/MM/dd HH:mm:ss"))
                End If
                rs3.Close()
                With rs3
                    ' The opening balance starts from the salary1 column of this register's cash
                    ' row instead of copen.
                    .Open("select sum(salary1) as xtot from cash where stcode = " & stcode & " and code = " & cash_no, db, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                    tot += Format(IIf(IsDBNull(rs3.Fields("xtot").Value), 0, rs3.Fields("xtot").Value), "0.00")
                    write_log("1")
                    rs3.Close()

                    ' Cash sales up to s_date, excluding stype 1; each ptot is rounded to two
                    ' decimals before summing.
                    .Open("select sum(round(ptot,2)) as xs from sales where ptype = " & cash_no & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype <> 1", db)
                    tot += Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00")
                    write_log("2")
                    rs3.Close()

                    ' For stype 1 sales, the disboun part is added to the balance.
                    .Open("select sum(DISBOUN)  as xs from sales where ptype = " & cash_no & " and (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "') and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 1 ", db)
                    tot += Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") ' ΑΧΡΕΩΣΤΟ
                    rs3.Close()

                    .Open("select sum(round(disboun,2)) as xs from sales where ptype = " & cash_no & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 2 ", db)
                    tot -= Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '- ΚΑΡΤΑ
                    rs3.Close()

                    write_log("3")
                    .Open("select sum(round(disboun,2)) as xs from sales where ptype = " & cash_no & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 3 ", db)
                    tot -= Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '- ΚΑΡΤΑ2
                    rs3.Close()

                    .Open("select sum(round(ptot,2)) as xs from sales where ptype = " & cash_no & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 4 and safe = 0 ", db)
                    tot -= Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '- ΠΙΣΤΗ
                    rs3.Close()

                    ' Returns other than stype 1 are subtracted, and the query below adds back the
                    ' disboun of stype 3 returns.
                    .Open("select sum(round(ptot,2)) as xs from sales where ptype = " & cash_no & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "' and stcode = " & stcode & " and (ctype = 2 Or ctype = 3) and vcode = -1  and stype <> 1 ", db)
                    tot -= Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '- ΠΙΣΤΕΣ ΕΠΙΣΤΡΟΦΕΣ
                    rs3.Close()

                    .Open("select sum(round(disboun,2)) as xs from sales where ptype = " & cash_no & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "' and stcode = " & stcode & " and (ctype = 2 Or ctype = 3) and vcode = -1 and stype = 3 ", db)
                    tot += Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '+ ΠΙΣΤΕΣ ΕΠΙΣΤΡΟΦΕΣ
                    rs3.Close()
                    write_log("4")
                    ' cont_pay amounts up to s_date are added to the opening balance.
                    .Open("SELECT Sum(val) AS a1 From cont_pay WHERE (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "' ) and cash_n = " & cash_no & " And stcode = " & stcode, db)
                    tot = tot + Format(IIf(IsDBNull(rs3.Fields("a1").Value), 0, rs3.Fields("a1").Value), "0.00")
                    rs3.Close()

                    .Open("SELECT Sum(round(btran.quan,2)) AS xs From btran Where (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "') and btran.Type = 1 And btran.type1 = 1  and cash_n = " & cash_no & " And stcode = " & stcode, db, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                    tot = tot - Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") ' δοσε πελατη
                    rs3.Close()
                    write_log("5")
                    .Open("SELECT Sum(round(btran.quan,2)) AS xs From btran Where (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "') and btran.Type = 0 And btran.type1 = 1  and cash_n = " & cash_no & " And stcode = " & stcode, db, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                    tot = tot + Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '+ ΛΑΒΕ ΠΕΛΑΤΗ
                    rs3.Close()

                    ' delv_v of stype 4 sales is added. This query falls back to '00:00' for a
                    ' null time_ rather than '00:00:00'.
                    .Open("select sum(delv_v) as xs from sales where cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00') as datetime)<='" & s_date & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 4  and ptype = " & cash_no, db)
                    tot += Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '+ ΠΑΡΑΓΓΕΛΙA ΠΕΛΑΤΗ 
                    rs3.Close()

                    .Open("SELECT Sum(round(cach_t.caml,2)) AS xs From cach_t WHERE cach_t.cfr=" & stcode & " and cach_t.cash_nf = " & cash_no & " and (cast(convert(varchar,[cdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "')", db)
                    tot -= Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") ' Μεταφορα Χρηματων
                    rs3.Close()

                    write_log("6")
                    .Open("SELECT Sum(round(cach_t.caml,2)) AS xs From cach_t WHERE cach_t.cto=" & stcode & " and cach_t.cash_nt =" & cash_no & " and (cast(convert(varchar,[cdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "')", db)
                    tot += Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '+  Μεταφορα Χρηματων
                    rs3.Close()

                    .Open("SELECT Sum(case when [type1]=0 then [aml] else 0 end ) AS Expr1, Sum(case when [type1]=1 then [aml] else 0 end ) AS Expr2 From in_out WHERE cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "' and cash_n = " & cash_no & " And stcode = " & stcode, db)
                    ' The in_out amounts are used unrounded, unlike most terms of tot.
                    tot = tot - IIf(IsDBNull(rs3.Fields("expr1").Value), 0, rs3.Fields("expr1").Value) + IIf(IsDBNull(rs3.Fields("expr2").Value), 0, rs3.Fields("expr2").Value) 'Παραγαραφικο
                    rs3.Close()

                    ' Only expenses whose typ is null or 0 are subtracted.
                    .Open(" select sum(value) as xs from dailyexp where isnull(typ,0) = 0 and (cast(convert(varchar,[expdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "') and cash_n = " & cash_no & " And stcode = " & stcode, db, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                    tot -= Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00")
                    rs3.Close()
                    write_log("7")
                    .Open("SELECT  sum(mor_les.aml) as xs FROM mor_les where (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "') and ptype = " & cash_no & " And stcode = " & stcode, db, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                    tot += IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value)
                    rs3.Close()

                    ' Field names in ADO lookups ignore case, so "A2" reads the a2 column.
                    .Open("SELECT Sum(case when [ptype]=1 then [quan] else 0 end ) AS a1, Sum(case when [ptype]=2 then [quan] else 0 end ) AS a2 From vencuspay WHERE  vencuspay.type=1 AND (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & s_date & "' ) and cash_n = " & cash_no & " And stcode = " & stcode, db)
                    tot += Format(IIf(IsDBNull(rs3.Fields("A2").Value), 0, rs3.Fields("A2").Value), "0.00") '+ δοσε πελατη
                    tot -= Format(IIf(IsDBNull(rs3.Fields("a1").Value), 0, rs3.Fields("a1").Value), "0.00") '- λαβε πελατη
                    rs3.Close()

                    ' Unlike dist_rep, turnover here is limited to this register through ptype.
                    .Open("select sum(ptot) as xs from sales where ptype = " & cash_no & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "') and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode <> -1 ", db)
                    rs.Fields("val1").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00")

                    rs3.Close()

                    .Open("select sum(ptot) as xs from sales where ptype = " & cash_no & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "') and stcode = " & stcode & " and (ctype = 2 Or ctype = 3) and vcode <> -1  ", db)
                    rs.Fields("val2").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") 'ΕΠΙΣΤΡΟΦΕΣ
                    rs3.Close()

                    ' val3 starts as the cash sales other than stype 1; the next query adds the
                    ' disboun of stype 1 sales to it.
                    .Open("select sum(ptot) as xs from sales where ptype = " & cash_no & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "') and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype <> 1", db)
                    rs.Fields("val3").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") 'Μετρητα-εισπραξεις
                    rs3.Close()
                    write_log("7")


                    .Open("select sum(disboun) as xs from sales where ptype = " & cash_no & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "') and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 1 ", db)
                    rs.Fields("val3").Value = Format(rs.Fields("val3").Value + IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") 'AΠΛΗΡΩΤΟΙ
                    rs3.Close()

                    ' val4 is the unpaid part (ptot - disboun) of stype 1 sales, reduced by stype
                    ' 1 returns in the following query.
                    .Open("select sum(ptot - disboun) as xs from sales where ptype = " & cash_no & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "') and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 1 ", db)
                    rs.Fields("val4").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '- ΑΧΡΕΩΣΤΟ
                    rs3.Close()

                    .Open("select sum(ptot) as xs from sales where ptype = " & cash_no & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "') and stcode = " & stcode & " and (ctype = 3 Or ctype = 2) and vcode = -1 and stype = 1 ", db)
                    rs.Fields("val4").Value = Format(rs.Fields("val4").Value - IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") 'ΑΠΛΗΡΩΤΟΙ
                    rs3.Close()

                    .Open("select sum(disboun) as xs from sales where ptype = " & cash_no & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "') and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 2 ", db)
                    rs.Fields("val5").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") 'ΚΑΡΤΑ
                    rs3.Close()

                    .Open("select sum(disboun) as xs from sales where ptype = " & cash_no & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "') and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 3 ", db)
                    rs.Fields("val6").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") 'ΚΑΡΤΑ 2
                    rs3.Close()
                    write_log("8")

                    .Open("select sum(ptot) as xs from sales where ptype = " & cash_no & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "') and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 4 and safe = 0 ", db)
                    rs.Fields("val7").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") 'ΠΙΣΤΗ
                    rs3.Close()

                    ' val8 takes the delv_v of stype 4 sales in the window.
                    .Open("select sum(delv_v) as xs from sales where ptype = " & cash_no & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "') and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 4 ", db)
                    rs.Fields("val8").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") ' ΠΑΡΑΓΓΕΛΙΑ
                    rs3.Close()

                    .Open("select sum(ptot) as xs from sales where ptype = " & cash_no & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "') and stcode = " & stcode & " and (ctype = 3 Or ctype = 2) and vcode = -1 and stype <> 1 ", db)
                    rs.Fields("val9").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") 'ΠΙΣΤΕΣ ΕΠΙΣΤΡΟΦΕΣ
                    rs3.Close()

                    ' Card-type disboun on returns is taken back out of val6.
                    .Open("select sum(disboun) as xs from sales where ptype = " & cash_no & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "') and stcode = " & stcode & " and (ctype = 3 Or ctype = 2) and vcode = -1 and stype = 3 ", db)
                    rs.Fields("val6").Value = Format(rs.Fields("val6").Value - IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") 'ΠΙΣΤΕΣ ΕΠΙΣΤΡΟΦΕΣ
                    rs3.Close()

                    ' a2 starts val12, to which cont_pay is added next, and a1 becomes val17.
                    .Open("SELECT Sum(case when [ptype]=1 then [quan] else 0 end ) AS a1, Sum(case when [ptype]=2 then [quan] else 0 end ) AS a2 From vencuspay WHERE  vencuspay.type=1 AND (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "') and cash_n = " & cash_no & " And stcode = " & stcode, db)
                    rs.Fields("val12").Value = Format(IIf(IsDBNull(rs3.Fields("A2").Value), 0, rs3.Fields("A2").Value), "0.00")
                    rs.Fields("val17").Value = Format(IIf(IsDBNull(rs3.Fields("a1").Value), 0, rs3.Fields("a1").Value), "0.00")
                    rs3.Close()

                    .Open("SELECT Sum(val) AS a1 From cont_pay WHERE  (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "') and cash_n = " & cash_no & " And stcode = " & stcode, db)
                    rs.Fields("val12").Value = Format(rs.Fields("val12").Value + IIf(IsDBNull(rs3.Fields("a1").Value), 0, rs3.Fields("a1").Value), "0.00")
                    rs3.Close()

                    ' btran Type 1 goes to val25, which is subtracted only in val26 and is not
                    ' part of the val21 total.
                    .Open("SELECT Sum(btran.quan) AS xs From btran Where (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "') and btran.Type = 1 And btran.type1 = 1  and cash_n = " & cash_no & " And stcode = " & stcode, db, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                    rs.Fields("val25").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") ' ΔΟΣΕ ΠΕΛΑΤΗ
                    rs3.Close()

                    .Open("SELECT Sum(btran.quan) AS xs From btran Where (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "') and btran.Type = 0 And btran.type1 = 1  and cash_n = " & cash_no & " And stcode = " & stcode, db, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                    rs.Fields("val14").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") 'ΛΑΒΕ ΠΕΛΑΤΗ
                    rs3.Close()

                    ' Money sent out goes to val24, which is also subtracted only in val26; money
                    ' received goes to val13.
                    .Open("SELECT Sum(cach_t.caml) AS xs From cach_t WHERE cach_t.cfr=" & stcode & " and cach_t.cash_nf = " & cash_no & " and (cast(convert(varchar,cdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & " ' and cast(convert(varchar,cdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "')", db)
                    rs.Fields("val24").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '- Μεταφορα Χρηματα
                    rs3.Close()

                    .Open("SELECT Sum(cach_t.caml) AS xs From cach_t WHERE cach_t.cto=" & stcode & " and cach_t.cash_nt =" & cash_no & " and (cast(convert(varchar,cdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & " ' and cast(convert(varchar,cdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "')", db)
                    rs.Fields("val13").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") '+ Μεταφορα Χρηματων
                    rs3.Close()

                    .Open("SELECT Sum(case when [type1]=0 then [aml] else 0 end ) AS Expr1, Sum(case when [type1]=1 then [aml] else 0 end ) AS Expr2 From in_out WHERE (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "') and cash_n = " & cash_no & " And stcode = " & stcode, db)
                    rs.Fields("val19").Value = Format(IIf(IsDBNull(rs3.Fields("expr1").Value), 0, rs3.Fields("expr1").Value), "0.00") 'παραγαραφικο
                    rs.Fields("val15").Value = Format(IIf(IsDBNull(rs3.Fields("expr2").Value), 0, rs3.Fields("expr2").Value), "0.00") 'παραγαραφικο
                    rs3.Close()
                    write_log("9")

                    .Open(" select sum(value) as xs from dailyexp where isnull(typ,0) = 0 and (cast(convert(varchar,expdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & " ' and cast(convert(varchar,expdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "') and cash_n = " & cash_no & " And stcode = " & stcode, db, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                    rs.Fields("val18").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00") ' - ΕΞΟΔΑ ΜΕΡΑΣ
                    rs3.Close()

                    ' Same sign split as in dist_rep, but into val10 (positive) and val20
                    ' (absolute value of a negative).
                    .Open("select sum(aml) as xs from mor_les where ptype = " & cash_no & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & s_date & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & e_date & "')  and stcode = " & stcode, db, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                    If IsDBNull(rs3.Fields("xs").Value) Then

                        rs.Fields("val10").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00")
                        rs.Fields("val20").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00")
                    Else
                        If rs3.Fields("xs").Value < 0 Then
                            rs.Fields("val20").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, Math.Abs(rs3.Fields("xs").Value)), "0.00")
                            rs.Fields("val10").Value = "0.00"
                        Else
                            rs.Fields("val10").Value = Format(IIf(IsDBNull(rs3.Fields("xs").Value), 0, rs3.Fields("xs").Value), "0.00")
                            rs.Fields("val20").Value = "0.00"
                        End If

                    End If

                    rs3.Close()
                    write_log("10")

                    ' val4 is both added and subtracted, so it cancels, and the result is val3 +
                    ' val8 - val5 - val6 - val7 - val9 + val10. For example,
                    ' 400+60+30-(60+100+20+10+15)+5 = 290.
                    rs.Fields("val11").Value = Format(rs.Fields("val3").Value + rs.Fields("val4").Value + rs.Fields("val8").Value - (rs.Fields("val4").Value + rs.Fields("val5").Value + rs.Fields("val6").Value + rs.Fields("val7").Value + rs.Fields("val9").Value) + rs.Fields("val10").Value, "0.00")

                    rs.Fields("val16").Value = Format(rs.Fields("val11").Value + rs.Fields("val12").Value + rs.Fields("val13").Value + rs.Fields("val14").Value + rs.Fields("val15").Value, "0.00") 'ΚΙΝΗΣΗ ΜΕΤΡΗΤΟΥ

                    rs.Fields("val21").Value = Format(rs.Fields("val17").Value + rs.Fields("val18").Value + rs.Fields("val19").Value + rs.Fields("val20").Value, "0.00")

                    ' Net movement: incoming val16 minus outgoing val21.
                    rs.Fields("val22").Value = Format(rs.Fields("val16").Value - rs.Fields("val21").Value, "0.00") 'ΕΙΣΠΡΑΞΗ

                    rs.Fields("val23").Value = Format(tot, "0.00") 'ΕΝΑΡΞΗ

                    ' Final balance: net movement plus the opening balance, minus transfers out
                    ' (val24) and btran Type 1 (val25). For example, 290 + 100 - 40 - 10 = 340.
                    rs.Fields("val26").Value = Format(rs.Fields("val22").Value + rs.Fields("val23").Value - rs.Fields("val24").Value - rs.Fields("val25").Value, "0.00")

                    rs.Fields("ccode").Value = fcust
                    rs.Fields("cocode").Value = xcocode
                    rs.Fields("d_from").Value = s_date
                    rs.Fields("d_to").Value = e_date
                    rs.Fields("stcode").Value = stcode
                    rs.Fields("cash_c").Value = cash_no
                    rs.Update()


                End With

                rs2.MoveNext()
            End While

            rs1.MoveNext()

            rs2.Close()
        End While
        rs1.Close()
        rs.Close()
    End Sub
    ''' <summary>
    ''' Appends a message and the current time to logs\cas_rep_Log.txt under the program folder,
    ''' creating the folder and file when they are missing.
    ''' </summary>
    Sub write_log1(ByVal msg As String)
        Dim objLogStreamWriter As StreamWriter
        Dim path1 As String
        path1 = My.Application.Info.DirectoryPath + "\logs"
        ' The empty Then branch means an existing folder is left as is; only a missing one is
        ' created.
        If Directory.Exists(path1) Then

        Else
            Directory.CreateDirectory(path1)

        End If
        Dim logFile As String = My.Application.Info.DirectoryPath + "\logs\cas_rep_Log.txt"

        Dim fs As FileStream = Nothing
        ' On the first write the file is created and closed before appending. Errors in that
        ' branch show a message box, while errors in the Else branch propagate to the caller.
        If Not File.Exists(logFile) Then
            Try
                fs = File.Create(logFile)
                fs.Close()
                objLogStreamWriter = File.AppendText(logFile)
                objLogStreamWriter.WriteLine(msg & " -- " & DateTime.Now)
                objLogStreamWriter.Close()
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        Else
            objLogStreamWriter = File.AppendText(logFile)
            objLogStreamWriter.WriteLine(msg & " -- " & DateTime.Now)
            objLogStreamWriter.Close()
        End If
    End Sub
    ''' <summary>
    ''' Reverses a character shift. The first character's code is the shift amount, three characters
    ''' are cut from each end, and the first remaining character is skipped. Every following
    ''' character has the shift subtracted. For example, "!abzbcdxyz" has shift 33, leaves "zbcd",
    ''' skips "z", and turns b, c, d (98, 99, 100) into "ABC".
    ''' </summary>
    Function decod_txt(ByVal txt As String) As String

        Dim il, i As Integer
        Dim txt1 As String
        ' This runs before On Error is set, so an empty input makes Asc throw to the caller
        ' instead of returning "error".
        il = Asc(Mid(Trim(txt), 1, 1))
        On Error GoTo er
        ' Input of fewer than three characters gives Mid a negative length, which jumps to er.
        txt1 = Mid(Trim(txt), 4, Len(Trim(txt)) - 3)
        txt1 = Mid(txt1, 1, Len(Trim(txt1)) - 3)
        ' When fewer than two characters remain, the loop does not run and nothing is appended.
        For i = 2 To Len(Trim(txt1))
            decod_txt = decod_txt & Chr(Asc(Mid(txt1, i, 1)) - il)
        Next i

        Exit Function
er:
        decod_txt = "error"
    End Function
    ''' <summary>
    ''' Reads the mode number as hi does and builds a file name from the system folder, xfs and the
    ''' number Nchk+1 padded to three digits. Mode 0 gives 001 and mode 15 gives 016. If that file
    ''' exists, the sa field of its first Nrec_ record becomes xpass_net; otherwise only a log line
    ''' is written.
    ''' </summary>
    Sub sa_pass()
        Dim x As Short, Nchk As Short
        Dim x1 As Integer
        x1 = FreeFile()
        FileOpen(x1, My.Application.Info.DirectoryPath + "\bian3.FIL", OpenMode.Random, , OpenShare.Shared, Len(x))
        FileGet(x1, x, 1)
        FileClose(x1)
        SysdirN = get_sys_dir()
        Nchk = x
        Dim Nrec As Nrec_
        Dim ADMPath As String
        Dim npath As String = SysdirN
        ' Right("000" & "16", 3) yields "016", so every number has exactly three digits.
        Dim sa As String = Right("000" & Trim(Str(Nchk + 1)), 3)
        Dim fullpath As String = Trim(npath) & xfs & sa & ".dll"
        ' Dir returns an empty string when no normal file matches, which selects the not-found
        ' branch.
        ADMPath = Dir(fullpath, FileAttribute.Normal)
        If ADMPath = "" Then
            write_log("sa -- not found ")
        Else
            write_log("sa -- found ")
            Dim x2 As Integer
            x2 = FreeFile()
            ' The record length is the full size of Nrec_, so every field before sa must keep its
            ' exact type and width for sa to be read from the right bytes.
            FileOpen(x2, fullpath, OpenMode.Random, , OpenShare.Shared, Len(Nrec))
            FileGet(x2, Nrec, 1)
            FileClose(x2)
            xpass_net = Trim(Nrec.sa)
        End If

    End Sub
    ''' <summary>
    ''' Fixed layout of the record that sa_pass reads. Dates, Doubles, Bytes and the fixed-length
    ''' strings each take set sizes, so fields must not be reordered or resized. Only sa is used in
    ''' this module.
    ''' </summary>
    Structure Nrec_
        Public stp_o As Byte
        Public stp_d As Date
        <VBFixedString(25)> Public data_c As String
        Public pay_1 As Double
        Public pay_2 As Double
        <VBFixedString(500)> Public net_name As String
        Public admin As Double
        <VBFixedString(250)> Public tel As String
        <VBFixedString(500)> Public cpu_m As String
        <VBFixedString(500)> Public hd_m As String
        <VBFixedString(300)> Public model As String
        <VBFixedString(250)> Public bios As String
        <VBFixedString(100)> Public bios_d As String
        <VBFixedString(100)> Public max_sp As String
        Public host As Byte
        Public host_d As Date
        <VBFixedString(10)> Public comp_c As String
        <VBFixedString(4)> Public pc_no As String
        Public pay_3 As Double
        Public pay_4 As Double
        Public pay_5 As Double
        Public pay_6 As Double
        Public var_3 As Date
        <VBFixedString(1000)> Public perm As String
        <VBFixedString(100)> Public var_4 As String
        <VBFixedString(250)> Public var_2 As String

        Public var_5 As Double
        Public var_6 As Double
        Public var_8 As Double
        Public e_date As Date
        <VBFixedString(8)> Public var_12 As String
        Public var_7 As Double
        Public var_9 As Double
        Public var_11 As Date
        Public var_10 As Date
        <VBFixedString(250)> Public cpu As String
        <VBFixedString(250)> Public mac As String
        Public check_ As Double
        <VBFixedString(5)> Public passw As String
        Public passt As Double
        Public xvar_3 As Double
        <VBFixedString(250)> Public xvar_4 As String
        <VBFixedString(250)> Public xvar_5 As String
        <VBFixedString(250)> Public xvar_6 As String
        Public rtp As Date
        <VBFixedString(150)> Public xvar_7 As String
        <VBFixedString(150)> Public xvar_8 As String
        <VBFixedString(150)> Public xvar_9 As String
        <VBFixedString(50)> Public xvar_n1 As String
        <VBFixedString(50)> Public xs_m As String
        Public xag_1 As Double
        Public xag_2 As Double
        Public xag_3 As Double
        Public xag_4 As Double
        Public xag_5 As Double
        <VBFixedString(100)> Public all_p As String
        <VBFixedString(100)> Public tst_p As String
        <VBFixedString(100)> Public prg_p As String
        Public cr_date As Date
        <VBFixedString(100)> Public sa As String
        <VBFixedString(500)> Public coname As String
    End Structure
    ''' <summary>
    ''' Returns the Windows folder plus sysWOW64 when a Program Files (x86) folder exists on C:, and
    ''' plus system32 otherwise. The trailing backslash lets sa_pass append a file name directly.
    ''' </summary>
    Public Function get_sys_dir() As String
        Dim Wind_dir As String
        Dim s As New System.Text.StringBuilder(255)
        ' The StringBuilder's capacity of 255 is passed as the buffer size; the call's return
        ' value is not checked.
        GetWindowsDirectory(s, s.Capacity)
        Wind_dir = s.ToString
        Dim inf As New Microsoft.VisualBasic.Devices.ComputerInfo

        Dim OSPlatform As String = inf.OSPlatform

        If Directory.Exists("C:\Program Files (x86)") Then
            Return Wind_dir + "\sysWOW64\"
        Else
            Return Wind_dir + "\system32\"
        End If
    End Function
End Module
