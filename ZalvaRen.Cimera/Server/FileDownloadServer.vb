Namespace Server

    ''' <summary>
    ''' Streamed file downloads
    ''' </summary>
    ''' <remarks></remarks>
    <ServiceContract()>
    Public Interface IDownloadFiles

        ''' <summary>
        ''' The bytes of the uploaded file of that name; a fault that names it when there is none
        ''' </summary>
        <OperationContract(), FaultContract(GetType(String))>
        Function DownloadFile(ByVal lzName As String) As Stream

    End Interface

    ''' <summary>
    ''' Reads the files that the upload server stored
    ''' </summary>
    ''' <remarks></remarks>
    Public Class FileDownloadServer
        Implements IDownloadFiles

        Public Function DownloadFile(ByVal lzName As String) As Stream Implements IDownloadFiles.DownloadFile
            Dim lzPath As String = DataFolder.GetPath("Files", lzName)
            If lzPath Is Nothing OrElse Not File.Exists(lzPath) Then Throw New FaultException(Of String)(lzName, "No file named " & lzName)
            Return File.OpenRead(lzPath)
        End Function

    End Class

End Namespace
