Imports R_Common
Imports TokenManagementBack
Imports System.Web
''' <summary>
''' Shared helpers that read identity headers from the current request and compare ids supplied by
''' the caller with them.
''' </summary>
Public Class UtilityClass
    ''' <summary>
    ''' Reads the CompanyId and UserId headers, trimmed. If a header is missing, the error is
    ''' collected and passed to ThrowExceptionIfErrors, not returned as a partly filled key.
    ''' </summary>
    Public Shared Function GetWebAPIHeaderKey() As HeaderKey
        Dim loEx As New R_Exception
        Dim loHK As HeaderKey = Nothing

        Try
            loHK = New HeaderKey()
            loHK.CCOMPANY_ID = HttpContext.Current.Request.Headers.GetValues("CompanyId").First().Trim()
            loHK.CUSER_ID = HttpContext.Current.Request.Headers.GetValues("UserId").First().Trim()

        Catch ex As Exception
            loEx.Add(ex)
        End Try

        loEx.ThrowExceptionIfErrors()

        Return loHK
    End Function

    Public Shared Function GetPublicWebAPIHeaderKey() As PublicHeaderKey
        Dim loEx As New R_Exception
        Dim loHK As PublicHeaderKey = Nothing

        Try
            loHK = New PublicHeaderKey()
            ' CUSER_ID is filled from the CCUSTOMER_ID header, not from a user header.
            loHK.CCLIENT_ID = HttpContext.Current.Request.Headers.GetValues("CLIENT_ID").First().Trim()
            loHK.CUSER_ID = HttpContext.Current.Request.Headers.GetValues("CCUSTOMER_ID").First().Trim()

        Catch ex As Exception
            loEx.Add(ex)
        End Try

        loEx.ThrowExceptionIfErrors()

        Return loHK
    End Function


    ''' <summary>
    ''' Each blank argument skips its check. A non-blank one must equal the header value after
    ''' trimming and lower-casing both, so " ACME " matches "acme". A mismatch records "02" and is
    ''' thrown. True is returned only when both checks pass.
    ''' </summary>
    Public Shared Function CheckWebAPIHeaderKeyParameter(pcCompanyId As String, pcUserId As String) As Boolean
        Dim loEx As New R_Exception
        Dim llRtn As Boolean

        Try
            llRtn = False
            Dim loHK = GetWebAPIHeaderKey()

            If Not String.IsNullOrWhiteSpace(pcCompanyId) _
                AndAlso Not pcCompanyId.Trim.ToLower.Equals(loHK.CCOMPANY_ID.Trim.ToLower) Then
                loEx.Add("02", "Token not valid")
                Exit Try
            End If

            If Not String.IsNullOrWhiteSpace(pcUserId) _
                AndAlso Not pcUserId.Trim.ToLower.Equals(loHK.CUSER_ID.Trim.ToLower) Then
                loEx.Add("02", "Token not valid")
                Exit Try
            End If

            loHK = Nothing
            llRtn = True
        Catch ex As Exception
            llRtn = False
            loEx.Add(ex)
        End Try

        loEx.ThrowExceptionIfErrors()

        Return llRtn
    End Function

    ''' <summary>
    ''' Public variant of the header check. The company argument is compared with the customer id
    ''' from the API info lookup for the request's client and customer headers. The user argument is
    ''' compared with the CCUSTOMER_ID header itself.
    ''' </summary>
    Public Shared Function CheckPublicWebAPIHeaderKeyParameter(pcCompanyId As String, pcUserId As String) As Boolean
        Dim loEx As New R_Exception
        Dim llRtn As Boolean
        Dim loToken = New TokenManagementBack.TokenManagementCls()

        Try

            llRtn = False
            Dim loHK = GetPublicWebAPIHeaderKey()
            ' The lookup runs before any comparison, so it happens even when both arguments are
            ' blank. Any failure it raises is collected and rethrown.
            Dim loValidation = loToken.GetPublicAPIInfoByClientId(loHK.CCLIENT_ID, loHK.CUSER_ID)

            If Not String.IsNullOrWhiteSpace(pcCompanyId) _
                AndAlso Not pcCompanyId.Trim.ToLower.Equals(loValidation.CCUSTOMER_ID.Trim.ToLower) Then
                loEx.Add("02", "Token not valid")
                Exit Try
            End If

            If Not String.IsNullOrWhiteSpace(pcUserId) _
                AndAlso Not pcUserId.Trim.ToLower.Equals(loHK.CUSER_ID.Trim.ToLower) Then
                loEx.Add("02", "Token not valid")
                Exit Try
            End If

            loHK = Nothing
            llRtn = True
        Catch ex As Exception
            llRtn = False
            loEx.Add(ex)
        End Try

        loEx.ThrowExceptionIfErrors()

        Return llRtn
    End Function

End Class


''' <summary>
''' Master header for application 
''' </summary>
''' <remarks></remarks>
Public Class HeaderKey
    Public Property CCOMPANY_ID As String
    Public Property CUSER_ID As String

End Class

''' <summary>
''' Master header for application 
''' </summary>
''' <remarks></remarks>
Public Class PublicHeaderKey
    ''' <summary>
    ''' Holds the value of the CCUSTOMER_ID header, as set by GetPublicWebAPIHeaderKey.
    ''' </summary>
    Public Property CCLIENT_ID As String
    Public Property CUSER_ID As String

End Class
