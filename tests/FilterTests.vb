Imports System.IdentityModel.Tokens.Jwt
Imports System.Net
Imports System.Net.Http
Imports System.Security.Claims
Imports System.Threading
Imports System.Web
Imports System.Web.Http
Imports System.Web.Http.Controllers
Imports System.Web.Http.Filters
Imports System.Web.Http.Routing
Imports Example
Imports Microsoft.IdentityModel.Tokens
Imports Newtonsoft.Json

' Sets HttpContext.Current: every such class belongs to this collection.
<Collection("HttpContext")>
Public Class FilterTests
    ''' <summary>
    ''' Each test instance registers its own configuration as the application does, so F3 and F4 can
    ''' take the global filters out of it.
    ''' </summary>
    Private ReadOnly _Config As New HttpConfiguration

    Public Sub New()
        ' The test domain stands as an ASP.NET application root, so that System.Web's configuration,
        ' which replaces the domain's once HttpContext is made, answers threads with no request too.
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        WebApiApplication.Register(_Config)
        ' A bare HttpContext gives HttpContext.Current an Application state for SetEntries to fill
        ' with the token parameter and role repository.
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/", ""), New HttpResponse(IO.TextWriter.Null))
        WebApiApplication.SetEntries(HttpContext.Current.Application)
    End Sub

    ''' <summary>
    ''' Builds an action context without the pipeline: headers come as name, value pairs, so an odd
    ''' count throws; the controller name is the type name without Controller, and the action is
    ''' found by method name.
    ''' </summary>
    Private Function Context(poController As Type, pcAction As String, ParamArray paHeaders() As String) As HttpActionContext
        Dim loRequest As New HttpRequestMessage(HttpMethod.Get, "http://localhost/api/x")
        For i = 0 To paHeaders.Length - 1 Step 2
            ' TryAddWithoutValidation lets a malformed token and custom headers pass without
            ' format checks.
            loRequest.Headers.TryAddWithoutValidation(paHeaders(i), paHeaders(i + 1))
        Next
        loRequest.SetConfiguration(_Config)
        Dim loDescriptor As New HttpControllerDescriptor(_Config, poController.Name.Replace("Controller", ""), poController)
        Dim loControllerContext As New HttpControllerContext(_Config, New HttpRouteData(New HttpRoute), loRequest) With {.ControllerDescriptor = loDescriptor}
        Return New HttpActionContext(loControllerContext, New ReflectedHttpActionDescriptor(loDescriptor, poController.GetMethod(pcAction)))
    End Function

    Private Shared Function Body(poContext As HttpActionContext) As String
        Return poContext.Response.Content.ReadAsStringAsync().Result
    End Function

    Private Shared Function Codes(poContext As HttpActionContext) As String
        ' Reads the body as the Exceptions JSON and joins its error codes with commas, e.g.
        ' 02,02a.
        Return String.Join(",", JsonConvert.DeserializeObject(Of Exceptions)(Body(poContext)).Errors.Select(Function(x) x.Code))
    End Function

    Private Shared Function Jwt(pcUserId As String, pcRole As String) As String
        ' Goes through TokenController, so tokens carry company rcd and the application's secret
        ' and lifetime.
        Return New TokenController().Jwt("rcd", pcUserId, pcRole)
    End Function

    ''' <summary>
    ''' Calls OnAuthorization directly; a Response left Nothing means the filter lets the action
    ''' run, otherwise it holds the refusal.
    ''' </summary>
    Private Function Authorized(poFilter As AuthorizationFilterAttribute, poController As Type, pcAction As String, ParamArray paHeaders() As String) As HttpActionContext
        Dim loContext = Context(poController, pcAction, paHeaders)
        poFilter.OnAuthorization(loContext)
        Return loContext
    End Function

    Private Function OrdersAuthorized(pcAction As String, pcToken As String, Optional pcUserId As String = "tom") As HttpActionContext
        ' The UserId header defaults to the token's user; passing another user checks that the
        ' token must belong to the header's user.
        Return Authorized(New ExampleJwtAttribute, GetType(OrdersController), pcAction, "Authorization", pcToken, "CompanyId", "rcd", "UserId", pcUserId)
    End Function

    ' A token of rcd/tom without role, signed as R_GenerateToken signs, that expired some minutes ago.
    Private Shared Function ExpiredToken(pnMinutesAgo As Integer) As String
        ' notBefore and issuedAt lie 30 minutes back and expiry pnMinutesAgo back; with TokenPar's
        ' 2-minute tolerance, 1 minute gives 419 and a fresh token, 4 minutes gives 401 with code
        ' 03. The key joins secret, company and user.
        Dim loKey As New SymmetricSecurityKey(Text.Encoding.Default.GetBytes(WebApiApplication.SecretCode + "rcdtom"))
        Dim loHandler As New JwtSecurityTokenHandler
        Return loHandler.WriteToken(loHandler.CreateJwtSecurityToken(WebApiApplication.TokenIssuer, WebApiApplication.TokenAudience,
            New ClaimsIdentity({New Claim("coid", "rcd"), New Claim("userid", "tom")}), DateTime.UtcNow.AddMinutes(-30),
            DateTime.UtcNow.AddMinutes(-pnMinutesAgo), DateTime.UtcNow.AddMinutes(-30), New SigningCredentials(loKey, SecurityAlgorithms.HmacSha256)))
    End Function

    <Fact>
    Public Sub F1_Jwt_ValidTokenWithRegisteredRoleRunsAction()
        Assert.Null(OrdersAuthorized("Approve", Jwt("tom", "Admin")).Response)
    End Sub

    ''' <summary>
    ''' The code steps as headers are added: none gives 01, Authorization alone 01a, Authorization
    ''' and CompanyId 01b, so each points to the first header still missing.
    ''' </summary>
    <Theory>
    <InlineData("01")>
    <InlineData("01a", "Authorization", "x.y.z")>
    <InlineData("01b", "Authorization", "x.y.z", "CompanyId", "rcd")>
    Public Sub Jwt_MissingHeaders(pcCode As String, ParamArray paHeaders() As String)
        Dim loContext = Authorized(New ExampleJwtAttribute, GetType(OrdersController), "List", paHeaders)
        Assert.Equal(HttpStatusCode.Unauthorized, loContext.Response.StatusCode)
        Assert.Equal(pcCode, Codes(loContext))
    End Sub

    <Fact>
    Public Sub Jwt_TokenOfAnotherUserIsNotValid()
        ' StartsWith allows further codes after 02,02a; a token for one user fails under another
        ' UserId.
        Dim loContext = OrdersAuthorized("List", Jwt("tom", "admin"), "ann")
        Assert.Equal(HttpStatusCode.Unauthorized, loContext.Response.StatusCode)
        Assert.StartsWith("02,02a", Codes(loContext))
    End Sub

    <Fact>
    Public Sub Jwt_RoleRules_ActionRuleBeforeControllerStar()
        ' Clerk is listed for Orders.* but not for Orders.Approve, so the 403 shows the action
        ' rule is used in place of the star; guest has neither.
        Dim loContext = OrdersAuthorized("Approve", Jwt("tom", "clerk"))
        Assert.Equal(HttpStatusCode.Forbidden, loContext.Response.StatusCode)
        Assert.Equal("forbidden", Codes(loContext))
        Assert.Null(OrdersAuthorized("List", Jwt("tom", "Clerk")).Response)
        Assert.Equal(HttpStatusCode.Forbidden, OrdersAuthorized("List", Jwt("tom", "guest")).Response.StatusCode)
    End Sub

    <Fact>
    Public Sub Jwt_ExpiredWithinToleranceGivesFreshToken()
        ' 419 has no HttpStatusCode member, hence the Integer cast; the body is a JSON string
        ' holding a new token that validates for the same company and user, with role system and a
        ' full 30-minute life.
        Dim loContext = OrdersAuthorized("List", ExpiredToken(1))
        Assert.Equal(419, CInt(loContext.Response.StatusCode))
        Dim loResult = R_ValidateToken(TokenTests.Validator(JsonConvert.DeserializeObject(Of String)(Body(loContext)),
            WebApiApplication.SecretCode, "rcd", "tom", WebApiApplication.TokenIssuer, WebApiApplication.TokenAudience))
        Assert.Equal("system", loResult.UserRole)
        Assert.True(loResult.ExpiredDate > DateTime.UtcNow.AddMinutes(29))
    End Sub

    <Fact>
    Public Sub Jwt_ExpiredPastTolerance()
        Dim loContext = OrdersAuthorized("List", ExpiredToken(4))
        Assert.Equal(HttpStatusCode.Unauthorized, loContext.Response.StatusCode)
        Assert.Equal("03", Codes(loContext))
    End Sub

    Private Function ReportAuthorized(ParamArray paHeaders() As String) As HttpActionContext
        Return Authorized(New ExampleMisAttribute, GetType(ReportController), "Show", paHeaders)
    End Function

    <Fact>
    Public Sub F2_Mis_AcceptedHandsOnUserAndKey()
        ' A valid MIS token with the company header passes, and the filter puts the token's user
        ' and an encryption key into the action arguments.
        Dim loContext = ReportAuthorized("Authorization", New TokenController().Mis("tom", "Tom"), "CompanyId", "rcd")
        Assert.Null(loContext.Response)
        Assert.Equal("tom", loContext.ActionArguments("userid"))
        Assert.False(String.IsNullOrEmpty(CStr(loContext.ActionArguments("encryptkey"))))

        ' through the pipeline, where parameter binding follows authorization: the token's user, not the query's
        Dim loRequest As New HttpRequestMessage(HttpMethod.Get, "http://localhost/api/report/show?userid=ann")
        loRequest.Headers.TryAddWithoutValidation("Authorization", New TokenController().Mis("tom", "Tom"))
        loRequest.Headers.Add("CompanyId", "rcd")
        Using loClient As New HttpClient(New HttpServer(_Config))
            ' Through HttpServer the query's userid is replaced by the token's; the reply, a
            ' JSON-quoted string, must carry the same encryption key the direct call got, though
            ' the token here is generated anew.
            Assert.Equal($"""tom {loContext.ActionArguments("encryptkey")}""", loClient.SendAsync(loRequest).Result.Content.ReadAsStringAsync().Result)
        End Using
    End Sub

    <Fact>
    Public Sub Mis_MissingHeadersBadTokenAndRefusedService()
        ' Missing headers give the same codes as the JWT filter; a user absent from
        ' ExampleAuthorizationService's table gets 403 forbidden.
        Assert.Equal("01", Codes(ReportAuthorized()))
        Assert.Equal("01a", Codes(ReportAuthorized("Authorization", "x.y.z")))
        Assert.Equal(HttpStatusCode.Unauthorized, ReportAuthorized("Authorization", "x.y.z", "CompanyId", "rcd").Response.StatusCode)
        Dim loContext = ReportAuthorized("Authorization", New TokenController().Mis("bob", "Bob"), "CompanyId", "rcd")
        Assert.Equal(HttpStatusCode.Forbidden, loContext.Response.StatusCode)
        Assert.Equal("forbidden", Codes(loContext))
    End Sub

    <Fact>
    Public Sub F3_Exception_GivesCodedErrorsAs500()
        ' Record.Exception captures what Fail throws without failing the test; Single requires
        ' exactly one R_ExceptionAttribute among the registered global filters.
        Dim loContext As New HttpActionExecutedContext(Context(GetType(OrdersController), "Fail"), Record.Exception(Function() New OrdersController().Fail()))
        _Config.Filters.Select(Function(x) x.Instance).OfType(Of R_ExceptionAttribute).Single().OnException(loContext)
        Assert.Equal(HttpStatusCode.InternalServerError, loContext.Response.StatusCode)
        ' The reason phrase is the exception's type name, and each error entry keeps its code and
        ' message.
        Assert.Equal("R_Exception", loContext.Response.ReasonPhrase)
        Assert.Equal("{""Errors"":[{""Code"":""E01"",""Message"":""Order not found""}]}", loContext.Response.Content.ReadAsStringAsync().Result)
    End Sub

    ''' <summary>
    ''' The id-ID request gets the Indonesian long date, while an unknown fr-FR and a missing header
    ''' both fall back to English; the number part is the same in every row.
    ''' </summary>
    <Theory>
    <InlineData("1,234,567.89 Rabu, 31 Januari 2024 13:05", "id-ID,id;q=0.9,en;q=0.8")>
    <InlineData("1,234,567.89 Wednesday, January 31, 2024 13:05", "fr-FR")>
    <InlineData("1,234,567.89 Wednesday, January 31, 2024 13:05")>
    Public Sub F4_Culture_FromAcceptLanguage(pcExpected As String, ParamArray paLanguage() As String)
        ' OnActionExecuting changes the thread's culture, so it is saved and restored, else later
        ' tests on the same thread would format differently.
        Dim loCulture = Thread.CurrentThread.CurrentCulture
        Try
            Dim loContext = Context(GetType(OrdersController), "List", paLanguage.SelectMany(Function(x) {"Accept-Language", x}).ToArray())
            _Config.Filters.Select(Function(x) x.Instance).OfType(Of R_HdRequestAttribute).Single().OnActionExecuting(loContext)
            Assert.Equal(pcExpected, New OrdersController().List())
        Finally
            Thread.CurrentThread.CurrentCulture = loCulture
            Thread.CurrentThread.CurrentUICulture = loCulture
        End Try
    End Sub
End Class
