Imports System.Globalization
Imports System.Threading
Imports System.Web.Http.Controllers
Imports System.Web.Http.Filters
Imports R_Common

Public Class R_HdRequestAttribute
    Inherits ActionFilterAttribute

    ''' <summary>
    ''' Sets the thread's UI culture from Accept-Language, or English when the header is absent. It
    ''' then forces '.' decimal, ',' group and ':' time separators and makes this culture the
    ''' formatting culture too.
    ''' </summary>
    Public Overrides Sub OnActionExecuting(actionContext As HttpActionContext)
        Logger.Log.Debug("start")

        Dim leCulture As eCulture = eCulture.Eng
        If actionContext.Request.Headers.AcceptLanguage IsNot Nothing Then
            leCulture = R_Culture.R_GetCultureEnum(actionContext.Request.Headers.AcceptLanguage.ToString)
        End If

        ' A CultureInfo built with New is writable, which is why its NumberFormat and
        ' DateTimeFormat can be changed in place below.
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(R_Culture.R_GetCulture(leCulture).ToString)
        Dim loNumberFormat As System.Globalization.NumberFormatInfo = System.Threading.Thread.CurrentThread.CurrentUICulture.NumberFormat
        loNumberFormat.NumberDecimalSeparator = "."
        loNumberFormat.CurrencyDecimalSeparator = "."
        loNumberFormat.PercentDecimalSeparator = "."
        loNumberFormat.NumberGroupSeparator = ","
        loNumberFormat.CurrencyGroupSeparator = ","
        loNumberFormat.PercentGroupSeparator = ","

        loNumberFormat = Nothing

        Dim loDateFormat As System.Globalization.DateTimeFormatInfo = System.Threading.Thread.CurrentThread.CurrentUICulture.DateTimeFormat
        loDateFormat.TimeSeparator = ":"
        loDateFormat = Nothing

        ' Sharing the same instance means parsing and formatting use the overrides: 1234.5 prints
        ' as '1,234.5' even for a culture that would print '1.234,5'.
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Threading.Thread.CurrentThread.CurrentUICulture


        MyBase.OnActionExecuting(actionContext)
        Logger.Log.Debug("end")
    End Sub

End Class
