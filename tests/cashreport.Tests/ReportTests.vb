<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One test a job, each starting cashreport.exe on its own database and reports service.
''' </summary>
Public Class ReportTests
    ''' <summary>
    ''' One store with two tills, each with a closed last shift 2026-08-01 08:00-16:00. Till 1:
    ''' salary1 100, copen 40, an earlier shift; the day before, sales of 500, a stype 1 sale of 50
    ''' (20 of it disboun) and an expense of 3; sales of 7 exactly at the shift start (opening
    ''' balance only), 200.25 inside and 999 after; inside it a cash return of 10, a credit return
    ''' (vcode 7) of 15, both ctype 3, a deposit (in_out type1 1) of 25 and an expense of 12. Till 2:
    ''' a sale of 120 inside. The first user's pass is stored coded or plain.
    ''' </summary>
    Private Function Shop(ByVal coded As Boolean) As String
        Dim cs As String = NewDatabase()
        Insert(cs, "stocks", 1)
        Insert(cs, "cash", 1, "Till 1", 1, 100D, 40D)
        Insert(cs, "cash", 2, "Till 2", 1, 0D, 0D)
        Insert(cs, "shift", 1, 1, 1, 1, #7/31/2026 8:00:00 AM#, #7/31/2026 4:00:00 PM#)
        Insert(cs, "shift", 2, 1, 1, 1, #8/1/2026 8:00:00 AM#, #8/1/2026 4:00:00 PM#)
        Insert(cs, "shift", 3, 1, 2, 1, #8/1/2026 8:00:00 AM#, #8/1/2026 4:00:00 PM#)
        Insert(cs, "users", 1, If(coded, Encode("secret"), "plain-pass"), If(coded, 1, 0))
        Insert(cs, "users", 2, "other", 0)
        Dim sales As Object(,) = {{1, #7/31/2026#, #10:00:00 AM#, 500D}, {1, #8/1/2026#, #8:00:00 AM#, 7D},
            {1, #8/1/2026#, #10:00:00 AM#, 200.25D}, {1, #8/1/2026#, #5:00:00 PM#, 999D}, {2, #8/1/2026#, #11:00:00 AM#, 120D}}
        For i As Integer = 0 To sales.GetUpperBound(0)
            Insert(cs, "sales", 1, sales(i, 0), sales(i, 1), sales(i, 2), 0, -1, 0, 0, sales(i, 3), 0D, 0D)
        Next
        Insert(cs, "sales", 1, 1, #7/31/2026#, #10:30:00 AM#, 0, -1, 1, 0, 50D, 20D, 0D)
        Insert(cs, "dailyexp", 1, 1, #7/31/2026#, #11:00:00 AM#, 0, 3D)
        Insert(cs, "sales", 1, 1, #8/1/2026#, #11:30:00 AM#, 3, -1, 0, 0, 10D, 0D, 0D)
        Insert(cs, "sales", 1, 1, #8/1/2026#, #11:45:00 AM#, 3, 7, 0, 0, 15D, 0D, 0D)
        Insert(cs, "in_out", 1, 1, #8/1/2026#, #12:00:00 PM#, 1, 25D)
        Insert(cs, "dailyexp", 1, 1, #8/1/2026#, #1:00:00 PM#, 0, 12D)
        Return cs
    End Function

    ''' <summary>
    ''' Each till has its row and the service got it, with the last shift as window; till 1's
    ''' opening balance (salary1 100, or copen 40 in dist_rep, + 500 + 7 - 3 and the part of the
    ''' stype 1 sale the report takes as cash: 20 in ph_rep, 30 in clo_rep, none in perf_rep and
    ''' dist_rep), its sales (200.25) and credit returns (15) inside and its closing balance (opening
    ''' + 200.25 - 10 + 25 - 12) stand in the figures the report numbers them. Only report 0 decodes
    ''' a coded password.
    ''' </summary>
    <Theory>
    <InlineData(0, 26, False, 23, 624.0, 26, 827.25)>
    <InlineData(2, 27, True, 26, 634.0, 27, 837.25)>
    <InlineData(3, 25, False, 24, 604.0, 25, 807.25)>
    <InlineData(15, 25, False, 24, 544.0, 25, 747.25)>
    Public Sub ReportRowPerTill(ByVal report As Short, ByVal count As Integer, ByVal coded As Boolean, ByVal opening As Integer, ByVal openingValue As Double, ByVal closing As Integer, ByVal closingValue As Double)
        Dim r As Result = Run(Shop(coded), report)
        Assert.Equal(2, r.Rows.Rows.Count)
        For Each row As DataRow In r.Rows.Rows
            Assert.Equal(#8/1/2026 8:00:00 AM#, row("d_from"))
            Assert.Equal(#8/1/2026 4:00:00 PM#, row("d_to"))
            Assert.Equal({12.0F, 34.0F}, {row("ccode"), row("cocode")})
            AssertSent(r, row, count, report)
        Next
        Dim t1 As DataRow = Till(r, 1)
        Assert.Equal(CDec(openingValue), Fig(t1, opening))
        Assert.Equal(200.25D, Fig(t1, 3))
        Assert.Equal(15D, Fig(t1, 2))
        Assert.Equal(CDec(closingValue), Fig(t1, closing))
        Assert.Equal(120D, Fig(Till(r, 2), closing))
        Assert.Equal(If(coded, Encode("secret"), "plain-pass"), CStr(r.Service("companies")("34")("pcs")("7")("xnew_s")))
        Assert.StartsWith("done", r.Log.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Last())
    End Sub

    <Fact>
    Public Sub Registration()
        Dim r As Result = Run(Shop(True), 0)
        For Each code As Integer In {1, 2}
            Assert.Equal("Till " & code, CStr(r.Service("registers")(code & "34" & "12" & "0")("vaultName")))
        Next
        Assert.Equal("Test Shop", CStr(r.Service("customers")("12")("customerName")))
        Assert.Equal("Test Company", CStr(r.Service("companies")("34")("companyName")))
        Dim pc As JToken = r.Service("companies")("34")("pcs")("7")
        Assert.Equal(Environment.MachineName, CStr(pc("pcName")))
        Assert.Equal("secret", CStr(pc("xnew_s")))
    End Sub

    <Fact>
    Public Sub OtherReportNumber()
        Dim r As Result = Run(Shop(False), 5)
        Assert.Empty(r.Rows.Rows)
        Assert.Null(r.Service("reports"))
        Assert.StartsWith("done", r.Log.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Last())
    End Sub
End Class
