Imports System.IdentityModel.Tokens.Jwt
Imports Microsoft.IdentityModel.Tokens
Imports System.Security.Claims
Imports R_Common

''' <summary>
''' Issues and checks HMAC-SHA256 JWTs signed with a base64 secret read once from the
''' R_TokenManagerSecret app setting. A missing or non-base64 value makes both methods throw.
''' </summary>
Public Class R_TokenManager
    Private Shared _Secret As String = Configuration.ConfigurationManager.AppSettings("R_TokenManagerSecret")

    ''' <summary>
    ''' The token carries userid, username and encryptkey claims and expires one day after creation,
    ''' so a token made at 08:00 UTC expires at 08:00 UTC the next day. A Nothing UserId or UserName
    ''' makes Trim throw.
    ''' </summary>
    Public Shared Function R_GenerateToken(psCredential As R_TokenCredential) As String
        Dim tokenHandler = New JwtSecurityTokenHandler()
        Dim key = New SymmetricSecurityKey(Convert.FromBase64String(_Secret))
        Dim tokenDescriptor As SecurityTokenDescriptor

        Dim signingCredentials = New SigningCredentials(key, SecurityAlgorithms.HmacSha256Signature)


        Dim lcKeyEncrypt As String = R_Utility.Decrypt(KeyEncryptor.KeyEncryptorClass.GetKeyEncryptor(), R_Utility.Decrypt(KeyEncryptor.KeyEncryptorClass._Uyah, "Sollania"))


        Dim listclaimdata As New List(Of Claim)
        listclaimdata.Add(New Claim("userid", psCredential.UserId.Trim))
        listclaimdata.Add(New Claim("username", psCredential.UserName.Trim))
        listclaimdata.Add(New Claim("encryptkey", lcKeyEncrypt.Trim))


        Dim claimsIdentity As ClaimsIdentity = New ClaimsIdentity(listclaimdata, "Custom")

        tokenDescriptor = New SecurityTokenDescriptor() With _
            {
                .Subject = claimsIdentity,
                .Expires = Date.UtcNow + New TimeSpan(1, 0, 0, 0),
                .SigningCredentials = signingCredentials
            }

        Dim tokensecure As SecurityToken = tokenHandler.CreateToken(tokenDescriptor)
        Dim tokenstring As String = tokenHandler.WriteToken(tokensecure)

        Return tokenstring
    End Function

    ''' <summary>
    ''' Issuer and audience are not checked, and an expiry is required. ValidateToken throws for a
    ''' token it rejects, so callers see an exception rather than a result.
    ''' </summary>
    Public Shared Function R_ValidateToken(poToken As String) As R_TokenCredential

        Dim loResult As New R_TokenCredential

        Dim key = New SymmetricSecurityKey(Convert.FromBase64String(_Secret))
        Dim handler = New JwtSecurityTokenHandler()

        Dim validationParameters As New TokenValidationParameters
        validationParameters.RequireExpirationTime = True
        validationParameters.ValidateIssuer = False
        validationParameters.ValidateAudience = False
        validationParameters.IssuerSigningKey = key

        Dim jsecToken As JwtSecurityToken = Nothing
        handler.ValidateToken(poToken, validationParameters, jsecToken)

        If Not jsecToken Is Nothing Then

            ' Claim types match case-insensitively. A missing claim leaves its field Nothing.
            loResult.UserId = jsecToken.Claims.Where(Function(x) x.Type.Equals("userid", StringComparison.InvariantCultureIgnoreCase)).Select(Function(x) x.Value).FirstOrDefault
            loResult.UserName = jsecToken.Claims.Where(Function(x) x.Type.Equals("username", StringComparison.InvariantCultureIgnoreCase)).Select(Function(x) x.Value).FirstOrDefault
            loResult.EncryptKey = jsecToken.Claims.Where(Function(x) x.Type.Equals("encryptkey", StringComparison.InvariantCultureIgnoreCase)).Select(Function(x) x.Value).FirstOrDefault

            ' Expired compares the current UTC time with the token's ValidTo.
            If DateTime.UtcNow > jsecToken.ValidTo Then
                loResult.Expired = True
            Else
                loResult.Expired = False
            End If
        End If

        ' If no token came back, the result keeps its defaults: Expired is False and every string
        ' field is Nothing.
        Return loResult
    End Function


    ''' <summary>
    ''' A structure, so each caller gets its own copy of the values.
    ''' </summary>
    Public Structure R_TokenCredential
        Public UserId As String
        Public UserName As String
        Public Expired As Boolean
        Public EncryptKey As String
    End Structure


End Class
