' Builds a cash report with one row per cash register in each stock. The window for a register
' comes from its latest shift. The code computes a carried-forward balance from all activity up to
' the window start, plus totals per category inside the window. Each result is saved as a cash_rep
' row and its 25 values are passed to sendData. The outer loop walks prec (stocks) and the inner
' loop walks xrec2 (registers). The single irec recordset is reopened for every aggregate query.
' Rows are added through one updatable xrec that stays open for the whole run.
Imports ADODB

Partial Module Module1

    ''' <summary>
    ''' Takes no arguments and returns nothing. It reads the module-level db, fcust and xcocode, and
    ''' its only effects are the rows it inserts and the data it hands to sendData and write_log.
    ''' </summary>
    Sub dist_rep()
        ' Accumulates the carried-forward balance of one register, reset to 0 for each register
        ' before the opening-balance queries add to it.
        Dim exc As Double
        Dim xrec As New ADODB.Recordset
        Dim prec As New ADODB.Recordset
        Dim xrec2 As New ADODB.Recordset
        Dim irec As New ADODB.Recordset
        ' In VB.NET both variables are String; they hold the window bounds as yyyy/MM/dd HH:mm:ss
        ' text that is pasted into the SQL and converted to datetime by SQL Server when compared.
        Dim xs_str, xs_end As String
        Dim stcode, cash_c As Integer

        ' Removes earlier rows for the same fcust and xcocode, so a rerun replaces the report
        ' instead of leaving duplicate rows per register.
        db.Execute("delete from cash_rep where ccode = " & fcust & " and cocode = " & xcocode)

        prec.Open("select * from stocks", db)

        ' A dynamic cursor with optimistic locking makes this recordset updatable, which AddNew and
        ' Update need.
        xrec.Open("select * from cash_rep ", db, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

        ' For each stock code, the inner loop produces one report row per cash row that has that
        ' stcode.
        Do Until prec.EOF
            stcode = prec.Fields("code").Value
            ' xrec2 is reopened for each stock, which is why it is closed at the end of each outer
            ' pass; ADO raises an error when Open is called on a recordset that is already open.
            xrec2.Open("select * from cash where stcode = " & stcode, db)
            Do Until xrec2.EOF
                cash_c = xrec2.Fields("code").Value
                exc = 0
                ' The new row stays pending in xrec while the queries below fill its fields; it is
                ' written only by Update, and the totals further down read its fields back before
                ' that.
                xrec.AddNew()
                ' Shifts for this stock and register are ordered by scode, so the last record is
                ' the shift with the highest scode, and that shift defines the window.
                irec.Open("select *,work_name FROM shift LEFT JOIN worker ON shift.man_ = worker.work_code where stcode =" & stcode & " AND cash_no = " & cash_c & "  ORDER BY shift.scode", db)
                ' With no shift the window covers the whole current day, from midnight to
                ' 23:59:59.
                If irec.RecordCount = 0 Then
                    xs_str = Format(Now.Date, "yyyy/MM/dd") & " 00:00:00"
                    xs_end = Format(Now.Date, "yyyy/MM/dd") & " 23:59:59"
                Else
                    irec.MoveLast()
                    xs_str = Format(irec.Fields("s_date").Value, "yyyy/MM/dd HH:mm:ss")
                    ' A shift with a null e_date is treated as running until the end of the
                    ' current day.
                    xs_end = If(IsDBNull(irec.Fields("e_date").Value), Format(Now.Date, "yyyy/MM/dd") & " 23:59:59", Format(irec.Fields("e_date").Value, "yyyy/MM/dd HH:mm:ss"))
                End If
                ' irec is shared by every query below, so each Open must be matched by a Close
                ' before the next Open.
                irec.Close()
                'رصيد سابق
                irec.Open("select sum(copen) as xtot from cash where stcode = " & stcode & " and code = " & cash_c, db)
                ' The summed copen of the cash rows with this stcode and code starts the balance;
                ' a null sum (no rows) counts as 0.
                exc += IIf(IsDBNull(irec.Fields("xtot").Value), 0, irec.Fields("xtot").Value)
                irec.Close()
                ' Each opening-balance query keeps records whose date plus time is at or before
                ' xs_str, with a missing time taken as midnight. The period queries use strictly
                ' after xs_str, so a record stamped exactly at xs_str counts only in the opening
                ' balance.
                irec.Open("select sum(ptot) as xs from sales where ptype = " & cash_c & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_str & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 ", db)
                ' Format rounds each sum to a two-decimal string, which VB converts back to a
                ' number when adding it to exc. Each term is therefore rounded before it is
                ' summed, while the copen and mor_les sums are added unrounded.
                exc += Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                irec.Close()
                ' These subtractions use the same filters as val4 to val8 below, and the ctype 2/3
                ' sum matches val8, so exc and val10 are built from the same sales terms.
                irec.Open("select sum(ptot) as xs from sales where ptype = " & cash_c & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_str & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 1 ", db)
                exc -= Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                irec.Close()
                irec.Open("select sum(disboun) as xs from sales where ptype = " & cash_c & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_str & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 2 ", db)
                exc -= Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                irec.Close()
                irec.Open("select sum(disboun) as xs from sales where ptype = " & cash_c & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_str & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 3 ", db)
                exc -= Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                irec.Close()
                irec.Open("select sum(ptot) as xs from sales where ptype = " & cash_c & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_str & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 4 and safe = 0 ", db)
                exc -= Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                irec.Close()
                irec.Open("select sum(ptot) as xs from sales where ptype = " & cash_c & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_str & "' and stcode = " & stcode & " and (ctype = 2 Or ctype = 3) and vcode = -1  ", db)
                exc -= Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                irec.Close()
                ' a2 is added and a1 subtracted here, matching the period fields val11, which
                ' counts in val15, and val16, which counts in val22.
                irec.Open("SELECT Sum(case when [ptype]=1 then [quan] else 0 end) AS a1, Sum(case when [ptype]=2 then [quan] else 0 end ) AS a2 From vencuspay WHERE  vencuspay.type=1 AND cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_str & "' and cash_n = " & cash_c & " And stcode = " & stcode, db)
                exc += Format(IIf(IsDBNull(irec.Fields("a2").Value), 0, irec.Fields("a2").Value), "0.00")
                exc -= Format(IIf(IsDBNull(irec.Fields("a1").Value), 0, irec.Fields("a1").Value), "0.00")
                irec.Close()
                ' btran rows with Type 1 are subtracted and those with Type 0 added, matching
                ' val18 in val22 and val13 in val15.
                irec.Open("SELECT Sum(btran.quan) AS xs From btran Where cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_str & "' and btran.Type = 1 And btran.type1 = 1  and cash_n = " & cash_c & " And stcode = " & stcode, db)
                exc -= Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                irec.Close()
                irec.Open("SELECT Sum(btran.quan) AS xs From btran Where cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_str & "' and btran.Type = 0 And btran.type1 = 1  and cash_n = " & cash_c & " And stcode = " & stcode, db)
                exc += Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                irec.Close()
                ' cach_t rows leaving this stock and register (cfr, cash_nf) are subtracted and
                ' rows arriving (cto, cash_nt) are added, so one transfer lowers one register's
                ' balance and raises the other's by caml.
                irec.Open("SELECT Sum(cach_t.caml) AS xs From cach_t WHERE cach_t.cfr=" & stcode & " and cach_t.cash_nf = " & cash_c & " and cast(convert(varchar,[cdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_str & "'", db)
                exc -= Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                irec.Close()
                irec.Open("SELECT Sum(cach_t.caml) AS xs From cach_t WHERE cach_t.cto=" & stcode & " and cach_t.cash_nt =" & cash_c & " and cast(convert(varchar,[cdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_str & "'", db)
                exc += Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                irec.Close()
                irec.Open("SELECT Sum(case when[type1]=0 then [aml] else 0 end ) AS Expr1, Sum(case when [type1]=1 then [aml] else 0 end ) AS Expr2 From in_out WHERE cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_str & "' and cash_n = " & cash_c & " And stcode = " & stcode, db)
                ' Amounts with type1 0 are subtracted and those with type1 1 added, the same split
                ' as val20 and val14.
                exc = exc - Format(IIf(IsDBNull(irec.Fields("expr1").Value), 0, irec.Fields("expr1").Value), "0.00") + Format(IIf(IsDBNull(irec.Fields("expr2").Value), 0, irec.Fields("expr2").Value), "0.00")
                irec.Close()
                irec.Open(" select sum(value) as xs from dailyexp where cast(convert(varchar,[expdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_str & "' and cash_n = " & cash_c & " And stcode = " & stcode, db)
                exc -= Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                irec.Close()
                irec.Open("SELECT  sum(mor_les.aml) as xs FROM mor_les where cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_str & "' and ptype = " & cash_c & " And stcode = " & stcode, db)
                ' The mor_les sum is added with its sign, so a negative sum lowers the balance;
                ' the period part splits the same kind of sum into val9 or val21.
                exc += IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value)
                irec.Close()

                'مبيعات
                irec.Open("select sum(ptot) as xs from sales where  cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xs_str & "' and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_end & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode <> -1 ", db)
                xrec.Fields("val1").Value = Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                irec.Close()
                irec.Open("select sum(ptot) as xs from sales where  cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xs_str & "' and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_end & "' and stcode = " & stcode & " and (ctype = 2 Or ctype = 3) and vcode <> -1  ", db)
                xrec.Fields("val2").Value = Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                irec.Close()
                ' val3 to val8 repeat the opening-balance sales filters, limited to the window
                ' after xs_str and up to xs_end.
                irec.Open("select sum(ptot) as xs from sales where ptype = " & cash_c & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xs_str & "' and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_end & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1  ", db)
                xrec.Fields("val3").Value = Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                irec.Close()
                irec.Open("select sum(ptot) as xs from sales where ptype = " & cash_c & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xs_str & "' and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_end & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 1 ", db)
                xrec.Fields("val4").Value = Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                irec.Close()
                irec.Open("select sum(disboun) as xs from sales where ptype = " & cash_c & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xs_str & "' and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_end & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 2 ", db)
                xrec.Fields("val5").Value = Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                irec.Close()
                irec.Open("select sum(disboun) as xs from sales where ptype = " & cash_c & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xs_str & "' and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_end & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 3 ", db)
                xrec.Fields("val6").Value = Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                irec.Close()
                irec.Open("select sum(ptot) as xs from sales where ptype = " & cash_c & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xs_str & "' and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_end & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 4 and safe = 0 ", db)
                xrec.Fields("val7").Value = Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                irec.Close()
                irec.Open("select sum(ptot) as xs from sales where ptype = " & cash_c & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xs_str & "' and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_end & "' and stcode = " & stcode & " and (ctype = 2 Or ctype = 3) and vcode = -1  ", db)
                xrec.Fields("val8").Value = Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                irec.Close()
                irec.Open("SELECT Sum(case when [ptype]=1 then [quan] else 0 end ) AS a1, Sum(case when [ptype]=2 then [quan] else 0 end ) AS a2 From vencuspay WHERE  vencuspay.type=1 AND cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xs_str & "' and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_end & "' and cash_n = " & cash_c & " And stcode = " & stcode, db)
                xrec.Fields("val11").Value = Format(IIf(IsDBNull(irec.Fields("a2").Value), 0, irec.Fields("a2").Value), "0.00")
                xrec.Fields("val16").Value = Format(IIf(IsDBNull(irec.Fields("a1").Value), 0, irec.Fields("a1").Value), "0.00")
                irec.Close()
                irec.Open("SELECT Sum(btran.quan) AS xs From btran Where cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xs_str & "' and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_end & "' and btran.Type = 1 And btran.type1 = 1  and cash_n = " & cash_c & " And stcode = " & stcode, db)
                xrec.Fields("val18").Value = Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                irec.Close()
                irec.Open("SELECT Sum(btran.quan) AS xs From btran Where cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xs_str & "' and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_end & "' and btran.Type = 0 And btran.type1 = 1  and cash_n = " & cash_c & " And stcode = " & stcode, db)
                xrec.Fields("val13").Value = Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                irec.Close()
                irec.Open("SELECT Sum(cach_t.caml) AS xs From cach_t WHERE cach_t.cfr=" & stcode & " and cach_t.cash_nf = " & cash_c & " and cast(convert(varchar,[cdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xs_str & "' and cast(convert(varchar,[cdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_end & "'", db)
                xrec.Fields("val17").Value = Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                irec.Close()
                irec.Open("SELECT Sum(cach_t.caml) AS xs From cach_t WHERE cach_t.cto=" & stcode & " and cach_t.cash_nt =" & cash_c & " and cast(convert(varchar,[cdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xs_str & "' and cast(convert(varchar,[cdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_end & "'", db)
                xrec.Fields("val12").Value = Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                irec.Close()
                irec.Open("SELECT Sum(case when [type1]=0 then [aml] else 0 end ) AS Expr1, Sum(case when [type1]=1 then [aml] else 0 end) AS Expr2 From in_out WHERE cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xs_str & "' and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_end & "' and cash_n = " & cash_c & " And stcode = " & stcode, db)
                xrec.Fields("val20").Value = Format(IIf(IsDBNull(irec.Fields("expr1").Value), 0, irec.Fields("expr1").Value), "0.00")
                xrec.Fields("val14").Value = Format(IIf(IsDBNull(irec.Fields("expr2").Value), 0, irec.Fields("expr2").Value), "0.00")
                irec.Close()
                irec.Open(" select sum(value) as xs from dailyexp where cast(convert(varchar,[expdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xs_str & "' and cast(convert(varchar,[expdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_end & "' and cash_n = " & cash_c & " And stcode = " & stcode, db)
                xrec.Fields("val19").Value = Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                irec.Close()
                irec.Open("select sum(aml) as xs from mor_les where ptype = " & cash_c & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xs_str & "' and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xs_end & "' and stcode = " & stcode, db)
                ' A null sum stores 0.00 in both fields; otherwise the sign decides. For -12.5,
                ' val21 gets 12.50 and val9 0.00; for 12.5, val9 gets 12.50 and val21 0.00. Since
                ' val9 is added and val21 subtracted later, the net effect equals adding the
                ' signed sum.
                If IsDBNull(irec.Fields("xs").Value) Then
                    xrec.Fields("val9").Value = Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                    xrec.Fields("val21").Value = Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                Else
                    If irec.Fields("xs").Value < 0 Then
                        xrec.Fields("val21").Value = Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, Math.Abs(irec.Fields("xs").Value)), "0.00")
                        xrec.Fields("val9").Value = "0.00"
                    Else
                        xrec.Fields("val9").Value = Format(IIf(IsDBNull(irec.Fields("xs").Value), 0, irec.Fields("xs").Value), "0.00")
                        xrec.Fields("val21").Value = "0.00"
                    End If
                End If
                irec.Close()


                ' Does arithmetic on the values just stored in the pending row. Example: val3
                ' 1000, val4 to val8 of 100, 20, 30, 50 and 80, and val9 15 give 1000 - 280 + 15 =
                ' 735.00.
                xrec.Fields("val10").Value = Format(xrec.Fields("val3").Value - (xrec.Fields("val4").Value + xrec.Fields("val5").Value + xrec.Fields("val6").Value + xrec.Fields("val7").Value + xrec.Fields("val8").Value) + xrec.Fields("val9").Value, "0.00")
                ' Continuing the example: val11 200, val12 0, val13 50 and val14 10 give val15 =
                ' 735 + 260 = 995.00.
                xrec.Fields("val15").Value = Format(xrec.Fields("val10").Value + xrec.Fields("val11").Value + xrec.Fields("val12").Value + xrec.Fields("val13").Value + xrec.Fields("val14").Value, "0.00")

                ' val22 gathers every amount subtracted in the window, the same kinds of terms
                ' that were subtracted from exc.
                xrec.Fields("val22").Value = Format(xrec.Fields("val16").Value + xrec.Fields("val17").Value + xrec.Fields("val18").Value + xrec.Fields("val19").Value + xrec.Fields("val20").Value + xrec.Fields("val21").Value, "0.00")
                ' With val22 at 300, val23 = 995 - 300 = 695.00, the net movement inside the
                ' window.
                xrec.Fields("val23").Value = Format(xrec.Fields("val15").Value - xrec.Fields("val22").Value, "0.00")

                xrec.Fields("val24").Value = Format(exc, "0.00")
                ' Adds the window's net movement to the carried balance: with val24 at 500, val25
                ' = 695 + 500 = 1195.00, the balance at xs_end.
                xrec.Fields("val25").Value = Format(xrec.Fields("val23").Value + xrec.Fields("val24").Value, "0.00")

                xrec.Fields("ccode").Value = fcust
                xrec.Fields("cocode").Value = xcocode
                ' Stores the window as the same text bounds used by every query above.
                xrec.Fields("d_from").Value = xs_str
                xrec.Fields("d_to").Value = xs_end
                xrec.Fields("stcode").Value = stcode
                xrec.Fields("cash_c").Value = cash_c

                ' Each valN field gets a fixed label for its valN value; the loop below pairs them
                ' by name, so renaming a field breaks the pairing.
                xrec.Fields("val1N").Value = "مبيعات آجلة"
                xrec.Fields("val2N").Value = "مرتجعات آجلة"
                xrec.Fields("val3N").Value = "مبيعات نقدية"
                xrec.Fields("val4N").Value = "مبيعات إئتمان"
                xrec.Fields("val5N").Value = "اكراميـــــات"
                xrec.Fields("val6N").Value = "بـــونــــات"
                xrec.Fields("val7N").Value = "تليفون لم يحصل"
                xrec.Fields("val8N").Value = "مرتجع نقدي"
                xrec.Fields("val9N").Value = "زيادة جردية"
                xrec.Fields("val10N").Value = "صافي نقــــدي"
                xrec.Fields("val11N").Value = "مقبوضــــات"
                xrec.Fields("val12N").Value = "تحويل الي الخزينة"
                xrec.Fields("val13N").Value = "تحويل من بنك"
                xrec.Fields("val14N").Value = "ايداع شخصي"
                xrec.Fields("val15N").Value = "اجمال ايداعات"
                xrec.Fields("val16N").Value = "مدفوعــــات"
                xrec.Fields("val17N").Value = "تحويل من الخزينة"
                xrec.Fields("val18N").Value = "تحويل الي بنك"
                xrec.Fields("val19N").Value = "مصروفــــــات"
                xrec.Fields("val20N").Value = "مسحوبات شخصيه"
                xrec.Fields("val21N").Value = "عجز جـــــردي"
                xrec.Fields("val22N").Value = "اجمالي مصروفات"
                xrec.Fields("val23N").Value = "الصـــــافي"
                xrec.Fields("val24N").Value = "رصيد سابق"
                xrec.Fields("val25N").Value = "رصيد حــالي"


                ' Writes the pending row; the loop below reads its field values after this call.
                xrec.Update()

                Dim fields As New List(Of FieldData)


                ' Builds one FieldData for each pair val1/val1N through val25/val25N. A pair whose
                ' field access throws is left out, so the list can hold fewer than 25 entries.
                For i As Integer = 1 To 25
                    Dim valKey As String = "val" & i
                    Dim nameKey As String = valKey & "N"

                    Dim valValue As Decimal = 0
                    Dim nameValue As String = String.Empty

                    Try
                        If xrec.Fields(valKey) IsNot Nothing AndAlso xrec.Fields(valKey).Value IsNot Nothing Then
                            ' DBNull passes the IsNot Nothing check and its ToString is empty,
                            ' which TryParse rejects. A failed parse sets valValue to 0, and
                            ' parsing follows the current culture.
                            Decimal.TryParse(xrec.Fields(valKey).Value.ToString, valValue)
                        End If
                    Catch ex As Exception
                        Continue For
                    End Try

                    Try
                        If xrec.Fields(nameKey) IsNot Nothing AndAlso xrec.Fields(nameKey).Value IsNot Nothing Then
                            nameValue = xrec.Fields(nameKey).Value.ToString
                        End If
                    Catch ex As Exception
                        Continue For
                    End Try

                    fields.Add(New FieldData() With {
                        .Key = valKey,
                        .Value = valValue,
                        .Name = nameValue
                    })
                Next


                ' Sends this register's values and cash_c through sendData.SendCashReptst and
                ' passes the result to write_log, once per register after its row is stored.
                write_log(sendData.SendCashReptst(fields, cash_c))


                ' Moves to the next register of the current stock.
                xrec2.MoveNext()
            Loop
            prec.MoveNext()
            ' Closes xrec2 so that the next stock's Open succeeds.
            xrec2.Close()
        Loop
        prec.Close()
        ' xrec is closed only after all stocks are done, because every row of the run is added
        ' through it.
        xrec.Close()

    End Sub

End Module
