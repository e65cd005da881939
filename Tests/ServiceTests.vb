''' <summary>
''' What the three services share: a failing start and their installers
''' </summary>
''' <remarks></remarks>
Public Class ServiceTests

    <Theory>
    <InlineData(Service.CimeraServer)>
    <InlineData(Service.IndexServer)>
    <InlineData(Service.QueryServer)>
    Public Sub FailingStart(ByVal lzExe As String)
        Dim rzPort As New TcpListener(IPAddress.Any, CInt(Service.Settings(lzExe)("TCPPort").Value))
        rzPort.Start()
        Try
            AssertFailsToStart(New Service(lzExe, Nothing, False))
        Finally
            rzPort.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' The service logs a CIS001 error and ends
    ''' </summary>
    Public Shared Sub AssertFailsToStart(ByVal rzService As Service)
        Assert.True(rzService.mzProcess.WaitForExit(30000), "service did not end")
        Assert.Matches("EntryType: 1\s[\s\S]*CIS001", rzService.EventLog())
    End Sub

    <Theory>
    <InlineData(Service.CimeraServer)>
    <InlineData(Service.IndexServer)>
    <InlineData(Service.QueryServer)>
    Public Sub Installing(ByVal lzExe As String)
        'installutil takes an argument that starts with / for a switch: give it the exe's name in its folder
        Dim rzInfo As New ProcessStartInfo("mono", "/usr/lib/mono/4.5/installutil.exe " & Path.GetFileName(lzExe))
        rzInfo.UseShellExecute = False
        rzInfo.WorkingDirectory = Path.GetDirectoryName(Service.FullPath(lzExe))
        Dim rzProcess As Process = Process.Start(rzInfo)
        rzProcess.WaitForExit()
        Assert.Equal(0, rzProcess.ExitCode)
    End Sub

End Class
