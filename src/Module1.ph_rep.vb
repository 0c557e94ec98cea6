' Builds one cash-register reconciliation row for each register of each store and sends it on. For
' every store row it walks that store's cash rows and takes a time window from the register's last
' shift. It then runs a chain of SUM queries through the shared recordset r11. Amounts dated at or
' before the window start are netted into a running opening balance, while amounts inside the
' window fill columns val1 to val26 of a new xr1 row, from which the derived totals are computed.
' The row is saved, and the same values with their captions are copied into a list passed to
' sendData.SendCashReptst. The recordsets, the connection db and the current store and register
' codes are module-level state shared by every step, so each r11 query must be closed before the
' next one opens.
Imports ADODB

Partial Module Module1

    ''' <summary>
    ''' Takes no parameters and returns nothing; its results are one saved xr1 row and one
    ''' SendCashReptst call per register found.
    ''' </summary>
    Public Sub ph_rep()
        ' Opening balance for the current register: reset to 0 for each register, changed by one
        ' signed component per query up to the mor_les and vencuspay sums, and finally written to
        ' val23.
        Dim af As Double
        ' State 1 is adStateOpen; an ADO recordset cannot be opened while it is already open, so
        ' one left open by an earlier run is closed first.
        If xr2.State = 1 Then xr2.Close()
        xr2.Open("select * from stocks", db)
        Do While xr2.EOF = False
            xst_c = xr2.Fields("code").Value
            ' The store code is concatenated as a bare number, so xst_c has to hold a numeric code
            ' for this SQL to parse; xr3 is closed again at the end of each store so this Open can
            ' run for the next one.
            xr3.Open("select * from cash where stcode = " & xst_c, db)
            Do While xr3.EOF = False
                ' The register code is matched in later queries as cash_n, cash_nf, cash_nt or
                ' ptype, depending on the table.
                xmach_no = xr3.Fields("code").Value
                af = 0
                ' Starts the pending row that the lines below fill field by field; AddNew needs
                ' xr1 open and updatable, and nothing is written until Update near the end.
                xr1.AddNew()


                ' Shifts come back ordered by scode, so after MoveLast the current record is the
                ' shift with the highest scode; the LEFT JOIN keeps shifts that have no matching
                ' worker.
                r11.Open("select *,work_name FROM shift LEFT JOIN worker ON shift.man_ = worker.work_code where stcode =" & xst_c & " AND cash_no = " & xmach_no & "  ORDER BY shift.scode", db)


                ' With no shift for this register the window is the whole of today, from 00:00:00
                ' to 23:59:59.
                If r11.RecordCount = 0 Then
                    xdate1 = Format(Now.Date, "yyyy/MM/dd") & " 00:00:00"
                    xdate2 = Format(Now.Date, "yyyy/MM/dd") & " 23:59:59"
                Else


                    ' Only the last shift is used: its start becomes xdate1 and its end, or the
                    ' end of today, becomes xdate2.
                    r11.MoveLast()

                    ' xdate1 divides the data: the queries feeding af count rows at or before it,
                    ' and the queries filling val1 to val25 count rows strictly after it and up to
                    ' xdate2, so no row is counted in both.
                    xdate1 = Format(r11.Fields("s_date").Value, "yyyy/MM/dd HH:mm:ss")
                    ' A shift with a null e_date runs to the end of today. Otherwise e_date is
                    ' formatted as s_date is.
                    xdate2 = If(IsDBNull(r11.Fields("e_date").Value), Format(Now.Date, "yyyy/MM/dd") & " 23:59:59", Format(r11.Fields("e_date").Value, "yyyy/MM/dd HH:mm:ss"))
                End If
                ' The shift recordset has to be closed here because r11 is reopened for every
                ' query that follows.
                r11.Close()
                With r11
                    ' salary1 is summed over this store's cash row for this register with no date
                    ' filter, forming the base of the opening balance.
                    .Open("select sum(salary1) as xtot from cash where stcode = " & xst_c & " and code = " & xmach_no, db, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                    ' Pattern used throughout: a NULL sum, meaning no matching rows, counts as 0,
                    ' and Format rounds to two places and returns text that is converted back to
                    ' Double when added to af; a sum of 150.456 becomes "150.46", raising af by
                    ' 150.46.
                    af += (Format(IIf(IsDBNull(r11.Fields("xtot").Value), 0, r11.Fields("xtot").Value), "0.00"))
                    write_log("1")
                    .Close()


                    ' Each row's datetime is rebuilt: style 101 gives the date as mm/dd/yyyy text,
                    ' style 8 gives time_ as hh:mi:ss, a NULL time_ counts as midnight, and the
                    ' joined text is cast and compared with the xdate1 text; here ctype 0 or 1
                    ' rows with vcode -1 and stype other than 1 add their ptot.
                    .Open("select sum(round(ptot,2)) as xs from sales where ptype = " & xmach_no & " and " &
                    "cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate1 & "' and " &
                          "stcode = " & xst_c & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype <> 1", db)
                    af += (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))

                    write_log("2")
                    .Close()

                    ' Rows with stype 1 contribute disboun rather than ptot; the in-window val3
                    ' repeats this split.
                    .Open("select sum(DISBOUN)  as xs from sales where ptype = " & xmach_no & " and (" &
                     "cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate1 & "') and " &
                          "stcode = " & xst_c & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 1 ", db)
                    af += (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                    .Close()

                    ' stype 2 disboun here and stype 3 disboun at the next query reduce af,
                    ' matching val5 and val6 in the window.
                    .Open("select sum(round(disboun,2)) as xs from sales where ptype = " & xmach_no & " and " &
                    "cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate1 & "' and " &
                          "stcode = " & xst_c & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 2 ", db)
                    af -= (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                    .Close()
                    write_log("3")

                    .Open("select sum(round(disboun,2)) as xs from sales where ptype = " & xmach_no & " and " &
                         "cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate1 & "' and " &
                          "stcode = " & xst_c & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 3 ", db)
                    af -= (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                    .Close()

                    ' stype 4 rows with safe 0 reduce af by their ptot, matching val7.
                    .Open("select sum(round(ptot,2)) as xs from sales where ptype = " & xmach_no & " and " &
                     "cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate1 & "' and " &
                          "stcode = " & xst_c & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 4 and safe = 0 ", db)
                    af -= (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                    .Close()

                    ' ctype 2 or 3 rows with stype other than 1 reduce af by ptot (as val9 does),
                    ' and the next query adds back their stype 3 disboun (as val6 is reduced at
                    ' the later step).
                    .Open("select sum(round(ptot,2)) as xs from sales where ptype = " & xmach_no & " and " &
                     "cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate1 & "' and " &
                          "stcode = " & xst_c & " and (ctype = 2 Or ctype = 3) and vcode = -1  and stype <> 1 ", db)
                    af -= (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                    .Close()

                    .Open("select sum(round(disboun,2)) as xs from sales where ptype = " & xmach_no & " and " &
                     "cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate1 & "' and " &
                          "stcode = " & xst_c & " and (ctype = 2 Or ctype = 3) and vcode = -1 and stype = 3 ", db)
                    af += (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                    .Close()
                    write_log("4")
                    ' cont_pay amounts raise af, matching the cont_pay part of val12.
                    .Open("SELECT Sum(val) AS a1 From cont_pay WHERE (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate1 & "' )" & " and cash_n = " & xmach_no & " And stcode = " & xst_c, db)
                    af += (Format(IIf(IsDBNull(r11.Fields("a1").Value), 0, r11.Fields("a1").Value), "0.00"))
                    .Close()

                    ' btran rows with type 1 and type1 1 reduce af (as val25 does); type 0 rows at
                    ' the next query raise it (as val14 does).
                    .Open("SELECT Sum(round(btran.quan,2)) AS xs From btran Where " &
                     "(cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate1 & "')" &
                         " and btran.Type = 1 And btran.type1 = 1  and cash_n = " & xmach_no & " And stcode = " & xst_c, db, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

                    af -= (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                    .Close()
                    write_log("5")
                    .Open("SELECT Sum(round(btran.quan,2)) AS xs From btran Where " &
                     "(cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate1 & "')" &
                         " and btran.Type = 0 And btran.type1 = 1  and cash_n = " & xmach_no & " And stcode = " & xst_c, db, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                    af += (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                    .Close()

                    ' If this delivery sum fails, the amount is left out of af and "6 Error" is
                    ' logged; the time default here is '00:00', which still casts as midnight.
                    Try
                        .Open("select sum(delv_v) as xs from sales where " &
                   "cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00') as datetime)<='" & xdate1 & "' and " &
                         "stcode = " & xst_c & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 4  and ptype = " & xmach_no, db)
                        af += (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                        .Close()
                    Catch ex As Exception
                        write_log("6 Error")
                    End Try


                    ' Transfers recorded from this store and register (cfr, cash_nf) reduce af and
                    ' transfers to it (cto, cash_nt) at the next query raise it; these rows are
                    ' dated by cdate.
                    .Open("SELECT Sum(round(cach_t.caml,2)) AS xs From cach_t WHERE" &
                   " cach_t.cfr=" & xst_c & " and cach_t.cash_nf = " & xmach_no & "" &
               " and (cast(convert(varchar,[cdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate1 & "')", db)

                    af -= (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                    .Close()
                    write_log("6")
                    .Open("SELECT Sum(round(cach_t.caml,2)) AS xs From cach_t WHERE" &
                    " cach_t.cto=" & xst_c & " and cach_t.cash_nt =" & xmach_no & "" &
                " and (cast(convert(varchar,[cdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate1 & "')", db)

                    af += (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                    .Close()
                    write_log("10")
                    ' One Try covers both in_out and dailyexp, so a failure in the in_out query
                    ' also skips the dailyexp amount.
                    Try
                        .Open("SELECT Sum(case when [type1]=0 then [aml] else 0 end ) AS Expr1, Sum(case when [type1]=1 then [aml] else 0 end ) AS Expr2 From in_out" &
                  " WHERE cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate1 & "' and cash_n = " & xmach_no & " And stcode = " & xst_c, db)

                        ' in_out type1 0 amounts subtract and type1 1 amounts add, without the
                        ' two-place rounding used elsewhere; with Expr1 40 and Expr2 15, af falls
                        ' by 25.
                        af = af - (IIf(IsDBNull(r11.Fields("expr1").Value), 0, r11.Fields("expr1").Value)) +
                                 (IIf(IsDBNull(r11.Fields("expr2").Value), 0, r11.Fields("expr2").Value))
                        .Close()
                        write_log("10")

                        ' Only expense rows whose typ is 0 or NULL reduce af.
                        .Open(" select sum(value) as xs from dailyexp where isnull(typ,0) = 0 and" &
                  " (cast(convert(varchar,[expdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate1 & "')" &
                         " and cash_n = " & xmach_no & " And stcode = " & xst_c, db, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

                        af -= (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                        .Close()

                        write_log("7")
                    Catch ex As Exception
                        write_log("6 Error")
                    End Try

                    ' mor_les amounts are added with their own sign and no rounding, so a negative
                    ' sum lowers af; the window version is split by sign later.
                    .Open("SELECT  sum(mor_les.aml) as xs FROM mor_les where" &
                " (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate1 & "') and ptype = " & xmach_no & " And stcode = " & xst_c, db, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

                    af += (IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value))
                    .Close()

                    ' For vencuspay type 1 rows, ptype 2 quantities raise af and ptype 1
                    ' quantities lower it; the alias a2 is read as "A2" because ADO field lookup
                    ' by name ignores case.
                    .Open("SELECT Sum(case when [ptype]=1 then [quan] else 0 end ) AS a1, Sum(case when [ptype]=2 then [quan] else 0 end ) AS a2" &
                    " From vencuspay WHERE  vencuspay.type=1 AND (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate1 & "' )" &
                    " and cash_n = " & xmach_no & " And stcode = " & xst_c, db)

                    af += (Format(IIf(IsDBNull(r11.Fields("A2").Value), 0, r11.Fields("A2").Value), "0.00"))
                    af -= (Format(IIf(IsDBNull(r11.Fields("a1").Value), 0, r11.Fields("a1").Value), "0.00"))
                    .Close()

                    ' From here each query uses the window strictly after xdate1 and at or before
                    ' xdate2; val1 holds ctype 0 or 1 rows whose vcode is not -1, and neither val1
                    ' nor val2 feeds any derived total below.
                    .Open("select sum(ptot) as xs from sales where ptype = " & xmach_no &
                " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xdate1 & " ' and " &
                          "cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate2 & "') " &
                          "and stcode = " & xst_c & " and (ctype = 0 Or ctype = 1) and vcode <> -1 ", db)
                    xr1.Fields("val1").Value = (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                    .Close()

                    ' val2 takes the same vcode filter for ctype 2 or 3 rows.
                    .Open("select sum(ptot) as xs from sales where ptype = " & xmach_no &
                 " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xdate1 & " ' and " &
                          "cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate2 & "') " &
                          "and stcode = " & xst_c & " and (ctype = 2 Or ctype = 3) and vcode <> -1  ", db)
                    xr1.Fields("val2").Value = (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                    .Close()

                    ' val3 starts as the window's ptot for ctype 0 or 1, vcode -1, stype other
                    ' than 1, the same filter af used.
                    .Open("select sum(ptot) as xs from sales where ptype = " & xmach_no &
                " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xdate1 & " ' and " &
                 "cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate2 & "') " &
                          "and stcode = " & xst_c & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype <> 1", db)
                    xr1.Fields("val3").Value = (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                    .Close()


                    write_log("7")
                    .Open("select sum(disboun) as xs from sales where ptype = " & xmach_no &
                    " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xdate1 & " ' and " &
                       "cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate2 & "') " &
                          "and stcode = " & xst_c & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 1 ", db)

                    ' Reads back the val3 just set on the pending row and adds the stype 1
                    ' disboun, so val3 ends as ptot of non-stype-1 rows plus disboun of stype-1
                    ' rows.
                    xr1.Fields("val3").Value = (Format(xr1.Fields("val3").Value + (IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value)), "0.00"))

                    .Close()

                    ' val4 is ptot minus disboun of ctype 0 or 1, stype 1 rows; the next step
                    ' lowers it by ptot of ctype 2 or 3, stype 1 rows.
                    .Open("select sum(ptot - disboun) as xs from sales where ptype = " & xmach_no &
                     " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xdate1 & " ' and " &
                          "cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate2 & "') " &
                          "and stcode = " & xst_c & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 1 ", db)
                    xr1.Fields("val4").Value = (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                    .Close()

                    .Open("select sum(ptot) as xs from sales where ptype = " & xmach_no &
                " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xdate1 & " ' and " &
                 "cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate2 & "') " &
                          "and stcode = " & xst_c & " and (ctype = 3 Or ctype = 2) and vcode = -1 and stype = 1 ", db)

                    xr1.Fields("val4").Value = (Format(xr1.Fields("val4").Value - (IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value)), "0.00"))

                    .Close()

                    .Open("select sum(disboun) as xs from sales where ptype = " & xmach_no &
                     " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xdate1 & " ' and " &
                          "cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate2 & "') " &
                          "and stcode = " & xst_c & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 2 ", db)
                    ' val5 is stype 2 disboun, and val6 at the next query is stype 3 disboun, both
                    ' on ctype 0 or 1 rows.
                    xr1.Fields("val5").Value = (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                    .Close()

                    .Open("select sum(disboun) as xs from sales where ptype = " & xmach_no &
                     " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xdate1 & " ' and " &
                          "cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate2 & "') " &
                          "and stcode = " & xst_c & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 3 ", db)
                    xr1.Fields("val6").Value = (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                    .Close()

                    write_log("8")
                    .Open("select sum(ptot) as xs from sales where ptype = " & xmach_no &
                     " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xdate1 & " ' and " &
                          "cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate2 & "') " &
                          "and stcode = " & xst_c & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 4 and safe = 0 ", db)

                    ' val7 is ptot of stype 4 rows with safe 0.
                    xr1.Fields("val7").Value = (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                    .Close()

                    ' If the delivery sum fails, val8 is not assigned here and "6 Error" is
                    ' logged.
                    Try
                        .Open("select sum(delv_v) as xs from sales where ptype = " & xmach_no &
                         " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xdate1 & " ' and " &
                              "cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate2 & "') " &
                              "and stcode = " & xst_c & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 4 ", db)
                        xr1.Fields("val8").Value = (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                        .Close()
                    Catch ex As Exception
                        write_log("6 Error")

                    End Try


                    .Open("select sum(ptot) as xs from sales where ptype = " & xmach_no &
                " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xdate1 & " ' and " &
                          "cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate2 & "') " &
                          "and stcode = " & xst_c & " and (ctype = 3 Or ctype = 2) and vcode = -1 and stype <> 1 ", db)
                    ' val9 is ptot of ctype 2 or 3 rows with stype other than 1.
                    xr1.Fields("val9").Value = (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                    .Close()

                    .Open("select sum(disboun) as xs from sales where ptype = " & xmach_no &
                       " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xdate1 & " ' and " &
                          "cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate2 & "') " &
                          "and stcode = " & xst_c & " and (ctype = 3 Or ctype = 2) and vcode = -1 and stype = 3 ", db)

                    ' val6 is lowered by stype 3 disboun of ctype 2 or 3 rows, mirroring the
                    ' addition made to af.
                    xr1.Fields("val6").Value = (Format(xr1.Fields("val6").Value - (IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value)), "0.00"))
                    .Close()

                    ' val12 takes the ptype 2 quantities and val17 the ptype 1 quantities of
                    ' vencuspay type 1 rows; val12 is raised by cont_pay at the next query.
                    .Open("SELECT Sum(case when [ptype]=1 then [quan] else 0 end ) AS a1, Sum(case when [ptype]=2 then [quan] else 0 end ) AS a2" &
                    " From vencuspay WHERE  vencuspay.type=1 AND (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xdate1 & " ' and " &
                          "cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate2 & "') " &
                    "and cash_n = " & xmach_no & " And stcode = " & xst_c, db)
                    xr1.Fields("val12").Value = (Format(IIf(IsDBNull(r11.Fields("A2").Value), 0, r11.Fields("A2").Value), "0.00"))
                    xr1.Fields("val17").Value = (Format(IIf(IsDBNull(r11.Fields("a1").Value), 0, r11.Fields("a1").Value), "0.00"))
                    .Close()


                    .Open("SELECT Sum(val) AS a1 From cont_pay WHERE " &
                " (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xdate1 & " ' and " &
                          "cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate2 & "') " &
                      "and cash_n = " & xmach_no & " And stcode = " & xst_c, db)
                    xr1.Fields("val12").Value = (Format((xr1.Fields("val12").Value + (IIf(IsDBNull(r11.Fields("a1").Value), 0, r11.Fields("a1").Value))), "0.00"))
                    .Close()

                    ' btran sums in the window are not rounded per row; type 1 goes to val25 and
                    ' type 0 at the next query to val14.
                    .Open("SELECT Sum(btran.quan) AS xs From btran Where " &
                       "(cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xdate1 & " ' and " &
                          "cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate2 & "') " &
                          "and btran.Type = 1 And btran.type1 = 1  and cash_n = " & xmach_no & " And stcode = " & xst_c, db, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

                    xr1.Fields("val25").Value = (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                    .Close()

                    .Open("SELECT Sum(btran.quan) AS xs From btran Where " &
                       "(cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xdate1 & " ' and " &
                          "cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate2 & "') and " &
                          "btran.Type = 0 And btran.type1 = 1  and cash_n = " & xmach_no & " And stcode = " & xst_c, db, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

                    xr1.Fields("val14").Value = (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                    .Close()


                    ' Transfers out of this register go to val24 and transfers in, at the next
                    ' query, to val13.
                    .Open("SELECT Sum(cach_t.caml) AS xs From cach_t WHERE" &
                      " cach_t.cfr=" & xst_c & " and cach_t.cash_nf = " & xmach_no & "" &
                      " and (cast(convert(varchar,cdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xdate1 & " ' and " &
                          "cast(convert(varchar,cdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate2 & "')", db)

                    xr1.Fields("val24").Value = (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                    .Close()


                    .Open("SELECT Sum(cach_t.caml) AS xs From cach_t WHERE" &
                    " cach_t.cto=" & xst_c & " and cach_t.cash_nt =" & xmach_no & "" &
                    " and (cast(convert(varchar,cdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xdate1 & " ' and " &
                          "cast(convert(varchar,cdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate2 & "')", db)

                    xr1.Fields("val13").Value = (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                    .Close()

                    ' in_out type1 0 amounts go to val19 and type1 1 amounts to val15.
                    .Open("SELECT Sum(case when [type1]=0 then [aml] else 0 end ) AS Expr1, Sum(case when [type1]=1 then [aml] else 0 end )" &
                    " AS Expr2 From in_out WHERE (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xdate1 & " ' and " &
                          "cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate2 & "') and " &
                         "cash_n = " & xmach_no & " And stcode = " & xst_c, db)

                    xr1.Fields("val19").Value = (Format(IIf(IsDBNull(r11.Fields("expr1").Value), 0, r11.Fields("expr1").Value), "0.00"))
                    xr1.Fields("val15").Value = (Format(IIf(IsDBNull(r11.Fields("expr2").Value), 0, r11.Fields("expr2").Value), "0.00"))
                    .Close()
                    write_log("9")
                    ' If the expense query fails, val18 is not assigned here and "6 Error" is
                    ' logged.
                    Try
                        .Open(" select sum(value) as xs from dailyexp where isnull(typ,0) = 0 and" &
                      " (cast(convert(varchar,expdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xdate1 & " ' and " &
                          "cast(convert(varchar,expdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate2 & "') and " &
                             "cash_n = " & xmach_no & " And stcode = " & xst_c, db, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

                        xr1.Fields("val18").Value = (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                        .Close()
                    Catch ex As Exception
                        write_log("6 Error")
                    End Try
                    .Open("select sum(aml) as xs from mor_les where ptype = " & xmach_no & " and" &
                       " (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & xdate1 & " ' and " &
                          "cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & xdate2 & "') " &
                           " and stcode = " & xst_c, db, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                    ' The signed mor_les sum is split: NULL gives 0 to both columns, a negative
                    ' sum goes as its absolute value to val20 with val10 at 0, otherwise the sum
                    ' goes to val10 with val20 at 0; -12.5 gives val20 12.50 and val10 0.00.
                    If IsDBNull(r11.Fields("xs").Value) Then
                        xr1.Fields("val10").Value = (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                        xr1.Fields("val20").Value = (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                    ElseIf r11.Fields("xs").Value < 0 Then
                        xr1.Fields("val20").Value = (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, Math.Abs(r11.Fields("xs").Value)), "0.00"))
                        xr1.Fields("val10").Value = (Format(0, "0.00"))
                    Else
                        xr1.Fields("val10").Value = (Format(IIf(IsDBNull(r11.Fields("xs").Value), 0, r11.Fields("xs").Value), "0.00"))
                        xr1.Fields("val20").Value = (Format(0, "0.00"))
                    End If
                    .Close()
                    write_log("10")
                    ' NULL columns count as 0, and val4 is added and then subtracted, so it
                    ' cancels: val11 = val3 + val8 - val5 - val6 - val7 - val9 + val10; with val3
                    ' 1000, val8 50, val5 20, val6 30, val7 0, val9 100, val10 5, val11 is 905.00.
                    xr1.Fields("val11").Value = (Format(IIf(IsDBNull(xr1.Fields("val3").Value), 0, xr1.Fields("val3").Value) + (IIf(IsDBNull(xr1.Fields("val4").Value), 0, xr1.Fields("val4").Value)) + (IIf(IsDBNull(xr1.Fields("val8").Value), 0, xr1.Fields("val8").Value)) -
                                       ((IIf(IsDBNull(xr1.Fields("val4").Value), 0, xr1.Fields("val4").Value)) + (IIf(IsDBNull(xr1.Fields("val5").Value), 0, xr1.Fields("val5").Value)) + (IIf(IsDBNull(xr1.Fields("val6").Value), 0, xr1.Fields("val6").Value)) + (IIf(IsDBNull(xr1.Fields("val7").Value), 0, xr1.Fields("val7").Value)) + (IIf(IsDBNull(xr1.Fields("val9").Value), 0, xr1.Fields("val9").Value))) + (IIf(IsDBNull(xr1.Fields("val10").Value), 0, xr1.Fields("val10").Value)), "0.00"))

                    ' val16 adds val11 and val12 through val15; continuing with val12 200 and
                    ' val13 to val15 at 0, val16 is 1105.00.
                    xr1.Fields("val16").Value = (Format(IIf(IsDBNull(xr1.Fields("val11").Value), 0, xr1.Fields("val11").Value) + (IIf(IsDBNull(xr1.Fields("val12").Value), 0, xr1.Fields("val12").Value)) + (IIf(IsDBNull(xr1.Fields("val13").Value), 0, xr1.Fields("val13").Value)) +
                                                                    (IIf(IsDBNull(xr1.Fields("val14").Value), 0, xr1.Fields("val14").Value)) + (IIf(IsDBNull(xr1.Fields("val15").Value), 0, xr1.Fields("val15").Value)), "0.00"))


                    ' val21 adds val17 through val20.
                    xr1.Fields("val21").Value = (Format(IIf(IsDBNull(xr1.Fields("val17").Value), 0, xr1.Fields("val17").Value) + (IIf(IsDBNull(xr1.Fields("val18").Value), 0, xr1.Fields("val18").Value)) + (IIf(IsDBNull(xr1.Fields("val19").Value), 0, xr1.Fields("val19").Value)) +
                                             (IIf(IsDBNull(xr1.Fields("val20").Value), 0, xr1.Fields("val20").Value)), "0.00"))

                    ' val22 = val16 - val21; with val21 300 it is 805.00.
                    xr1.Fields("val22").Value = (Format(IIf(IsDBNull(xr1.Fields("val16").Value), 0, xr1.Fields("val16").Value) - (IIf(IsDBNull(xr1.Fields("val21").Value), 0, xr1.Fields("val21").Value)), "0.00"))
                    ' af is a Double, so the value written is af rounded to two places.
                    xr1.Fields("val23").Value = (Format(IIf(IsDBNull(af), 0, af), "0.00"))

                    ' val26 = val22 + val23 - val24 - val25; with val23 1000, val24 100 and val25
                    ' 50 it is 805 + 1000 - 100 - 50 = 1655.00.
                    xr1.Fields("val26").Value = (Format(((IIf(IsDBNull(xr1.Fields("val22").Value), 0, xr1.Fields("val22").Value))) + (IIf(IsDBNull(xr1.Fields("val23").Value), 0, xr1.Fields("val23").Value)) - (IIf(IsDBNull(xr1.Fields("val24").Value), 0, xr1.Fields("val24").Value)) - (IIf(IsDBNull(xr1.Fields("val25").Value), 0, xr1.Fields("val25").Value)), "0.00"))
                    ' The row also records the customer and company codes, the window bounds as
                    ' the formatted text used in the queries, and the store and register codes.
                    xr1.Fields("ccode").Value = fcust
                    xr1.Fields("cocode").Value = xcocode
                    xr1.Fields("d_from").Value = xdate1
                    xr1.Fields("d_to").Value = xdate2
                    xr1.Fields("stcode").Value = xst_c
                    xr1.Fields("cash_c").Value = xmach_no
                    ' Fixed Arabic captions paired one-to-one with val1 to val26; the loop below
                    ' sends each caption with its value.
                    xr1.Fields("val1N").Value = "مبيعات آجلة"
                    xr1.Fields("val2N").Value = "مرتجعات آجلة"
                    xr1.Fields("val3N").Value = "مبيعات نقدية"
                    xr1.Fields("val4N").Value = "صافي مبيعات إئتمان"
                    xr1.Fields("val5N").Value = "اكراميـــــات"
                    xr1.Fields("val6N").Value = "بـــونــــات"
                    xr1.Fields("val7N").Value = "تليفون لم يحصل"
                    xr1.Fields("val8N").Value = "خدمه توصيل"
                    xr1.Fields("val9N").Value = "مرتجع نقدي"
                    xr1.Fields("val10N").Value = "زيادة جردية"
                    xr1.Fields("val11N").Value = "صافي نقــــدي"
                    xr1.Fields("val12N").Value = "مقبوضــــات"
                    xr1.Fields("val13N").Value = "تحويل الي الخزينة"
                    xr1.Fields("val14N").Value = "تحويل من بنك"

                    xr1.Fields("val15N").Value = "ايداع شخصي"
                    xr1.Fields("val16N").Value = "اجمال ايداعات"
                    xr1.Fields("val17N").Value = "مدفوعــــات"
                    xr1.Fields("val18N").Value = "مصرفات نقديه"
                    xr1.Fields("val19N").Value = "مسحوبات شخصيه"
                    xr1.Fields("val20N").Value = "عجز جـــــردي"
                    xr1.Fields("val21N").Value = "اجمالي مصروفات"
                    xr1.Fields("val22N").Value = "الصـــــافي"
                    xr1.Fields("val23N").Value = "رصيد سابق"
                    xr1.Fields("val24N").Value = "تحويل من الخزينة"
                    xr1.Fields("val25N").Value = "تحويل الي بنك"
                    xr1.Fields("val26N").Value = "رصيد حــالي"

                    ' Saves the row; the loop below reads its values back from xr1.
                    xr1.Update()

                    ' Builds one FieldData per index from 1 to 26, holding the column name, its
                    ' value as Decimal and its caption.
                    Dim FieldsList As New List(Of FieldData)
                    For i As Integer = 1 To 26
                        Dim keyName As String = "val" & i
                        Dim nameKey As String = keyName & "N"

                        Dim keyValue As Decimal = 0D
                        Dim nameValue As String = String.Empty

                        Try
                            If xr1.Fields(keyName) IsNot Nothing AndAlso xr1.Fields(keyName).Value IsNot Nothing Then
                                ' A value that does not parse leaves keyValue at 0; a DBNull value
                                ' is not Nothing, so it reaches TryParse, fails to parse and also
                                ' gives 0.
                                Decimal.TryParse(xr1.Fields(keyName).Value.ToString(), keyValue)
                            End If
                        Catch ex As Exception
                            ' If reading a column throws, that index is skipped with no entry, so
                            ' the list can hold fewer than 26 items.
                            Continue For
                        End Try

                        Try
                            If xr1.Fields(nameKey) IsNot Nothing AndAlso xr1.Fields(nameKey).Value IsNot Nothing Then
                                nameValue = xr1.Fields(nameKey).Value.ToString()
                            End If
                        Catch ex As Exception
                            Continue For
                        End Try

                        FieldsList.Add(New FieldData With {
                            .Key = keyName,
                            .Value = keyValue,
                            .Name = nameValue
                        })
                    Next
                    ' One send per register, with the register code; whatever SendCashReptst
                    ' returns is passed to write_log.
                    write_log(sendData.SendCashReptst(FieldsList, xmach_no))

                End With
                ' Advances to the next register of the same store; the outer loop then advances
                ' the store and closes xr3 so it can be reopened for the next store.
                xr3.MoveNext()
            Loop
            xr2.MoveNext()
            xr3.Close()
        Loop
    End Sub


End Module
