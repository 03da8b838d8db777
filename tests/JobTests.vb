''' <summary>
''' The service's jobs through its own code, against the gateway and SQL Server stand-ins. The
''' gateway address in App.config points at the gateway stand-in started here.
''' </summary>
Public Class JobTests
    Const Token As String = "test-token"
    ''' <summary>
    ''' Started once, when the class is first used, on the fixed port 18090, so the GatewayAddress
    ''' in App.config must name that port; every test shares this one gateway and its token.
    ''' </summary>
    Shared ReadOnly Gateway As New Stubs.GatewayStub(18090, Token)

    ''' <summary>
    ''' Each line is "priority,mobile number,text" and becomes a row with Id 1, 2, … in line order;
    ''' port 0 lets the system pick a free port, which the stub reports in Port.
    ''' </summary>
    Private Shared Function Database(ByVal ParamArray lines() As String) As Stubs.SqlServerStub
        Dim file As String = IO.Path.GetTempFileName()
        IO.File.WriteAllLines(file, lines)
        Return New Stubs.SqlServerStub(0, file)
    End Function

    Private Shared Function Service(ByVal sql As Stubs.SqlServerStub) As SendSMS
        Return New SendSMS With {.ServerName = "127.0.0.1," & sql.Port, .DatabaseName = "SMS", .UserName = "sa", .ServerPassword = "secret", .BearerToken = Token, .SenderName = "Tests"}
    End Function

    <Fact>
    Public Sub Start_SendsThePendingMessagesOfBothPrioritiesWithTheSettingsOfStartupIni()
        ' Row Id 1 has priority 0 and row Id 2 has priority 1, so the run must cover both
        ' priorities before every row has a MsgState.
        Dim sql As Stubs.SqlServerStub = Database("0,966500000001,Normal", "1,966500000002,Urgent")
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(folder)
        ' The service runs from a fresh folder of its own, so the Startup.ini written below is the
        ' only one it can find, and its Log.txt can be read back from that folder afterwards.
        IO.File.Copy(GetType(SendSMS).Assembly.Location, folder & "/TaqnyatServiceSendSMS.exe")
        IO.File.Copy(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile, folder & "/TaqnyatServiceSendSMS.exe.config")
        ' Uses the service's own key, so every value except field 4 decrypts to what was written
        ' here.
        Dim des As New Simple3Des(New SendSMS().PassToEncrypt)
        ' The password is encrypted under another key, so it becomes "" (the stand-in takes any login).
        IO.File.WriteAllLines(folder & "/Startup.ini", {"[info]", "1=" & des.EncryptData("127.0.0.1," & sql.Port), "2=" & des.EncryptData("SMS"), "3=" & des.EncryptData("sa"),
            "4=" & New Simple3Des("another key").EncryptData("secret"), "6=" & des.EncryptData(Token), "7=" & des.EncryptData("Tests")})
        Dim start As New ProcessStartInfo("mono", """" & folder & "/TaqnyatServiceSendSMS.exe""") With {.UseShellExecute = False}
        ' MONO_IOMAP=all makes Mono ignore letter case and backslashes in paths.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim program As Process = Process.Start(start)
        Dim rows As List(Of Stubs.SqlServerStub.Message)
        Try
            ' Polls every 200 ms, for at most 60 s, until each row in the table or the archive has
            ' a MsgState; the copy is taken under the lock that the stub's Rpc holds, so neither
            ' list changes while it is read.
            Dim deadline As Date = Date.Now.AddSeconds(60)
            Do
                Threading.Thread.Sleep(200)
                SyncLock sql.Messages
                    rows = sql.Messages.Concat(sql.Archive).ToList()
                End SyncLock
            Loop While rows.Any(Function(m) Not m.MsgState.HasValue) And Date.Now < deadline
        Finally
            ' Kill runs even if polling throws, so the service process never outlives the test.
            program.Kill()
        End Try
        ' If the deadline passed first, a row still without a state fails here; state 1 with the
        ' gateway's answer in Reason marks a sent message.
        For Each row As Stubs.SqlServerStub.Message In rows
            Assert.Equal(Of Integer?)(1, row.MsgState)
            Assert.Contains("""messageId"":", row.Reason)
            Assert.Matches("^[0-9]{12}$", row.IntSentDate)
        Next
        Assert.Contains("CryptographicException", IO.File.ReadAllText(folder & "/Log.txt"))
    End Sub

    <Fact>
    Public Sub SendMessage_TakenMessageIsASuccessWithTheGatewayAnswer()
        ' The stub answers an accepted message with statusCode 201, which is what makes Success
        ' true.
        Dim result As SendResult = New ClsSendMessages().SendMessage(Token, "Hello", "966500000001", "Tests")
        Assert.True(result.Success)
        Assert.Contains("""messageId"":", result.res)
    End Sub

    <Fact>
    Public Sub SendMessage_RefusalsAreFailuresWithTheGatewayAnswer()
        ' The stub answers 401, WebClient throws a WebException carrying that answer, and the
        ' catch stores its body while Success stays False.
        Dim wrongToken As SendResult = New ClsSendMessages().SendMessage("wrong-token", "Hello", "966500000001", "Tests")
        Assert.False(wrongToken.Success)
        Assert.Contains("""statusCode"":401", wrongToken.res)
        ' "05-BAD" has characters other than digits, so the stub refuses it with 400.
        Dim badRecipient As SendResult = New ClsSendMessages().SendMessage(Token, "Hello", "05-BAD", "Tests")
        Assert.False(badRecipient.Success)
        Assert.Contains("""statusCode"":400", badRecipient.res)
    End Sub

    <Fact>
    Public Sub Send_RecordsARefusalAndLeavesHighPriorityRowsToSendHighPr()
        Dim sql As Stubs.SqlServerStub = Database("0,05-BAD,Refused", "1,966500000002,Urgent")
        ' The refused priority 0 row gets state 0 and the gateway's refusal as its Reason, while
        ' the priority 1 row keeps no state.
        Service(sql).Send()
        Assert.Equal(Of Integer?)(0, sql.Messages(0).MsgState)
        Assert.Contains("not a mobile number", sql.Messages(0).Reason)
        Assert.Null(sql.Messages(1).MsgState)
    End Sub

    <Fact>
    Public Sub MoveToArchive_MovesTheTriedRowsAndKeepsThePendingOnes()
        Dim sql As Stubs.SqlServerStub = Database("0,966500000001,Sent", "0,05-BAD,Refused", "0,966500000003,Pending")
        ' States are set on the stub's rows directly: rows 1 and 2 count as tried because MsgState
        ' has a value, and row 3 stays pending.
        sql.Messages(0).MsgState = 1
        sql.Messages(1).MsgState = 0
        Service(sql).MoveToArchive()
        Assert.Equal({1, 2}, sql.Archive.Select(Function(m) m.Id))
        Assert.Equal({3}, sql.Messages.Select(Function(m) m.Id))
    End Sub

    <Fact>
    Public Sub Send_WithNoStartupIniConnectsToNothing()
        ' Only the text appended after the current length is checked, so entries from earlier runs
        ' in the same Log.txt do not count.
        Dim log As String = AppDomain.CurrentDomain.BaseDirectory & "\Log.txt"
        Dim before As Integer = If(IO.File.Exists(log), IO.File.ReadAllText(log).Length, 0)
        Dim service As New SendSMS
        service.GenerateConnectionString()
        ' The test expects no Startup.ini next to the test assembly, so the service is expected to
        ' log and stop before any connection.
        service.Send()
        Dim written As String = IO.File.ReadAllText(log).Substring(before)
        ' The trailing vbCrLf keeps a description such as "10" or "12" from matching "1".
        Assert.Contains("Error Description: 1" & vbCrLf, written)
        Assert.DoesNotContain("Error Description: 2" & vbCrLf, written)
        Assert.DoesNotContain("Error Module: Send" & vbCrLf, written)
    End Sub
End Class
