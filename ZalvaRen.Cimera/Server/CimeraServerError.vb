Namespace Server

    ''' <summary>
    ''' The errors of the Cimera servers
    ''' </summary>
    ''' <remarks></remarks>
    Public Class CimeraServerError

        ''' <summary>
        ''' An unexpected error (RC 12)
        ''' </summary>
        ''' <param name="ex">the exception</param>
        Public Shared Function CIS001(ByVal ex As Exception) As CimeraError
            Return New CimeraError("CIS001", 12, ex.Message, ex.ToString)
        End Function

        ''' <summary>
        ''' Adds CIS001 for the exception to the errors and returns its RC
        ''' </summary>
        Friend Shared Function AddCIS001(ByRef rzErr As ErrorInfo, ByVal ex As Exception) As Int32
            Dim rzError As CimeraError = CIS001(ex)
            rzErr.Errors.Add(rzError)
            Return rzError.RC
        End Function

    End Class

End Namespace
