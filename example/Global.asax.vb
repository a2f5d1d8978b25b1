Imports System.Web
Imports System.Web.Http

Public Class WebApiApplication
    Inherits HttpApplication

    ''' <summary>
    ''' Shared by TokenPar and ExampleJwtAttribute, so generated tokens validate; the filter tests
    ''' also sign an expired token with SecretCode directly.
    ''' </summary>
    Public Const SecretCode As String = "example-secret-code"
    Public Const TokenIssuer As String = "example-issuer"
    Public Const TokenAudience As String = "example-audience"

    ''' <summary>
    ''' Tokens last 30 minutes; the filter tests expect one that expired 1 minute ago to get 419 and
    ''' a fresh token, and one 4 minutes ago to get 401.
    ''' </summary>
    Public Shared ReadOnly TokenPar As New R_TokenGeneratorParameter With {
        .SecretCode = SecretCode, .TokenIssuer = TokenIssuer, .TokenAudience = TokenAudience,
        .ExpiredMode = R_ExpiredMode.Minutes, .ExpiredValue = 30, .ExpiredToleranceValueInMinutes = 2}

    Sub Application_Start()
        GlobalConfiguration.Configure(AddressOf Register)
        SetEntries(Application)
    End Sub

    Public Shared Sub Register(poConfig As HttpConfiguration)
        poConfig.Routes.MapHttpRoute("api", "api/{controller}/{action}")
        poConfig.Filters.Add(New R_ExceptionAttribute)
        poConfig.Filters.Add(New R_HdRequestAttribute)
    End Sub

    Public Shared Sub SetEntries(poApplication As HttpApplicationState)
        Dim loRoles As New R_RoleRepository
        ' Per the filter tests, the action rule wins over Orders.*, so Clerk may List but not
        ' Approve; role names compare ignoring case.
        loRoles.AddAction("Orders.*", "Admin", "Clerk")
        loRoles.AddAction("Orders.Approve", "Admin")
        poApplication("tokenpar") = TokenPar
        poApplication("rolerepository") = loRoles
    End Sub
End Class
