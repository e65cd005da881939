Namespace Server

    ''' <summary>
    ''' Throttling of a server's endpoint, as its appSettings set it
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ServerThrottling

        ''' <summary>
        ''' The throttling behaviour of the named endpoint: &lt;name&gt;.MaxConcurrentCalls, .MaxConcurrentSessions 
        ''' and .MaxConcurrentInstances where they are set, WCF's defaults where not
        ''' </summary>
        ''' <param name="lzName">the endpoint's name</param>
        Public Shared Function GetServiceThrottlingBehaviour(ByVal lzName As String) As ServiceThrottlingBehavior
            Dim rzBehaviour As New ServiceThrottlingBehavior
            Dim lzValue As String = ConfigurationManager.AppSettings(lzName & ".MaxConcurrentCalls")
            If lzValue <> "" Then rzBehaviour.MaxConcurrentCalls = CInt(lzValue)
            lzValue = ConfigurationManager.AppSettings(lzName & ".MaxConcurrentSessions")
            If lzValue <> "" Then rzBehaviour.MaxConcurrentSessions = CInt(lzValue)
            lzValue = ConfigurationManager.AppSettings(lzName & ".MaxConcurrentInstances")
            If lzValue <> "" Then rzBehaviour.MaxConcurrentInstances = CInt(lzValue)
            Return rzBehaviour
        End Function

    End Class

End Namespace
