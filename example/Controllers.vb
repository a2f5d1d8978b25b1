Imports System.Web.Http
Imports R_Common

' Open to all: issues the tokens that the protected controllers ask for.
Public Class TokenController
    Inherits ApiController

    ''' <summary>
    ''' Fills the shared TokenPar, which holds the secret, issuer, audience and 30-minute lifetime,
    ''' with the caller's company, user and role, then signs it.
    ''' </summary>
    <HttpGet>
    Public Function Jwt(coid As String, userid As String, role As String) As String
        Dim loPar = WebApiApplication.TokenPar
        loPar.CoId = coid
        loPar.UserId = userid
        loPar.UserRole = role
        Return R_GenerateToken(loPar)
    End Function

    ''' <summary>
    ''' Signs through R_TokenManager, not TokenPar; the tests expect the MIS filter to read back the
    ''' trimmed user id and an encryption key.
    ''' </summary>
    <HttpGet>
    Public Function Mis(userid As String, username As String) As String
        Return R_TokenManager.R_GenerateToken(New R_TokenManager.R_TokenCredential With {.UserId = userid, .UserName = username})
    End Function
End Class

Public Class ExampleJwtAttribute
    Inherits JWTAuthenticationAttribute

    ''' <summary>
    ''' Binds the base filter to the secret, issuer and audience that TokenPar signs with; using it
    ''' as an attribute needs this parameterless constructor, and both sides must match for tokens
    ''' to validate.
    ''' </summary>
    Public Sub New()
        MyBase.New(New R_TokenValidatorParameter With {.SecretCode = WebApiApplication.SecretCode,
            .TokenIssuer = WebApiApplication.TokenIssuer, .TokenAudience = WebApiApplication.TokenAudience})
    End Sub
End Class

' JWT-protected: List for each role of "Orders.*", Approve for "admin" alone, Fail shows the exception filter.
<ExampleJwt>
Public Class OrdersController
    Inherits ApiController

    ''' <summary>
    ''' Output follows the thread culture that R_HdRequestAttribute sets from Accept-Language: N2
    ''' groups digits with two decimals, D is the culture's long date and HH:mm a 24-hour time.
    ''' </summary>
    <HttpGet>
    Public Function List() As String
        Return String.Format("{0:N2} {1:D} {1:HH:mm}", 1234567.891, New DateTime(2024, 1, 31, 13, 5, 0))
    End Function

    <HttpGet>
    Public Function Approve() As String
        Return "approved"
    End Function

    <HttpGet>
    Public Function Fail() As String
        Dim loEx As New R_Exception
        loEx.Add("E01", "Order not found")
        Throw loEx
    End Function
End Class

' Decides by company, user and service from a small table.
Public Class ExampleAuthorizationService
    Implements R_IMISAuthorizationService

    Private Shared ReadOnly Allowed As String() = {"rcd|tom|Report", "rcd|ann|Report"}

    Public Function IsValid(psAuthorizationPar As R_MIS_AuthorizationPar) As Boolean Implements R_IMISAuthorizationService.IsValid
        With psAuthorizationPar
            ' Joins company, user and service with | and needs an exact, case-sensitive match in
            ' the table; a user missing from it gets False, which the filter tests see as 403
            ' forbidden.
            Return Allowed.Contains($"{ .CoId}|{ .UserId}|{ .ServiceId}")
        End With
    End Function
End Class

Public Class ExampleMisAttribute
    Inherits MISAuthenticationAttribute

    Public Sub New()
        MyBase.New(New ExampleAuthorizationService)
    End Sub
End Class

<ExampleMis>
Public Class ReportController
    Inherits ApiController

    ''' <summary>
    ''' The defaults let binding succeed without query values; the MIS filter fills both arguments
    ''' from the token, overriding a userid given in the query.
    ''' </summary>
    <HttpGet>
    Public Function Show(Optional userid As String = "", Optional encryptkey As String = "") As String
        Return $"{userid} {encryptkey}"
    End Function
End Class
