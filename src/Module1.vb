Imports System.IO
Imports System.Text

Partial Module Module1
    Public SysdirN As String
    Public db As ADODB.Connection
    Public xsqldata As String
    Public xip As String
    Public xsqlserver As String
    Public xpass_net As String
    Public xdrive As Integer
    Public Const LOCALE_SSHORTDATE As Short = &H1F
    Public Const xfs As String = "TmKOK"

    Public code_cash As Integer
    Public name_cash As String
    Private Declare Function GetWindowsDirectory Lib "kernel32.dll" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As System.Text.StringBuilder, ByVal nSize As Integer) As Integer
    Private aTimer As System.Timers.Timer
    Private rn As New ADODB.Recordset
    Public x As Integer

    Public valuesOfCash As New List(Of Decimal)
    Public previousValuesOfCash As New List(Of Decimal)


    Public xdate1 As String
    Public xdate2 As String
    Public xst_c As Integer
    Public xmach_no As Integer

    Declare Function GetSystemDirectory Lib "kernel32" Alias _
  "GetSystemDirectoryA" (ByVal lpBuffer As String, _
  ByVal nSize As Long) As Long
    Declare Function SetLocaleInfo Lib "kernel32" Alias "SetLocaleInfoA" (ByVal Locale As Integer, ByVal LCType As Integer, ByVal lpLCData As String) As Boolean
    Declare Function GetSystemDefaultLCID Lib "kernel32" () As Integer
    Public xr1 As New ADODB.Recordset
    Public xr2 As New ADODB.Recordset
    Public xr3 As New ADODB.Recordset
    Public r11 As New ADODB.Recordset
    Public xcocode As String
    Public fcust As Integer
    ''' <summary>
    ''' The licence record sa_pass read last.
    ''' </summary>
    Public dfile As Nrec_

    <STAThread()>
    Sub Main()
        Dim sss As Short, f11 As ztype
        ' A non-numeric or empty command line gives 0.
        xdrive = Val(Command())
        get_inf()
        Try
            Dim f11f As Short = FreeFile()
            Dim f11_sa As Short
            Try
                FileOpen(f11f, "D:\stk\bian3.FIL", OpenMode.Random, , OpenShare.Shared, Len(f11_sa))
                FileGet(f11f, f11_sa, 1)
                FileClose(f11f)
                sss = f11_sa
            Catch ex As Exception
                write_log("END -- " & Err.Description)
                End
            End Try
            Dim ffile = FreeFile()
            ' The settings file number is the report type plus one. For example, sss = 2 reads
            ' datacon3.stk.
            FileOpen(ffile, "D:\stk\datacon" & Trim(Str(sss + 1)) & ".stk", OpenMode.Random, , , Len(f11))
            FileGet(ffile, f11, 1)
            FileClose(ffile)
            xsqldata = f11.xdata
            xsqlserver = f11.xserver
            Dim t_sql As String
            Dim t_sqlserver As String
            t_sqlserver = Trim(xsqlserver)
            write_log(CStr(sss))
            xsqldata = decod_txt(Trim(f11.xdata))
            xsqlserver = decod_txt(Trim(f11.xserver))
            xip = decod_txt(Trim(f11.xip))
            t_sqlserver = Trim(xsqlserver)
            ' Only the instance part after the backslash is kept and the host is replaced by xip.
            ' For example, a stored server "HOST\INST" with xip "IPADDR" gives "IPADDR\INST". With
            ' no backslash, xip alone is used.
            If InStr(1, Trim(xsqlserver), "\") > 0 Then
                Dim tp2 As Integer
                tp2 = InStr(1, Trim(xsqlserver), "\")
                t_sql = Mid(Trim(xsqlserver), tp2, Len(Trim(xsqlserver)) - tp2 + 1)
            Else
                t_sql = ""
            End If
            Dim ser_ip As String
            ser_ip = Trim(xip)
            xsqlserver = ser_ip & t_sql

            write_log("mdi >>>>> 2")

            If UCase(t_sqlserver.Substring(t_sqlserver.Length - 1, 1)) = "C" Then
                t_sqlserver = Mid(Trim(t_sqlserver), 1, Len(Trim(t_sqlserver)) - 1)
            End If
            write_log("mdi >>>>> 2")
            write_log("mdi >>>>> " & xsqlserver)
            Dim Locales As Integer
            Dim rc As Boolean

            Locales = GetSystemDefaultLCID()
            ' This changes the machine's short date format, not just this process. The result is
            ' ignored.
            rc = SetLocaleInfo(Locales, LOCALE_SSHORTDATE, "yyyy/MM/dd")
            If rc = False Then
            End If
            write_log("mdi >>>>> 3")
            Dim rep_d As New rep_data
            Dim f11rep As Short = FreeFile()
            FileOpen(f11rep, "D:\stk\rep_d.dat", OpenMode.Random, , OpenShare.Default, Len(rep_d))
            FileGet(f11rep, rep_d, 1)
            FileClose(f11rep)
            xpass_net = Trim(rep_d.xver)
            fcust = Val(Trim(rep_d.ccode))
            xcocode = Val(Trim(rep_d.cocode))
            write_log("mdi >>>>> 4")
            db = New ADODB.Connection
            ' Client-side cursors are used, and a timeout of 0 lets commands run without limit.
            db.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            db.CommandTimeout = 0
            xsqlserver = Trim(xsqlserver)
            write_log("mdi >>>>> 5")
            write_log("mdi >>>>> 5 " & xsqldata)
            write_log("mdi >>>>> 5 " & xsqlserver)

            db.Open("Provider=SQLOLEDB.1;Password=" & xpass_net & ";Persist Security Info=True;User ID=sa;Initial Catalog= " & Trim(xsqldata) & ";Data Source=" & Trim(xsqlserver))

            write_log("mdi >>>>> 6")
            ' Plain date strings are read as year-month-day, matching the format set above.
            db.Execute("set dateformat ymd")
        Catch ex As Exception
            write_log("cash_rep " & Err.Description)
            End
        End Try

        Try
            ' The drop fails when the table does not exist yet. The error is ignored so the create
            ' still runs.
            db.Execute("drop table [dbo].[cash_rep]")
        Catch ex As Exception

        End Try
        Try
            db.Execute("CREATE TABLE [dbo].[cash_rep]([val1] real null,[val1N] nvarchar(100) null, val2 real null,[val2N] nvarchar(100),val3 real null,[val3N] nvarchar(100),val4 real null,[val4N] nvarchar(100),val5 real null,[val5N] nvarchar(100),val6 real null,[val6N] nvarchar(100),val7 real null,[val7N] nvarchar(100),val8 real null,[val8N] nvarchar(100),val9 real null,[val9N] nvarchar(100),val10 real null,[val10N] nvarchar(100),val11 real null,[val11N] nvarchar(100),val12 real null,[val12N] nvarchar(100),val13 real null,[val13N] nvarchar(100),val14 real null,[val14N] nvarchar(100),val15 real null,[val15N] nvarchar(100),val16 real null,[val16N] nvarchar(100),val17 real null,[val17N] nvarchar(100),val18 real null,[val18N] nvarchar(100),val19 real null,[val19N] nvarchar(100),val20 real null,[val20N] nvarchar(100),val21 real null,[val21N] nvarchar(100),val22 real null,[val22N] nvarchar(100),val23 real null,[val23N] nvarchar(100),val24 real null,[val24N] nvarchar(100),val25 real null,[val25N] nvarchar(100),val26 real null,[val26N] nvarchar(100),ccode real null,cocode real null,d_from datetime null,d_to datetime null) ON [PRIMARY]")
        Catch ex As Exception
            MsgBox(Err.Description)
        End Try
        ' Each added column has its own Try, so one failure does not stop the later columns.
        Try
            db.Execute("ALTER TABLE cash_rep ADD stcode int null")
        Catch ex As Exception

        End Try
        Try
            db.Execute("ALTER TABLE cash_rep ADD cash_c int null")
        Catch ex As Exception

        End Try
        Try
            db.Execute("ALTER TABLE cash_rep ADD val27 real null")
        Catch ex As Exception

        End Try
        Try
            db.Execute("ALTER TABLE cash_rep ADD val27N nvarchar(100) null")
        Catch ex As Exception

        End Try
        Try
            ' fcust and xcocode come from Val, so only numbers are put into this statement.
            db.Execute("delete from cash_rep where ccode = " & fcust & " and cocode = " & xcocode)
            write_log("mdi >>>>> 4")

            ' A dynamic cursor with optimistic locking lets rows be added through this recordset.
            xr1.Open("select * from cash_rep ", db, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

            ' Only the user with the lowest code is read.
            rn.Open("SELECT * FROM users WHERE code = (SELECT MIN(code) FROM users )", db, 3, ADODB.LockTypeEnum.adLockOptimistic)

            write_log("mdi >>>>> 4")
            write_log(CStr(sss))
            If sss = 0 Then
                ' When coded is null or 0, the stored pass is used as is. Otherwise it goes
                ' through get_pass.
                If IsDBNull(rn.Fields("coded").Value) OrElse rn.Fields("coded").Value = 0 Then
                    xnew_s = rn.Fields("pass").Value
                Else
                    xnew_s = get_pass(rn.Fields("pass").Value).pass_
                End If
            Else
                xnew_s = rn.Fields("pass").Value
            End If
            rn.Close()
            write_log("mdi >>>>> 4")
            rn.Open("SELECT name, code FROM cash ", db, 3, ADODB.LockTypeEnum.adLockOptimistic)
            ' Every register is checked, and each result is logged with an "f" suffix.
            While Not (rn.EOF)
                name_cash = rn.Fields("name").Value.ToString()
                code_cash = rn.Fields("code").Value
                write_log(sendData.CheckCashIS(code_cash, name_cash, sss) & "f")
                rn.MoveNext()
            End While
            rn.Close()

            write_log(Check_Cust_Co_Device.CheckAndInsertRecords(sss) & "ff")

            write_log("mdi >>>>> 4")

            Try
                ' Report types not listed here run no report but are still logged as done.
                If sss = 0 Then
                    Call ph_rep()
                ElseIf sss = 2 Then
                    Call clo_rep()
                ElseIf sss = 3 Then
                    Call perf_rep()
                ElseIf sss = 15 Or sss = 6 Or sss = 20 Or sss = 21 Or sss = 22 Or sss = 23 Or sss = 26 Or sss = 17 Then
                    Call dist_rep()
                End If
                write_log("done")
            Catch ex As Exception
                write_log(Err.Description)
            End Try
            write_log("done")
        Catch ex As Exception
            write_log(Err.Description)
        End Try

    End Sub

    ''' <summary>
    ''' Each call adds one line, the message plus " -- " and the current time. Errors on the first
    ''' write are shown in a message box. Later append errors reach the caller.
    ''' </summary>
    Public Sub write_log(ByVal msg As String)
        Dim xlog_dir As String = My.Application.Info.DirectoryPath & "\logs"
        If Directory.Exists(xlog_dir) = False Then
            Directory.CreateDirectory(xlog_dir)
        End If
        Dim xlog_file As String = My.Application.Info.DirectoryPath & "\logs\cas_rep_Log.txt"
        Dim sw As StreamWriter
        Dim fs As FileStream = Nothing
        If Not File.Exists(xlog_file) Then
            Try
                fs = File.Create(xlog_file)
                fs.Close()
                sw = File.AppendText(xlog_file)
                sw.WriteLine(msg & " -- " & CStr(DateTime.Now))
                sw.Close()
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        Else
            sw = File.AppendText(xlog_file)
            sw.WriteLine(msg & " -- " & CStr(DateTime.Now))
            sw.Close()
        End If
    End Sub

    ''' <summary>
    ''' The first character is the key. Three characters are dropped from each end, and decoding
    ''' starts at the second remaining character. Each character is lowered by the key's code; a key
    ''' code of 5 turns a character code of 70 into 65.
    ''' </summary>
    Public Function decod_txt(ByVal txt As String) As String
        Dim xkey As Integer = Asc(Mid(Trim(txt), 1, 1))
        ' Input shorter than six characters, or a shift below zero, raises an error here and
        ' returns "error" instead of throwing.
        On Error GoTo L0
        Dim xtxt As String = Mid(Trim(txt), 4, Len(Trim(txt)) - 3)
        xtxt = Mid(xtxt, 1, Len(Trim(xtxt)) - 3)
        Dim i As Integer
        For i = 2 To Len(Trim(xtxt))
            decod_txt = decod_txt & Chr(Asc(Mid(xtxt, i, 1)) - xkey)
        Next
        Exit Function
L0:
        Return "error"
    End Function

    Public Function get_sys_dir() As String

        Dim xst_drr As New StringBuilder(255)
        GetWindowsDirectory(xst_drr, xst_drr.Capacity)

        Dim xst_dr As String


        xst_dr = xst_drr.ToString()
        Dim CI As New Microsoft.VisualBasic.Devices.ComputerInfo()
        Dim xr_OS = CI.OSPlatform


        ' The presence of this folder is taken to mean 64-bit Windows, so 32-bit system files are
        ' looked up in SysWOW64.
        If Directory.Exists("C:\Program Files (x86)") = True Then
            get_sys_dir = xst_dr & "\sysWOW64\"
        Else
            get_sys_dir = xst_dr & "\system32\"
        End If
    End Function

    Sub sa_pass()
        Dim sss As Short

        Dim ffile = FreeFile()
        FileOpen(ffile, "D:\stk\bian3.FIL", OpenMode.Random, , OpenShare.Shared, Len(sss))
        FileGet(ffile, sss, 1)
        FileClose(ffile)
        SysdirN = get_sys_dir()
        Dim xnum As Short

        xnum = sss

        Dim r1 As String = SysdirN
        Dim r3 As String

        Dim r4 As String

        ' The file number is sss plus one, padded to three digits. For example, sss = 4 gives
        ' "005".
        Dim r2 As String = Right("000" & Trim(Str(xnum + 1)), 3)
        r3 = Trim(r1) & xfs & r2 & ".dll"
        r4 = Dir(r3, FileAttribute.Normal)
        ' If no matching file exists, xpass_net keeps its previous value.
        If r4 = "" Then
            write_log("sa -- not found ")
        Else
            write_log("sa -- found ")
            Dim ffile2 = FreeFile()
            FileOpen(ffile2, r3, OpenMode.Random, , OpenShare.Shared, Len(dfile))
            FileGet(ffile2, dfile, 1)
            FileClose(ffile2)
            xpass_net = Trim(dfile.sa)
        End If


    End Sub
End Module
