' Declares four record structures that hold data but have no behaviour of their own. Three of them
' give most string fields a fixed length, which sets their size when they are stored through the
' Visual Basic file functions. FieldData pairs a key and a name with a decimal value.
Partial Module Module1

    Public Structure rep_data
        ''' <summary>
        ''' The VBFixedString length applies only in Visual Basic file I/O such as FilePut and
        ''' FileGet, where a longer value is cut and a shorter one padded; plain assignment keeps
        ''' any length.
        ''' </summary>
        <VBFixedString(50)> Public xver As String
        <VBFixedString(20)> Public ccode As String
        <VBFixedString(20)> Public cocode As String
    End Structure

    ''' <summary>
    ''' The field order and declared lengths together set the layout of each stored record, so
    ''' reordering, adding or resizing a field changes that layout.
    ''' </summary>
    Public Structure Nrec_
        ''' <summary>
        ''' A new record's Date members start at the minimum Date value until they are assigned.
        ''' </summary>
        Public qdate As Date
        ''' <summary>
        ''' A Byte holds only 0 to 255, so assigning a larger value throws an overflow exception.
        ''' </summary>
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
        ''' <summary>
        ''' At 1000 characters this is the widest field in the record.
        ''' </summary>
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
    ''' An unset member here is Nothing rather than a padded blank until it is assigned.
    ''' </summary>
    Public Structure ztype
        <VBFixedString(50)> Public xserver As String
        <VBFixedString(50)> Public xdata As String
        <VBFixedString(100)> Public xip As String

    End Structure

    ''' <summary>
    ''' Key and Name have no fixed length, and Value as Decimal keeps exact base-ten amounts without
    ''' Double rounding.
    ''' </summary>
    Public Structure FieldData
        Public Key As String

        Public Value As Decimal
        Public Name As String
    End Structure

End Module
