Namespace Common

    ''' <summary>
    ''' The errors that a call such as Start or Stop adds
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ErrorInfo

        Public Errors As New List(Of CimeraError)

    End Class

End Namespace
