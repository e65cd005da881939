Imports ZalvaRen.Cimera
Imports ZalvaRen.Cimera.Common

Public Class CimeraIndexServerService
    Inherits System.ServiceProcess.ServiceBase

    Dim mzIndexingServerHost As ServiceModel.ServiceHost
    Dim mzIndexingServer As Server.IndexingServer
    Dim mzIndexQueryServerHost As ServiceModel.ServiceHost

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.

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

        'More than one NT Service may run within the same process. To add
        'another service to this process, change the following line to
        'create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New CimeraIndexServerService()}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "Cimera Index Server"
    End Sub

    ''' <summary>
    ''' Start the cimera server.
    ''' </summary>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Try

            Dim blnUseAuthentication As Boolean
            blnUseAuthentication = (System.Configuration.ConfigurationManager.AppSettings.Item("UseWindowsAuthentication") & "").ToUpper <> "FALSE"

            mzIndexingServer = New Server.IndexingServer(blnUseAuthentication)
            Dim rzErr As New ErrorInfo
            Dim lnRC As Int32 = mzIndexingServer.Start(rzErr)
            If lnRC > 0 Then
                LogMessages(rzErr)
            End If
            If lnRC > 4 Then
                System.Diagnostics.Process.GetCurrentProcess.Kill()
            End If

            mzIndexingServerHost = New ServiceModel.ServiceHost(mzIndexingServer)
            Dim address = New Uri("net.tcp://localhost:" & System.Configuration.ConfigurationManager.AppSettings.Item("TCPPort") & "/CimeraIndexingServer")
            Dim binding = New ServiceModel.NetTcpBinding()

            If Not blnUseAuthentication Then
                binding.Security.Mode = ServiceModel.SecurityMode.None
            End If
            binding.ReceiveTimeout = TimeSpan.MaxValue
            binding.MaxReceivedMessageSize = Int32.MaxValue
            binding.MaxBufferSize = CInt(binding.MaxReceivedMessageSize)
            binding.MaxBufferPoolSize = binding.MaxReceivedMessageSize
            binding.ReaderQuotas.MaxArrayLength = Int32.MaxValue
            binding.ReaderQuotas.MaxStringContentLength = Int32.MaxValue
            binding.ReaderQuotas.MaxBytesPerRead = Int32.MaxValue
            binding.ReaderQuotas.MaxDepth = Int32.MaxValue

            Dim contract As Type = GetType(Server.IIndexingServer)
            mzIndexingServerHost.AddServiceEndpoint(contract, binding, address)
            mzIndexingServerHost.Description.Behaviors.Add(Server.ServerThrottling.GetServiceThrottlingBehaviour("CimeraIndexingServer"))
            mzIndexingServerHost.Open()

            'Now host the query server
            mzIndexQueryServerHost = New ServiceModel.ServiceHost(GetType(Server.IndexQueryServer))
            address = New Uri("net.tcp://localhost:" & If(System.Configuration.ConfigurationManager.AppSettings.Item("QueryTCPPort"), System.Configuration.ConfigurationManager.AppSettings.Item("TCPPort")) & "/CimeraIndexQueryServer")
            binding = New ServiceModel.NetTcpBinding()
            binding.ReceiveTimeout = TimeSpan.MaxValue
            If Not blnUseAuthentication Then
                binding.Security.Mode = ServiceModel.SecurityMode.None
            End If
            binding.MaxReceivedMessageSize = Int32.MaxValue
            binding.MaxBufferSize = CInt(binding.MaxReceivedMessageSize)
            binding.MaxBufferPoolSize = binding.MaxReceivedMessageSize
            binding.ReaderQuotas.MaxArrayLength = Int32.MaxValue
            binding.ReaderQuotas.MaxStringContentLength = Int32.MaxValue
            binding.ReaderQuotas.MaxBytesPerRead = Int32.MaxValue
            binding.ReaderQuotas.MaxDepth = Int32.MaxValue

            contract = GetType(Server.IIndexQueryServer)

            mzIndexQueryServerHost.Description.Behaviors.Add(Server.ServerThrottling.GetServiceThrottlingBehaviour("CimeraIndexQueryServer"))
            mzIndexQueryServerHost.AddServiceEndpoint(contract, binding, address)

            If Not System.Configuration.ConfigurationManager.AppSettings.Item("HTTPPort") = "" Then
                If Not System.Configuration.ConfigurationManager.AppSettings.Item("HTTPPort").Trim() = "0" Then

                    Dim protocol As String = "http"
                    Dim blnUseHTTPS As Boolean
                    blnUseHTTPS = (System.Configuration.ConfigurationManager.AppSettings.Item("UseHTTPS") & "").ToUpper = "TRUE"
                    If blnUseHTTPS Then
                        protocol = "https"
                    End If
                    address = New Uri(protocol & "://localhost:" & System.Configuration.ConfigurationManager.AppSettings.Item("HTTPPort") & "/CimeraIndexQueryServer")
                    Dim behavior As New ServiceModel.Description.WebHttpBehavior()
                    Dim httpBinding As New ServiceModel.WebHttpBinding

                    If blnUseAuthentication Then
                        If blnUseHTTPS Then
                            httpBinding.Security.Mode = ServiceModel.WebHttpSecurityMode.Transport
                        Else
                            httpBinding.Security.Mode = ServiceModel.WebHttpSecurityMode.TransportCredentialOnly
                        End If
                        httpBinding.Security.Transport.ClientCredentialType = ServiceModel.HttpClientCredentialType.Ntlm
                    Else
                        If blnUseHTTPS Then
                            httpBinding.Security.Mode = ServiceModel.WebHttpSecurityMode.Transport
                        Else
                            httpBinding.Security.Mode = ServiceModel.WebHttpSecurityMode.None
                        End If
                    End If
                    Dim httpEndpoint As ServiceModel.Description.ServiceEndpoint = mzIndexQueryServerHost.AddServiceEndpoint(contract, httpBinding, address)
                    httpEndpoint.Behaviors.Add(behavior)
                End If
            End If

            mzIndexQueryServerHost.Open()

        Catch exc As Exception
            LogMessage(Server.CimeraServerError.CIS001(exc))
            ' Just kill the process if there is an unhandled exception condition
            System.Diagnostics.Process.GetCurrentProcess.Kill()
        End Try
    End Sub

    ''' <summary>
    ''' Stop the service
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub OnStop()
        Try

            Dim rzErr As New ErrorInfo
            If mzIndexingServer.Stop(rzErr) > 0 Then
                LogMessages(rzErr)
            End If

            mzIndexQueryServerHost.Close()
            mzIndexQueryServerHost = Nothing

            mzIndexingServerHost.Close()
            mzIndexingServerHost = Nothing
            mzIndexingServer = Nothing

        Catch exc As Exception
            LogMessage(Server.CimeraServerError.CIS001(exc))
            ' Just kill the process if there is an unhandled exception condition
            System.Diagnostics.Process.GetCurrentProcess.Kill()
        End Try
    End Sub

    ''' <summary>
    ''' Write a list of error messages and return codes to the application event log
    ''' </summary>
    ''' <param name="rzErr"></param>
    ''' <remarks></remarks>
    Private Sub LogMessages(ByRef rzErr As ErrorInfo)
        For Each e As CimeraError In rzErr.Errors
            LogMessage(e)
        Next
    End Sub

    ''' <summary>
    ''' Write an error message and it's corresponding return code to the application event log
    ''' </summary>
    ''' <param name="rzError"></param>
    ''' <remarks></remarks>
    Private Sub LogMessage(ByRef rzError As CimeraError)
        Dim rzEventType As System.Diagnostics.EventLogEntryType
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
