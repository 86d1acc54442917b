' Stand-in for the maker's framework, namespace R_Web.API (the real assembly is not available).
' R_WebAPIUtility makes and checks signed tokens: header.payload.signature in base64url, signed with
' HMAC-SHA256 (a JWT of alg HS256). The payload carries iss, aud, CoId, UserId, UserRole, iat and exp
' (Unix seconds, UTC). The key is the UTF-8 secret; a secret shorter than 32 bytes is stretched to the
' SHA-256 of it. R_ValidateToken throws an R_Exception when the form, signature, issuer, audience, CoId
' or UserId do not match; it does not reject an expired token: it returns the expiry (UTC) and the role,
' and the caller compares Date.UtcNow with ExpiredDate.
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json.Linq

Namespace R_Web.API

    Public Enum R_ExpiredMode
        SECOND
        MINUTE
        HOUR
        DAY
    End Enum

    ''' <summary>Action name -> roles allowed to call it.</summary>
    Public Class R_RoleRepository
        Public Property Actions As Dictionary(Of String, List(Of String))

        Public Sub New()
            Actions = New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        End Sub
    End Class

    Public Class R_WebAPIUtility

        Public Class R_TokenGeneratorParameter
            Public Property ExpiredMode As R_ExpiredMode = R_ExpiredMode.MINUTE
            Public Property ExpiredValue As Integer
            Public Property ExpiredToleranceValueInMinutes As Integer
            Public Property SecretCode As String
            Public Property TokenAudience As String
            Public Property TokenIssuer As String
            Public Property CoId As String
            Public Property UserId As String
            Public Property UserRole As String
        End Class

        ''' <summary>A Structure: callers fill it without New.</summary>
        Public Structure R_TokenValidatorParameter
            Public Property CoId As String
            Public Property UserId As String
            Public Property SecretCode As String
            Public Property TokenIssuer As String
            Public Property TokenAudience As String
            Public Property TokenString As String
        End Structure

        Public Class R_TokenValidatorResult
            ''' <summary>Expiry of the token, UTC.</summary>
            Public Property ExpiredDate As Date
            Public Property UserRole As String
        End Class

        Public Shared Function R_GenerateToken(poParameter As R_TokenGeneratorParameter) As String
            Dim ldNow As DateTimeOffset = DateTimeOffset.UtcNow
            Dim ldExpired As DateTimeOffset
            Dim loPayload As JObject
            Dim lcHeader As String
            Dim lcPayload As String

            If poParameter Is Nothing Then Throw New ArgumentNullException("poParameter")
            Select Case poParameter.ExpiredMode
                Case R_ExpiredMode.SECOND : ldExpired = ldNow.AddSeconds(poParameter.ExpiredValue)
                Case R_ExpiredMode.HOUR : ldExpired = ldNow.AddHours(poParameter.ExpiredValue)
                Case R_ExpiredMode.DAY : ldExpired = ldNow.AddDays(poParameter.ExpiredValue)
                Case Else : ldExpired = ldNow.AddMinutes(poParameter.ExpiredValue)
            End Select

            loPayload = New JObject From {
                {"iss", poParameter.TokenIssuer},
                {"aud", poParameter.TokenAudience},
                {"CoId", poParameter.CoId},
                {"UserId", poParameter.UserId},
                {"UserRole", poParameter.UserRole},
                {"iat", ldNow.ToUnixTimeSeconds()},
                {"exp", ldExpired.ToUnixTimeSeconds()}}

            lcHeader = _Base64Url(Encoding.UTF8.GetBytes("{""alg"":""HS256"",""typ"":""JWT""}"))
            lcPayload = _Base64Url(Encoding.UTF8.GetBytes(loPayload.ToString(Newtonsoft.Json.Formatting.None)))
            Return lcHeader & "." & lcPayload & "." & _Sign(lcHeader & "." & lcPayload, poParameter.SecretCode)
        End Function

        Public Shared Function R_ValidateToken(poParameter As R_TokenValidatorParameter) As R_TokenValidatorResult
            Dim laParts As String()
            Dim loPayload As JObject
            Dim loHeader As JObject

            laParts = If(poParameter.TokenString, "").Trim().Split("."c)
            If laParts.Length <> 3 Then _Refuse("Token is not header.payload.signature")
            Try
                loHeader = JObject.Parse(Encoding.UTF8.GetString(_FromBase64Url(laParts(0))))
                loPayload = JObject.Parse(Encoding.UTF8.GetString(_FromBase64Url(laParts(1))))
            Catch ex As Exception
                _Refuse("Token cannot be read: " & ex.Message)
            End Try
            If CStr(loHeader("alg")) <> "HS256" Then _Refuse("Token algorithm not accepted")
            If Not _FixedTimeEquals(_Sign(laParts(0) & "." & laParts(1), poParameter.SecretCode), laParts(2)) Then _Refuse("Token signature not valid")
            If CStr(loPayload("iss")) <> If(poParameter.TokenIssuer, "") Then _Refuse("Token issuer not valid")
            If CStr(loPayload("aud")) <> If(poParameter.TokenAudience, "") Then _Refuse("Token audience not valid")
            If CStr(loPayload("CoId")) <> If(poParameter.CoId, "") Then _Refuse("Token CoId not valid")
            If CStr(loPayload("UserId")) <> If(poParameter.UserId, "") Then _Refuse("Token UserId not valid")
            If loPayload("exp") Is Nothing OrElse loPayload("exp").Type <> JTokenType.Integer Then _Refuse("Token has no expiry")

            Return New R_TokenValidatorResult() With {
                .ExpiredDate = DateTimeOffset.FromUnixTimeSeconds(CLng(loPayload("exp"))).UtcDateTime,
                .UserRole = CStr(loPayload("UserRole"))}
        End Function

        Private Shared Sub _Refuse(pcMessage As String)
            Dim loEx As New R_Common.R_Exception()
            loEx.Add("TOKEN", pcMessage)
            Throw loEx
        End Sub

        Private Shared Function _Sign(pcData As String, pcSecret As String) As String
            Dim laKey As Byte() = Encoding.UTF8.GetBytes(If(pcSecret, ""))

            If laKey.Length < 32 Then
                Using loSha As SHA256 = SHA256.Create()
                    laKey = loSha.ComputeHash(laKey)
                End Using
            End If
            Using loHmac As New HMACSHA256(laKey)
                Return _Base64Url(loHmac.ComputeHash(Encoding.UTF8.GetBytes(pcData)))
            End Using
        End Function

        Private Shared Function _FixedTimeEquals(pcA As String, pcB As String) As Boolean
            Dim lnDiff As Integer

            If pcA Is Nothing OrElse pcB Is Nothing OrElse pcA.Length <> pcB.Length Then Return False
            For lnI As Integer = 0 To pcA.Length - 1
                lnDiff = lnDiff Or (AscW(pcA(lnI)) Xor AscW(pcB(lnI)))
            Next
            Return lnDiff = 0
        End Function

        Private Shared Function _Base64Url(paData As Byte()) As String
            Return Convert.ToBase64String(paData).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        End Function

        Private Shared Function _FromBase64Url(pcText As String) As Byte()
            Dim lcText As String = pcText.Replace("-"c, "+"c).Replace("_"c, "/"c)
            Select Case lcText.Length Mod 4
                Case 2 : lcText &= "=="
                Case 3 : lcText &= "="
            End Select
            Return Convert.FromBase64String(lcText)
        End Function
    End Class

End Namespace
