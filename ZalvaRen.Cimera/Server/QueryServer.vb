Namespace Server

    ''' <summary>
    ''' Queries of the stored documents
    ''' </summary>
    ''' <remarks></remarks>
    <ServiceContract()>
    Public Interface IQueryServer

        ''' <summary>
        ''' The text of the named document, Nothing when there is none or the name is refused
        ''' </summary>
        <OperationContract(), WebGet()>
        Function Query(ByVal lzName As String) As String

    End Interface

    ''' <summary>
    ''' Reads the documents that the update server stored
    ''' </summary>
    ''' <remarks></remarks>
    Public Class QueryServer
        Implements IQueryServer

        Public Function Query(ByVal lzName As String) As String Implements IQueryServer.Query
            Dim lzPath As String = DataFolder.GetPath("Documents", lzName)
            If lzPath Is Nothing OrElse Not File.Exists(lzPath) Then Return Nothing
            Return File.ReadAllText(lzPath)
        End Function

    End Class

End Namespace
