' Stand-in for the maker's R_Common library: a name and its value.
Public Class R_NameValue
    Public Property Name As String
    Public Property Value As String
End Class
