' Stand-in for the maker's R_Common library: an exception that collects coded errors.
Public Class R_Exception
    Inherits Exception

    Public ReadOnly Property ErrorList As New List(Of R_Error)

    Public Sub Add(pcErrNo As String, pcErrDescp As String)
        ErrorList.Add(New R_Error With {.ErrNo = pcErrNo, .ErrDescp = pcErrDescp})
    End Sub

    Public Sub Add(poException As Exception)
        If TypeOf poException Is R_Exception Then
            ErrorList.AddRange(DirectCast(poException, R_Exception).ErrorList)
        Else
            Add("", poException.Message)
        End If
    End Sub

    Public ReadOnly Property Haserror As Boolean
        Get
            Return ErrorList.Count > 0
        End Get
    End Property

    Public Sub ThrowExceptionIfErrors()
        If Haserror Then Throw Me
    End Sub

    Public Overrides ReadOnly Property Message As String
        Get
            Return String.Join(Environment.NewLine, ErrorList.Select(Function(x) x.ErrNo + " " + x.ErrDescp))
        End Get
    End Property
End Class
