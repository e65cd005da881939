Namespace Server

    ''' <summary>
    ''' Streamed file uploads
    ''' </summary>
    ''' <remarks></remarks>
    <ServiceContract()>
    Public Interface IUploadFiles

        ''' <summary>
        ''' Stores the stream as a new file and returns its unique name
        ''' </summary>
        <OperationContract()>
        Function UploadFile(ByVal rzData As Stream) As String

    End Interface

    ''' <summary>
    ''' Stores uploaded files in the data folder
    ''' </summary>
    ''' <remarks></remarks>
    Public Class FileUploadServer
        Implements IUploadFiles

        Public Function UploadFile(ByVal rzData As Stream) As String Implements IUploadFiles.UploadFile
            Dim lzName As String = Guid.NewGuid.ToString("N")
            Using rzFile As FileStream = File.Create(DataFolder.GetPath("Files", lzName))
                rzData.CopyTo(rzFile)
            End Using
            Return lzName
        End Function

    End Class

End Namespace
