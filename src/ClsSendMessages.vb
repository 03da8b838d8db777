''' <summary>
''' The outcome of one send. A new one is a failure with an empty answer, which Send records when
''' SendMessage throws.
''' </summary>
Public Class SendResult
    Public Success As Boolean = False
    Public res As String = ""
End Class

''' <summary>
''' Sends one message through the SMS gateway's REST API at the appSettings value GatewayAddress.
''' </summary>
Public Class ClsSendMessages

    ''' <summary>
    ''' Posts the message to GatewayAddress/v1/messages. An answer holding statusCode 201 is a
    ''' success; a refusal (4xx) is a failure. Either way res holds the gateway's answer. A failure
    ''' to reach the gateway throws.
    ''' </summary>
    Public Function SendMessage(ByVal BearerToken As String, ByVal MsgText As String, ByVal MobileNo As String, ByVal SenderName As String) As SendResult
        Dim json As New System.Web.Script.Serialization.JavaScriptSerializer
        Dim client As New System.Net.WebClient
        Dim result As New SendResult
        client.Encoding = System.Text.Encoding.UTF8
        client.Headers("Authorization") = "Bearer " & BearerToken
        client.Headers("Content-Type") = "application/json"
        Try
            result.res = client.UploadString(System.Configuration.ConfigurationManager.AppSettings("GatewayAddress") & "/v1/messages", json.Serialize(New With {.recipients = {MobileNo}, .body = MsgText, .sender = SenderName}))
            result.Success = json.Deserialize(Of Dictionary(Of String, Object))(result.res)("statusCode") = 201
        Catch ex As System.Net.WebException When ex.Response IsNot Nothing
            Using reader As New System.IO.StreamReader(ex.Response.GetResponseStream)
                result.res = reader.ReadToEnd
            End Using
        End Try
        Return result
    End Function
End Class
