''' <summary>
''' The Cimera Query Server service (003) beside the Cimera Server (001), in one working folder
''' </summary>
''' <remarks></remarks>
Public Class QueryServerTests

    <Fact>
    Public Sub Querying()
        ' Both services share one working folder, so the Query Server reads the documents that the
        ' Cimera Server writes.
        Using rzServer As New Service(Service.CimeraServer), rzQueryServer As New Service(Service.QueryServer, rzServer.mzDir)
            Dim rzUpdate As IUpdateServer = rzServer.Channel(Of IUpdateServer)("TCPPort", "CimeraServer")
            rzUpdate.Update("one", "first text")
            rzUpdate.Update("two", "second <text>")
            ' Stopping first flushes any queued updates to disk before they are queried.
            rzServer.Stop()
            Dim rzQuery As IQueryServer = rzQueryServer.Channel(Of IQueryServer)("TCPPort", "CimeraQueryServer")
            Assert.Equal("first text", rzQuery.Query("one"))
            ' The stored text comes back escaped inside the XML reply, hence "&lt;" and "&gt;".
            Assert.Contains(">second &lt;text&gt;<", rzQueryServer.Http("CimeraQueryServer/Query?lzName=two"))
            Assert.Null(rzQuery.Query("unknown"))
            ' "../one" contains "/", so GetPath refuses it and Query returns Nothing rather than
            ' reaching outside Documents.
            Assert.Null(rzQuery.Query("../one"))
        End Using
    End Sub

    <Fact>
    Public Sub Downloading()
        Dim rzData(5000) As Byte
        Dim rzRandom As New Random(1)
        rzRandom.NextBytes(rzData)
        Using rzServer As New Service(Service.CimeraServer), rzQueryServer As New Service(Service.QueryServer, rzServer.mzDir)
            Dim lzName As String = rzServer.Channel(Of IUploadFiles)("StreamTCPPort", "CimeraServerStream").UploadFile(New MemoryStream(rzData))
            'Mono's streamed channel takes one call: a new channel for each
            Dim rzCopy As New MemoryStream
            ' Streamed mode lets the returned Stream arrive in pieces rather than as one buffered
            ' message.
            Using rzStream As Stream = rzQueryServer.Channel(Of IDownloadFiles)("StreamTCPPort", "CimeraQueryServerStream", TransferMode.Streamed).DownloadFile(lzName)
                rzStream.CopyTo(rzCopy)
            End Using
            Assert.Equal(rzData, rzCopy.ToArray)
            Dim rzDownload As IDownloadFiles = rzQueryServer.Channel(Of IDownloadFiles)("StreamTCPPort", "CimeraQueryServerStream", TransferMode.Streamed)
            ' DownloadFile throws FaultException(Of String) with the reason "No file named
            ' unknown", which the client sees as the message.
            Assert.Contains("unknown", Assert.Throws(Of FaultException(Of String))(Sub() rzDownload.DownloadFile("unknown")).Message)
        End Using
    End Sub

End Class
