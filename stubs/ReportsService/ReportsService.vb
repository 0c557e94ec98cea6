' Stand-in for the shop's reports service (http://reports.example/customerServices/vb.net_api/),
' which is not to be had here. Usage: ReportsService <port> <state.json>. It listens on
' 127.0.0.1:<port>; the program reaches it through http_proxy, so requests name the absolute URL.
' It keeps what it is told in <state.json>, loaded at start and written after each change.
Module ReportsService
    Private statePath As String
    Private state As JObject

    Sub Main(ByVal args As String())
        statePath = args(1)
        state = If(File.Exists(statePath), JObject.Parse(File.ReadAllText(statePath)), New JObject())
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("reports service on 127.0.0.1:" & args(0))
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Serve(client.GetStream())
            End Using
        Loop
    End Sub

    ''' <summary>
    ''' Reads one request (request line, headers, Content-Length bytes of body) and answers it.
    ''' </summary>
    Private Sub Serve(ByVal stream As NetworkStream)
        Dim head As New StringBuilder()
        Do Until head.ToString().EndsWith(vbCrLf & vbCrLf)
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Return
            head.Append(ChrW(b))
        Loop
        Dim lines() As String = head.ToString().Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim length As Integer = 0
        For Each line As String In lines
            If line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then length = CInt(line.Substring(15).Trim())
            If line.StartsWith("Expect: 100-continue", StringComparison.OrdinalIgnoreCase) Then Send(stream, "100 Continue", Nothing)
        Next
        Dim body(length - 1) As Byte
        Dim got As Integer = 0
        Do While got < length
            Dim n As Integer = stream.Read(body, got, length - got)
            If n = 0 Then Return
            got += n
        Loop
        Dim target As String = lines(0).Split(" "c)(1)
        Dim request As JObject
        Try
            request = JObject.Parse(Encoding.UTF8.GetString(body))
        Catch ex As Exception
            Send(stream, "400 Bad Request", New JObject From {{"error", "body is not JSON: " & ex.Message}})
            Return
        End Try
        Select Case target.Substring(target.LastIndexOf("/"c) + 1)
            Case "check_cash_is.php" : Send(stream, "200 OK", CheckCashIs(request))
            Case "check_and_insert_records.php" : Send(stream, "200 OK", CheckAndInsertRecords(request))
            Case "send_cash_rep_tst.php" : Send(stream, "200 OK", SendCashRepTst(request))
            Case Else : Send(stream, "404 Not Found", New JObject From {{"error", "no such endpoint: " & target}})
        End Select
        File.WriteAllText(statePath, state.ToString())
    End Sub

    Private Sub Send(ByVal stream As NetworkStream, ByVal status As String, ByVal reply As JObject)
        Dim body() As Byte = If(reply Is Nothing, New Byte() {}, Encoding.UTF8.GetBytes(reply.ToString(Newtonsoft.Json.Formatting.None)))
        Dim head As String = "HTTP/1.1 " & status & vbCrLf
        If reply IsNot Nothing Then head &= "Content-Type: application/json" & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf
        Dim bytes() As Byte = Encoding.ASCII.GetBytes(head & vbCrLf)
        stream.Write(bytes, 0, bytes.Length)
        stream.Write(body, 0, body.Length)
    End Sub

    ''' <summary>The named part of the state, made when missing.</summary>
    Private Function Part(ByVal parent As JObject, ByVal name As String) As JObject
        If parent(name) Is Nothing Then parent(name) = New JObject()
        Return CType(parent(name), JObject)
    End Function

    ''' <summary>Keeps a register under its record_id; says whether it was added or known.</summary>
    Private Function CheckCashIs(ByVal r As JObject) As JObject
        Dim registers As JObject = Part(state, "registers")
        Dim id As String = CStr(r("record_id"))
        Dim known As Boolean = registers(id) IsNot Nothing
        If Not known Then registers(id) = New JObject From {{"vaultCode", r("vaultCode")}, {"vaultName", r("vaultName")},
            {"customerCode", r("customerCode")}, {"companyCode", r("companyCode")}, {"prg_id", r("prg_id")}}
        Return New JObject From {{"record_id", id}, {"status", If(known, "exists", "added")}}
    End Function

    ''' <summary>
    ''' Keeps the customer, the company and the PC under that company, each added when missing;
    ''' the PC keeps the xnew_s and prg_id last sent.
    ''' </summary>
    Private Function CheckAndInsertRecords(ByVal r As JObject) As JObject
        Dim added As New JArray(), known As New JArray()
        Dim customer As JObject = Entry(Part(state, "customers"), CStr(r("customerCode")), "customer", added, known)
        If customer("customerName") Is Nothing Then customer("customerName") = r("customerName")
        Dim company As JObject = Entry(Part(state, "companies"), CStr(r("companyCode")), "company", added, known)
        If company("companyName") Is Nothing Then company("companyName") = r("companyName")
        Dim pc As JObject = Entry(Part(company, "pcs"), CStr(r("pcNumber")), "pc", added, known)
        If pc("pcName") Is Nothing Then pc("pcName") = r("pcName")
        pc("xnew_s") = r("xnew_s")
        pc("prg_id") = r("prg_id")
        Return New JObject From {{"added", added}, {"known", known}}
    End Function

    Private Function Entry(ByVal parent As JObject, ByVal key As String, ByVal what As String, ByVal added As JArray, ByVal known As JArray) As JObject
        If parent(key) Is Nothing Then added.Add(what) Else known.Add(what)
        Return Part(parent, key)
    End Function

    ''' <summary>Keeps the latest report of each customer, company, program and till.</summary>
    Private Function SendCashRepTst(ByVal r As JObject) As JObject
        Dim key As String = r("customerCode").ToString() & "/" & r("companyCode").ToString() & "/" & r("prg_id").ToString() & "/" & r("cash_code").ToString()
        Part(state, "reports")(key) = New JObject From {{"fd", r("fd")}}
        Return New JObject From {{"status", "saved"}, {"values", CType(r("fd"), JArray).Count}}
    End Function
End Module
