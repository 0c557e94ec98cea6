''' <summary>
''' What the reports service is told about this PC: the customer and company it belongs to, its
''' number and name, and the first user's password (xnew_s, set by Main). get_inf fills the rest
''' from the files this PC holds.
''' </summary>
Module getDataFromPc
    Public customerCode As String
    Public customerName As String
    Public companyCode As String
    Public companyName As String
    Public xnew_s As String
    Public pcNumber As String
    Public pcName As String

    ''' <summary>
    ''' The stored password as get_pass hands it back.
    ''' </summary>
    Public Structure pass_data
        Public pass_ As String
    End Structure

    ''' <summary>
    ''' The codes from rep_d.dat, the names and PC number from the licence record sa_pass reads
    ''' (left empty when it is missing), and this computer's name. A failure is logged, so Main
    ''' still reports a missing settings file itself.
    ''' </summary>
    Public Sub get_inf()
        Try
            Dim rep_d As New Module1.rep_data
            Dim f As Short = FreeFile()
            FileOpen(f, "D:\stk\rep_d.dat", OpenMode.Random, , OpenShare.Default, Len(rep_d))
            FileGet(f, rep_d, 1)
            FileClose(f)
            customerCode = Trim(rep_d.ccode)
            companyCode = Trim(rep_d.cocode)
            pcName = My.Computer.Name
            Module1.sa_pass()
            customerName = Trim(dfile.net_name)
            companyName = Trim(dfile.coname)
            pcNumber = Trim(dfile.pc_no)
        Catch ex As Exception
            write_log("get_inf -- " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A user's password stored coded, decoded as the settings are.
    ''' </summary>
    Public Function get_pass(ByVal pass As String) As pass_data
        get_pass.pass_ = Module1.decod_txt(pass)
    End Function
End Module
