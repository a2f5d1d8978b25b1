' Builds and checks JSON Web Tokens and small encoded strings for a web API. R_GenerateToken and
' R_ValidateToken build the same HMAC-SHA256 key from a shared secret plus the trimmed, lowercased
' company and user ids, so a token validates only when the validator is given that same secret,
' company and user. Generation writes coid, userid and role claims plus issuer, audience and a
' lifetime computed by R_GetExpiredDate, and validation reads those claims back into
' R_TokenValidatorResult. R_GetJWT256Token instead signs a caller-supplied payload with a plain
' UTF-8 key. ConvertExceptiontoWebApiException turns any exception into a list of web API errors.
Imports System.Security.Cryptography
Imports Microsoft.IdentityModel.Tokens
Imports System.IdentityModel.Tokens.Jwt
Imports System.Text
Imports System.Security.Claims
Imports R_Common
Public Class R_WebAPIUtility

    ''' <summary>
    ''' Encodes the ASCII bytes of the input as Base64, so "ab" becomes bytes 0x61 0x62 and then
    ''' "YWI=". Non-ASCII characters become '?' first and do not round-trip.
    ''' </summary>
    Public Shared Function R_GetBase64String(pcParameter As String) As String
        Dim lcResult As String

        Dim laBytes As Byte()
        laBytes = System.Text.Encoding.ASCII.GetBytes(pcParameter)

        lcResult = Convert.ToBase64String(laBytes)

        Return lcResult
    End Function
    ''' <summary>
    ''' Keys HMAC-SHA256 with the ASCII bytes of the secret and hashes the ASCII bytes of the
    ''' message. The 32-byte digest comes back as a 44-character Base64 string.
    ''' </summary>
    Public Shared Function R_GetHMAC256(pcMessage As String, pcSecretKey As String) As String
        Dim encoding As New System.Text.ASCIIEncoding()
        Dim laKey As Byte() = encoding.GetBytes(pcSecretKey)
        Using hmacsha256 = New HMACSHA256(laKey)
            Dim laMessage As Byte() = encoding.GetBytes(pcMessage)
            Dim laHash As Byte() = hmacsha256.ComputeHash(laMessage)
            Return Convert.ToBase64String(laHash)
        End Using

    End Function


    ''' <summary>
    ''' Signs any claim dictionary with the UTF-8 bytes of the secret. Unlike R_GenerateToken, it
    ''' adds no issuer, audience or expiry unless the caller puts them in the payload.
    ''' </summary>
    Public Shared Function R_GetJWT256Token(poPayload As Dictionary(Of String, Object), pcSecretKey As String) As String
        Dim symmetricKey As New SymmetricSecurityKey(UTF8Encoding.UTF8.GetBytes(pcSecretKey))
        Dim signingCredentials As SigningCredentials = New SigningCredentials(symmetricKey, SecurityAlgorithms.HmacSha256Signature)

        Dim header As JwtHeader = New JwtHeader(signingCredentials)
        ' Forces the header's alg value to the short name HS256, whatever the credentials put
        ' there.
        header("alg") = "HS256"
        Dim jwtPayload As New JwtPayload()
        ' Each dictionary entry becomes one payload claim with its key as the claim name.
        For Each loItemDictionary In poPayload
            jwtPayload.Add(loItemDictionary.Key, loItemDictionary.Value)
        Next
        Dim signedJwt As New JwtSecurityToken(header, jwtPayload)
        Dim handler As New JwtSecurityTokenHandler()
        Dim lcToken As String

        lcToken = handler.WriteToken(signedJwt)

        Return lcToken.Trim()

    End Function

    Public Shared Function R_GenerateToken(psTokenParameter As R_TokenGeneratorParameter) As String
        Dim lcToken As String
        Dim symmetricKey As SymmetricSecurityKey
        Dim tokenHandler As JwtSecurityTokenHandler
        Dim signingCredential As SigningCredentials

        ' The key is the string from GetCompanyUserSecretKey, read as Encoding.Default bytes.
        ' R_ValidateToken builds it the same way, so any change here must be made there too or no
        ' token will validate.
        symmetricKey = New SymmetricSecurityKey(Encoding.Default.GetBytes(GetCompanyUserSecretKey(psTokenParameter.SecretCode, psTokenParameter.CoId, psTokenParameter.UserId)))
        tokenHandler = New JwtSecurityTokenHandler()
        signingCredential = New SigningCredentials(symmetricKey, SecurityAlgorithms.HmacSha256Signature)

        Dim claims As New List(Of Claim)

        claims.Add(New Claim("coid", psTokenParameter.CoId))
        claims.Add(New Claim("userid", psTokenParameter.UserId))
        ' The handler writes ClaimTypes.Role out under the short name "role", which is the name
        ' R_ValidateToken looks up.
        claims.Add(New Claim(ClaimTypes.Role, psTokenParameter.UserRole))

        Dim claimIdentity = New ClaimsIdentity(claims, "Custom")

        ' The token is valid from now until now plus the configured span; for example, Hours mode
        ' with value 8 expires eight hours after issue.
        Dim secTokenDesc As New SecurityTokenDescriptor With {
            .Audience = psTokenParameter.TokenAudience,
            .Issuer = psTokenParameter.TokenIssuer,
            .Subject = claimIdentity,
            .NotBefore = DateTime.UtcNow,
            .Expires = R_GetExpiredDate(psTokenParameter.ExpiredMode,
                                        psTokenParameter.ExpiredValue,
                                        DateTime.UtcNow),
            .SigningCredentials = signingCredential
            }

        Dim securityToken As SecurityToken
        securityToken = tokenHandler.CreateToken(secTokenDesc)
        lcToken = tokenHandler.WriteToken(securityToken)


        Return lcToken
    End Function

    ''' <summary>
    ''' Joins the trimmed secret with the trimmed, lowercased company and user ids. For example,
    ''' "k", " CO1 " and "Ann" give "kco1ann". A Nothing argument throws.
    ''' </summary>
    Private Shared Function GetCompanyUserSecretKey(pcSecretKey As String, pcCoId As String, pcUserId As String) As String
        Return pcSecretKey.Trim() + pcCoId.Trim().ToLower() + pcUserId.Trim().ToLower()
    End Function

    ''' <summary>
    ''' Checks the signature with the per-user key, and the issuer and audience against the
    ''' parameters. Lifetime is checked under the default TokenValidationParameters settings.
    ''' </summary>
    Public Shared Function R_ValidateToken(psTokenParameter As R_TokenValidatorParameter) As R_TokenValidatorResult
        Dim symmetricKey As SymmetricSecurityKey
        Dim tokenHandler As JwtSecurityTokenHandler
        Dim loReturn As R_TokenValidatorResult
        Dim loParameter As TokenValidationParameters
        Dim loToken As JwtSecurityToken

        symmetricKey = New SymmetricSecurityKey(Encoding.Default.GetBytes(GetCompanyUserSecretKey(psTokenParameter.SecretCode, psTokenParameter.CoId, psTokenParameter.UserId)))
        tokenHandler = New JwtSecurityTokenHandler()


        loParameter = New TokenValidationParameters() With {
            .ValidAudience = psTokenParameter.TokenAudience,
            .ValidIssuer = psTokenParameter.TokenIssuer,
            .IssuerSigningKey = symmetricKey
        }


        loToken = Nothing

        ' ValidateToken throws when any check fails, so callers get an exception rather than an
        ' empty result. On success, the output argument receives the parsed token.
        tokenHandler.ValidateToken(token:=psTokenParameter.TokenString, validationParameters:=loParameter, validatedToken:=loToken)

        ' If no token comes back, the structure is returned with default fields: Nothing strings
        ' and DateTime.MinValue dates.
        If loToken IsNot Nothing Then
            With loToken
                ' Claim names are matched ignoring case, and the first match wins. A missing claim
                ' leaves its field as Nothing.
                loReturn.CoId = .Claims().Where(Function(x) x.Type.Equals("coid", StringComparison.InvariantCultureIgnoreCase)).Select(Function(x) x.Value).FirstOrDefault()
                loReturn.UserId = .Claims().Where(Function(x) x.Type.Equals("userid", StringComparison.InvariantCultureIgnoreCase)).Select(Function(x) x.Value).FirstOrDefault()
                loReturn.UserRole = .Claims().Where(Function(x) x.Type.Equals("role", StringComparison.InvariantCultureIgnoreCase)).Select(Function(x) x.Value).FirstOrDefault()
                ' ValidFrom and ValidTo are read from the token's nbf and exp values, in UTC.
                loReturn.ActiveDate = .ValidFrom
                loReturn.ExpiredDate = .ValidTo

            End With
        End If
        Return loReturn
    End Function

    ''' <summary>
    ''' Offsets the start time by the count in the chosen unit: Weeks with 3 adds 21 days. Months
    ''' uses AddMonths, which clamps to the end of a shorter month. Negative counts move backward in
    ''' time.
    ''' </summary>
    Public Shared Function R_GetExpiredDate(peExpiredMode As R_ExpiredMode, pnExpiredValue As Integer, pdFrom As DateTime) As DateTime
        Select Case peExpiredMode
            Case R_ExpiredMode.Minutes
                Return pdFrom.AddMinutes(pnExpiredValue)
            Case R_ExpiredMode.Hours
                Return pdFrom.AddHours(pnExpiredValue)
            Case R_ExpiredMode.Days
                Return pdFrom.AddDays(pnExpiredValue)
            Case R_ExpiredMode.Weeks
                Return pdFrom.AddDays(pnExpiredValue * 7)
            Case R_ExpiredMode.Months
                Return pdFrom.AddMonths(pnExpiredValue)
            Case R_ExpiredMode.Years
                Return pdFrom.AddYears(pnExpiredValue)
        End Select

        ' A value outside the listed modes falls through to Nothing, which is DateTime.MinValue.
        Return Nothing
    End Function

    Public Enum R_ExpiredMode
        Minutes
        Hours
        Days
        Weeks
        Months
        Years
    End Enum

    ''' <summary>
    ''' Holds the claims and validity window read from a validated token.
    ''' </summary>
    Public Structure R_TokenValidatorResult
        Dim ActiveDate As DateTime
        Dim ExpiredDate As DateTime
        Dim CoId As String
        Dim UserId As String
        Dim UserRole As String
    End Structure

    ''' <summary>
    ''' Input to R_GenerateToken. SecretCode, CoId and UserId together form the signing key.
    ''' </summary>
    Public Structure R_TokenGeneratorParameter
        Dim SecretCode As String
        Dim TokenIssuer As String
        Dim TokenAudience As String
        Dim ExpiredMode As R_ExpiredMode
        Dim ExpiredValue As Integer
        Dim ExpiredToleranceValueInMinutes As Integer
        Dim CoId As String
        Dim UserId As String
        Dim UserRole As String
    End Structure
    ''' <summary>
    ''' Input to R_ValidateToken. SecretCode, CoId and UserId must equal the values used at
    ''' generation, or the signature check fails.
    ''' </summary>
    Public Structure R_TokenValidatorParameter
        Dim SecretCode As String
        Dim TokenIssuer As String
        Dim TokenAudience As String
        Dim TokenString As String
        Dim CoId As String
        Dim UserId As String
    End Structure

    ''' <summary>
    ''' An R_Exception gives one W_Error per ErrorList entry, taking ErrNo as the code and ErrDescp
    ''' as the message. Any other exception gives a single error with code "01" and its message.
    ''' </summary>
    Public Shared Function ConvertExceptiontoWebApiException(ex As Exception) As Exceptions
        Dim loReturn As New Exceptions
        loReturn.Errors = New List(Of W_Error)
        If TypeOf ex Is R_Exception Then
            loReturn.Errors.AddRange(DirectCast(ex, R_Exception).ErrorList.Select(
                                     Function(x) New W_Error With {.Code = x.ErrNo, .Message = x.ErrDescp}))
        Else
            loReturn.Errors.Add(New W_Error With {.Code = "01", .Message = ex.Message})
        End If


        Return loReturn
    End Function

End Class
