Imports ZalvaRen.Cimera.Common
Imports System.ServiceModel
Imports System.ServiceProcess
Imports System.ComponentModel
Imports System.Configuration
Imports System.Configuration.Install
Imports ZalvaRen.Cimera.Server

Public Class CimeraQueryServerService
    Inherits System.ServiceProcess.ServiceBase

    Private mzQueryServerHost As ServiceHost
    Private mzFileDownloadServerHost As ServiceHost

    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()

        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' Load the service.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New CimeraQueryServerService}
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub

    'Required by the UserService Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The UserService Designer modifies this method.
    ' Do not edit the contents of this method with the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'CimeraQueryServerService
        '
        Me.ServiceName = "Cimera Query Server"

    End Sub

    ' Starts the service.
    Protected Overrides Sub OnStart(ByVal args() As String)

        Try
            Dim lzUseWindowsAuthentication As String = "" & ConfigurationManager.AppSettings("UseWindowsAuthentication")
            Dim lzUseWindowsAuthenticationBoolean As Boolean = lzUseWindowsAuthentication.ToUpper <> "FALSE"

            ' Query Server 
            mzQueryServerHost = New ServiceHost(GetType(QueryServer))

            'Determine Port
            Dim rzNetTcpUri As New Uri("net.tcp://localhost:" & ConfigurationManager.AppSettings("TCPPort") & "/CimeraQueryServer")
            Dim rzNetTcpBinding As New NetTcpBinding()
            If lzUseWindowsAuthenticationBoolean = False Then rzNetTcpBinding.Security.Mode = SecurityMode.None

            rzNetTcpBinding.ReceiveTimeout = TimeSpan.MaxValue

            'Set these to max size in order for Silverlight to access 
            rzNetTcpBinding.MaxReceivedMessageSize = System.Int32.MaxValue
            rzNetTcpBinding.MaxBufferSize = CInt(rzNetTcpBinding.MaxReceivedMessageSize)
            rzNetTcpBinding.MaxBufferPoolSize = rzNetTcpBinding.MaxReceivedMessageSize
            rzNetTcpBinding.ReaderQuotas.MaxArrayLength = System.Int32.MaxValue
            rzNetTcpBinding.ReaderQuotas.MaxStringContentLength = System.Int32.MaxValue
            rzNetTcpBinding.ReaderQuotas.MaxBytesPerRead = System.Int32.MaxValue
            rzNetTcpBinding.ReaderQuotas.MaxDepth = System.Int32.MaxValue

            Dim rzContractType = GetType(IQueryServer)
            mzQueryServerHost.AddServiceEndpoint(rzContractType, rzNetTcpBinding, rzNetTcpUri)

            'If Application is using HTTP/HTTPS
            If ConfigurationManager.AppSettings("HTTPPort") <> "" AndAlso ConfigurationManager.AppSettings("HTTPPort").Trim <> "0" Then

                Dim lzProtocol As String = "http"
                'Enables HTTPS if this server has SSL active
                Dim lzUseSSL As String = "" & ConfigurationManager.AppSettings("UseHTTPS")
                Dim lzUseSSLBoolean As Boolean = lzUseSSL.ToUpper = "TRUE"
                If lzUseSSLBoolean = True Then lzProtocol = "https"

                'Determine Port
                Dim rzHttpUri As New Uri(lzProtocol & "://localhost:" & ConfigurationManager.AppSettings("HTTPPort") & "/CimeraQueryServer")
                Dim rzHttpBinding As New WebHttpBinding()

                'Are we using windows authentication
                If lzUseWindowsAuthenticationBoolean = True Then
                    rzHttpBinding.Security.Mode = WebHttpSecurityMode.TransportCredentialOnly
                    rzHttpBinding.Security.Transport.ClientCredentialType = HttpClientCredentialType.Ntlm
                End If

                'Add Silverlight Client Service
                Dim rzHTTPEdp As System.ServiceModel.Description.ServiceEndpoint = mzQueryServerHost.AddServiceEndpoint(rzContractType, rzHttpBinding, rzHttpUri)
                rzHTTPEdp.Behaviors.Add(New System.ServiceModel.Description.WebHttpBehavior)

            End If

            mzQueryServerHost.Open()


            ' File Download Server 
            mzFileDownloadServerHost = New ServiceHost(GetType(FileDownloadServer))

            'Determine Port
            Dim rzFDNetTcpUri As New Uri("net.tcp://localhost:" & If(ConfigurationManager.AppSettings("StreamTCPPort"), ConfigurationManager.AppSettings("TCPPort")) & "/CimeraQueryServerStream")
            Dim rzFDNetTcpBinding As New NetTcpBinding()
            If lzUseWindowsAuthenticationBoolean = False Then rzFDNetTcpBinding.Security.Mode = SecurityMode.None

            'Set these to max size in order for Silverlight to access 
            rzFDNetTcpBinding.ReceiveTimeout = TimeSpan.FromMinutes(5)
            rzFDNetTcpBinding.SendTimeout = TimeSpan.FromMinutes(5)
            rzFDNetTcpBinding.TransferMode = TransferMode.StreamedResponse
            rzFDNetTcpBinding.MaxReceivedMessageSize = System.Int32.MaxValue '(2GB)

            Dim rzFDContractType = GetType(IDownloadFiles)
            mzFileDownloadServerHost.AddServiceEndpoint(rzFDContractType, rzFDNetTcpBinding, rzFDNetTcpUri)

            mzFileDownloadServerHost.Open()

        Catch ex As Exception

            LogMessage(CimeraServerError.CIS001(ex))
            System.Diagnostics.Process.GetCurrentProcess.Kill()
        End Try

    End Sub
    ' Stops the service.
    Protected Overrides Sub OnStop()

        Try

            mzQueryServerHost.Close()
            mzQueryServerHost = Nothing

            mzFileDownloadServerHost.Close()
            mzFileDownloadServerHost = Nothing

        Catch ex As Exception
            LogMessage(CimeraServerError.CIS001(ex))
            Process.GetCurrentProcess.Kill()

        End Try

    End Sub

    ' Logs errors
    Private Sub LogMessages(ByRef rzErr As ErrorInfo)

        Dim rzError As CimeraError

        For Each rzError In rzErr.Errors
            LogMessage(rzError)
        Next

    End Sub
    ' Logs errors
    Private Sub LogMessage(ByRef rzError As CimeraError)

        Dim rzEventType As EventLogEntryType

        'Log to event log
        Select Case rzError.RC
            Case Is < 4
                rzEventType = EventLogEntryType.Information
            Case Is >= 8
                rzEventType = EventLogEntryType.Error
            Case Else
                rzEventType = EventLogEntryType.Warning
        End Select

        EventLog.WriteEntry(rzError.ToString & vbCrLf & rzError.Diagnostics, rzEventType)

    End Sub

End Class

<System.ComponentModel.RunInstaller(True)> Public Class QueryServerInstaller
    Inherits System.Configuration.Install.Installer

    'Installer overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Installer Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents ServiceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As System.ServiceProcess.ServiceInstaller

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add initialization code after the call to InitializeComponent

    End Sub

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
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
        Me.ServiceInstaller1.ServiceName = "Cimera Query Server"
        '
        'QueryServerInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub

End Class
