Namespace Server

    ''' <summary>
    ''' Searches of the index
    ''' </summary>
    ''' <remarks></remarks>
    <ServiceContract()>
    Public Interface IIndexQueryServer

        ''' <summary>
        ''' The sorted names of the indexed documents that hold the word
        ''' </summary>
        <OperationContract(), WebGet()>
        Function Search(ByVal lzWord As String) As String()

    End Interface

    ''' <summary>
    ''' Searches the index that the indexing server of this process holds
    ''' </summary>
    ''' <remarks></remarks>
    Public Class IndexQueryServer
        Implements IIndexQueryServer

        Public Function Search(ByVal lzWord As String) As String() Implements IIndexQueryServer.Search
            Dim rzNames As New List(Of String)
            SyncLock IndexingServer.mzIndex
                If IndexingServer.mzIndex.ContainsKey(lzWord.ToUpperInvariant) Then rzNames.AddRange(IndexingServer.mzIndex(lzWord.ToUpperInvariant))
            End SyncLock
            rzNames.Sort(StringComparer.Ordinal)
            Return rzNames.ToArray
        End Function

    End Class

End Namespace
