Namespace Global.BravoVex.API.Authorization
    Public Class APILogger
        ''' <summary>
        ''' One logger for the whole class, named by its type; the tests' ApiLog finds API events by
        ''' that logger name.
        ''' </summary>
        Private Shared loLogger As R_Common.R_LoggerBase = New R_Common.R_LoggerBase(GetType(APILogger))

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Log() As R_Common.R_LoggerBase
            Get
                Return loLogger
            End Get
        End Property
    End Class
End Namespace
