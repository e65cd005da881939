Namespace Server

    ''' <summary>
    ''' Stores documents in the data folder
    ''' </summary>
    ''' <remarks></remarks>
    <ServiceContract()>
    Public Interface IUpdateServer

        ''' <summary>
        ''' Stores the text as the named document: 0 when accepted, 8 when the name is refused
        ''' </summary>
        <OperationContract(), WebInvoke(UriTemplate:="Update/{lzName}")>
        Function Update(ByVal lzName As String, ByVal lzText As String) As Int32

    End Interface

    ''' <summary>
    ''' The update server: writes documents at once, or through a background dispatcher
    ''' </summary>
    ''' <remarks></remarks>
    <ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
    Public Class UpdateServer
        Implements IUpdateServer

#Region "Variables"

        Private mbSynchronous As Boolean
        Private mzQueue As BlockingCollection(Of KeyValuePair(Of String, String))
        Private mzDispatcher As Thread

#End Region

#Region "Constructor"
        ''' <param name="bSynchronous">True writes updates at once, False queues them for the dispatcher</param>
        ''' <param name="bUseWindowsAuthentication">enforced by the service's bindings</param>
        Public Sub New(ByVal bSynchronous As Boolean, ByVal bUseWindowsAuthentication As Boolean)
            mbSynchronous = bSynchronous
        End Sub
#End Region

#Region "Starting / Stopping"
        ''' <summary>
        ''' Starts the dispatcher
        ''' </summary>
        Public Function Start(ByRef rzErr As ErrorInfo) As Int32
            Try
                If mbSynchronous Then Return 0
                mzQueue = New BlockingCollection(Of KeyValuePair(Of String, String))
                mzDispatcher = New Thread(AddressOf Dispatch)
                mzDispatcher.Start()
                Return 0
            Catch ex As Exception
                Return CimeraServerError.AddCIS001(rzErr, ex)
            End Try
        End Function

        ''' <summary>
        ''' Stops the dispatcher once every queued update is written
        ''' </summary>
        Public Function [Stop](ByRef rzErr As ErrorInfo) As Int32
            Try
                If mzDispatcher Is Nothing Then Return 0
                mzQueue.CompleteAdding()
                mzDispatcher.Join()
                Return 0
            Catch ex As Exception
                Return CimeraServerError.AddCIS001(rzErr, ex)
            End Try
        End Function

        Private Sub Dispatch()
            For Each rzUpdate As KeyValuePair(Of String, String) In mzQueue.GetConsumingEnumerable()
                File.WriteAllText(rzUpdate.Key, rzUpdate.Value)
            Next
        End Sub
#End Region

        Public Function Update(ByVal lzName As String, ByVal lzText As String) As Int32 Implements IUpdateServer.Update
            Dim lzPath As String = DataFolder.GetPath("Documents", lzName)
            If lzPath Is Nothing Then Return 8
            If mbSynchronous Then
                File.WriteAllText(lzPath, lzText)
            Else
                mzQueue.Add(New KeyValuePair(Of String, String)(lzPath, lzText))
            End If
            Return 0
        End Function

    End Class

End Namespace
