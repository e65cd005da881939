Namespace Common

    ''' <summary>
    ''' One error, warning or message of a Cimera server, with its return code
    ''' </summary>
    ''' <remarks></remarks>
    Public Class CimeraError

#Region "Variables"

        Public Code As String
        Public RC As Int32
        Public Message As String
        Public Diagnostics As String

#End Region

#Region "Constructor"
        Public Sub New(ByVal lzCode As String, ByVal lnRC As Int32, ByVal lzMessage As String, ByVal lzDiagnostics As String)
            Code = lzCode
            RC = lnRC
            Message = lzMessage
            Diagnostics = lzDiagnostics
        End Sub
#End Region

        ''' <summary>
        ''' The error's code and message
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Code & ": " & Message
        End Function

    End Class

End Namespace
