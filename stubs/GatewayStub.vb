' SMS gateway stand-in: serves the gateway's send API, POST /v1/messages, on a loopback port with
' the bearer token it is given. It checks each message as the gateway's documentation describes,
' prints the ones it takes and sends nothing on.
Public Class GatewayStub
    Private ReadOnly Listener As New Net.HttpListener
    Private ReadOnly Token As String
    Private ReadOnly json As New Web.Script.Serialization.JavaScriptSerializer
    Private LastMessageId As Integer = 0

    Public Sub New(ByVal Port As Integer, ByVal Token As String)
        Me.Token = Token
        Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        Listener.Start()
        Dim worker As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        worker.Start()
    End Sub

    Private Sub Serve()
        Do
            Dim context As Net.HttpListenerContext = Listener.GetContext()
            Dim result As Dictionary(Of String, Object) = Answer(context.Request)
            Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes(json.Serialize(result))
            context.Response.StatusCode = result("statusCode")
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function Answer(ByVal request As Net.HttpListenerRequest) As Dictionary(Of String, Object)
        If request.HttpMethod <> "POST" Or request.Url.AbsolutePath <> "/v1/messages" Then Return Refuse(404, "no such endpoint")
        If request.Headers("Authorization") <> "Bearer " & Token Then Return Refuse(401, "missing or wrong bearer token")
        Dim message As Dictionary(Of String, Object)
        Try
            message = json.Deserialize(Of Dictionary(Of String, Object))(New IO.StreamReader(request.InputStream, request.ContentEncoding).ReadToEnd)
        Catch ex As Exception
            Return Refuse(400, "the body is not a JSON object")
        End Try
        Dim value As Object = Nothing
        message.TryGetValue("recipients", value)
        Dim recipients As IList = TryCast(value, IList)
        If recipients Is Nothing OrElse recipients.Count = 0 Then Return Refuse(400, "recipients is missing")
        For Each field As String In {"body", "sender"}
            If Not message.TryGetValue(field, value) OrElse value Is Nothing OrElse value.ToString = "" Then Return Refuse(400, field & " is missing")
        Next
        For Each recipient As Object In recipients
            If Not Text.RegularExpressions.Regex.IsMatch(CStr(recipient), "^[0-9]+$") Then Return Refuse(400, "recipient " & CStr(recipient) & " is not a mobile number")
        Next
        Dim id As Integer = Threading.Interlocked.Increment(LastMessageId)
        Console.WriteLine("Gateway: message " & id & " to " & String.Join(",", recipients.Cast(Of Object)) & " from " & message("sender") & ": " & message("body"))
        Return New Dictionary(Of String, Object) From {{"statusCode", 201}, {"messageId", id}, {"accepted", recipients}}
    End Function

    Private Function Refuse(ByVal statusCode As Integer, ByVal message As String) As Dictionary(Of String, Object)
        Console.WriteLine("Gateway: refused " & statusCode & ", " & message)
        Return New Dictionary(Of String, Object) From {{"statusCode", statusCode}, {"message", message}}
    End Function
End Class
