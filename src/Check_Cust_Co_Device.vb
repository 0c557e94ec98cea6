Imports System.Text
Imports Newtonsoft.Json
Module Check_Cust_Co_Device
    ''' <summary>
    ''' Builds a JSON body from the customer, company and PC values read from getDataFromPc, adds
    ''' prg as prg_id, POSTs it to apiUrl and returns the server's reply text.
    ''' </summary>
    Public Function CheckAndInsertRecords(prg As Integer) As String
        Dim apiUrl As String = "http://reports.example/customerServices/vb.net_api/check_and_insert_records.php"

        ' إنشاء كائن البيانات
        Dim requestData = New With {
            .customerCode = getDataFromPc.customerCode,
            .customerName = getDataFromPc.customerName,
            .companyCode = getDataFromPc.companyCode,
            .companyName = getDataFromPc.companyName,
            .xnew_s = getDataFromPc.xnew_s,
            .pcNumber = getDataFromPc.pcNumber,
            .pcName = getDataFromPc.pcName,
            .prg_id = prg
        }

        ' تحويل البيانات إلى JSON
        Dim json As String = JsonConvert.SerializeObject(requestData)
        ' The body is sent as UTF-8 bytes, and the reply is decoded the same way.
        Dim data As Byte() = Encoding.UTF8.GetBytes(json)

        Try
            ' استخدام WebClient لإرسال الطلب
            Using client As New Net.WebClient()
                ' تعيين نوع المحتوى
                client.Headers(Net.HttpRequestHeader.ContentType) = "application/json"

                ' إرسال الطلب والحصول على الرد
                Dim responseBytes As Byte() = client.UploadData(apiUrl, "POST", data)
                ' The reply is decoded as UTF-8 whatever charset the server declares.
                Dim responseString As String = Encoding.UTF8.GetString(responseBytes)
                Return responseString
            End Using
        Catch ex As Exception
            ' Any failure, including a non-success HTTP status that makes WebClient throw, comes
            ' back as this prefixed message rather than an exception, so callers must inspect the
            ' returned text.
            Return "حدث خطأ: " & ex.Message
        End Try
    End Function

End Module
