Imports System.IdentityModel.Tokens.Jwt
Imports System.Text
Imports Microsoft.IdentityModel.Tokens

Public Class TokenTests
    ''' <summary>
    ''' Generator parameters with a 2-hour life, issuer iss and audience aud, which Validator's
    ''' defaults match; role defaults to admin.
    ''' </summary>
    Friend Shared Function Par(pcSecret As String, pcCoId As String, pcUserId As String, Optional pcRole As String = "admin") As R_TokenGeneratorParameter
        Return New R_TokenGeneratorParameter With {.SecretCode = pcSecret, .TokenIssuer = "iss", .TokenAudience = "aud",
            .ExpiredMode = R_ExpiredMode.Hours, .ExpiredValue = 2, .CoId = pcCoId, .UserId = pcUserId, .UserRole = pcRole}
    End Function

    Friend Shared Function Validator(pcToken As String, pcSecret As String, pcCoId As String, pcUserId As String,
                                     Optional pcIssuer As String = "iss", Optional pcAudience As String = "aud") As R_TokenValidatorParameter
        Return New R_TokenValidatorParameter With {.SecretCode = pcSecret, .TokenIssuer = pcIssuer, .TokenAudience = pcAudience,
            .TokenString = pcToken, .CoId = pcCoId, .UserId = pcUserId}
    End Function

    <Fact>
    Public Sub L1_GenerateToken_CarriesClaimsIssuerAudienceAndLifetime()
        ' One second of slack, since token times are whole seconds and ValidFrom can fall just
        ' before the exact current time.
        Dim ldBefore = DateTime.UtcNow.AddSeconds(-1)
        Dim loToken = New JwtSecurityTokenHandler().ReadJwtToken(R_GenerateToken(Par("secret-of-sixteen-bytes", "RCD", "tom")))
        Assert.Equal("RCD", loToken.Claims.First(Function(x) x.Type = "coid").Value)
        Assert.Equal("tom", loToken.Claims.First(Function(x) x.Type = "userid").Value)
        Assert.Equal("admin", loToken.Claims.First(Function(x) x.Type = "role").Value)
        Assert.Equal("iss", loToken.Issuer)
        Assert.Equal("aud", loToken.Audiences.Single())
        Assert.InRange(loToken.ValidFrom, ldBefore, DateTime.UtcNow)
        Assert.InRange(loToken.ValidTo, ldBefore.AddHours(2), DateTime.UtcNow.AddHours(2))
    End Sub

    <Theory>
    <InlineData(R_ExpiredMode.Minutes, "2024-01-31 10:03")>
    <InlineData(R_ExpiredMode.Hours, "2024-01-31 13:00")>
    <InlineData(R_ExpiredMode.Days, "2024-02-03 10:00")>
    <InlineData(R_ExpiredMode.Weeks, "2024-02-21 10:00")>
    <InlineData(R_ExpiredMode.Months, "2024-04-30 10:00")>
    <InlineData(R_ExpiredMode.Years, "2027-01-31 10:00")>
    <InlineData(99, "0001-01-01 00:00")>
    Public Sub GetExpiredDate_EachMode(peMode As R_ExpiredMode, pcExpected As String)
        ' From 10:00 with value 3: Minutes gives 10:03, Hours 13:00, Days three days on, Weeks 21
        ' days on, Years three years on, and Months lands on the 30th because adding months to the
        ' 31st clamps to the month's last day; an unknown mode gives DateTime.MinValue.
        Assert.Equal(DateTime.Parse(pcExpected, Globalization.CultureInfo.InvariantCulture),
                     R_GetExpiredDate(peMode, 3, New DateTime(2024, 1, 31, 10, 0, 0)))
    End Sub

    <Fact>
    Public Sub L2_ValidateToken_KeyTrimsAndLowerCasesCompanyAndUser()
        ' The secret with a leading space still validates against the trimmed one, and company and
        ' user match despite case and a trailing space; the result keeps the claims as generated,
        ' and the life is the full two hours.
        Dim lcToken = R_GenerateToken(Par(" secret-of-sixteen-bytes", "RCD", "Admin "))
        Dim loResult = R_ValidateToken(Validator(lcToken, "secret-of-sixteen-bytes", "rcd", "admin"))
        Assert.Equal("RCD", loResult.CoId)
        Assert.Equal("Admin ", loResult.UserId)
        Assert.Equal("admin", loResult.UserRole)
        Assert.True(loResult.ExpiredDate > loResult.ActiveDate.AddMinutes(119))
    End Sub

    ''' <summary>
    ''' Each row changes one of secret, company, user, issuer or audience; any mismatch must throw.
    ''' </summary>
    <Theory>
    <InlineData("other-secret-sixteen", "rcd", "tom", "iss", "aud")>
    <InlineData("secret-of-sixteen-bytes", "abc", "tom", "iss", "aud")>
    <InlineData("secret-of-sixteen-bytes", "rcd", "ann", "iss", "aud")>
    <InlineData("secret-of-sixteen-bytes", "rcd", "tom", "other", "aud")>
    <InlineData("secret-of-sixteen-bytes", "rcd", "tom", "iss", "other")>
    Public Sub ValidateToken_WrongSecretCompanyUserIssuerOrAudienceThrows(pcSecret As String, pcCoId As String, pcUserId As String, pcIssuer As String, pcAudience As String)
        Dim lcToken = R_GenerateToken(Par("secret-of-sixteen-bytes", "rcd", "tom"))
        Assert.ThrowsAny(Of Exception)(Sub() R_ValidateToken(Validator(lcToken, pcSecret, pcCoId, pcUserId, pcIssuer, pcAudience)))
    End Sub

    <Fact>
    Public Sub L3_SigningHelpers()
        Assert.Equal("YWJj", R_GetBase64String("abc"))
        ' Compares against a fixed Base64 HMAC-SHA256 of the sample text under the key.
        Assert.Equal("97yD9DBThCSxMpjmqm+xQ+9NWaFJRhdZl0edvC0aPNg=", R_GetHMAC256("The quick brown fox jumps over the lazy dog", "key"))

        Dim lcKey = "a-shared-key-of-thirty-two-bytes"
        ' Validation uses the same UTF-8 key with issuer, audience and lifetime checks off, so
        ' only the signature, algorithm and payload are tested.
        Dim lcToken = R_GetJWT256Token(New Dictionary(Of String, Object) From {{"client", "abc"}}, lcKey)
        Dim loToken As SecurityToken = Nothing
        Call New JwtSecurityTokenHandler().ValidateToken(lcToken, New TokenValidationParameters With {
            .ValidateIssuer = False, .ValidateAudience = False, .ValidateLifetime = False, .RequireExpirationTime = False,
            .IssuerSigningKey = New SymmetricSecurityKey(Encoding.UTF8.GetBytes(lcKey))}, loToken)
        Assert.Equal("HS256", DirectCast(loToken, JwtSecurityToken).Header.Alg)
        Assert.Equal("abc", DirectCast(loToken, JwtSecurityToken).Payload("client"))
    End Sub

    <Fact>
    Public Sub L4_ConvertException_RExceptionEntriesAndOtherExceptions()
        Dim loEx As New R_Exception
        loEx.Add("E1", "first")
        loEx.Add("E2", "second")
        ' Each R_Exception entry becomes one error, keeping code, message and order; any other
        ' exception becomes a single error with code 01 and its message.
        Dim loErrors = ConvertExceptiontoWebApiException(loEx).Errors
        Assert.Equal({"E1", "E2"}, loErrors.Select(Function(x) x.Code))
        Assert.Equal({"first", "second"}, loErrors.Select(Function(x) x.Message))

        Dim loOther = ConvertExceptiontoWebApiException(New InvalidOperationException("boom")).Errors.Single()
        Assert.Equal("01", loOther.Code)
        Assert.Equal("boom", loOther.Message)
    End Sub

    <Fact>
    Public Sub L5_TokenManager_RoundTripAndForeignSignature()
        ' The user id comes back trimmed, the name unchanged, and an encryption key is added.
        Dim lcToken = R_TokenManager.R_GenerateToken(New R_TokenManager.R_TokenCredential With {.UserId = " tom ", .UserName = "Tom T"})
        Dim loCredential = R_TokenManager.R_ValidateToken(lcToken)
        Assert.Equal("tom", loCredential.UserId)
        Assert.Equal("Tom T", loCredential.UserName)
        Assert.False(String.IsNullOrEmpty(loCredential.EncryptKey))
        Assert.False(loCredential.Expired)

        ' A token signed under another key must be refused.
        Dim lcForeign = R_GetJWT256Token(New Dictionary(Of String, Object) From {{"userid", "tom"}, {"exp", 4102444800}}, "another-key-of-thirty-two-bytes!")
        Assert.ThrowsAny(Of Exception)(Sub() R_TokenManager.R_ValidateToken(lcForeign))
    End Sub

    <Fact>
    Public Sub L6_RoleRepository_StoresTrimmedLowerCasedRolesOnce()
        Dim loRepo As New R_RoleRepository
        ' Action names and roles are trimmed and lower-cased and repeated roles kept once, so
        ' three entries give admin and clerk; lookups ignore case, and an unknown action gives an
        ' empty list, not Nothing.
        loRepo.AddAction(" Orders.Get ", "Admin ", "admin", " Clerk")
        loRepo.AddAction("orders.*", "Viewer")
        Assert.Equal({"admin", "clerk"}, loRepo.GetRolesByAction("ORDERS.GET"))
        Assert.Equal({"viewer"}, loRepo.GetRolesByAction("Orders.*"))
        Assert.Empty(loRepo.GetRolesByAction("Orders.Delete"))
    End Sub
End Class
