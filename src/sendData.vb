Imports System.Text
Imports Newtonsoft.Json
Module sendData
    Dim connectionString As String = "Server=203.0.113.10;Port=3306;Database=app_CustomerDB;Uid=<db-user>;Pwd=<db-password>;"
    Dim cash_code As Integer
    Dim cash_name As String
    Dim record_id As String
    Dim prg_ As Integer
    Public Function CheckCashIS(vaultCode As Integer, vaultName As String, prg As Integer) As String
        Dim apiUrl As String = "http://reports.example/customerServices/vb.net_api/check_cash_is.php"

        ' بيانات الطلب
        cash_code = vaultCode
        cash_name = vaultName
        prg_ = prg
        record_id = vaultCode & getDataFromPc.companyCode & getDataFromPc.customerCode & prg
        ' إنشاء نموذج البيانات (الكائن) الذي يحتوي على البيانات
        Dim requestData = New With {.cash_code = cash_code, .customerCode = getDataFromPc.customerCode,
            .vaultCode = vaultCode, .vaultName = vaultName, .companyCode = getDataFromPc.companyCode,
                            .record_id = record_id, .prg_id = prg_}

        ' تحويل البيانات إلى JSON
        Dim json As String = JsonConvert.SerializeObject(requestData)
        Dim data As Byte() = Encoding.UTF8.GetBytes(json)

        Try
            ' استخدام WebClient لإرسال الطلب
            Using client As New Net.WebClient()
                ' تعيين نوع المحتوى
                client.Headers(Net.HttpRequestHeader.ContentType) = "application/json"

                ' إرسال الطلب والحصول على الرد
                Dim responseBytes As Byte() = client.UploadData(apiUrl, "POST", data)
                Dim responseString As String = Encoding.UTF8.GetString(responseBytes)

                ' تحويل الرد إلى نص
                Return responseString
            End Using
        Catch ex As Exception
            Return "حدث خطأ: " & ex.Message
        End Try
    End Function


    Public Function SendCashRep(values As List(Of Decimal), cash_codes As Integer) As String
        ' بيانات الطلب
        Dim apiUrl As String = "http://reports.example/customerServices/vb.net_api/send_cash_rep.php"

        ' إنشاء نموذج البيانات (الكائن) الذي يحتوي على البيانات
        Dim requestData = New With {.cash_code = cash_codes, .companyCode = getDataFromPc.companyCode,
            .customerCode = getDataFromPc.customerCode, .prg_id = prg_, .values = values}

        ' تحويل البيانات إلى JSON
        Dim json As String = JsonConvert.SerializeObject(requestData)
        Dim data As Byte() = Encoding.UTF8.GetBytes(json)

        Try
            ' استخدام WebClient لإرسال الطلب
            Using client As New Net.WebClient()
                ' تعيين نوع المحتوى
                client.Headers(Net.HttpRequestHeader.ContentType) = "application/json"

                ' إرسال الطلب والحصول على الرد
                Dim responseBytes As Byte() = client.UploadData(apiUrl, "POST", data)
                Dim responseString As String = Encoding.UTF8.GetString(responseBytes)

                ' تحويل الرد إلى نص
                Return responseString
            End Using
        Catch ex As Exception
            Return "حدث خطأ: " & ex.Message
        End Try
    End Function

    Public Function SendCashReptst(fd As Object, cash_codes As Integer) As String
        ' بيانات الطلب
        Dim apiUrl As String = "http://reports.example/customerServices/vb.net_api/send_cash_rep_tst.php"

        ' إنشاء نموذج البيانات (الكائن) الذي يحتوي على البيانات
        Dim requestData = New With {.cash_code = cash_codes, .companyCode = getDataFromPc.companyCode, .customerCode = getDataFromPc.customerCode, .prg_id = prg_, .fd = fd}

        ' تحويل البيانات إلى JSON
        Dim json As String = JsonConvert.SerializeObject(requestData)
        Dim data As Byte() = Encoding.UTF8.GetBytes(json)

        Try
            ' استخدام WebClient لإرسال الطلب
            Using client As New Net.WebClient()
                ' تعيين نوع المحتوى
                client.Headers(Net.HttpRequestHeader.ContentType) = "application/json"

                ' إرسال الطلب والحصول على الرد
                Dim responseBytes As Byte() = client.UploadData(apiUrl, "POST", data)
                Dim responseString As String = Encoding.UTF8.GetString(responseBytes)

                ' تحويل الرد إلى نص
                Return responseString
            End Using
        Catch ex As Exception
            Return "حدث خطأ: " & ex.Message
        End Try
    End Function

    Public Sub proccessFieldData()
    End Sub


End Module
