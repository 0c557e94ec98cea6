' Builds a cash closing report for each till: for every stocks row and every cash row under it,
' clo_rep adds one cash_rep row, fills it with a carried-in balance and period totals, then sends
' val1 to val27 on. The report window runs from the start of the latest shift (by scode) on that
' till to that shift's end. If the shift has no end, or there is no shift, it runs to the end of
' today. Every movement up to the window start, drawn from sales, vencuspay, btran, cach_t,
' in_out, dailyexp, boun and mor_les, is netted into a running balance, while the same sources
' inside the window fill separate fields. Derived fields then combine these into net cash, total
' deposits, total outgoings and a closing balance, and rows for the current fcust and xcocode are
' deleted first so each run replaces the last report.
Partial Module Module1
    ''' <summary>
    ''' Walks stocks in an outer loop and that stock's cash rows in an inner loop. The reused
    ''' recordset xx3 runs one aggregate query at a time, and its single-row result is either folded
    ''' into xtot or written to one val field of the pending cash_rep row.
    ''' </summary>
    Sub clo_rep()
        ' Running carried-in balance for one till, reset to 0 for each cash row and written to
        ' val26 at the end, so its value never leaks from one till into the next.
        Dim xtot As Double
        ' xx receives the new report rows, xx1 walks stocks, xx2 walks the cash rows of one stock,
        ' and xx3 is reopened for every aggregate query.
        Dim xx As ADODB.Recordset = New ADODB.Recordset
        Dim xx1 As ADODB.Recordset = New ADODB.Recordset
        Dim xx2 As ADODB.Recordset = New ADODB.Recordset
        Dim xx3 As ADODB.Recordset = New ADODB.Recordset
        db.Execute("delete from cash_rep where ccode = " & fcust & " and cocode = " & xcocode)
        Dim d_from As String
        Dim d_to As String
        Dim xstcode As Integer
        Dim xcash As Integer
        ' Every stocks row is visited, and its code column is the stcode that scopes every later
        ' query.
        xx1.Open("select * from stocks", db)
        ' A dynamic cursor with optimistic locking makes this recordset updatable for AddNew/Update.
        ' The other recordsets are opened with defaults and only read.
        xx.Open("select * from cash_rep ", db, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        ' One cash_rep row is produced per pair of stock code and cash code. A stock with no cash
        ' rows produces none.
        Do While Not xx1.EOF
            xstcode = xx1.Fields("code").Value
            ' Each row's code becomes the cash number used as ptype, cash_n, cash or
            ' cash_nf/cash_nt in the queries below.
            xx2.Open("select * from cash where stcode = " & xstcode, db)
            Do While Not xx2.EOF
                xcash = xx2.Fields("code").Value
                ' xtot must start at 0 here because the inner loop reuses the variable for every
                ' till.
                xtot = 0
                xx.AddNew()
                ' Orders this till's shifts by scode, so the last row is the shift with the
                ' highest scode.
                xx3.Open("select *,work_name FROM shift LEFT JOIN worker ON shift.man_ = worker.work_code where stcode =" & xstcode & " AND cash_no = " & xcash & "  ORDER BY shift.scode", db)
                ' With no shift rows, the window falls back to the whole of today, from 00:00:00
                ' to 23:59:59.
                If xx3.RecordCount = 0 Then
                    d_from = Format(Now.Date, "yyyy/MM/dd") & " 00:00:00"
                    d_to = Format(Now.Date, "yyyy/MM/dd") & " 23:59:59"
                Else
                    ' Only the last shift matters, and its s_date becomes the cutoff between
                    ' carried-in and in-window movements.
                    xx3.MoveLast()
                    d_from = Format(xx3.Fields("s_date").Value, "yyyy/MM/dd HH:mm:ss")
                    ' A null e_date means the shift has no end yet, so the window is held open to
                    ' 23:59:59 today. Otherwise it ends at the recorded end.
                    d_to = If(IsDBNull(xx3.Fields("e_date").Value), Format(Now.Date, "yyyy/MM/dd") & " 23:59:59", Format(xx3.Fields("e_date").Value, "yyyy/MM/dd HH:mm:ss"))
                End If

                ' ADO will not open a recordset that is already open, so xx3 is closed here and
                ' after every query below before its next Open.
                xx3.Close()
                With xx3
                    ' The carried-in balance starts from the summed salary1 of the cash rows with
                    ' this stock and cash code. A null sum, meaning no rows, counts as 0.
                    .Open("select sum(salary1) as xtot from cash where stcode = " & xstcode & " and code = " & xcash, db)
                    xtot += IIf(IsDBNull(xx3.Fields("xtot").Value), 0, xx3.Fields("xtot").Value)
                    .Close()
                    ' Each carried-in query rebuilds a datetime from the row's date (style 101)
                    ' and time (style 8), with a missing time read as midnight, and keeps rows at
                    ' or before d_from. For example, a sale at 08:15:00 on the day of a shift that
                    ' starts at 09:00:00 counts here.
                    .Open("select sum(ptot) as xs from sales where ptype = " & xcash & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_from & "'  and stcode = " & xstcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 ", db)

                    ' Format rounds the sum to a two-place string, and adding it to the Double
                    ' converts it back. For example, 12.346 becomes "12.35" and adds 12.35.
                    xtot += Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    .Open("select sum(DISBOUN)  as xs from sales where ptype = " & xcash & " and (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_from & "') and stcode = " & xstcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 1 ", db)

                    xtot -= Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    ' Adds back the ctype 2/3, stype 1 disboun total, which offsets the ctype 0/1
                    ' deduction just made.
                    .Open("select sum(DISBOUN)  as xs from sales where ptype = " & xcash & " and (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_from & "') and stcode = " & xstcode & " and (ctype = 2 Or ctype = 3) and vcode = -1 and stype = 1 ", db)

                    xtot += Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()

                    ' stype 2 follows the same pattern as stype 1: the ctype 0/1 total is
                    ' subtracted here and the ctype 2/3 total is added on the next query, as val5
                    ' does inside the window.
                    .Open("select sum(disboun) as xs from sales where ptype = " & xcash & " and (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_from & "') and stcode = " & xstcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 2 ", db)
                    xtot -= Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    .Open("select sum(disboun) as xs from sales where ptype = " & xcash & " and (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_from & "') and stcode = " & xstcode & " and (ctype = 2 Or ctype = 3) and vcode = -1 and stype = 2 ", db)
                    xtot += Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    .Open("select sum(disboun) as xs from sales where ptype = " & xcash & " and (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_from & "') and stcode = " & xstcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 3 ", db)
                    xtot -= Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    ' Only stype 4 sales with safe = 0 are deducted, the same filter that fills
                    ' val7.
                    .Open("select sum(ptot) as xs from sales where ptype = " & xcash & " and (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_from & "') and stcode = " & xstcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 4 and safe = 0 ", db)
                    xtot -= Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()

                    ' All ctype 2/3 cash sales (vcode = -1) reduce the balance, matching val8 in
                    ' the window.
                    .Open("select sum(ptot) as xs from sales where ptype = " & xcash & " and (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_from & "') and stcode = " & xstcode & " and (ctype = 2 Or ctype = 3) and vcode = -1  ", db)
                    xtot -= Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    ' vencuspay rows of type 1 are split by ptype, with ptype 2 (a2) added and
                    ' ptype 1 (a1) subtracted. A missing time here defaults to 00:01 instead of
                    ' midnight, so such a row falls after a cutoff at 00:00:30 on its day.
                    .Open("SELECT Sum(case when [ptype]=1 then [quan] else 0 end ) AS a1, Sum(case when [ptype]=2 then [quan] else 0 end ) AS a2 From vencuspay WHERE  vencuspay.type=1 AND (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:01') as datetime)<='" & d_from & "') and cash_n = " & xcash & " And stcode = " & xstcode, db)
                    xtot += Format(IIf(IsDBNull(xx3.Fields("a2").Value), 0, xx3.Fields("a2").Value), "0.00")
                    xtot -= Format(IIf(IsDBNull(xx3.Fields("a1").Value), 0, xx3.Fields("a1").Value), "0.00")
                    .Close()
                    ' btran rows with type1 = 1 count, with Type 1 subtracted and Type 0 added on
                    ' the next query, the same split that fills val19 and val13.
                    .Open("SELECT Sum(btran.quan) AS xs From btran Where (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_from & "') and btran.Type = 1 And btran.type1 = 1  and cash_n = " & xcash & " And stcode = " & xstcode, db)
                    xtot -= Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    .Open("SELECT Sum(btran.quan) AS xs From btran Where (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_from & "') and btran.Type = 0 And btran.type1 = 1  and cash_n = " & xcash & " And stcode = " & xstcode, db)
                    xtot += Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    ' Transfers out of this till are matched on cfr/cash_nf and subtracted, and
                    ' transfers into it are matched on cto/cash_nt and added on the next query.
                    .Open("SELECT Sum(cach_t.caml) AS xs From cach_t WHERE cach_t.cfr=" & xstcode & " and cach_t.cash_nf = " & xcash & " and (cast(convert(varchar,[cdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_from & "')", db)
                    xtot -= Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    .Open("SELECT Sum(cach_t.caml) AS xs From cach_t WHERE cach_t.cto=" & xstcode & " and cach_t.cash_nt =" & xcash & " and (cast(convert(varchar,[cdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_from & "')", db)
                    xtot += Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    ' in_out amounts are split by type1, with type1 0 subtracted and type1 1
                    ' added. Unlike the other sources they are added without two-place rounding.
                    .Open("SELECT Sum(case when [type1]=0 then [aml] else 0 end ) AS Expr1, Sum(case when [type1]=1 then [aml] else 0 end ) AS Expr2 From in_out WHERE cast(convert(varchar,in_out.date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_from & "' and cash_n = " & xcash & " And stcode = " & xstcode, db)
                    xtot = xtot - IIf(IsDBNull(xx3.Fields("expr1").Value), 0, xx3.Fields("expr1").Value) + IIf(IsDBNull(xx3.Fields("expr2").Value), 0, xx3.Fields("expr2").Value)
                    .Close()
                    ' dailyexp uses expdate as its date column, and everything up to d_from is
                    ' subtracted.
                    .Open(" select sum(value) as xs from dailyexp where (cast(convert(varchar,[expdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_from & "') and cash_n = " & xcash & " And stcode = " & xstcode, db)
                    xtot -= Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    ' Only boun rows with prvb null or 0 count here. A cancelled boun is timed by
                    ' can_date/can_time_, not by b_date, on the next query.
                    .Open("SELECT  sum(b_val) as xs FROM boun where  isnull(prvb,0) = 0 and (cast(convert(varchar,boun.b_date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_from & "')  And stcode = " & xstcode & " and cash = " & xcash, db)
                    xtot += IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value)
                    .Close()
                    .Open("SELECT  sum(b_val) as xs FROM boun where isnull(cancel,0)=1 and (cast(convert(varchar,boun.can_date,101) + ' ' + isnull(convert(varchar,[can_time_],8),'00:00:00') as datetime)<='" & d_from & "')  And stcode = " & xstcode & " and cash = " & xcash, db)
                    xtot -= IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value)
                    .Close()
                    .Open("SELECT  sum(boun.b_val) as xs FROM boun where (cast(convert(varchar,[b_date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_from & "') and cash = " & xcash & " And stcode = " & xstcode, db)
                    xtot += IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value)
                    .Close()
                    ' mor_les amounts are added with their sign, so a negative total lowers the
                    ' balance. Inside the window the sign instead picks val9 or val22.
                    .Open("SELECT  sum(mor_les.aml) as xs FROM mor_les where (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_from & "') and ptype = " & xcash & " And stcode = " & xstcode, db)
                    xtot += IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value)
                    .Close()
                    ' Window queries keep rows strictly after d_from and at or before d_to. A row
                    ' exactly at d_from has already been counted in xtot, so no row is counted in
                    ' both. This one sums ctype 0/1 sales with vcode other than -1.
                    .Open("select sum(ptot) as xs from sales where ptype = " & xcash & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & d_from & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_to & "') and stcode = " & xstcode & " and (ctype = 0 Or ctype = 1) and vcode <> -1 ", db)

                    xx!val1 = Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    .Open("select sum(ptot) as xs from sales where ptype = " & xcash & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & d_from & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_to & "') and stcode = " & xstcode & " and (ctype = 2 Or ctype = 3) and vcode <> -1  ", db)
                    xx!val2 = Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    ' val3 sums ctype 0/1 sales with vcode = -1. val10 later treats it as the base
                    ' from which val4 to val8 are deducted.
                    .Open("select sum(ptot) as xs from sales where ptype = " & xcash & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & d_from & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_to & "') and stcode = " & xstcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 ", db)
                    xx!val3 = Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    ' val4 is built in two steps, first the ctype 0/1 stype 1 disboun total, then
                    ' that total reduced by the ctype 2/3 one.
                    .Open("select sum(disboun) as xs from sales where ptype = " & xcash & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & d_from & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_to & "') and stcode = " & xstcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 1 ", db)

                    xx!val4 = Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    .Open("select sum(disboun) as xs from sales where ptype = " & xcash & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & d_from & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_to & "') and stcode = " & xstcode & " and (ctype = 2 Or ctype = 3) and vcode = -1 and stype = 1 ", db)
                    ' Reads back the value just stored on the pending row and subtracts the ctype
                    ' 2/3 total. For example, 150.00 less 30 stores "120.00".
                    xx!val4 = Format(xx!val4 - IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    .Open("select sum(disboun) as xs from sales where ptype = " & xcash & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & d_from & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_to & "') and stcode = " & xstcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 2 ", db)
                    ' val5 is netted the same way as val4, but for stype 2.
                    xx!val5 = Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    .Open("select sum(disboun) as xs from sales where ptype = " & xcash & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & d_from & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_to & "') and stcode = " & xstcode & " and (ctype = 2 Or ctype = 3) and vcode = -1 and stype = 2 ", db)
                    xx!val5 = Format(xx!val5 - IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    .Open("select sum(disboun) as xs from sales where ptype = " & xcash & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & d_from & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_to & "') and stcode = " & xstcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 3 ", db)
                    ' val6 takes only ctype 0/1 stype 3 disboun. No ctype 2/3 offset is applied
                    ' here or in xtot.
                    xx!val6 = Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    .Open("select sum(ptot) as xs from sales where ptype = " & xcash & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & d_from & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_to & "') and stcode = " & xstcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 4 and safe = 0 ", db)
                    xx!val7 = Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    .Open("select sum(ptot) as xs from sales where ptype = " & xcash & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & d_from & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_to & "') and stcode = " & xstcode & " and (ctype = 2 Or ctype = 3) and vcode = -1  ", db)
                    xx!val8 = Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    ' One query fills two fields, with a2 (ptype 2) going to val11 and a1 (ptype
                    ' 1) going to val17. These are the same halves xtot adds and subtracts.
                    .Open("SELECT Sum(case when [ptype]=1 then [quan] else 0 end ) AS a1, Sum(case when [ptype]=2 then [quan] else 0 end ) AS a2 From vencuspay WHERE  vencuspay.type=1 AND (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:01') as datetime)>'" & d_from & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:01') as datetime)<='" & d_to & "') and cash_n = " & xcash & " And stcode = " & xstcode, db)
                    xx!val11 = Format(IIf(IsDBNull(xx3.Fields("a2").Value), 0, xx3.Fields("a2").Value), "0.00")
                    xx!val17 = Format(IIf(IsDBNull(xx3.Fields("a1").Value), 0, xx3.Fields("a1").Value), "0.00")
                    .Close()
                    ' btran Type 1 goes to val19 among the outgoings, and Type 0 on the next query
                    ' goes to val13 among the deposits.
                    .Open("SELECT Sum(btran.quan) AS xs From btran Where (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & d_from & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_to & "') and btran.Type = 1 And btran.type1 = 1  and cash_n = " & xcash & " And stcode = " & xstcode, db)
                    xx!val19 = Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    .Open("SELECT Sum(btran.quan) AS xs From btran Where (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & d_from & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_to & "') and btran.Type = 0 And btran.type1 = 1  and cash_n = " & xcash & " And stcode = " & xstcode, db)
                    xx!val13 = Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    ' Transfers out of this till fill val18 as an outgoing, and transfers into it
                    ' fill val12 as a deposit on the next query.
                    .Open("SELECT Sum(cach_t.caml) AS xs From cach_t WHERE cach_t.cfr=" & xstcode & " and cach_t.cash_nf = " & xcash & " and (cast(convert(varchar,cach_t.cdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & d_from & " ' and cast(convert(varchar,cach_t.cdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_to & "')", db)
                    xx!val18 = Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    .Open("SELECT Sum(cach_t.caml) AS xs From cach_t WHERE cach_t.cto=" & xstcode & " and cach_t.cash_nt =" & xcash & " and (cast(convert(varchar,cach_t.cdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & d_from & " ' and cast(convert(varchar,cach_t.cdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_to & "')", db)
                    xx!val12 = Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    ' in_out type1 0 fills val21 as an outgoing and type1 1 fills val14 as a
                    ' deposit, matching the signs used in xtot.
                    .Open("SELECT Sum(case when [type1]=0 then [aml] else 0 end ) AS Expr1, Sum( case when [type1]=1 then [aml] else 0 end ) AS Expr2 From in_out WHERE (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & d_from & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_to & "') and cash_n = " & xcash & " And stcode = " & xstcode, db)
                    xx!val21 = Format(IIf(IsDBNull(xx3.Fields("expr1").Value), 0, xx3.Fields("expr1").Value), "0.00")
                    xx!val14 = Format(IIf(IsDBNull(xx3.Fields("expr2").Value), 0, xx3.Fields("expr2").Value), "0.00")

                    .Close()
                    .Open(" select sum(value) as xs from dailyexp where (cast(convert(varchar,expdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & d_from & " ' and cast(convert(varchar,expdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_to & "') and cash_n = " & xcash & " And stcode = " & xstcode, db)
                    xx!val20 = Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    ' Uncancelled window bouns (prvb null or 0) fill val15 as a deposit. Bouns
                    ' cancelled within the window fill val23 as an outgoing, timed by can_date.
                    .Open("SELECT  sum(b_val) as xs FROM boun where  isnull(prvb,0) = 0 and (cast(convert(varchar,boun.b_date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & d_from & "' and cast(convert(varchar,boun.b_date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_to & "')  And stcode = " & xstcode & " and cash = " & xcash, db)
                    xx!val15 = Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    .Open("SELECT  sum(b_val) as xs FROM boun where isnull(cancel,0)=1 and (cast(convert(varchar,boun.can_date,101) + ' ' + isnull(convert(varchar,[can_time_],8),'00:00:00') as datetime)>'" & d_from & "' and cast(convert(varchar,boun.can_date,101) + ' ' + isnull(convert(varchar,[can_time_],8),'00:00:00') as datetime)<='" & d_to & "')  And stcode = " & xstcode & " and cash = " & xcash, db)
                    xx!val23 = Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    .Close()
                    ' The signed mor_les total for this till's window goes to val9 when positive
                    ' or to val22 when negative. For example, -42.5 gives val22 "42.50" and val9
                    ' 0.
                    .Open("select sum(aml) as xs from mor_les where ptype = " & xcash & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & d_from & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & d_to & "') and stcode = " & xstcode, db)
                    ' The sign of the mor_les total decides where it goes. A positive total
                    ' becomes val9 with val22 = 0, and a negative total becomes val22 as its size,
                    ' with val9 = 0. A null or zero total sets both to 0.
                    If IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value) = 0 Then
                        xx!val9 = Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                        xx!val22 = Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")
                    Else
                        If IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value) < 0 Then

                            xx!val22 = Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, Math.Abs(xx3.Fields("xs").Value)), "0.00")
                            xx!val9 = 0
                        Else
                            xx!val9 = Format(IIf(IsDBNull(xx3.Fields("xs").Value), 0, xx3.Fields("xs").Value), "0.00")

                            xx!val22 = 0
                        End If
                    End If
                    .Close()
                    ' Net cash is cash sales less all deductions plus the surplus, for example 1000 -
                    ' (100 + 20 + 30 + 0 + 50) + 0 = 800. It must run after every component field has
                    ' been set by the queries above.
                    xx!val10 = Format(xx!val3 - (xx!val4 + xx!val5 + xx!val6 + xx!val7 + xx!val8) + xx!val9, "0.00")
                    ' Total deposits add net cash to the five incoming categories. For example,
                    ' 800 + 100 + 50 + 0 + 200 + 50 = 1200.
                    xx!val16 = Format(xx!val10 + xx!val11 + xx!val12 + xx!val13 + xx!val14 + xx!val15, "0.00")
                    ' Total outgoings add payments, transfers out, bank transfers, expenses,
                    ' withdrawals, shortage and cancelled bonuses. val22 enters as the shortage's
                    ' size.
                    xx!val24 = Format(xx!val17 + xx!val18 + xx!val19 + xx!val20 + xx!val21 + xx!val22 + xx!val23, "0.00")
                    ' The window's net result is total deposits less total outgoings. For example,
                    ' 1200 - 300 = 900.
                    xx!val25 = Format(xx!val16 - xx!val24, "0.00")
                    ' val26 holds the balance carried in up to d_from, rounded to two places.
                    xx!val26 = Format(xtot, "0.00")

                    ' The closing balance adds the window result to the carried-in balance. For
                    ' example, 900 + 500 = 1400. It must run after val25 and val26 are set.
                    xx!val27 = Format(xx!val25 + xx!val26, "0.00")

                    xx!ccode = fcust
                    xx!cocode = xcocode
                    xx!d_from = d_from
                    xx!d_to = d_to
                    xx!stcode = xstcode
                    xx!cash_c = xcash

                    ' Each valKN field stores the display label for valK on every row. The send
                    ' loop below pairs each value with its label by this naming rule.
                    xx!val1N = "مبيعات آجلة"
                    xx!val2N = "مرتجعات آجلة"
                    xx!val3N = "مبيعات نقدية"
                    xx!val4N = "مبيعات إئتمان"
                    xx!val5N = "خصم اكراميـــــات"
                    xx!val6N = "خصم بـــونــــات"
                    xx!val7N = "تليفون لم يحصل"
                    xx!val8N = "مرتجع نقدي"
                    xx!val9N = "زيادة جردية"
                    xx!val10N = "صافي نقــــدي"
                    xx!val11N = "مقبوضــــات"
                    xx!val12N = "تحويل الي الخزينة"
                    xx!val13N = "تحويل من بنك"
                    xx!val14N = "ايداع شخصي"
                    xx!val15N = "بونــــات"
                    xx!val16N = "اجمال ايداعات"
                    xx!val17N = "مدفوعــــات"
                    xx!val18N = "تحويل من الخزينة"
                    xx!val19N = "تحويل الي بنك"
                    xx!val20N = "مصروفــــــات"
                    xx!val21N = "مسحوبات شخصيه"
                    xx!val22N = "عجز جـــــردي"
                    xx!val23N = "بونات ملغاة"
                    xx!val24N = "اجمالي مصروفات"
                    xx!val25N = "الصـــــافي"
                    xx!val26N = "رصيد سابق"
                    xx!val27N = "رصيد حــالي"
                    ' Commits the pending row. The loop below then reads the stored fields back
                    ' from xx's current record.
                    xx.Update()
                    ' Builds the payload sent for this till, with one FieldData per val field
                    ' holding its name as Key, its number as Value and its label as Name.
                    Dim fList As List(Of FieldData) = New List(Of FieldData)()
                    ' Field names are derived from the index, so val1/val1N through val27/val27N
                    ' are visited in order.
                    For index = 1 To 27
                        Dim FieldName As String = "val" & index
                        Dim FieldNameN As String = FieldName & "N"

                        Dim FieldValue As Decimal = 0

                        Dim FieldValueN As String = String.Empty
                        Try
                            If xx.Fields(FieldName) IsNot Nothing AndAlso xx.Fields(FieldName).Value IsNot Nothing Then
                                ' A value that cannot be parsed as Decimal leaves FieldValue at 0,
                                ' because TryParse sets its output to 0 on failure.
                                Decimal.TryParse(xx.Fields(FieldName).Value.ToString(), FieldValue)
                            End If
                        Catch ex As Exception
                            ' An exception while reading either field skips that index entirely,
                            ' so fList can hold fewer than 27 entries.
                            Continue For
                        End Try
                        Try
                            If xx.Fields(FieldNameN) IsNot Nothing AndAlso xx.Fields(FieldNameN).Value IsNot Nothing Then
                                FieldValueN = xx.Fields(FieldNameN).Value.ToString()
                            End If
                        Catch ex As Exception
                            Continue For
                        End Try

                        fList.Add(New FieldData With {.Key = FieldName, .Value = FieldValue, .Name = FieldValueN})
                    Next
                    ' Sends one list per till together with its cash code, and passes the call's
                    ' result to write_log, so every cash row yields one send attempt.
                    write_log(sendData.SendCashReptst(fList, xcash))
                End With
                xx2.MoveNext()
            Loop
            xx1.MoveNext()
            ' xx2 must be closed before the next stock reopens it. A stock with no cash rows still
            ' reaches this Close.
            xx2.Close()
        Loop
        ' Both loops are finished here, so the stocks reader and the updatable report recordset
        ' are closed. xx3 was already closed after its last query.
        xx1.Close()
        xx.Close()
    End Sub

End Module
