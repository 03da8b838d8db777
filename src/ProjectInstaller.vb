Imports System.ComponentModel
Imports System.Configuration.Install

''' <summary>
''' RunInstaller(True) makes the install tools pick up this class.
''' </summary>
<System.ComponentModel.RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add initialization code after the call to InitializeComponent

    End Sub

    ''' <summary>
    ''' Starts the service right after installation, so it does not wait for the next automatic,
    ''' delayed start.
    ''' </summary>
    Protected Overrides Sub OnAfterInstall(savedState As IDictionary)
        MyBase.OnAfterInstall(savedState)

        ' The name must match the ServiceName registered by the TaqnyatSendSMS installer, or the
        ' controller cannot find the service.
        Using sc As New ServiceProcess.ServiceController(TaqnyatSendSMS.ServiceName)
            sc.Start()
        End Using
    End Sub

    'Installer overrides dispose to clean up the component list.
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

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller()
        Me.TaqnyatSendSMS = New System.ServiceProcess.ServiceInstaller()
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalService
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'TaqnyatSendSMS
        '
        Me.TaqnyatSendSMS.DelayedAutoStart = True
        Me.TaqnyatSendSMS.Description = "Taqnyat Send SMS"
        Me.TaqnyatSendSMS.DisplayName = "Taqnyat Send SMS"
        Me.TaqnyatSendSMS.ServiceName = "TaqnyatSendSMS"
        Me.TaqnyatSendSMS.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.TaqnyatSendSMS})

    End Sub

    Friend WithEvents ServiceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents TaqnyatSendSMS As System.ServiceProcess.ServiceInstaller
End Class
