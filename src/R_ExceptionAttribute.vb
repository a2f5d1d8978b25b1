Imports System.Web.Http.Filters
Imports R_Common
Imports R_WebAPIUtility
Imports System.Net

Public Class R_ExceptionAttribute
    Inherits ExceptionFilterAttribute

    ''' <summary>
    ''' Replaces the response for any unhandled action exception with a 500. Its body is the
    ''' converted Exceptions object as JSON, and its reason phrase is 'R_Exception'.
    ''' </summary>
    Public Overrides Sub OnException(context As HttpActionExecutedContext)
        Logger.Log.Debug("start")

        If context IsNot Nothing Then
            context.Response = New Http.HttpResponseMessage(HttpStatusCode.InternalServerError) With _
                {
                    .Content = New Http.ObjectContent(Of Exceptions)(ConvertExceptiontoWebApiException(context.Exception), New Http.Formatting.JsonMediaTypeFormatter()),
                    .ReasonPhrase = "R_Exception"
                }
        End If


        MyBase.OnException(context)
        Logger.Log.Debug("end")
    End Sub
End Class
