''' <summary>
''' Carries the company, user and service identifiers that are passed to an authorization check.
''' </summary>
Public Structure R_MIS_AuthorizationPar
    Public CoId As String
    Public UserId As String
    Public ServiceId As String
End Structure
