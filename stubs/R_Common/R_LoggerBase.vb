' Stand-in for the maker's R_Common library: hands messages on to log4net's logger for a type.
Public Class R_LoggerBase
    Private ReadOnly _Log As log4net.ILog

    Public Sub New(poType As Type)
        _Log = log4net.LogManager.GetLogger(poType)
    End Sub

    Public Sub Debug(poMessage As Object)
        _Log.Debug(poMessage)
    End Sub

    Public Sub Info(poMessage As Object)
        _Log.Info(poMessage)
    End Sub

    Public Sub [Error](poMessage As Object)
        _Log.Error(poMessage)
    End Sub
End Class
