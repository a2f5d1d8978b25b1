Imports System.Web
Imports System.Web.Http
Imports System.Web.Http.Controllers
Imports System.Web.Http.Filters
Imports R_Common
Imports R_WebAPIUtility
Imports System.Net
Imports System.Net.Http

''' <summary>
''' Authorization filter that validates the token with R_TokenManager and asks the injected
''' R_IMISAuthorizationService whether the token's user may call this controller. It is also an
''' action filter, so the user id and key it extracts survive parameter binding.
''' </summary>
Public Class MISAuthenticationAttribute
    Inherits AuthorizationFilterAttribute
    Implements IActionFilter

    Private _Authorizator As R_IMISAuthorizationService

    ''' <summary>
    ''' Private, so every instance needs an authorizer. An interface argument cannot be given in
    ''' attribute syntax, so instances are created in code.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Sub New(poAuthorizator As R_IMISAuthorizationService)
        _Authorizator = poAuthorizator
    End Sub

    Public Overrides Sub OnAuthorization(actionContext As HttpActionContext)
        Dim loEx As New R_Exception
        Try

            Logger.Log.Debug("Start")

            Dim loParameter As R_MIS_AuthorizationPar

            If actionContext.Request.Headers.Authorization Is Nothing Then
                loEx.Add("01", "Token not found")
                Exit Try
            End If
            ' R_ValidateToken throws on a token it cannot validate, and the outer Catch turns that
            ' into a 401.
            Dim lcToken As String = actionContext.Request.Headers.Authorization.ToString().Trim


            If Not actionContext.Request.Headers.Contains("CompanyId") Then
                loEx.Add("01a", "Token not complete")
                Exit Try
            End If

            ' Only CompanyId comes from a header; the user id comes from the token's claims.
            loParameter.CoId = actionContext.Request.Headers.GetValues("CompanyId").First().Trim()

            Dim loResult As R_TokenManager.R_TokenCredential = R_TokenManager.R_ValidateToken(lcToken)

            If loResult.Expired Then
                loEx.Add("03", "Token Expired")
                Exit Try
            End If

            loParameter.UserId = loResult.UserId
            ' The service id is the controller name in its original case, so any case handling is
            ' left to the authorizer.
            loParameter.ServiceId = actionContext.ControllerContext.ControllerDescriptor.ControllerName.Trim()

            ' Any exception from IsValid or from the argument writes becomes 'forbidden', so it
            ' yields 403 rather than 401.
            Try
                Dim llHasAccess As Boolean = _Authorizator.IsValid(loParameter)

                If Not llHasAccess Then
                    loEx.Add("forbidden", "Not Authorized for service " + loParameter.ServiceId)
                    Exit Try
                End If

                ' Action parameters named userid and encryptkey receive these values. A copy of
                ' the whole argument set is kept in the request properties under this type's full
                ' name.
                actionContext.ActionArguments("userid") = loParameter.UserId.Trim
                actionContext.ActionArguments("encryptkey") = loResult.EncryptKey.Trim
                actionContext.Request.Properties(GetType(MISAuthenticationAttribute).FullName) = New Dictionary(Of String, Object)(actionContext.ActionArguments)


            Catch ex As Exception
                loEx.Add("forbidden", "Not Authorized for service " + loParameter.ServiceId)
            End Try
        Catch ex As Exception
            loEx.Add(ex)
        End Try


        If loEx.Haserror Then

            Dim loErrorFirst As R_Error = loEx.ErrorList.FirstOrDefault
            ' Only the first error decides between 403 and 401.
            If loErrorFirst.ErrNo.Equals("forbidden", StringComparison.InvariantCultureIgnoreCase) Then
                actionContext.Response = actionContext.Request.CreateResponse(HttpStatusCode.Forbidden, ConvertExceptiontoWebApiException(loEx))

            Else
                actionContext.Response = actionContext.Request.CreateResponse(HttpStatusCode.Unauthorized, ConvertExceptiontoWebApiException(loEx))
            End If

            Logger.Log.Error(loEx)
        End If

        MyBase.OnAuthorization(actionContext)

        Logger.Log.Debug("end")
    End Sub

    ' Parameter binding runs after authorization: set the token's userid and encryptkey again before the action.
    Public Function ExecuteActionFilterAsync(actionContext As HttpActionContext, cancellationToken As Threading.CancellationToken, continuation As Func(Of Threading.Tasks.Task(Of HttpResponseMessage))) As Threading.Tasks.Task(Of HttpResponseMessage) Implements IActionFilter.ExecuteActionFilterAsync
        ' Properties holds the copy only when authorization succeeded. Without it, arguments are
        ' left as bound.
        Dim loArguments As Object = Nothing
        If actionContext.Request.Properties.TryGetValue(GetType(MISAuthenticationAttribute).FullName, loArguments) Then
            For Each loArgument As KeyValuePair(Of String, Object) In loArguments
                actionContext.ActionArguments(loArgument.Key) = loArgument.Value
            Next
        End If
        Return continuation()
    End Function


End Class
