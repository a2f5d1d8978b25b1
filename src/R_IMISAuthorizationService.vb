''' <summary>
''' Declares a single check that answers whether given authorization parameters are valid.
''' </summary>
Public Interface R_IMISAuthorizationService
    Function IsValid(psAuthorizationPar As R_MIS_AuthorizationPar) As Boolean
End Interface
