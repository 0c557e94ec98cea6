' Builds a cash report row for each cash drawer of every stock, then sends that row's figures to
' sendData.SendCashReptst. For each stock, and then for each of its cash rows, perf_rep first sets
' a time window from the latest shift, or from today when no shift is found. It sums an opening
' balance into xtot from every movement up to the window start. It then sums the same kinds of
' movement inside the window into the val fields of a new cash_rep row, derives val10, val15,
' val22, val23 and val25 from them, and stores xtot as val24. The code relies on the module-level
' db connection and on the fcust and xcocode values.
Partial Module Module1

    Public Sub perf_rep()

        Dim rsv As New ADODB.Recordset
        Dim rscr As New ADODB.Recordset
        Dim rssl As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset

        ' Clears earlier report rows for this fcust and xcocode pair. Every new row gets these
        ' same two keys further down, so running the report again replaces its rows instead of
        ' adding duplicates.
        db.Execute("delete from cash_rep where ccode = " & fcust & " and cocode = " & xcocode)
        ' The outer loop walks every stocks row, and each row's code becomes stcode, which filters
        ' all later queries.
        rscr.Open("select * from stocks", db)
        Dim stcode, cash_c As Integer
        ' dfrom and dto hold the window bounds as text in the form yyyy/MM/dd HH:mm:ss. They are
        ' written straight into the SQL literals and also stored in d_from and d_to.
        Dim dfrom, dto As String
        ' xtot accumulates the opening balance. It is reset for each cash row and is written to
        ' val24 at the end.
        Dim xtot As Double
        ' A dynamic cursor with optimistic locking lets this recordset take AddNew and Update.
        ' The other recordsets are opened read-only.
        rsv.Open("select * from cash_rep ", db, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        Do While Not rscr.EOF

            stcode = rscr.Fields("code").Value
            ' rssl is reopened for each stock and closed after the inner loop ends, so it must be
            ' closed before the next stock opens it again.
            rssl.Open("select * from cash where stcode = " & stcode, db)

            Do While Not rssl.EOF

                cash_c = rssl.Fields("code").Value
                ' Resetting xtot here keeps one cash row's opening balance from carrying into the
                ' next row.
                xtot = 0

                ' The new cash_rep row stays pending while its fields are filled, and rsv.Update
                ' saves it later in the loop. Every field that is read back in the derived totals
                ' must be assigned before that read.
                rsv.AddNew()
                ' Shifts are ordered by scode, so the MoveLast below lands on the shift with the
                ' highest scode for this stock and cash.
                rs1.Open("select *,work_name FROM shift LEFT JOIN worker ON shift.man_ = worker.work_code where stcode =" & stcode & " AND cash_no = " & cash_c & "  ORDER BY shift.scode", db)
                ' When the query reports no rows, the window covers all of today, from today's
                ' date at 00:00:00 to today's date at 23:59:59.
                If rs1.RecordCount = 0 Then
                    dfrom = Format(Now.Date, "yyyy/MM/dd") & " 00:00:00"
                    dto = Format(Now.Date, "yyyy/MM/dd") & " 23:59:59"
                Else
                    rs1.MoveLast()
                    dfrom = Format(rs1.Fields("s_date").Value, "yyyy/MM/dd HH:mm:ss")
                    ' A shift with a null e_date is still open, so its window runs to 23:59:59
                    ' today. A closed shift ends at its own e_date.
                    dto = If(IsDBNull(rs1.Fields("e_date").Value), Format(Now.Date, "yyyy/MM/dd") & " 23:59:59", Format(rs1.Fields("e_date").Value, "yyyy/MM/dd HH:mm:ss"))

                End If

                rs1.Close()

                ' The opening balance starts from salary1 of the matching cash row itself. A null
                ' sum counts as 0.
                rs1.Open("select sum(salary1) as xtot from cash where stcode = " & stcode & " and code = " & cash_c, db)
                ' Format rounds each sum to two decimals, for example 10.456 becomes "10.46". The
                ' string is then converted back to a number by the addition. Every later term goes
                ' through the same rounding.
                xtot = xtot + Format(IIf(IsDBNull(rs1.Fields("xtot").Value), 0, rs1.Fields("xtot").Value), "0.00")
                rs1.Close()

                ' Each opening query joins the date column with the time_ column into one
                ' datetime, and a null time counts as midnight. It keeps rows at or before dfrom,
                ' so a movement stamped exactly at the window start belongs to the opening balance
                ' and not to the shift figures.
                rs1.Open("select sum(ptot) as xs from sales where ptype = " & cash_c & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dfrom & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 ", db)
                xtot = xtot + Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")
                rs1.Close()

                ' These opening queries use the same filters as the shift queries for val3 to
                ' val8, with the signs val10 gives them: val3 adds and val4 to val8 subtract.
                rs1.Open("select sum(ptot) as xs from sales where ptype = " & cash_c & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dfrom & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 1 ", db)
                xtot = xtot - Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")
                rs1.Close()

                rs1.Open("select sum(disboun) as xs from sales where ptype = " & cash_c & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dfrom & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 2 ", db)
                xtot = xtot - Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")
                rs1.Close()

                rs1.Open("select sum(disboun) as xs from sales where ptype = " & cash_c & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dfrom & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 3 ", db)
                xtot = xtot - Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")
                rs1.Close()

                rs1.Open("select sum(ptot) as xs from sales where ptype = " & cash_c & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dfrom & "' and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 4 and safe = 0 ", db)
                xtot = xtot - Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")
                rs1.Close()

                rs1.Open("select sum(ptot) as xs from sales where ptype = " & cash_c & " and cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dfrom & "' and stcode = " & stcode & " and (ctype = 2 Or ctype = 3) and vcode = -1  ", db)
                xtot = xtot - Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")
                rs1.Close()

                ' Opening receipts and payments from vencuspay. Like val11, a2 adds to the
                ' balance, and like val16, a1 takes away from it.
                rs1.Open("SELECT Sum(case when [ptype]=1 then [quan] else 0 end ) AS a1, Sum(case when [ptype]=2 then [quan] else 0 end ) AS a2 From vencuspay WHERE  vencuspay.type=1 AND (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dfrom & "' ) and cash_n = " & cash_c & " And stcode = " & stcode, db)

                xtot = xtot + Format(IIf(IsDBNull(rs1.Fields("A2").Value), 0, rs1.Fields("A2").Value), "0.00")
                xtot = xtot - Format(IIf(IsDBNull(rs1.Fields("A1").Value), 0, rs1.Fields("A1").Value), "0.00")
                rs1.Close()

                ' btran rows with Type 1 reduce the opening balance, matching val18 on the outflow
                ' side. The Type 0 rows below increase it, matching val13.
                rs1.Open("SELECT Sum(btran.quan) AS xs From btran Where (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dfrom & "') and btran.Type = 1 And btran.type1 = 1  and cash_n = " & cash_c & " And stcode = " & stcode, db)

                xtot = xtot - Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")
                rs1.Close()

                rs1.Open("SELECT Sum(btran.quan) AS xs From btran Where (cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dfrom & "') and btran.Type = 0 And btran.type1 = 1  and cash_n = " & cash_c & " And stcode = " & stcode, db)
                xtot = xtot + Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")
                rs1.Close()

                '----------------تحويلات اول المده

                rs1.Open("SELECT Sum(cach_t.caml) AS xs From cach_t WHERE cach_t.cfr=" & stcode & " and cach_t.cash_nf = " & cash_c & " and (cast(convert(varchar,[cdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dfrom & "')", db)

                xtot = xtot - Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")
                rs1.Close()

                rs1.Open("SELECT Sum(cach_t.caml) AS xs From cach_t WHERE cach_t.cto=" & stcode & " and cach_t.cash_nt =" & cash_c & " and (cast(convert(varchar,[cdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dfrom & "')", db)
                xtot = xtot + Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")
                rs1.Close()

                '------------------------- ايداعات
                rs1.Open("SELECT Sum(case when [type1]=0 then [aml] else 0 end ) AS Expr1, Sum(case when [type1]=1 then [aml] else 0 end ) AS Expr2 From in_out WHERE cast(convert(varchar,[date],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dfrom & "' and cash_n = " & cash_c & " And stcode = " & stcode, db)
                ' in_out nets the two kinds in one step: type1 0 is subtracted and type1 1 is
                ' added, like val20 and val14. For example, Expr1 = 50 and Expr2 = 20 lower xtot
                ' by 30.
                xtot = xtot - Format(IIf(IsDBNull(rs1.Fields("expr1").Value), 0, rs1.Fields("expr1").Value) - IIf(IsDBNull(rs1.Fields("expr2").Value), 0, rs1.Fields("expr2").Value), "0.00")
                rs1.Close()

                ' Daily expenses up to the window start lower the balance, like val19.
                rs1.Open(" select sum(value) as xs from dailyexp where (cast(convert(varchar,[expdate],101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dfrom & "') and cash_n = " & cash_c & " And stcode = " & stcode, db)
                xtot = xtot - Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")
                rs1.Close()

                ' mor_les is compared on its raw date column with a strict less-than, and no time_
                ' is joined. Rows dated exactly at dfrom are left out here and picked up by the
                ' val9 and val21 step instead, where a positive net adds and a negative net
                ' subtracts.
                rs1.Open("SELECT  sum(mor_les.aml) as xs FROM mor_les where (date <'" & dfrom & "' ) and ptype = " & cash_c & " And stcode = " & stcode, db)
                xtot = xtot + Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")
                rs1.Close()


                '-------------------------------------------------------


                rs1.Open("select sum(ptot) as xs from sales where ptype = " & cash_c & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dfrom & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dto & "') and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode <> -1 ", db)

                ' Only val1 and val2 use vcode <> -1. Neither of them feeds any of the derived
                ' totals below, so they appear on the report without changing val10 to val25.
                rsv.Fields("val1").Value = Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")

                rs1.Close()

                rs1.Open("select sum(ptot) as xs from sales where ptype = " & cash_c & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dfrom & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dto & "') and stcode = " & stcode & " and (ctype = 2 Or ctype = 3) and vcode <> -1  ", db)

                rsv.Fields("val2").Value = Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")

                rs1.Close()

                ' From here on, each query keeps rows after dfrom and up to dto, the mirror of the
                ' opening queries. val3 to val8 use the same filters as the matching opening
                ' terms.
                rs1.Open("select sum(ptot) as xs from sales where ptype = " & cash_c & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dfrom & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dto & "') and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 ", db)

                rsv.Fields("val3").Value = Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")

                rs1.Close()

                rs1.Open("select sum(ptot) as xs from sales where ptype = " & cash_c & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dfrom & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dto & "') and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 1 ", db)

                rsv.Fields("val4").Value = Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")

                rs1.Close()

                rs1.Open("select sum(disboun) as xs from sales where ptype = " & cash_c & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dfrom & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dto & "') and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 2 ", db)

                rsv.Fields("val5").Value = Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")

                rs1.Close()

                rs1.Open("select sum(disboun) as xs from sales where ptype = " & cash_c & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dfrom & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dto & "') and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 3 ", db)

                rsv.Fields("val6").Value = Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")

                rs1.Close()

                rs1.Open("select sum(ptot) as xs from sales where ptype = " & cash_c & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dfrom & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dto & "') and stcode = " & stcode & " and (ctype = 0 Or ctype = 1) and vcode = -1 and stype = 4 and safe = 0 ", db)

                rsv.Fields("val7").Value = Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")

                rs1.Close()

                rs1.Open("select sum(ptot) as xs from sales where ptype = " & cash_c & " and (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dfrom & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dto & "') and stcode = " & stcode & " and (ctype = 2 Or ctype = 3) and vcode = -1  ", db)

                rsv.Fields("val8").Value = Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")

                rs1.Close()

                rs1.Open("SELECT Sum(case when [ptype]=1 then [quan] else 0 end ) AS a1, Sum(case when [ptype]=2 then [quan] else 0 end ) AS a2 From vencuspay WHERE  vencuspay.type=1 AND (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dfrom & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dto & "') and cash_n = " & cash_c & " And stcode = " & stcode, db)


                ' Alias a2 goes to val11, the inflow side, and a1 goes to val16, the outflow side.
                ' ADO field names are not case-sensitive, so "A2" finds the a2 alias.
                rsv.Fields("val11").Value = Format(IIf(IsDBNull(rs1.Fields("A2").Value), 0, rs1.Fields("A2").Value), "0.00")
                rsv.Fields("val16").Value = Format(IIf(IsDBNull(rs1.Fields("A1").Value), 0, rs1.Fields("A1").Value), "0.00")
                rs1.Close()

                rs1.Open("SELECT Sum(btran.quan) AS xs From btran Where (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dfrom & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dto & "') and btran.Type = 1 And btran.type1 = 1  and cash_n = " & cash_c & " And stcode = " & stcode, db)

                ' btran Type 1 feeds val18, which counts in val22. The Type 0 query below feeds
                ' val13, which counts in val15.
                rsv.Fields("val18").Value = Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")

                rs1.Close()

                rs1.Open("SELECT Sum(btran.quan) AS xs From btran Where (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dfrom & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dto & "') and btran.Type = 0 And btran.type1 = 1  and cash_n = " & cash_c & " And stcode = " & stcode, db)

                rsv.Fields("val13").Value = Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")

                rs1.Close()


                rs1.Open("SELECT Sum(cach_t.caml) AS xs From cach_t WHERE cach_t.cfr=" & stcode & " and cach_t.cash_nf = " & cash_c & " and (cast(convert(varchar,cdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dfrom & " ' and cast(convert(varchar,cdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dto & "')", db)

                ' The outgoing transfer total becomes val17, and the incoming transfer total in
                ' the next query becomes val12.
                rsv.Fields("val17").Value = Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")
                rs1.Close()


                rs1.Open("SELECT Sum(cach_t.caml) AS xs From cach_t WHERE cach_t.cto=" & stcode & " and cach_t.cash_nt =" & cash_c & " and (cast(convert(varchar,cdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dfrom & " ' and cast(convert(varchar,cdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dto & "')", db)

                rsv.Fields("val12").Value = Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")

                rs1.Close()

                rs1.Open("SELECT Sum(case when [type1]=0 then [aml] else 0 end ) AS Expr1, Sum(case when [type1]=1 then [aml] else 0 end ) AS Expr2 From in_out WHERE (cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dfrom & " ' and cast(convert(varchar,date,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dto & "') and cash_n = " & cash_c & " And stcode = " & stcode, db)

                ' in_out type1 0 becomes val20, counted as an outflow in val22. Type1 1 becomes
                ' val14, counted as an inflow in val15.
                rsv.Fields("val20").Value = Format(IIf(IsDBNull(rs1.Fields("expr1").Value), 0, rs1.Fields("expr1").Value), "0.00")
                rsv.Fields("val14").Value = Format(IIf(IsDBNull(rs1.Fields("expr2").Value), 0, rs1.Fields("expr2").Value), "0.00")

                rs1.Close()

                rs1.Open(" select sum(value) as xs from dailyexp where (cast(convert(varchar,expdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)>'" & dfrom & " ' and cast(convert(varchar,expdate,101) + ' ' + isnull(convert(varchar,[time_],8),'00:00:00') as datetime)<='" & dto & "') and cash_n = " & cash_c & " And stcode = " & stcode, db)

                rsv.Fields("val19").Value = Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")

                rs1.Close()

                '-------------------عجز وزياده جرديه-------------------

                rs1.Open("select sum(aml) as xs from mor_les where ptype = " & cash_c & " and date ='" & dfrom & "' and stcode = " & stcode, db)
                ' Stock-count differences come only from mor_les rows whose date equals the shift
                ' start, and a null sum is treated as 0. A surplus goes to val9 and a shortage, as
                ' its size, to val21.
                If IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value) = 0 Then
                    rsv.Fields("val9").Value = Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")
                    rsv.Fields("val21").Value = Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")
                Else
                    If IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value) < 0 Then
                        ' For example, a net of -15.5 gives val21 = "15.50" and val9 = "0.00". A
                        ' positive net of 8 gives val9 = "8.00" and val21 = "0.00". A zero or null
                        ' net sets both to "0.00".
                        rsv.Fields("val21").Value = Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, Math.Abs(rs1.Fields("xs").Value)), "0.00")
                        rsv.Fields("val9").Value = "0.00"
                    Else
                        rsv.Fields("val9").Value = Format(IIf(IsDBNull(rs1.Fields("xs").Value), 0, rs1.Fields("xs").Value), "0.00")
                        rsv.Fields("val21").Value = "0.00"
                    End If
                End If
                rs1.Close()

                '-------------------------------------------
                rsv.Fields("val10").Value = Format(((rsv.Fields("val3").Value - (rsv.Fields("val4").Value + rsv.Fields("val5").Value + rsv.Fields("val6").Value + rsv.Fields("val7").Value + rsv.Fields("val8").Value) + rsv.Fields("val9").Value)), "0.00")
                ' val15 adds the net cash val10 to the inflows val11 to val14.
                rsv.Fields("val15").Value = Format(((rsv.Fields("val10").Value + rsv.Fields("val11").Value + rsv.Fields("val12").Value + rsv.Fields("val13").Value + rsv.Fields("val14").Value)), "0.00")

                ' val22 adds the outflows val16 to val20 and the shortage val21.
                rsv.Fields("val22").Value = Format(((rsv.Fields("val16").Value + rsv.Fields("val17").Value + rsv.Fields("val18").Value + rsv.Fields("val19").Value + rsv.Fields("val20").Value) + rsv.Fields("val21").Value), "0.00")
                ' val23 is the net of the window. val25 adds the opening balance val24 to it. For
                ' example, val15 = 1200, val22 = 300 and xtot = 400 give val23 = 900 and val25 =
                ' 1300.
                rsv.Fields("val23").Value = Format(((rsv.Fields("val15").Value - rsv.Fields("val22").Value)), "0.00")
                rsv.Fields("val24").Value = Format((xtot), "0.00")
                rsv.Fields("val25").Value = Format(((rsv.Fields("val23").Value + rsv.Fields("val24").Value)), "0.00")

                ' ccode and cocode match the delete at the top, so the next run removes these
                ' rows. stcode and cash_c link the row to its stock and cash.
                rsv.Fields("ccode").Value = fcust
                rsv.Fields("cocode").Value = xcocode
                rsv.Fields("d_from").Value = dfrom
                rsv.Fields("d_to").Value = dto
                rsv.Fields("stcode").Value = stcode
                rsv.Fields("cash_c").Value = cash_c

                '------------------------------------
                rsv.Fields("val1N").Value = "مبيعات آجلة"
                rsv.Fields("val2N").Value = "مرتجعات آجلة"
                rsv.Fields("val3N").Value = "مبيعات نقدية"
                rsv.Fields("val4N").Value = "مبيعات إئتمان"
                rsv.Fields("val5N").Value = "اكراميـــــات"
                rsv.Fields("val6N").Value = "بـــونــــات"
                rsv.Fields("val7N").Value = "تليفون لم يحصل"
                rsv.Fields("val8N").Value = "مرتجع نقدي"
                rsv.Fields("val9N").Value = "زيادة جردية"
                rsv.Fields("val10N").Value = "صافي نقــــدي"
                rsv.Fields("val11N").Value = "مقبوضــــات"
                rsv.Fields("val12N").Value = "تحويل الي الخزينة"
                rsv.Fields("val13N").Value = "تحويل من بنك"
                rsv.Fields("val14N").Value = "ايداع شخصي"
                rsv.Fields("val15N").Value = "اجمال ايداعات"
                rsv.Fields("val16N").Value = "مدفوعــــات"
                rsv.Fields("val17N").Value = "تحويل من الخزينة"
                rsv.Fields("val18N").Value = "تحويل الي بنك"
                rsv.Fields("val19N").Value = "مصروفــــــات"
                rsv.Fields("val20N").Value = "مسحوبات شخصيه"
                rsv.Fields("val21N").Value = "عجز جـــــردي"
                rsv.Fields("val22N").Value = "اجمالي مصروفات"
                rsv.Fields("val23N").Value = "الصـــــافي"
                rsv.Fields("val24N").Value = "رصيد سابق"
                rsv.Fields("val25N").Value = "رصيد حــالي"

                '----------------------------------------------------
                rsv.Update()

                Dim fieldsToSend As New List(Of FieldData)
                ' For each key val1 to val25, the loop builds one FieldData entry from the value
                ' and its caption.
                For i2 As Integer = 1 To 25
                    Dim valKey As String = "val" & i2
                    Dim nameKey As String = valKey & "N"
                    Dim valValue As Decimal = 0D
                    Dim nameValue As String = String.Empty

                    ' خزن القيم في القائمة (بمرونة)
                    Try
                        If rsv.Fields(valKey) IsNot Nothing AndAlso rsv.Fields(valKey).Value IsNot Nothing Then
                            ' When TryParse fails, valValue is left at 0. Parsing follows the
                            ' current culture, so the decimal separator in the stored text has to
                            ' match it.
                            Decimal.TryParse(rsv.Fields(valKey).Value.ToString(), valValue)
                        End If
                    Catch ex As Exception
                        ' If reading a field throws, for example when the named field does not
                        ' exist, GoTo skip drops the whole entry. The list can therefore hold
                        ' fewer than 25 items.
                        GoTo skip
                    End Try

                    Try
                        If rsv.Fields(nameKey) IsNot Nothing AndAlso rsv.Fields(nameKey).Value IsNot Nothing Then
                            nameValue = rsv.Fields(nameKey).Value.ToString()
                        End If
                    Catch ex As Exception
                        GoTo skip
                    End Try

                    fieldsToSend.Add(New FieldData() With {.Key = valKey, .Value = valValue, .Name = nameValue})
skip:
                Next

                ' The figures are sent once for each cash row, right after that row is saved, and
                ' whatever the send returns is passed to write_log.
                write_log(sendData.SendCashReptst(fieldsToSend, cash_c))


                rssl.MoveNext()
            Loop
            ' rscr moves on before rssl is closed. The order does not matter, because rssl is only
            ' reopened at the top of the next stock iteration.
            rscr.MoveNext()
            rssl.Close()
        Loop
        rscr.Close()
        ' rsv stays open across all stocks so each new row can be added to it, and it is closed
        ' only once every row has been saved.
        rsv.Close()
    End Sub


End Module
