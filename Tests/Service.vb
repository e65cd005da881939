<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A built service started with mono-service in a working folder, as the README starts it
''' </summary>
''' <remarks></remarks>
Public Class Service
    Implements IDisposable

    Public Const CimeraServer As String = "001_ZalvaRenCimeraServices/src/bin/Debug/net48/ZalvaRenCimeraServices.exe"
    Public Const IndexServer As String = "002_CimeraIndexServerService/src/bin/Debug/net48/CimeraIndexServerService.exe"
    Public Const QueryServer As String = "003_ZalvaRenCimeraServices/src/bin/Debug/net48/ZalvaRenCimeraServices.exe"

    Public mzExe As String
    Public mzDir As String
    Public mzProcess As Process

    ''' <param name="lzExe">one of the constants above</param>
    ''' <param name="lzDir">the working folder, a new one when Nothing</param>
    ''' <param name="zbWait">wait until every port of the service listens</param>
    Public Sub New(ByVal lzExe As String, Optional ByVal lzDir As String = Nothing, Optional ByVal zbWait As Boolean = True)
        mzExe = FullPath(lzExe)
        mzDir = If(lzDir, NewFolder())
        Dim rzInfo As New ProcessStartInfo("mono-service", "--no-daemon -l:" & mzDir & "/" & lzExe.Split("/"c)(0) & ".lock -d:" & mzDir & " " & mzExe)
        rzInfo.UseShellExecute = False
        rzInfo.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & mzDir & "/EventLog"
        mzProcess = Process.Start(rzInfo)
        If Not zbWait Then Return
        For Each lzKey As String In Settings(mzExe).AllKeys
            If Not lzKey.EndsWith("Port") Then Continue For
            Dim rnEnd As Date = Now.AddSeconds(30)
            Do
                Assert.False(mzProcess.HasExited OrElse Now > rnEnd, "service did not start: " & EventLog())
                Try
                    Using rzClient As New TcpClient("localhost", CInt(Settings(mzExe)(lzKey).Value))
                    End Using
                    Exit Do
                Catch ex As SocketException
                    Threading.Thread.Sleep(200)
                End Try
            Loop
        Next
    End Sub

    Public Shared Function NewFolder() As String
        Dim lzDir As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(lzDir)
        Return lzDir
    End Function

    Public Shared Function FullPath(ByVal lzExe As String) As String
        Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../..", lzExe))
    End Function

    ''' <summary>
    ''' The appSettings of the built service
    ''' </summary>
    Public Shared Function Settings(ByVal lzExe As String) As KeyValueConfigurationCollection
        Return ConfigurationManager.OpenExeConfiguration(FullPath(lzExe)).AppSettings.Settings
    End Function

    ''' <summary>
    ''' A WCF client of the contract at net.tcp://localhost:&lt;port&gt;/&lt;path&gt;
    ''' </summary>
    Public Function Channel(Of T)(ByVal lzPortKey As String, ByVal lzPath As String, Optional ByVal rzMode As TransferMode = TransferMode.Buffered) As T
        Dim rzBinding As New NetTcpBinding(SecurityMode.None)
        rzBinding.TransferMode = rzMode
        rzBinding.MaxReceivedMessageSize = Int32.MaxValue
        Return ChannelFactory(Of T).CreateChannel(rzBinding, New EndpointAddress("net.tcp://localhost:" & Settings(mzExe)(lzPortKey).Value & "/" & lzPath))
    End Function

    ''' <summary>
    ''' GET, or POST of the text as the body, at http://localhost:&lt;HTTPPort&gt;/&lt;path&gt;
    ''' </summary>
    Public Function Http(ByVal lzPath As String, Optional ByVal lzText As String = Nothing) As String
        Using rzClient As New WebClient
            Dim lzUrl As String = "http://localhost:" & Settings(mzExe)("HTTPPort").Value & "/" & lzPath
            If lzText Is Nothing Then Return rzClient.DownloadString(lzUrl)
            rzClient.Headers("Content-Type") = "application/xml"
            Return rzClient.UploadString(lzUrl, "<string xmlns=""http://schemas.microsoft.com/2003/10/Serialization/"">" & System.Security.SecurityElement.Escape(lzText) & "</string>")
        End Using
    End Function

    Public Function DataFile(ByVal lzFolder As String, ByVal lzName As String) As String
        Return Path.Combine(mzDir, "CimeraData", lzFolder, lzName)
    End Function

    ''' <summary>
    ''' The entries of the service's event log
    ''' </summary>
    Public Function EventLog() As String
        If Not Directory.Exists(mzDir & "/EventLog") Then Return ""
        Return String.Join(vbLf, Directory.GetFiles(mzDir & "/EventLog", "*.log", SearchOption.AllDirectories).Select(Function(lzFile) File.ReadAllText(lzFile)))
    End Function

    ''' <summary>
    ''' Stops the service with SIGTERM, as the README does, and waits for its end
    ''' </summary>
    Public Sub [Stop]()
        If mzProcess.HasExited Then Return
        Process.Start("kill", mzProcess.Id.ToString).WaitForExit()
        Assert.True(mzProcess.WaitForExit(30000), "service did not stop")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

End Class
