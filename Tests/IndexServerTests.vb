''' <summary>
''' The Cimera Index Server service (002) beside the Cimera Server (001), in one working folder
''' </summary>
''' <remarks></remarks>
Public Class IndexServerTests

    ''' <summary>
    ''' Stores two documents through the Cimera Server and indexes them through the Index Server
    ''' </summary>
    Private Function StartIndexed() As Service
        Dim rzIndexServer As Service
        Using rzServer As New Service(Service.CimeraServer)
            ' The Index Server shares the Cimera Server's working folder, so it reads the
            ' documents stored there.
            rzIndexServer = New Service(Service.IndexServer, rzServer.mzDir)
            Dim rzUpdate As IUpdateServer = rzServer.Channel(Of IUpdateServer)("TCPPort", "CimeraServer")
            rzUpdate.Update("one", "Apple, banana.")
            rzUpdate.Update("two", "banana cherry 42")
        End Using
        Dim rzIndexing As IIndexingServer = rzIndexServer.Channel(Of IIndexingServer)("TCPPort", "CimeraIndexingServer")
        ' Indexing "two" before "one" checks that Search returns names sorted, not in indexing
        ' order.
        Assert.Equal(0, rzIndexing.Index("two"))
        Assert.Equal(0, rzIndexing.Index("one"))
        ' "unknown" has no file under Documents, so Index returns 8.
        Assert.Equal(8, rzIndexing.Index("unknown"))
        Return rzIndexServer
    End Function

    <Fact>
    Public Sub IndexingAndSearching()
        Using rzIndexServer As Service = StartIndexed()
            Dim rzSearch As IIndexQueryServer = rzIndexServer.Channel(Of IIndexQueryServer)("QueryTCPPort", "CimeraIndexQueryServer")
            ' Index and Search both upper-case words, so "BANANA" finds "banana" in both
            ' documents. The comma and full stop in "Apple, banana." are not part of any word.
            Assert.Equal({"one", "two"}, rzSearch.Search("BANANA"))
            Assert.Equal({"two"}, rzSearch.Search("42"))
            Assert.Empty(rzSearch.Search("durian"))
            ' The WebGet query string binds lzWord, and the XML reply lists the names in sorted
            ' order.
            Assert.Matches(">one<.*>two<", rzIndexServer.Http("CimeraIndexQueryServer/Search?lzWord=Banana"))
        End Using
    End Sub

    <Fact>
    Public Sub KeepingTheIndex()
        Dim lzDir As String
        Using rzIndexServer As Service = StartIndexed()
            lzDir = rzIndexServer.mzDir
        End Using
        ' Nothing is indexed in this second run, so "apple" can only be found in the index that
        ' the first run left in the folder.
        Using rzIndexServer As New Service(Service.IndexServer, lzDir)
            Assert.Equal({"one"}, rzIndexServer.Channel(Of IIndexQueryServer)("QueryTCPPort", "CimeraIndexQueryServer").Search("apple"))
        End Using
    End Sub

    <Fact>
    Public Sub FailingToReadTheIndex()
        Dim lzDir As String = Service.NewFolder()
        Directory.CreateDirectory(lzDir & "/CimeraData/Index")
        ' Text that is not a serialized dictionary makes ReadObject throw in IndexingServer.Start,
        ' which reports CIS001.
        File.WriteAllText(lzDir & "/CimeraData/Index/Index.xml", "not an index")
        ' zbWait is False because a failed start never opens the ports.
        ServiceTests.AssertFailsToStart(New Service(Service.IndexServer, lzDir, False))
    End Sub

End Class
