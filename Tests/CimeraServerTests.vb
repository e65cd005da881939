''' <summary>
''' The Cimera Server service (001): updates and file uploads
''' </summary>
''' <remarks></remarks>
Public Class CimeraServerTests

    <Fact>
    Public Sub Updating()
        Using rzServer As New Service(Service.CimeraServer)
            Dim rzUpdate As IUpdateServer = rzServer.Channel(Of IUpdateServer)("TCPPort", "CimeraServer")
            Assert.Equal(0, rzUpdate.Update("one", "first text"))
            Assert.Equal(0, rzUpdate.Update("two", "second text"))
            ' Http wraps the text in a serialized string element and escapes it as XML, so
            ' "<text>" reaches the server as plain characters. The return code 0 comes back inside
            ' an element of the reply.
            Assert.Contains(">0<", rzServer.Http("CimeraServer/Update/three", "third <text>"))
            For Each lzName As String In {"", ".", "..", "a/b", "a\b"}
                ' DataFolder.GetPath gives Nothing for an empty name, ".", ".." or any name
                ' holding / or \, and Update then returns 8 without writing.
                Assert.Equal(8, rzUpdate.Update(lzName, "refused"))
            Next
            ' Stopping before reading lets any queued updates reach the disk, since
            ' UpdateServer.Stop waits for its dispatcher to drain the queue.
            rzServer.Stop()
            Assert.Equal("first text", File.ReadAllText(rzServer.DataFile("Documents", "one")))
            Assert.Equal("second text", File.ReadAllText(rzServer.DataFile("Documents", "two")))
            Assert.Equal("third <text>", File.ReadAllText(rzServer.DataFile("Documents", "three")))
            ' Exactly three files show that none of the five refused names created one.
            Assert.Equal(3, Directory.GetFiles(rzServer.DataFile("Documents", "")).Length)
        End Using
    End Sub

    <Fact>
    Public Sub Uploading()
        ' The array holds 5001 bytes (indices 0 to 5000), and seed 1 makes its content the same on
        ' every run.
        Dim rzData(5000) As Byte
        Dim rzRandom As New Random(1)
        rzRandom.NextBytes(rzData)
        Using rzServer As New Service(Service.CimeraServer)
            Dim lzName As String = rzServer.Channel(Of IUploadFiles)("StreamTCPPort", "CimeraServerStream").UploadFile(New MemoryStream(rzData))
            Assert.Equal(rzData, File.ReadAllBytes(rzServer.DataFile("Files", lzName)))
        End Using
    End Sub

    <Fact>
    Public Sub Throttling()
        Dim rzBehaviour As ServiceThrottlingBehavior = ServerThrottling.GetServiceThrottlingBehaviour("Tests")
        ' The value 7 comes from a "Tests.MaxConcurrentCalls" appSetting of the test process.
        Assert.Equal(7, rzBehaviour.MaxConcurrentCalls)
        ' With no "Tests.MaxConcurrentSessions" setting, WCF's default stays.
        Assert.Equal(New ServiceThrottlingBehavior().MaxConcurrentSessions, rzBehaviour.MaxConcurrentSessions)
    End Sub

End Class
