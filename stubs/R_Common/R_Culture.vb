' Stand-in for the maker's R_Common library: the cultures a request may ask for.
Imports System.Globalization

Public Enum eCulture
    Eng
    Ind
End Enum

Public Class R_Culture
    ' First language of an Accept-Language header that is known; Eng otherwise.
    Public Shared Function R_GetCultureEnum(pcAcceptLanguage As String) As eCulture
        For Each lcLanguage In If(pcAcceptLanguage, "").Split(","c)
            Select Case lcLanguage.Split(";"c)(0).Trim.Split("-"c)(0).ToLower
                Case "en"
                    Return eCulture.Eng
                Case "id"
                    Return eCulture.Ind
            End Select
        Next
        Return eCulture.Eng
    End Function

    Public Shared Function R_GetCulture(peCulture As eCulture) As CultureInfo
        If peCulture = eCulture.Ind Then Return New CultureInfo("id-ID")
        Return New CultureInfo("en-US")
    End Function
End Class
