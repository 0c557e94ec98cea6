''' <summary>
''' The rules and error paths the reports rest on.
''' </summary>
Public Class RuleTests
    ''' <summary>
    ''' No shift: the window is today. An open shift runs to the end of today. (A row stamped
    ''' exactly at a closed shift's start is in ReportTests' data: opening balance only.)
    ''' </summary>
    <Fact>
    Public Sub ShiftWindow()
        Dim cs As String = NewDatabase()
        Insert(cs, "stocks", 1)
        Insert(cs, "cash", 1, "Till 1", 1, 0D, 0D)
        Insert(cs, "cash", 2, "Till 2", 1, 0D, 0D)
        Insert(cs, "shift", 1, 1, 2, 1, #8/1/2026 9:00:00 AM#, Nothing)
        Insert(cs, "users", 1, "pass", 0)
        Dim sales As Object(,) = {{1, Today.AddDays(-1), 50D}, {1, Today, 30D}, {2, #8/1/2026#, 10D}, {2, Today, 20D}}
        For i As Integer = 0 To sales.GetUpperBound(0)
            Insert(cs, "sales", 1, sales(i, 0), sales(i, 1), #12:00:01 AM#, 0, -1, 0, 0, sales(i, 2), 0D, 0D)
        Next
        Dim r As Result = Run(cs, 0)
        Dim t1 As DataRow = Till(r, 1), t2 As DataRow = Till(r, 2)
        Assert.Equal(Today, t1("d_from"))
        Assert.Equal(Today.AddSeconds(86399), t1("d_to"))
        Assert.Equal(50D, Fig(t1, 23))
        Assert.Equal(30D, Fig(t1, 3))
        Assert.Equal(#8/1/2026 9:00:00 AM#, t2("d_from"))
        Assert.Equal(Today.AddSeconds(86399), t2("d_to"))
        Assert.Equal(10D, Fig(t2, 23))
        Assert.Equal(20D, Fig(t2, 3))
    End Sub

    ''' <summary>
    ''' The shift's mor_les sum is split by sign into a surplus and a shortage, as its size (ph_rep
    ''' val10 and val20, clo_rep val9 and val22, dist_rep and perf_rep val9 and val21), and enters
    ''' the closing balance with its sign. perf_rep takes the rows dated at the shift start, so the
    ''' shifts start at midnight.
    ''' </summary>
    <Fact>
    Public Sub MorLesSplitBySign()
        Dim cs As String = NewDatabase()
        Insert(cs, "stocks", 1)
        Insert(cs, "users", 1, "pass", 0)
        For Each till As Integer In {1, 2}
            Insert(cs, "cash", till, "Till " & till, 1, 0D, 0D)
            Insert(cs, "shift", till, 1, till, 1, #8/1/2026#, #8/1/2026 4:00:00 PM#)
        Next
        Insert(cs, "mor_les", 1, 1, #8/1/2026#, #10:00:00 AM#, -5.5D)
        Insert(cs, "mor_les", 1, 2, #8/1/2026#, #10:00:00 AM#, 3D)
        ' report, surplus, shortage, closing balance
        Dim c As Integer(,) = {{0, 10, 20, 26}, {2, 9, 22, 27}, {15, 9, 21, 25}, {3, 9, 21, 25}}
        For i As Integer = 0 To c.GetUpperBound(0)
            Dim r As Result = Run(cs, CShort(c(i, 0)))
            Assert.Equal({0D, 5.5D, -5.5D}, {Fig(Till(r, 1), c(i, 1)), Fig(Till(r, 1), c(i, 2)), Fig(Till(r, 1), c(i, 3))})
            Assert.Equal({3D, 0D, 3D}, {Fig(Till(r, 2), c(i, 1)), Fig(Till(r, 2), c(i, 2)), Fig(Till(r, 2), c(i, 3))})
        Next
    End Sub

    <Fact>
    Public Sub MissingReportNumberFileEndsTheRun()
        Dim r As Result = Run(NewDatabase(), 0, bian3:=False)
        Assert.Contains("END -- ", r.Log)
        Assert.DoesNotContain("mdi >>>>> 2", r.Log)
        Assert.Null(r.Rows)
    End Sub

    <Fact>
    Public Sub WrongSaPasswordEndsTheRun()
        Dim r As Result = Run(NewDatabase(), 0, password:="wrong")
        Dim lines() As String = r.Log.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.StartsWith("cash_rep ", lines.Last())
        Assert.Equal(0, r.ExitCode)
        Assert.DoesNotContain("mdi >>>>> 6", r.Log)
        Assert.Null(r.Rows)
    End Sub

    <Fact>
    Public Sub DecodTxtOnTooShortTextGivesError()
        Assert.Equal("error", Module1.decod_txt("abcde"))
    End Sub
End Class
