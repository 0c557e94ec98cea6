' Builds a cash-drawer balance report in a SQL Server table named cash_rep. main1 reads encoded
' connection settings and a report-identity record from fixed-length random-access files, decodes
' them with decod_txt and opens the shared ADO connection db. It then makes sure the table and its
' extra columns exist, deletes earlier rows for the same ccode/cocode pair, and walks every stock
' and each of its cash drawers. For each drawer it finds the latest shift window, adds up an
' opening balance from everything up to the window start, records the movements inside the window
' in val columns, and derives totals from them. sa_pass and get_sys_dir give another way to set
' the password field, and write_log2 appends lines to a log file.
Imports ADODB
Imports System.Text
Module Module2
    ''' <summary>
    ''' Record layout read whole by FileGet in sa_pass, where only the sa field is used. The field
    ''' order and the VBFixedString widths fix the record length that Len(emp) passes to FileOpen,
    ''' so adding, removing or resizing any field changes what is read from existing files.
    ''' </summary>
    Structure Nrec_
        Dim stp_o As Byte
        Dim stp_d As Date
        <VBFixedString(25)> Dim data_c As String
        Dim pay_1 As Double
        Dim pay_2 As Double
        Dim net_name As String
        Dim admin As Double
        <VBFixedString(250)> Dim tel As String
        <VBFixedString(500)> Dim cpu_m As String
        <VBFixedString(500)> Dim hd_m As String
        <VBFixedString(300)> Dim model As String
        <VBFixedString(250)> Dim bios As String
        <VBFixedString(100)> Dim bios_d As String
        <VBFixedString(100)> Dim max_sp As String
        Dim host As Byte
        Dim host_d As Date
        <VBFixedString(10)> Dim comp_c As String
        <VBFixedString(4)> Dim pc_no As String
        Dim pay_3 As Double
        Dim pay_4 As Double
        Dim pay_5 As Double
        Dim pay_6 As Double
        Dim var_3 As Date
        <VBFixedString(1000)> Dim perm As String
        <VBFixedString(100)> Dim var_4 As String
        <VBFixedString(250)> Dim var_2 As String
        Dim var_5 As Double
        Dim var_6 As Double
        Dim var_8 As Double
        Dim e_date As Date
        <VBFixedString(8)> Dim var_12 As String
        Dim var_7 As Double
        Dim var_9 As Double
        Dim var_11 As Date
        Dim var_10 As Date
        <VBFixedString(250)> Dim cpu As String
        <VBFixedString(250)> Dim mac As String
        Dim check_ As Double
        <VBFixedString(5)> Dim passw As String
        Dim passt As Double
        Dim xvar_3 As Double
        <VBFixedString(250)> Dim xvar_4 As String
        <VBFixedString(250)> Dim xvar_5 As String
        <VBFixedString(250)> Dim xvar_6 As String
        Dim rtp As Date
        <VBFixedString(150)> Dim xvar_7 As String
        <VBFixedString(150)> Dim xvar_8 As String
        <VBFixedString(150)> Dim xvar_9 As String

        <VBFixedString(50)> Dim xvar_n1 As String
        <VBFixedString(50)> Dim xs_m As String
        Dim xag_1 As Double
        Dim xag_2 As Double
        Dim xag_3 As Double
        Dim xag_4 As Double
        Dim xag_5 As Double
        <VBFixedString(100)> Dim all_p As String
        <VBFixedString(100)> Dim tst_p As String
        <VBFixedString(100)> Dim prg_p As String
        Dim cr_date As Date
        <VBFixedString(100)> Dim sa As String
        <VBFixedString(500)> Dim coname As String
    End Structure
    ''' <summary>
    ''' Layout of record 1 of datacon1.stk: three encoded fixed-width strings of 50, 50 and 100
    ''' characters for server, database and IP. main1 passes each one through decod_txt.
    ''' </summary>
    Structure ztype
        <VBFixedString(50)> Dim xserver As String
        <VBFixedString(50)> Dim xdata As String
        <VBFixedString(100)> Dim xip As String
    End Structure
    ''' <summary>
    ''' Layout of record 1 of rep_d.dat. xver becomes the login password, and ccode and cocode tag
    ''' every cash_rep row this run writes. They also limit the delete that clears earlier rows.
    ''' </summary>
    Structure rep_data
        <VBFixedString(50)> Dim xver As String
        <VBFixedString(20)> Dim ccode As String
        <VBFixedString(20)> Dim cocode As String
    End Structure
    ''' <summary>
    ''' Database name after decoding; it is used as Initial Catalog.
    ''' </summary>
    Public xsqldata As String
    Public xip As String
    ''' <summary>
    ''' Ends up as the Data Source: the decoded IP plus any "\instance" suffix taken from the
    ''' decoded server name.
    ''' </summary>
    Public xsqlserver As String
    ''' <summary>
    ''' Password for the sa login. main1 fills it from rep_d.dat, and sa_pass can fill it from the
    ''' sa field of a file in the system directory.
    ''' </summary>
    Public xpass_net As String
    ''' <summary>
    ''' System directory path with a trailing backslash, set by sa_pass through get_sys_dir.
    ''' </summary>
    Public SysdirN As String
    ''' <summary>
    ''' Copies the Windows directory path into lpBuffer, writing at most nSize characters.
    ''' </summary>
    Private Declare Function GetWindowsDirectory Lib "kernel32.dll" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As StringBuilder, ByVal nSize As Integer) As Integer
    Declare Function GetSystemDirectory Lib "kernel32" Alias "GetSystemDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Long) As Long
    ''' <summary>
    ''' Used with LOCALE_SSHORTDATE to set the short date pattern of the system default locale.
    ''' </summary>
    Declare Function SetLocaleInfo Lib "kernel32" Alias "SetLocaleInfoA" (ByVal Locale As Integer, ByVal LCType As Integer, ByVal lpLCData As String) As Boolean
    Declare Function GetSystemDefaultLCID Lib "kernel32" () As Integer
    ''' <summary>
    ''' Shared connection, opened once in main1 and used by every query and by the cash_rep
    ''' recordset.
    ''' </summary>
    Public db As Connection
    ''' <summary>
    ''' Holds the numeric value of the command line. Val gives 0 when there are no arguments or the
    ''' text is not numeric.
    ''' </summary>
    Public xdrive As Integer

    'Const
    Public Const LOCALE_SSHORTDATE As Short = 31
    ''' <summary>
    ''' Fixed file-name prefix that sa_pass joins between the system directory and a three-digit
    ''' number.
    ''' </summary>
    Public Const xfs As String = "TmKOK"
    ''' <summary>
    ''' Runs in two phases. Setup failures end the process at once. Report failures are logged and
    ''' stop the loop, and any rows already updated stay in the table.
    ''' </summary>
    Sub main1()
        xdrive = Val(Command())

        Dim ccode As Integer
        Dim cocode As String
        Try
            Dim x_file As Integer
            Dim check As ztype
            x_file = FreeFile()
            ' Reads only record 1, so the record length given by Len(check) must match how the
            ' file was written.
            FileOpen(x_file, "D:\stk\datacon1.stk", OpenMode.Random, , , Len(check))
            FileGet(x_file, check, 1)
            FileClose(x_file)
            xsqldata = check.xdata
            xsqlserver = check.xserver
            Dim NetServer As String
            NetServer = Trim(xsqlserver)
            ' Each field is trimmed before decoding. A short value makes decod_txt return "error",
            ' which only fails later, at db.Open. An empty value makes decod_txt raise, which
            ' sends control to the Catch below.
            xsqldata = decod_txt(Trim(check.xdata))
            xsqlserver = decod_txt(Trim(check.xserver))
            xip = decod_txt(Trim(check.xip))

            NetServer = Trim(xsqlserver)
            Dim p1 As Integer
            Dim ss, ss2 As String
            ' For a named instance such as server "PC1\INST" and xip "A", ss is "\INST", so
            ' xsqlserver becomes "A\INST". With no backslash, ss is empty and the IP alone becomes
            ' the data source.
            If InStr(1, Trim(xsqlserver), "\") > 0 Then
                p1 = InStr(1, Trim(xsqlserver), "\")
                ss = Mid(Trim(xsqlserver), p1, Len(Trim(xsqlserver)) - p1 + 1)
            Else
                ss = ""
            End If
            ss2 = Trim(xip)
            xsqlserver = ss2 + ss
            ' Drops one trailing "C" or "c" from the decoded server name, so "PC1\INSTC" becomes
            ' "PC1\INST". Substring raises when the name is empty, which sends control to the
            ' Catch.
            If UCase(NetServer.Substring(NetServer.Length - 1, 1)) = "C" Then
                NetServer = Mid(Trim(NetServer), 1, Len(Trim(NetServer)) - 1)
            End If

            write_log("mdi >>>>> " + "2")
            write_log("mdi >>>>> " + xsqlserver)
            Dim Res1 As Integer
            ' Sets the short date pattern to yyyy/MM/dd for the system default locale. The Boolean
            ' result is ignored, because the If has an empty body.
            Res1 = GetSystemDefaultLCID()
            If SetLocaleInfo(Res1, LOCALE_SSHORTDATE, "yyyy/MM/dd") Then
            End If
            write_log("mdi >>>>> " + "3")
            Dim rep As rep_data
            x_file = FreeFile()
            FileOpen(x_file, "D:\stk\rep_d.dat", OpenMode.Random, , , Len(rep))
            FileGet(x_file, rep, 1)
            FileClose(x_file)

            xpass_net = Trim(rep.xver)

            ' Val of the trimmed text, so " 12 " gives 12 and an empty field gives 0.
            ccode = Val(Trim(rep.ccode))
            ' cocode is a String, so the number from Val is stored as text, for example "12" or
            ' "0". It is joined into the delete query as text, and later written into a real
            ' column.
            cocode = Val(Trim(rep.cocode))
            write_log("mdi >>>>> " + "4")

            db = New Connection
            ' A client-side cursor lets RecordCount return the real row count used to detect "no
            ' shifts" further down. A CommandTimeout of 0 removes the time limit for the many
            ' aggregate queries.
            db.CursorLocation = CursorLocationEnum.adUseClient
            db.CommandTimeout = 0
            write_log("mdi >>>>> " + "5")

            write_log("mdi >>>>> 5 " + xsqldata)
            write_log("mdi >>>>> 5 " + xsqlserver)

            ' Logs in as sa with the password from rep_d.dat. The decoded database is the catalog,
            ' and the IP-based xsqlserver is the source.
            db.Open("Provider=SQLOLEDB.1;Password=" + xpass_net + ";Persist Security Info=True;User ID=sa;Initial Catalog=" + Trim(xsqldata) + ";Data Source=" + Trim(xsqlserver))

            write_log("mdi >>>>> " + "6")
            ' Makes this connection read date strings as year-month-day. The "yyyy/MM/dd HH:mm:ss"
            ' strings that every query compares against datetime values depend on this.
            db.Execute("set dateformat ymd")
        Catch ex As Exception
            ' Any failure in reading the files, decoding or connecting is logged, and End stops
            ' the process. The report phase below therefore always has an open db.
            write_log("cash_rep " + Err.Description)
            End
        End Try

        Try
            ' Creating the table raises an error once it exists, and the empty Catch swallows it.
            ' The same applies to the two ALTERs, so all three steps can run again on every start.
            ' The table must exist before the columns are added.
            db.Execute("CREATE TABLE [dbo].[cash_rep]([val1] real null,val2 real null,val3 real null,val4 real null,val5 real null,val6 real null,val7 real null,val8 real null,val9 real null,val10 real null,val11 real null,val12 real null,val13 real null,val14 real null,val15 real null,val16 real null,val17 real null,val18 real null,val19 real null,val20 real null,val21 real null,val22 real null,val23 real null,val24 real null,val25 real null,val26 real null,ccode real null,cocode real null,d_from datetime null,d_to datetime null) ON [PRIMARY]")
        Catch ex As Exception
        End Try
        Try
            db.Execute("ALTER TABLE cash_rep ADD stcode int null")
        Catch ex As Exception
        End Try
        Try
            db.Execute("ALTER TABLE cash_rep ADD cash_c int null")
        Catch ex As Exception
        End Try

        ' rsStocks drives the outer loop and rsCash the inner loop per stock. rsRep receives the
        ' new rows, and rs is reopened for each single-row aggregate.
        Dim rsRep, rsStocks, rsCash As Recordset
        Dim rs As Recordset
        Dim dFrom, dTo As String
        Dim stCode, cashNo As Integer
        Dim tot As Double
        Try
            rsRep = New Recordset
            rsStocks = New Recordset
            rsCash = New Recordset
            rs = New Recordset
            ' Clears only the rows of this ccode/cocode pair, so a rerun replaces its own rows and
            ' leaves the rows of other pairs alone.
            db.Execute("delete from cash_rep where ccode = " & ccode & " and cocode = " & cocode)
            rsStocks.Open("select * from stocks", db)
            ' A dynamic cursor with optimistic locking so that AddNew and Update can write through
            ' this recordset.
            rsRep.Open("select * from cash_rep ", db, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            Do While Not rsStocks.EOF
                stCode = CInt(rsStocks.Fields("code").Value)
                ' Drawers for this stock are the cash rows whose stcode matches. rsCash is closed
                ' at the end of each stock so it can be opened again here.
                rsCash.Open("select * from cash where stcode = " & stCode, db)
                Do While Not rsCash.EOF
                    cashNo = CInt(rsCash.Fields("code").Value)
                    ' tot collects the opening balance for this drawer and must start again at
                    ' zero for each one. It is stored in val23.
                    tot = 0
                    ' The new row is filled field by field as values are computed and written by
                    ' Update at the end. An exception in between ends both loops through the outer
                    ' Catch.
                    rsRep.AddNew()
                    ' Shifts for this stock and drawer sorted by scode. MoveLast then picks the
                    ' row with the highest scode as the reporting window.
                    rs.Open("select *,work_name FROM shift LEFT JOIN worker ON shift.man_ = worker.work_code where stcode =" & stCode & " AND cash_no = " & cashNo & "  ORDER BY shift.scode", db)
                    ' With no shift the window is all of today, from 00:00:00 to 23:59:59.
                    If rs.RecordCount = 0 Then
                        dFrom = Format(Now.Date, "yyyy/MM/dd") + " 00:00:00"
                        dTo = Format(Now.Date, "yyyy/MM/dd") + " 23:59:59"
                    Else
                        rs.MoveLast()
                        dFrom = Format(rs.Fields("s_date").Value, "yyyy/MM/dd HH:mm:ss")
                        ' A shift whose e_date is null is treated as still open, and its window
                        ' ends at today 23:59:59.
                        dTo = CStr(If(IsDBNull(rs.Fields("e_date").Value), Format(Now.Date, "yyyy/MM/dd") + " 23:59:59", Format(rs.Fields("e_date").Value, "yyyy/MM/dd HH:mm:ss")))
                    End If
                    ' rs has to be closed before the With block reopens it for each aggregate.
                    rs.Close()
                    With rs
                        ' opening balance up to the start of the shift
                        .Open("select sum(salary1) as xtot from cash where stcode = " & stCode & " and code = " & cashNo, db, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                        ' Format to "0.00" followed by CDbl rounds each part to two decimals
                        ' before adding, so 12.3456 adds 12.35. A null sum (no rows) counts as 0.
                        tot += CDbl(Format(IIf(IsDBNull(rs.Fields("xtot").Value), 0, rs.Fields("xtot").Value), "0.00"))
                        write_log("1")
                        .Close()
                        ' Each pre-window filter builds a timestamp from date (style 101) and
                        ' time_ (style 8). A null time_ counts as midnight, and the result must be
                        ' <= dFrom. Here sales with ctype 0 or 1, vcode -1 and stype not 1 add
                        ' their rounded ptot.
                        .Open("select sum(round(ptot,2)) as xs from sales where ptype = " & cashNo & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dFrom & "' and stcode = " & stCode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype <> 1", db)
                        tot += CDbl(Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00"))
                        write_log("2")
                        .Close()
                        ' stype 1 rows of the same sales add their disboun sum instead of ptot.
                        .Open("select sum(DISBOUN) as xs from sales where ptype = " & cashNo & " and (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dFrom & "') and stcode = " & stCode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 1 ", db)
                        tot += CDbl(Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00"))
                        .Close()
                        ' stype 2 and stype 3 (next query) subtract their disboun.
                        .Open("select sum(round(disboun,2)) as xs from sales where ptype = " & cashNo & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dFrom & "' and stcode = " & stCode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 2 ", db)
                        tot -= CDbl(Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00"))
                        .Close()
                        .Open("select sum(round(disboun,2)) as xs from sales where ptype = " & cashNo & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dFrom & "' and stcode = " & stCode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 3 ", db)
                        tot -= CDbl(Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00"))
                        .Close()
                        ' stype 4 rows with safe = 0 subtract ptot.
                        .Open("select sum(round(ptot,2)) as xs from sales where ptype = " & cashNo & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dFrom & "' and stcode = " & stCode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 4 and safe = 0 ", db)
                        tot -= CDbl(Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00"))
                        .Close()
                        ' Sales with ctype 2 or 3 subtract ptot (stype not 1), and their stype 3
                        ' rows add disboun back in the next query.
                        .Open("select sum(round(ptot,2)) as xs from sales where ptype = " & cashNo & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dFrom & "' and stcode = " & stCode & " and (ctype = 2 Or ctype = 3) and vcode = -1  and stype <> 1 ", db)
                        tot -= CDbl(Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00"))
                        .Close()
                        .Open("select sum(round(disboun,2)) as xs from sales where ptype = " & cashNo & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dFrom & "' and stcode = " & stCode & " and (ctype = 2 Or ctype = 3) and vcode = -1 and stype = 3 ", db)
                        tot += CDbl(Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00"))
                        .Close()
                        ' cont_pay values for this drawer add to the balance.
                        .Open("SELECT Sum(val) AS a1 From cont_pay WHERE (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dFrom & "' ) and cash_n = " & cashNo & " And stcode = " & stCode, db)
                        tot += CDbl(Format(IIf(IsDBNull(rs.Fields("a1").Value), 0, rs.Fields("a1").Value), "0.00"))
                        .Close()
                        ' btran rows with type1 = 1 subtract when Type is 1 and add when Type is 0
                        ' (next query).
                        .Open("SELECT Sum(round(btran.quan,2)) AS xs From btran Where (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dFrom & "') and btran.Type = 1 And btran.type1 = 1  and cash_n = " & cashNo & " And stcode = " & stCode, db)
                        tot -= CDbl(Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00"))
                        .Close()
                        .Open("SELECT Sum(round(btran.quan,2)) AS xs From btran Where (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dFrom & "') and btran.Type = 0 And btran.type1 = 1  and cash_n = " & cashNo & " And stcode = " & stCode, db)
                        tot += CDbl(Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00"))
                        .Close()
                        ' delv_v of stype 4 sales adds to the balance. Its null-time default is
                        ' '00:00', which casts to the same midnight as '00:00:00'.
                        .Open("select sum(delv_v) as xs from sales where cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00') as datetime)<='" & dFrom & "' and stcode = " & stCode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 4  and ptype = " & cashNo, db)
                        tot += CDbl(Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00"))
                        .Close()
                        ' Transfers: rows with this drawer on the cfr/cash_nf side subtract, and
                        ' rows with it on the cto/cash_nt side (next query) add.
                        .Open("SELECT Sum(round(cach_t.caml,2)) AS xs From cach_t WHERE cach_t.cfr=" & stCode & " and cach_t.cash_nf = " & cashNo & " and (cast(convert(varchar,[cdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dFrom & "')", db)
                        tot -= CDbl(Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00"))
                        .Close()
                        .Open("SELECT Sum(round(cach_t.caml,2)) AS xs From cach_t WHERE cach_t.cto=" & stCode & " and cach_t.cash_nt =" & cashNo & " and (cast(convert(varchar,[cdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dFrom & "')", db)
                        tot += CDbl(Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00"))
                        .Close()
                        .Open("SELECT Sum(case when [type1]=0 then [aml] else 0 end ) AS Expr1, Sum(case when [type1]=1 then [aml] else 0 end ) AS Expr2 From in_out WHERE cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dFrom & "' and cash_n = " & cashNo & " And stcode = " & stCode, db)
                        ' in_out subtracts type1 = 0 amounts and adds type1 = 1 amounts. These raw
                        ' sums go in without the "0.00" rounding used elsewhere.
                        tot = tot - IIf(IsDBNull(rs.Fields("expr1").Value), 0, rs.Fields("expr1").Value) + IIf(IsDBNull(rs.Fields("expr2").Value), 0, rs.Fields("expr2").Value)
                        .Close()
                        ' dailyexp rows whose typ is 0 or null subtract.
                        .Open("select sum(value) as xs from dailyexp where isnull(typ,0) = 0 and (cast(convert(varchar,[expdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dFrom & "') and cash_n = " & cashNo & " And stcode = " & stCode, db)
                        tot -= CDbl(Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00"))
                        .Close()
                        .Open("SELECT  sum(mor_les.aml) as xs FROM mor_les where (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dFrom & "') and ptype = " & cashNo & " And stcode = " & stCode, db)
                        ' The mor_les sum is added with its sign and without rounding.
                        tot = tot + IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value)
                        .Close()
                        .Open("SELECT Sum(case when [ptype]=1 then [quan] else 0 end ) AS a1, Sum(case when [ptype]=2 then [quan] else 0 end ) AS a2 From vencuspay WHERE  vencuspay.type=1 AND (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dFrom & "' ) and cash_n = " & cashNo & " And stcode = " & stCode, db)
                        ' From vencuspay rows of type 1, ptype 2 amounts (a2) add and ptype 1
                        ' amounts (a1) subtract.
                        tot += CDbl(Format(IIf(IsDBNull(rs.Fields("A2").Value), 0, rs.Fields("A2").Value), "0.00"))
                        tot -= CDbl(Format(IIf(IsDBNull(rs.Fields("a1").Value), 0, rs.Fields("a1").Value), "0.00"))
                        .Close()

                        ' movements within the shift
                        .Open("select sum(ptot) as xs from sales where ptype = " & cashNo & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dFrom & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dTo & "') and stcode = " & stCode & " and (ctype = 0 Or ctype = 1) and vcode <> -1 ", db)
                        rsRep.Fields("val1").Value = Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00")
                        .Close()
                        .Open("select sum(ptot) as xs from sales where ptype = " & cashNo & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dFrom & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dTo & "') and stcode = " & stCode & " and (ctype = 2 Or ctype = 3) and vcode <> -1  ", db)
                        rsRep.Fields("val2").Value = Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00")
                        .Close()
                        ' val3 starts as the ptot of ctype 0/1, vcode -1 sales with stype not 1.
                        ' The next query adds their stype 1 disboun.
                        .Open("select sum(ptot) as xs from sales where ptype = " & cashNo & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dFrom & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dTo & "') and stcode = " & stCode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype <> 1", db)
                        rsRep.Fields("val3").Value = Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00")
                        .Close()
                        write_log("7")
                        .Open("select sum(disboun) as xs from sales where ptype = " & cashNo & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dFrom & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dTo & "') and stcode = " & stCode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 1 ", db)
                        rsRep.Fields("val3").Value = Format(rsRep.Fields("val3").Value + IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00")
                        .Close()
                        ' val4 holds ptot minus disboun for the stype 1 rows. Both parts are
                        ' summed in SQL per row, and null counts as 0.
                        .Open("select sum(ptot - disboun) as xs from sales where ptype = " & cashNo & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dFrom & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dTo & "') and stcode = " & stCode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 1 ", db)
                        rsRep.Fields("val4").Value = Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00")
                        .Close()
                        ' val9 is the ptot of ctype 2/3, vcode -1 sales with stype not 1.
                        .Open("select sum(ptot) as xs from sales where ptype = " & cashNo & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dFrom & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dTo & "') and stcode = " & stCode & " and (ctype = 3 Or ctype = 2) and vcode = -1 and stype <> 1 ", db)
                        rsRep.Fields("val9").Value = Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00")
                        .Close()
                        .Open("select sum(disboun) as xs from sales where ptype = " & cashNo & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dFrom & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dTo & "') and stcode = " & stCode & " and (ctype = 3 Or ctype = 2) and vcode = -1 and stype = 3 ", db)
                        ' val6 is still null on the new row, so it counts as 0. It ends up as
                        ' minus the stype 3 disboun, a value of zero or below.
                        rsRep.Fields("val6").Value = Format(IIf(IsDBNull(rsRep.Fields("val6").Value), 0, rsRep.Fields("val6").Value) - IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00")
                        .Close()
                        .Open("SELECT Sum(case when [ptype]=1 then [quan] else 0 end ) AS a1, Sum(case when [ptype]=2 then [quan] else 0 end ) AS a2 From vencuspay WHERE  vencuspay.type=1 AND (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dFrom & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dTo & "') and cash_n = " & cashNo & " And stcode = " & stCode, db)
                        ' The ptype 2 amount goes to val12, which then also gets cont_pay added by
                        ' the next query. The ptype 1 amount goes to val17.
                        rsRep.Fields("val12").Value = Format(IIf(IsDBNull(rs.Fields("A2").Value), 0, rs.Fields("A2").Value), "0.00")
                        rsRep.Fields("val17").Value = Format(IIf(IsDBNull(rs.Fields("a1").Value), 0, rs.Fields("a1").Value), "0.00")
                        .Close()
                        .Open("SELECT Sum(val) AS a1 From cont_pay WHERE  (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dFrom & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dTo & "') and cash_n = " & cashNo & " And stcode = " & stCode, db)
                        rsRep.Fields("val12").Value = Format(rsRep.Fields("val12").Value + IIf(IsDBNull(rs.Fields("a1").Value), 0, rs.Fields("a1").Value), "0.00")
                        .Close()
                        ' The btran Type 1 total is stored in val25 and the Type 0 total in val14.
                        ' Transfers out go to val24 and transfers in to val13.
                        .Open("SELECT Sum(btran.quan) AS xs From btran Where (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dFrom & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dTo & "') and btran.Type = 1 And btran.type1 = 1  and cash_n = " & cashNo & " And stcode = " & stCode, db)
                        rsRep.Fields("val25").Value = Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00")
                        .Close()
                        .Open("SELECT Sum(btran.quan) AS xs From btran Where (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dFrom & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dTo & "') and btran.Type = 0 And btran.type1 = 1  and cash_n = " & cashNo & " And stcode = " & stCode, db)
                        rsRep.Fields("val14").Value = Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00")
                        .Close()
                        .Open("SELECT Sum(cach_t.caml) AS xs From cach_t WHERE cach_t.cfr=" & stCode & " and cach_t.cash_nf = " & cashNo & " and (cast(convert(varchar,cdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dFrom & " ' and cast(convert(varchar,cdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dTo & "')", db)
                        rsRep.Fields("val24").Value = Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00")
                        .Close()
                        .Open("SELECT Sum(cach_t.caml) AS xs From cach_t WHERE cach_t.cto=" & stCode & " and cach_t.cash_nt =" & cashNo & " and (cast(convert(varchar,cdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dFrom & " ' and cast(convert(varchar,cdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dTo & "')", db)
                        rsRep.Fields("val13").Value = Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00")
                        .Close()
                        ' Inside the window in_out is split by ptype 1 and 2, into val19 and
                        ' val15, whereas the opening balance above splits it by type1.
                        .Open("SELECT Sum(case when [ptype]=1 then [aml] else 0 end ) AS Expr1, Sum(case when [ptype]=2 then [aml] else 0 end ) AS Expr2 From in_out WHERE (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dFrom & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dTo & "') and cash_n = " & cashNo & " And stcode = " & stCode, db)
                        rsRep.Fields("val19").Value = Format(IIf(IsDBNull(rs.Fields("expr1").Value), 0, rs.Fields("expr1").Value), "0.00")
                        rsRep.Fields("val15").Value = Format(IIf(IsDBNull(rs.Fields("expr2").Value), 0, rs.Fields("expr2").Value), "0.00")
                        .Close()
                        write_log("9")
                        ' val18 holds the dailyexp total for rows whose typ is 0 or null.
                        .Open("select sum(value) as xs from dailyexp where isnull(typ,0) = 0 and (cast(convert(varchar,expdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dFrom & " ' and cast(convert(varchar,expdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dTo & "') and cash_n = " & cashNo & " And stcode = " & stCode, db, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                        rsRep.Fields("val18").Value = Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00")
                        .Close()
                        .Open("select sum(aml) as xs from mor_les where ptype = " & cashNo & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dFrom & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dTo & "')  and stcode = " & stCode, db, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                        ' The signed mor_les sum is split. A positive sum goes to val10 and a
                        ' negative one, as its absolute value, to val20; the other field is
                        ' "0.00". For example -15.5 gives val20 15.50 and val10 0.00. Null gives
                        ' 0.00 in both.
                        If IsDBNull(rs.Fields("xs").Value) Then
                            rsRep.Fields("val10").Value = Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00")
                            rsRep.Fields("val20").Value = Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00")
                        ElseIf rs.Fields("xs").Value < 0 Then
                            rsRep.Fields("val20").Value = Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, Math.Abs(rs.Fields("xs").Value)), "0.00")
                            rsRep.Fields("val10").Value = "0.00"
                        Else
                            rsRep.Fields("val10").Value = Format(IIf(IsDBNull(rs.Fields("xs").Value), 0, rs.Fields("xs").Value), "0.00")
                            rsRep.Fields("val20").Value = "0.00"
                        End If
                        .Close()
                        write_log("10")

                        ' totals
                        rsRep.Fields("val11").Value = Format(rsRep.Fields("val3").Value + rsRep.Fields("val4").Value + IIf(IsDBNull(rsRep.Fields("val8").Value), 0, rsRep.Fields("val8").Value) - (rsRep.Fields("val4").Value + IIf(IsDBNull(rsRep.Fields("val5").Value), 0, rsRep.Fields("val5").Value) + rsRep.Fields("val6").Value + IIf(IsDBNull(rsRep.Fields("val7").Value), 0, rsRep.Fields("val7").Value) + rsRep.Fields("val9").Value) + rsRep.Fields("val10").Value, "0.00")
                        ' val16 adds val11 to val12 through val15. val21 adds val17 through val20,
                        ' and val22 is their difference.
                        rsRep.Fields("val16").Value = Format(rsRep.Fields("val11").Value + rsRep.Fields("val12").Value + rsRep.Fields("val13").Value + rsRep.Fields("val14").Value + rsRep.Fields("val15").Value, "0.00")
                        rsRep.Fields("val21").Value = Format(rsRep.Fields("val17").Value + rsRep.Fields("val18").Value + rsRep.Fields("val19").Value + rsRep.Fields("val20").Value, "0.00")
                        rsRep.Fields("val22").Value = Format(rsRep.Fields("val16").Value - rsRep.Fields("val21").Value, "0.00")
                        ' val23 is the opening balance. For example val22 200, val23 50, val24 30
                        ' and val25 20 give val26 = 200+50-30-20 = 200.
                        rsRep.Fields("val23").Value = Format(tot, "0.00")
                        rsRep.Fields("val26").Value = Format(rsRep.Fields("val22").Value + rsRep.Fields("val23").Value - rsRep.Fields("val24").Value - rsRep.Fields("val25").Value, "0.00")
                        rsRep.Fields("ccode").Value = ccode
                        rsRep.Fields("cocode").Value = cocode
                        ' The window strings go into datetime columns, where the session's ymd
                        ' dateformat applies.
                        rsRep.Fields("d_from").Value = dFrom
                        rsRep.Fields("d_to").Value = dTo
                        rsRep.Fields("stcode").Value = stCode
                        rsRep.Fields("cash_c").Value = cashNo
                        ' Writes the finished row. The next drawer's AddNew starts a fresh one.
                        rsRep.Update()
                    End With
                    rsCash.MoveNext()
                Loop
                ' Both loops stop at EOF. Closing rsCash after each stock is what allows it to be
                ' opened again for the next stock.
                rsStocks.MoveNext()
                rsCash.Close()
            Loop
            write_log("done")
        Catch ex As Exception
            ' Logs the error message. Rows already updated stay in cash_rep, so the report can be
            ' partial.
            write_log(Err.Description)
        End Try
    End Sub
    ''' <summary>
    ''' Appends msg, " -- " and the current time to logs\cas_rep_Log.txt under the application
    ''' folder, creating the folder and the file when absent.
    ''' </summary>
    Public Sub write_log2(ByVal msg As String)
        Dim fileDir As String = My.Application.Info.DirectoryPath & "\logs"

        ' Only the Else branch acts; it creates the missing folder.
        If System.IO.Directory.Exists(fileDir) Then
        Else
            System.IO.Directory.CreateDirectory(fileDir)
        End If

        Dim logFile As String = My.Application.Info.DirectoryPath & "\logs\cas_rep_Log.txt"
        Dim sw As IO.StreamWriter
        Dim fSt As IO.FileStream = Nothing

        ' The file is created and closed first, and then the first line is appended. Failures on
        ' this path show a message box. On the path below, where the file already exists,
        ' exceptions reach the caller.
        If Not IO.File.Exists(logFile) Then
            Try
                fSt = IO.File.Create(logFile)
                fSt.Close()

                sw = IO.File.AppendText(logFile)
                sw.WriteLine(msg + " -- " + DateTime.Now)
                sw.Close()
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        Else
            sw = IO.File.AppendText(logFile)
            sw.WriteLine(msg + " -- " + DateTime.Now)
            sw.Close()
        End If

    End Sub


    ''' <summary>
    ''' Reverses a simple character shift. k is the code of the first character, the first and last
    ''' three characters are dropped, and every character after the first of what remains is shifted
    ''' down by k. Example: "0xx0abcyyy" gives k 48 and v "0abc", so 'a', 'b' and 'c' each drop by
    ''' 48 and the result is "123".
    ''' </summary>
    Function decod_txt(ByVal txt As String) As String

        Dim v As String, k As Integer, i As Integer

        ' This line runs before the error handler is active, so an empty input raises to the
        ' caller instead of returning "error".
        k = Asc(Mid(Trim(txt), 1, 1))

        On Error GoTo err_
        ' Removes the first three characters. The next line removes the last three.
        v = Mid(Trim(txt), 4, Len(Trim(txt)) - 3)
        ' When fewer than three characters remain, Mid gets a negative length and raises, which
        ' leads to the "error" result. Exactly three leaves v empty and the function result unset.
        v = Mid(v, 1, Len(Trim(v)) - 3)

        ' Starts at 2, so the first character of v is skipped as well as the prefix.
        For i = 2 To Len(Trim(v))
            decod_txt += Chr(Asc(Mid(v, i, 1)) - k)
        Next i

        Exit Function
err_:
        ' Any failure after the handler is set gives the literal "error", which callers then use
        ' as if it were decoded text.
        decod_txt = "error"
    End Function


    ''' <summary>
    ''' Reads a Short from record 1 of bian3.FIL and uses it plus one, as three digits, to name a
    ''' file in the system directory. If that file exists, its sa field becomes xpass_net, replacing
    ''' any password set earlier.
    ''' </summary>
    Sub sa_pass()
        Dim x_file As Integer, ff As Short, i As Short

        x_file = FreeFile()
        ' Len(ff) makes the record length two bytes, the size of a Short.
        FileOpen(x_file, "D:\stk\bian3.FIL", OpenMode.Random, OpenAccess.Default, OpenShare.Shared, Len(ff))
        FileGet(x_file, ff, 1)
        FileClose(x_file)

        SysdirN = get_sys_dir()

        i = ff
        Dim emp As Nrec_
        ' Str adds a leading space that Trim removes, and Right keeps the last three digits. So 4
        ' gives "005", 123 gives "124", and 999 gives "000".
        Dim xfile2 As String = Trim(SysdirN) + xfs + Right("000" + Trim(Str(i + 1)), 3) + ".dll"
        ' Dir returns an empty string when no file matches, which is the "not found" case.
        Dim file_ As String = Dir(xfile2)
        If file_ = "" Then
            write_log("sa -- not found ")
        Else
            write_log("sa -- found ")

            x_file = FreeFile()
            FileOpen(x_file, xfile2, OpenMode.Random, OpenAccess.Default, OpenShare.Shared, Len(emp))
            FileGet(x_file, emp, 1)
            FileClose(x_file)

            xpass_net = Trim(emp.sa)
        End If
    End Sub
    ''' <summary>
    ''' Returns the Windows directory followed by "\sysWOW64\" when "C:\Program Files (x86)" exists,
    ''' otherwise by "\system32\". The trailing backslash matters because sa_pass appends the file
    ''' name directly.
    ''' </summary>
    Function get_sys_dir() As String
        Dim Winpath As StringBuilder = New StringBuilder(255)
        ' The API writes into the StringBuilder, and its capacity of 255 limits the length of the
        ' path.
        GetWindowsDirectory(Winpath, Winpath.Capacity)
        Dim osInfo As Microsoft.VisualBasic.Devices.ComputerInfo = New Microsoft.VisualBasic.Devices.ComputerInfo
        Dim osName As String = osInfo.OSPlatform

        If System.IO.Directory.Exists("C:\Program Files (x86)") Then
            Return Winpath.ToString() + "\sysWOW64\"
        Else
            Return Winpath.ToString() + "\system32\"
        End If

    End Function

End Module
