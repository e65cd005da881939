#Region "Imports"

Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Server
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Web
Imports System.ServiceProcess
Imports System.ComponentModel
Imports System.Configuration
Imports System.Configuration.Install
#End Region

Public Class CimeraServerService
    Inherits System.ServiceProcess.ServiceBase


#Region "Variables"

    Private mzUpdateServerHost As ServiceHost
    Private mzUpdateServer As UpdateServer
    Private mzFileUploadServerHost As ServiceHost

#End Region

#Region "Constructor"
    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ' UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    <MTAThread()>
    Public Shared Sub Main()
        Dim ServicesToRun() As ServiceBase

        ' As with VB.NET Services, you can put multiple services in
        ' a project and run them in a single application.
        ' this application has only one service.
        ServicesToRun = New ServiceBase() {New CimeraServerService()}

        ServiceBase.Run(ServicesToRun)
    End Sub

#End Region

#Region "Component Designer generated code"

    ' Required by the Component Designer 
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer 
    ' It can be modified using the Component Designer.  Do not modify it 
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        ' CimeraServerService
        '
        Me.ServiceName = "Cimera Server"

    End Sub
#End Region

#Region "Starting / Stopping"
    ''' <summary>
    ''' Starts the Cimera Server
    ''' </summary>
    ''' <param name="args">nothing</param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnStart(ByVal args() As String)

        Try

            Dim zbUseWindowsAuthentication As Boolean = If(ConfigurationManager.AppSettings("UseWindowsAuthentication"), "").ToUpper <> "FALSE"

            'Start the update server:
            mzUpdateServer = New UpdateServer(False, zbUseWindowsAuthentication)
            Dim rzStartupErr As New ErrorInfo
            Dim lnStartupRC As Int32 = mzUpdateServer.Start(rzStartupErr)
            If lnStartupRC > 0 Then LogMessages(rzStartupErr)
            If lnStartupRC > 4 Then
                'Error already logged, force end the process
                Process.GetCurrentProcess.Kill()
            End If

            'Create an instance of ServiceHost in which the update server would run.
            mzUpdateServerHost = New ServiceHost(mzUpdateServer)

            Dim rzUpdateServerBaseAddress As New Uri("net.tcp://localhost:" & ConfigurationManager.AppSettings("TCPPort") & "/CimeraServer")
            Dim rzUpdateServerBinding As New NetTcpBinding
            If Not zbUseWindowsAuthentication Then rzUpdateServerBinding.Security.Mode = SecurityMode.None 'This is insecure

            rzUpdateServerBinding.MaxReceivedMessageSize = Integer.MaxValue
            rzUpdateServerBinding.MaxBufferSize = CInt(rzUpdateServerBinding.MaxReceivedMessageSize)
            rzUpdateServerBinding.MaxBufferPoolSize = rzUpdateServerBinding.MaxReceivedMessageSize
            rzUpdateServerBinding.ReaderQuotas.MaxArrayLength = Integer.MaxValue
            rzUpdateServerBinding.ReaderQuotas.MaxStringContentLength = Integer.MaxValue
            rzUpdateServerBinding.ReaderQuotas.MaxBytesPerRead = Integer.MaxValue
            rzUpdateServerBinding.ReaderQuotas.MaxDepth = Integer.MaxValue

            'Add a service endpoint to the host.
            Dim rzUpdateServerInterface As Type = GetType(IUpdateServer)
            mzUpdateServerHost.AddServiceEndpoint(rzUpdateServerInterface, rzUpdateServerBinding, rzUpdateServerBaseAddress)
            'Create the host on the HTTP port (if it is configured)
            If ConfigurationManager.AppSettings("HTTPPort") <> "" AndAlso ConfigurationManager.AppSettings("HTTPPort").Trim <> "0" Then
                Dim lzProtocol As String = "http"
                Dim lbUseHttps As Boolean = If(ConfigurationManager.AppSettings("UseHTTPS"), "").ToUpper = "TRUE"
                If lbUseHttps Then
                    lzProtocol = "https"
                End If
                Dim rzUpdateServerBaseAddressHTTP As New Uri(lzProtocol & "://localhost:" & ConfigurationManager.AppSettings("HTTPPort") & "/CimeraServer")
                Dim rzUpdateServerBindingHTTP As New WebHttpBinding
                If zbUseWindowsAuthentication Then
                    If lbUseHttps Then
                        rzUpdateServerBindingHTTP.Security.Mode = WebHttpSecurityMode.Transport
                    Else
                        rzUpdateServerBindingHTTP.Security.Mode = WebHttpSecurityMode.TransportCredentialOnly
                    End If
                    rzUpdateServerBindingHTTP.Security.Transport.ClientCredentialType = HttpClientCredentialType.Ntlm
                Else
                    If lbUseHttps Then
                        rzUpdateServerBindingHTTP.Security.Mode = WebHttpSecurityMode.Transport
                    Else
                        rzUpdateServerBindingHTTP.Security.Mode = WebHttpSecurityMode.None
                    End If
                End If
                Dim rzEndPoint As ServiceEndpoint = mzUpdateServerHost.AddServiceEndpoint(rzUpdateServerInterface, rzUpdateServerBindingHTTP, rzUpdateServerBaseAddressHTTP)
                rzEndPoint.Behaviors.Add(New WebHttpBehavior)
            End If

            'Give ability to throttle:
            mzUpdateServerHost.Description.Behaviors.Add(ServerThrottling.GetServiceThrottlingBehaviour("CimeraServer"))

            'Open host server
            mzUpdateServerHost.Open()

            'Create an instance of ServiceHost in which the file upload server would run.
            mzFileUploadServerHost = New ServiceHost(GetType(FileUploadServer))

            'Host for file stream uploads.
            Dim rzFileUploadServerBaseAddress As New Uri("net.tcp://localhost:" & If(ConfigurationManager.AppSettings("StreamTCPPort"), ConfigurationManager.AppSettings("TCPPort")) & "/CimeraServerStream")
            Dim rzFileUploadServerBinding As New NetTcpBinding
            If Not zbUseWindowsAuthentication Then rzFileUploadServerBinding.Security.Mode = SecurityMode.None 'This is insecure
            rzFileUploadServerBinding.ReceiveTimeout = TimeSpan.FromMinutes(5) ' 1 minute - default
            rzFileUploadServerBinding.SendTimeout = TimeSpan.FromMinutes(5) '1 minute - default
            rzFileUploadServerBinding.TransferMode = TransferMode.StreamedRequest
            rzFileUploadServerBinding.MaxReceivedMessageSize = Integer.MaxValue
            'Add a service endpoint to the host.
            Dim rzFileUploadServerInterface As Type = GetType(IUploadFiles)
            mzFileUploadServerHost.AddServiceEndpoint(rzFileUploadServerInterface, rzFileUploadServerBinding, rzFileUploadServerBaseAddress)

            'Give ability to throttle:
            mzFileUploadServerHost.Description.Behaviors.Add(ServerThrottling.GetServiceThrottlingBehaviour("CimeraServerStream"))

            'Open host files server
            mzFileUploadServerHost.Open()

        Catch ex As Exception
            Dim rzErr As CimeraError = CimeraServerError.CIS001(ex)
            LogMessage(rzErr)
            'Error already logged, force end the process
            Process.GetCurrentProcess.Kill()

        End Try

    End Sub

    ''' <summary>
    ''' Stops the service
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub OnStop()

        Try
            'Stop Dispatcher
            Dim rzShutdownErr As New ErrorInfo
            Dim lnShutdownRC As Int32 = mzUpdateServer.Stop(rzShutdownErr)
            If lnShutdownRC > 0 Then LogMessages(rzShutdownErr)

            'Close this service host to shutdown the service.
            mzUpdateServerHost.Close()
            mzUpdateServerHost = Nothing
            'Close this service host to shutdown the service.
            mzFileUploadServerHost.Close()
            mzFileUploadServerHost = Nothing

            'Stop update server
            mzUpdateServer = Nothing

        Catch ex As Exception
            Dim rzErr As CimeraError = CimeraServerError.CIS001(ex)
            LogMessage(rzErr)
            'Error already logged, force end the process
            Process.GetCurrentProcess.Kill()
        End Try

    End Sub

    ''' <summary>
    ''' Shuts down the service
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub OnShutdown()
        Me.OnStop()
    End Sub

#End Region

#Region "Error Handling"

    ''' <summary>
    ''' Log a collection of cimera errors
    ''' </summary>
    ''' <param name="rzErr"></param>
    ''' <remarks></remarks>
    Private Sub LogMessages(ByRef rzErr As ErrorInfo)
        For Each rzError As CimeraError In rzErr.Errors
            LogMessage(rzError)
        Next
    End Sub

    ''' <summary>
    ''' Log a cimera error
    ''' </summary>
    ''' <param name="rzError"></param>
    ''' <remarks></remarks>
    Private Sub LogMessage(ByRef rzError As CimeraError)
        Dim rzEventType As EventLogEntryType
        Select Case rzError.RC

            Case Is < 4
                rzEventType = EventLogEntryType.Information
            Case Is > 7
                rzEventType = EventLogEntryType.Error
            Case Else
                rzEventType = EventLogEntryType.Warning

        End Select
        EventLog.WriteEntry(rzError.ToString() & vbCrLf & rzError.Diagnostics, rzEventType)
    End Sub

#End Region


End Class

''' <summary>
''' The service installer class - used to modify the installation of the service
''' </summary>
''' <remarks></remarks>
<RunInstallerAttribute(True)>
Public Class ServerInstaller
    Inherits System.Configuration.Install.Installer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents ServiceProcessInstaller1 As ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As ServiceProcess.ServiceInstaller

    Public Sub New()
        MyBase.New()
        'This class is part of the service installation so we can change 
        'the settings such as the user and description once the service 
        'has been installed.
        'The component is initialized in the Initialize component method.
        InitializeComponent()

    End Sub

    'Installer overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'ServiceInstaller1
        '
        Me.ServiceInstaller1.ServiceName = "Cimera Server"
        '
        'ServerInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub

    Private Sub ServiceProcessInstaller1_AfterInstall(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles ServiceProcessInstaller1.AfterInstall

    End Sub
End Class
