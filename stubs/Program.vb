' Starts the stand-ins for the outside servers that the service talks to, on this machine only:
' the SMS gateway, and with two more arguments the SQL Server stand-in.
Module Program
    Sub Main(ByVal args() As String)
        If args.Length < 2 Then
            Console.WriteLine("usage: Stubs.exe GATEWAY_PORT BEARER_TOKEN [SQL_PORT MESSAGES_FILE]")
            Return
        End If
        Dim gateway As New GatewayStub(CInt(args(0)), args(1))
        Console.WriteLine("Gateway stand-in on http://127.0.0.1:" & args(0))
        If args.Length >= 4 Then
            Dim sql As New SqlServerStub(CInt(args(2)), args(3))
            Console.WriteLine("SQL Server stand-in on 127.0.0.1," & sql.Port & " with " & sql.Messages.Count & " messages")
        End If
        Threading.Thread.Sleep(-1)
    End Sub
End Module
