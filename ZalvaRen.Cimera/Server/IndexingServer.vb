Namespace Server

    ''' <summary>
    ''' Indexing of the stored documents
    ''' </summary>
    ''' <remarks></remarks>
    <ServiceContract()>
    Public Interface IIndexingServer

        ''' <summary>
        ''' Adds the words of the named document to the index: 0, or 8 when the name is refused or there is no such document
        ''' </summary>
        <OperationContract()>
        Function Index(ByVal lzName As String) As Int32

    End Interface

    ''' <summary>
    ''' The indexing server: holds the index of words to document names, kept in the data folder between runs
    ''' </summary>
    ''' <remarks></remarks>
    <ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
    Public Class IndexingServer
        Implements IIndexingServer

#Region "Variables"

        ''' <summary>The index of the server that runs in this process, read by the index query server</summary>
        Friend Shared mzIndex As New Dictionary(Of String, List(Of String))

        Private Shared mzSerializer As New DataContractSerializer(GetType(Dictionary(Of String, List(Of String))))

#End Region

#Region "Constructor"
        ''' <param name="bUseWindowsAuthentication">enforced by the service's bindings</param>
        Public Sub New(ByVal bUseWindowsAuthentication As Boolean)
        End Sub
#End Region

#Region "Starting / Stopping"
        ''' <summary>
        ''' Loads the index that an earlier Stop saved, if there is one
        ''' </summary>
        Public Function Start(ByRef rzErr As ErrorInfo) As Int32
            Try
                Dim lzPath As String = DataFolder.GetPath("Index", "Index.xml")
                If File.Exists(lzPath) Then
                    Using rzFile As FileStream = File.OpenRead(lzPath)
                        mzIndex = CType(mzSerializer.ReadObject(rzFile), Dictionary(Of String, List(Of String)))
                    End Using
                End If
                Return 0
            Catch ex As Exception
                Return CimeraServerError.AddCIS001(rzErr, ex)
            End Try
        End Function

        ''' <summary>
        ''' Saves the index in the data folder
        ''' </summary>
        Public Function [Stop](ByRef rzErr As ErrorInfo) As Int32
            Try
                SyncLock mzIndex
                    Using rzFile As FileStream = File.Create(DataFolder.GetPath("Index", "Index.xml"))
                        mzSerializer.WriteObject(rzFile, mzIndex)
                    End Using
                End SyncLock
                Return 0
            Catch ex As Exception
                Return CimeraServerError.AddCIS001(rzErr, ex)
            End Try
        End Function
#End Region

        Public Function Index(ByVal lzName As String) As Int32 Implements IIndexingServer.Index
            Dim lzPath As String = DataFolder.GetPath("Documents", lzName)
            If lzPath Is Nothing OrElse Not File.Exists(lzPath) Then Return 8
            Dim lzText As String = File.ReadAllText(lzPath)
            SyncLock mzIndex
                For Each rzWord As Match In Regex.Matches(lzText, "[\p{L}\p{N}]+")
                    Dim lzWord As String = rzWord.Value.ToUpperInvariant
                    If Not mzIndex.ContainsKey(lzWord) Then mzIndex(lzWord) = New List(Of String)
                    If Not mzIndex(lzWord).Contains(lzName) Then mzIndex(lzWord).Add(lzName)
                Next
            End SyncLock
            Return 0
        End Function

    End Class

End Namespace
