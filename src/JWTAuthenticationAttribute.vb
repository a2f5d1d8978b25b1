Imports System.Web
Imports System.Web.Http
Imports System.Web.Http.Controllers
Imports System.Web.Http.Filters
Imports R_Common
Imports R_WebAPIUtility
Imports System.Net
Imports System.Net.Http

''' <summary>
''' Authorization filter that validates the JWT from the Authorization header together with the
''' CompanyId and UserId headers. It then checks the caller's role against the R_RoleRepository kept
''' in application state. Failures become the response instead of escaping.
''' </summary>
Public Class JWTAuthenticationAttribute
    Inherits AuthorizationFilterAttribute

    Private _TokenParameter As R_TokenValidatorParameter

    Public Sub New()

    End Sub

    Public Sub New(psTokenParameter As R_TokenValidatorParameter)
        _TokenParameter = psTokenParameter
    End Sub

    ''' <summary>
    ''' Each check adds to loEx and leaves with Exit Try, so the response block below always runs.
    ''' The first error's ErrNo picks the outcome: 'expired' gives 419 with a fresh token,
    ''' 'forbidden' gives 403, and anything else gives 401. With no error, Response stays unset and
    ''' the action runs.
    ''' </summary>
    Public Overrides Sub OnAuthorization(actionContext As HttpActionContext)
        Dim loEx As New R_Exception
        Dim loResult As R_TokenValidatorResult
        Dim lcExpiredRole As String = ""
        Dim lcCoId As String = ""
        Dim lcUserId As String = ""
        Try

            Logger.Log.Debug("Start")

            If actionContext.Request.Headers.Authorization Is Nothing Then
                loEx.Add("01", "Token not found")
                Exit Try
            End If

            ' Both headers are required. Only the first value of each is used, trimmed.
            If Not actionContext.Request.Headers.Contains("CompanyId") Then
                loEx.Add("01a", "Token not complete")
                Exit Try
            End If

            lcCoId = actionContext.Request.Headers.GetValues("CompanyId").First().Trim()


            If Not actionContext.Request.Headers.Contains("UserId") Then
                loEx.Add("01b", "Token not complete")
                Exit Try
            End If

            lcUserId = actionContext.Request.Headers.GetValues("UserId").First().Trim()

            ' ToString of the Authorization header gives scheme and value together, e.g. 'Bearer
            ' abc', and that whole text becomes TokenString.
            Dim lcTokenString As String = actionContext.Request.Headers.Authorization.ToString()

            Dim loTokenParamValidator As R_TokenValidatorParameter
            loTokenParamValidator.SecretCode = _TokenParameter.SecretCode
            loTokenParamValidator.TokenIssuer = _TokenParameter.TokenIssuer
            loTokenParamValidator.TokenAudience = _TokenParameter.TokenAudience
            loTokenParamValidator.TokenString = lcTokenString
            loTokenParamValidator.CoId = lcCoId
            loTokenParamValidator.UserId = lcUserId

            ' Validation failures are recorded rather than rethrown, with the inner message when
            ' there is one. The Haserror check below then stops before loResult is read.
            Try
                loResult = R_ValidateToken(loTokenParamValidator)
            Catch ex As Exception
                loEx.Add("02", "Token not valid")
                loEx.Add("02a", ex.Message)
                If ex.InnerException IsNot Nothing Then
                    loEx.Add("02a", ex.InnerException.Message)
                End If
            End Try

            If loEx.Haserror Then
                Exit Try
            End If


            ' Past ExpiredDate the token is either refused or refreshed. With ExpiredDate 10:00
            ' and ExpiredToleranceValueInMinutes 30, a request at 10:20 gets a new token with
            ' status 419, while one at 10:31 gets '03' and 401.
            If DateTime.UtcNow > loResult.ExpiredDate Then

                Dim loTokenPar As R_TokenGeneratorParameter = CType(System.Web.HttpContext.Current.Application("tokenpar"), R_TokenGeneratorParameter)

                If DateTime.UtcNow > loResult.ExpiredDate.AddMinutes(loTokenPar.ExpiredToleranceValueInMinutes) Then

                    loEx.Add("03", "Token Expired")
                Else

                    lcExpiredRole = "system"

                    If Not String.IsNullOrWhiteSpace(loResult.UserRole) Then
                        lcExpiredRole = loResult.UserRole
                    End If

                    ' 'expired' is a marker, not a failure text. loEx is empty at this point, so
                    ' this entry is the first error and the 419 branch below picks it up; the role
                    ' check is skipped.
                    loEx.Add("expired", "")

                End If

                Exit Try
            End If


            'check otorisasi
            CheckAuthorization(actionContext, loResult.UserRole)

        Catch ex As Exception
            ' Errors raised from CheckAuthorization, including its 'forbidden' refusal, are added
            ' here. The 403 branch depends on that code staying first.
            loEx.Add(ex)
        End Try

        If loEx.Haserror Then
            Dim loErrorFirst As R_Error = loEx.ErrorList.FirstOrDefault
            If loErrorFirst.ErrNo.Equals("expired", StringComparison.InvariantCultureIgnoreCase) Then

                ' Reuses the generator settings kept in application state, stamped with this
                ' request's company, user and role (the old role, or 'system' if blank), to issue
                ' the token that forms the 419 body.
                Dim loTokenPar As R_TokenGeneratorParameter = CType(System.Web.HttpContext.Current.Application("tokenpar"), R_TokenGeneratorParameter)

                loTokenPar.CoId = lcCoId
                loTokenPar.UserId = lcUserId

                loTokenPar.UserRole = lcExpiredRole.Trim


                Dim lcToken As String = R_GenerateToken(loTokenPar)

                actionContext.Response = actionContext.Request.CreateResponse(CType(419, HttpStatusCode), lcToken)

            ElseIf loErrorFirst.ErrNo.Equals("forbidden", StringComparison.InvariantCultureIgnoreCase) Then
                actionContext.Response = actionContext.Request.CreateResponse(HttpStatusCode.Forbidden, ConvertExceptiontoWebApiException(loEx))
            Else
                actionContext.Response = actionContext.Request.CreateResponse(HttpStatusCode.Unauthorized, ConvertExceptiontoWebApiException(loEx))
            End If

            Logger.Log.Error(loEx)
        End If

        MyBase.OnAuthorization(actionContext)

        Logger.Log.Debug("end")
    End Sub

    ''' <summary>
    ''' Looks up the allowed roles for 'controller.action' in lowercase, falling back to
    ''' 'controller.*'. An action registered under neither key, or a missing repository, is left
    ''' unrestricted. A refusal is recorded in loEx and handed to OnAuthorization through
    ''' ThrowExceptionIfErrors.
    ''' </summary>
    Private Sub CheckAuthorization(actionContext As HttpActionContext, pcRole As String)
        Dim loEx As New R_Exception

        Try

            Logger.Log.Debug("Start")

            Dim lcControllerName As String = actionContext.ControllerContext.ControllerDescriptor.ControllerName.Trim
            Dim lcActionName As String = actionContext.ActionDescriptor.ActionName.Trim

            Dim lcFullName As String = lcControllerName + "." + lcActionName

            lcFullName = lcFullName.ToLower

            'checking role for actions
            Dim loRolerepo As R_RoleRepository = CType(System.Web.HttpContext.Current.Application("rolerepository"), R_RoleRepository)

            If loRolerepo Is Nothing Then
                Exit Try
            End If

            Dim isactionregisteredforauthorization As Boolean = False
            ' E.g. controller Orders, action Post: 'orders.post' is tried first. If only
            ' 'orders.*' is registered, that entry's roles apply and its name appears in the
            ' message.
            If loRolerepo.Actions.ContainsKey(lcFullName) Then
                isactionregisteredforauthorization = True

            Else
                Dim controllerwithstar As String = lcControllerName + ".*"
                controllerwithstar = controllerwithstar.ToLower

                If loRolerepo.Actions.ContainsKey(controllerwithstar) Then
                    isactionregisteredforauthorization = True
                    lcFullName = controllerwithstar
                End If
            End If

            If isactionregisteredforauthorization = False Then
                Exit Try
            End If

            ' Roles are stored lowercased, so the caller's role is lowercased before the match. A
            ' Nothing role makes ToLower throw, which the Catch records, and the request is
            ' refused.
            If loRolerepo.Actions(lcFullName).Contains(pcRole.ToLower) = False Then
                loEx.Add("forbidden", "Not Authorized for action " + lcFullName)
                Exit Try
            End If


        Catch ex As Exception
            loEx.Add(ex)
        End Try

        If loEx.Haserror Then
            Logger.Log.Error(loEx)
        End If

        loEx.ThrowExceptionIfErrors()

        Logger.Log.Debug("End")
    End Sub

End Class

''' <summary>
''' Shares one R_LoggerBase, created once per AppDomain, for every filter in these files. The
''' private constructor prevents instances.
''' </summary>
Public Class Logger
    Private Shared loLogger As R_LoggerBase = New R_LoggerBase(GetType(Logger))

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Log() As R_LoggerBase
        Get
            Return loLogger
        End Get
    End Property
End Class
