' Runs as a Windows service that, once a second, pulls unsent messages from a SQL Server database
' and hands each to ClsSendMessages.SendMessage, then records the outcome through the
' UpdatePending stored procedure. OnStart first loads the server, database, login, bearer token
' and sender name from Startup.ini, decrypting each with Simple3Des, and only then starts the
' timer. Each timer tick starts up to three BackgroundWorkers: normal priority (Send), high
' priority (SendHighPr) and, in the early-morning hours, archiving (MoveToArchive). The IsBusy
' checks keep each worker to one pass at a time, though the three can overlap; each opens its own
' SqlConnection and shares only the settings fields and the log file.
Imports System
Imports System.IO
Imports System.ServiceProcess
Imports System.Threading
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports System.Timers
Imports System.Globalization


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class SendSMS
    Inherits System.ServiceProcess.ServiceBase

    Dim NumberError As Integer = 0
    Dim Lang As String = ""

    ''' <summary>
    ''' Settings filled by GenerateConnectionString and read by every worker to build its connection
    ''' string and call the sending API; a value that fails decryption stays empty.
    ''' </summary>
    Public UserName As String = String.Empty
    Public ServerName As String = String.Empty
    Public ServerPassword As String = String.Empty
    Public DatabaseName As String = String.Empty
    Public BearerToken As String = String.Empty
    Public SenderName As String = String.Empty
    Dim ApplicationType As Integer = 7

    Dim version As String = "2010.7.6.1"
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on thread-pool threads, so t1_tick does not run on the
    ''' thread that called OnStart.
    ''' </summary>
    Private t1 As New System.Timers.Timer
    Public PassToEncrypt As String = "YOUR_ENCRYPTION_PASSWORD"
    ''' <summary>
    ''' Reset to 0 by t1_tick on each tick inside the archive window.
    ''' </summary>
    Public MoveCount As Long = 0
    Structure PV
        Dim username As String
        Dim password As String
        Dim HasData As Boolean
        Dim FromTime As DateTime
        Dim ToTime As DateTime
        Dim SenderName As String
        Dim SenderNameVoice As String
    End Structure
    Public objPVS As PV

    ''' <summary>
    ''' The designer setup creates the three BackgroundWorkers here, before OnStart can start the
    ''' timer that uses them.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Lets Main run the service without the service control manager; OnStart never reads its
    ''' argument, so Nothing is enough.
    ''' </summary>
    Public Sub OnDebug()
        OnStart(Nothing)
    End Sub

    ''' <summary>
    ''' Fixes the en-US culture on the thread running OnStart, so formatting on that thread does not
    ''' depend on the machine's regional settings.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim ci As New CultureInfo("en-US")
        Thread.CurrentThread.CurrentUICulture = ci
        ' or set just culture info independent of Thread.CurrentThread.CurrentUICulture
        Thread.CurrentThread.CurrentCulture = ci

        ' Must finish before the timer starts, because the workers build their connection strings
        ' from the fields it sets.
        GenerateConnectionString()


        ' With a 1000 ms interval and AutoReset left at its default of True, Elapsed fires about
        ' every second until OnStop disables the timer.
        t1.Enabled = True
        t1.Interval = 1000
        AddHandler t1.Elapsed, AddressOf Me.t1_tick


    End Sub

    ''' <summary>
    ''' Only stops new ticks; a BackgroundWorker already inside Send, SendHighPr or MoveToArchive
    ''' runs to the end of its pass.
    ''' </summary>
    Protected Overrides Sub OnStop()
        t1.Enabled = False
    End Sub


    ''' <summary>
    ''' Reads section "info" of Startup.ini in the executable's folder; each key holds an encrypted
    ''' value that DecodeString turns back into plain text.
    ''' </summary>
    Public Sub GenerateConnectionString()

        Dim sFileName As String
        sFileName = Application.StartupPath
        ' Application.StartupPath can come without a trailing backslash, so one is added before
        ' the file name is appended.
        If Right(sFileName, 1) <> "\" Then sFileName = sFileName & "\"

        Dim objini As New IniFile(sFileName & "Startup.ini")

        ServerName = DecodeString(objini.ReadValue("info", "1"), PassToEncrypt)
        DatabaseName = DecodeString(objini.ReadValue("info", "2"), PassToEncrypt)
        UserName = DecodeString(objini.ReadValue("info", "3"), PassToEncrypt)
        ServerPassword = DecodeString(objini.ReadValue("info", "4"), PassToEncrypt)
        BearerToken = DecodeString(objini.ReadValue("info", "6"), PassToEncrypt)
        SenderName = DecodeString(objini.ReadValue("info", "7"), PassToEncrypt)

    End Sub

    ''' <summary>
    ''' Builds a fresh Simple3Des keyed from Pass on every call. Only CryptographicException is
    ''' logged and turned into an empty string; other exceptions, such as from text that is not
    ''' valid Base64, reach the caller.
    ''' </summary>
    Public Function DecodeString(ByVal TextToDecode As String, ByVal Pass As String) As String
        Dim otd As New Simple3Des(Pass)
        Try
            Return otd.DecryptData(TextToDecode)
        Catch ex As Security.Cryptography.CryptographicException
            ErrorLog(ex.ToString, "", "", "DecodeString", "PublicVar")
            Return ""
        End Try

    End Function


    Sub Send()
        Dim connection As New SqlConnection
        Dim command As New SqlCommand
        Try
            ErrorLog("1", "", "", "", "")
            ' The pass is skipped only when all four connection settings are blank; if just some
            ' are blank it goes on to build and open the connection, and any failure lands in the
            ' outer Catch.
            If UserName.Trim = "" And ServerPassword.Trim = "" And DatabaseName.Trim = "" And ServerName.Trim = "" Then Exit Sub

            connection.ConnectionString = "Server=" & ServerName & ";Database=" & DatabaseName & ";User Id=" & UserName & ";Password=" & ServerPassword & ";"

            connection.Open()
            ErrorLog("2", "", "", "", "")
            command.Connection = connection
            command.CommandType = CommandType.StoredProcedure
            command.CommandText = "GetNotSentMessages"
            command.Parameters.AddWithValue("@MsgPriority", "0")

            Dim oda As New SqlDataAdapter
            oda.SelectCommand = command
            Dim dt As New DataTable
            oda.Fill(dt)

            ErrorLog("3 = dt-count=" & dt.Rows.Count.ToString, "", "", "", "")

            ' Leaving here still runs Finally, which closes the connection.
            If dt.Rows.Count = 0 Then Exit Sub

            For i As Integer = 0 To dt.Rows.Count - 1
                ErrorLog("4", "", "", "", "")
                Dim cls As New ClsSendMessages
                Dim res As New SendResult
                Try
                    ' A failed send is logged and the loop continues; res then keeps the
                    ' SendResult created just above, and its Success value decides which branch
                    ' records the row.
                    res = cls.SendMessage(BearerToken, dt.Rows(i).Item("MSGText").ToString, dt.Rows(i).Item("MobileNo").ToString, SenderName)
                Catch ex As Exception
                    ErrorLog(ex.ToString, "", "", "Send", "Windows Service")
                End Try


                Dim command1 As New SqlCommand
                ' Both branches call UpdatePending with the same parameters; only @MsgState
                ' differs, 0 when the send did not succeed and 1 when it did, with the reply text
                ' in @Reason.
                If Not res.Success Then
                    command1.Connection = connection
                    command1.CommandType = CommandType.StoredProcedure
                    command1.CommandText = "UpdatePending"
                    command1.Parameters.AddWithValue("@Reason", res.res)
                    command1.Parameters.AddWithValue("@MsgState", 0)
                    command1.Parameters.AddWithValue("@SentDate", Date.Now)
                    ' A 12-digit yyyyMMddHHmm string built from zero-padded parts; for example
                    ' hour 9 and minute 5 contribute "0905" to its end.
                    command1.Parameters.AddWithValue("@IntSentDate", Date.Now.Year.ToString("0000") + Date.Now.Month.ToString("00") + Date.Now.Day.ToString("00") + Date.Now.Hour.ToString("00") + Date.Now.Minute.ToString("00"))

                    command1.Parameters.AddWithValue("@Id", dt.Rows(i).Item("Id"))
                    ' An exception here is not caught inside the loop, so it ends the whole pass
                    ' at the outer Catch and the remaining rows wait for a later tick.
                    command1.ExecuteNonQuery()
                Else
                    command1.Connection = connection
                    command1.CommandType = CommandType.StoredProcedure
                    command1.CommandText = "UpdatePending"
                    command1.Parameters.AddWithValue("@Reason", res.res)
                    command1.Parameters.AddWithValue("@MsgState", 1)
                    command1.Parameters.AddWithValue("@SentDate", Date.Now)
                    command1.Parameters.AddWithValue("@IntSentDate", Date.Now.Year.ToString("0000") + Date.Now.Month.ToString("00") + Date.Now.Day.ToString("00") + Date.Now.Hour.ToString("00") + Date.Now.Minute.ToString("00"))

                    command1.Parameters.AddWithValue("@Id", dt.Rows(i).Item("Id"))
                    command1.ExecuteNonQuery()
                End If

                cls = Nothing
                res = Nothing
                command1 = Nothing
            Next

        Catch ex As Exception
            ' Err.Erl is 0 because the method has no numbered lines; Err.Description and
            ' Err.Number reflect the caught exception.
            ErrorLog(Err.Description, Err.Number, Err.Erl, "Send", "Windows Service")
        Finally
            ' Runs on every exit path; closing a connection that never opened does nothing, so it
            ' is harmless after an early Exit Sub.
            connection.Close()
            connection = Nothing
        End Try
    End Sub

    Sub SendHighPr()
        Dim connection As New SqlConnection
        Dim command As New SqlCommand
        Try
            If UserName.Trim = "" And ServerPassword.Trim = "" And DatabaseName.Trim = "" And ServerName.Trim = "" Then Exit Sub
            connection.ConnectionString = "Server=" & ServerName & ";Database=" & DatabaseName & ";User Id=" & UserName & ";Password=" & ServerPassword & ";"
            connection.Open()
            command.Connection = connection
            command.CommandType = CommandType.StoredProcedure
            command.CommandText = "GetNotSentMessages"
            command.Parameters.AddWithValue("@MsgPriority", "1")

            Dim oda As New SqlDataAdapter
            oda.SelectCommand = command
            Dim dt As New DataTable
            oda.Fill(dt)

            If dt.Rows.Count = 0 Then Exit Sub

            For i As Integer = 0 To dt.Rows.Count - 1
                Dim cls As New ClsSendMessages
                Dim res As New SendResult
                Try
                    res = cls.SendMessage(BearerToken, dt.Rows(i).Item("MSGText").ToString, dt.Rows(i).Item("MobileNo").ToString, SenderName)
                Catch ex As Exception
                    ErrorLog(ex.ToString, "", "", "Send", "Windows Service")
                End Try

                Dim command1 As New SqlCommand
                If Not res.Success Then
                    command1.Connection = connection
                    command1.CommandType = CommandType.StoredProcedure
                    command1.CommandText = "UpdatePending"
                    command1.Parameters.AddWithValue("@Reason", res.res)
                    command1.Parameters.AddWithValue("@MsgState", 0)
                    command1.Parameters.AddWithValue("@SentDate", Date.Now)
                    command1.Parameters.AddWithValue("@IntSentDate", Date.Now.Year.ToString("0000") + Date.Now.Month.ToString("00") + Date.Now.Day.ToString("00") + Date.Now.Hour.ToString("00") + Date.Now.Minute.ToString("00"))

                    command1.Parameters.AddWithValue("@Id", dt.Rows(i).Item("Id"))
                    command1.ExecuteNonQuery()
                Else
                    command1.Connection = connection
                    command1.CommandType = CommandType.StoredProcedure
                    command1.CommandText = "UpdatePending"
                    command1.Parameters.AddWithValue("@Reason", res.res)
                    command1.Parameters.AddWithValue("@MsgState", 1)
                    command1.Parameters.AddWithValue("@SentDate", Date.Now)
                    command1.Parameters.AddWithValue("@IntSentDate", Date.Now.Year.ToString("0000") + Date.Now.Month.ToString("00") + Date.Now.Day.ToString("00") + Date.Now.Hour.ToString("00") + Date.Now.Minute.ToString("00"))

                    command1.Parameters.AddWithValue("@Id", dt.Rows(i).Item("Id"))
                    command1.ExecuteNonQuery()
                End If

                cls = Nothing
                res = Nothing
                command1 = Nothing
            Next

        Catch ex As Exception
            ErrorLog(Err.Description, Err.Number, Err.Erl, "Send", "Windows Service")
        Finally
            connection.Close()
            connection = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Appends one framed block per call to Log.txt in the application's base directory, for errors
    ''' and for Send's progress markers alike. Any failure while opening or writing is swallowed, so
    ''' logging never throws into the worker that called it.
    ''' </summary>
    Sub ErrorLog(ByVal ErrDesc As String, ByVal ErrNum As String, ByVal ErrLine As String, ByVal ErrModule As String, ByVal ErrForm As String)


        Dim fileWriter As System.IO.TextWriter = Nothing
        Try
            Dim strLog As String = "==================================================================================================="
            strLog &= vbCrLf & "Error Number: " & ErrNum
            strLog &= vbCrLf & "Error Description: " & ErrDesc
            strLog &= vbCrLf & "Error Line: " & ErrLine
            strLog &= vbCrLf & "Error Module: " & ErrModule
            strLog &= vbCrLf & "Error Form: " & ErrForm
            strLog &= vbCrLf & "==================================================================================================="

            ' The True argument opens the file for appending and creates it if it does not exist.
            fileWriter = New System.IO.StreamWriter(AppDomain.CurrentDomain.BaseDirectory & "\Log.txt", True)
            fileWriter.Write(strLog & vbCrLf)


        Catch ex As Exception
        Finally
            If Not fileWriter Is Nothing Then
                fileWriter.Close()
                fileWriter.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Runs about once a second. RunWorkerAsync throws while a worker is still busy, so each start
    ''' is guarded by IsBusy; a slow pass simply makes later ticks skip that worker.
    ''' </summary>
    Private Sub t1_tick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If Not BackgroundWorker1.IsBusy Then
                BackgroundWorker1.RunWorkerAsync()
            End If
            If Not BGWHighPr.IsBusy Then
                BGWHighPr.RunWorkerAsync()
            End If
            '==========================================================
            ' Now We start move Messages to Archive
            '==========================================================
            If Date.Now.Hour > 0 And Date.Now.Hour < 5 Then
                ' Reached only when the hour is 1 through 4: at 00:30 the hour is 0 and at 05:00
                ' it is 5, so neither starts archiving. Within the window, each tick after the
                ' previous archive pass has finished starts another one.
                If Not BGWMoveToArchive.IsBusy Then
                    BGWMoveToArchive.RunWorkerAsync()
                End If
                MoveCount = 0
            End If              ' If Date.Now.Hour 
        Catch ex As Exception
            ErrorLog(Err.Description, Err.Number, Err.Erl, "t1_tick", "Windows Service")
        End Try
    End Sub

    ''' <summary>
    ''' Send already catches its own errors, so this Catch only sees what escapes it.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Try
            Call Send()
        Catch ex As Exception
            ErrorLog(Err.Description, Err.Number, Err.Erl, "BackgroundWorker1_DoWork", "Windows Service")
        End Try
    End Sub

    Private Sub BGWHighPr_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BGWHighPr.DoWork
        Try
            Call SendHighPr()
        Catch ex As Exception
            ErrorLog(Err.Description, Err.Number, Err.Erl, "BGWHighPr_DoWork", "Windows Service")
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern for archiving; MoveToArchive logs its own failures under the module name
    ''' "Send".
    ''' </summary>
    Private Sub BGWMoveToArchive_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BGWMoveToArchive.DoWork
        Try
            Call MoveToArchive()
        Catch ex As Exception
            ErrorLog(Err.Description, Err.Number, Err.Erl, "BGWMoveToArchive_DoWork", "Windows Service")
        End Try
    End Sub

    ''' <summary>
    ''' Calls the MoveMessagesToArchive stored procedure once with no parameters, so which rows move
    ''' is decided entirely by that procedure. The same all-four-blank check and Finally close apply
    ''' as in Send.
    ''' </summary>
    Sub MoveToArchive()
        Dim connection As New SqlConnection
        Dim command As New SqlCommand
        Try
            If UserName.Trim = "" And ServerPassword.Trim = "" And DatabaseName.Trim = "" And ServerName.Trim = "" Then Exit Sub
            connection.ConnectionString = "Server=" & ServerName & ";Database=" & DatabaseName & ";User Id=" & UserName & ";Password=" & ServerPassword & ";"
            connection.Open()
            command.Connection = connection
            command.CommandType = CommandType.StoredProcedure
            command.CommandText = "MoveMessagesToArchive"
            command.ExecuteNonQuery()
            command = Nothing
        Catch ex As Exception
            ErrorLog(Err.Description, Err.Number, Err.Erl, "Send", "Windows Service")
        Finally
            connection.Close()
            connection = Nothing
        End Try
    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        ' Windows' service control manager starts the service through ServiceBase.Run. A start from
        ' a console, or on Mono elsewhere (no service control manager, and UserInteractive is always
        ' False), calls OnDebug, and Sleep(-1) keeps the process alive because the timer fires on
        ' background threads.
        Dim service As New SendSMS
        If Not Environment.UserInteractive AndAlso Environment.OSVersion.Platform = PlatformID.Win32NT Then
            ServiceBase.Run(service)
            Return
        End If
        service.OnDebug()
        System.Threading.Thread.Sleep(-1)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.BGWHighPr = New System.ComponentModel.BackgroundWorker()
        Me.BGWMoveToArchive = New System.ComponentModel.BackgroundWorker()
        '
        'SendSMS
        '
        Me.ServiceName = "Service1"

    End Sub

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses on the DoWork methods attach when
    ''' InitializeComponent assigns these fields.
    ''' </summary>
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents BGWHighPr As System.ComponentModel.BackgroundWorker
    Friend WithEvents BGWMoveToArchive As System.ComponentModel.BackgroundWorker

End Class
