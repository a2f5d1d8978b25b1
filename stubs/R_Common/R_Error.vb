' Stand-in for the maker's R_Common library: one coded error entry.
Public Class R_Error
    Public Property ErrNo As String
    Public Property ErrDescp As String
End Class
