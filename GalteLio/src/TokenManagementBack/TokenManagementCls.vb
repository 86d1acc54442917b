Imports R_BackEnd
Imports R_Common

Namespace Global.TokenManagementBack
    ''' <summary>
    ''' Input of PublicTokenValidation: CLIENT_ID and CCUSTOMER_ID pick the client row, and
    ''' CLIENT_SECRET must equal that row's stored secret.
    ''' </summary>
    Public Class TokenParameterDTO
        Public Property CLIENT_ID As String
        Public Property CLIENT_SECRET As String
        Public Property CCUSTOMER_ID As String
    End Class

    ''' <summary>
    ''' Filled only from a client row whose secret matched; the secret itself is not copied.
    ''' </summary>
    Public Class PublicTokenValidationResultDTO
        Public Property CCUSTOMER_ID As String
        Public Property CAPPLICATION_ID As String
    End Class

    Public Class PublicAPIInfoResultDTO
        Public Property CCUSTOMER_ID As String
        Public Property CAPPLICATION_ID As String
    End Class

    ''' <summary>
    ''' Public API clients (PUBLIC_API_CLIENT): checks a client's credentials and gives the
    ''' customer and application a client id belongs to.
    ''' </summary>
    Public Class TokenManagementCls
        ''' <summary>
        ''' SqlExecObjectQuery fills {0} and {1} with the trimmed ids. Only rows with LACTIVE = 1
        ''' match, so an inactive client counts as unknown.
        ''' </summary>
        Private Const C_CLIENT_QUERY As String = "SELECT CCUSTOMER_ID, CAPPLICATION_ID, CCLIENT_SECRET FROM PUBLIC_API_CLIENT " &
            "WHERE CCLIENT_ID = {0} AND CCUSTOMER_ID = {1} AND LACTIVE = 1"

        ''' <summary>
        ''' An unknown client and a wrong secret both add error 4003, so the caller cannot tell them
        ''' apart. Errors are collected in loEx and raised by ThrowExceptionIfErrors after the Try.
        ''' </summary>
        Public Function PublicTokenValidation(poParam As TokenParameterDTO) As PublicTokenValidationResultDTO
            Dim loEx As New R_Exception
            Dim loResult As PublicTokenValidationResultDTO = Nothing

            Try
                Dim loClient = GetClient(poParam.CLIENT_ID, poParam.CCUSTOMER_ID)
                ' String.Equals compares ordinally, so the secret must match case for case.
                If loClient Is Nothing OrElse Not String.Equals(loClient.CCLIENT_SECRET, poParam.CLIENT_SECRET) Then
                    loEx.Add("4003", "Security validation fail")
                    Exit Try
                End If
                loResult = New PublicTokenValidationResultDTO With {.CCUSTOMER_ID = loClient.CCUSTOMER_ID,
                                                                   .CAPPLICATION_ID = loClient.CAPPLICATION_ID}
            Catch ex As Exception
                ' A database failure is collected the same way and also leaves loResult as
                ' Nothing.
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loResult
        End Function

        ''' <summary>
        ''' Unlike PublicTokenValidation, this checks no secret. Any active row for the client and
        ''' customer ids returns its ids, and no row gives error 4006.
        ''' </summary>
        Public Function GetPublicAPIInfoByClientId(pcClientId As String, pcCustomerId As String) As PublicAPIInfoResultDTO
            Dim loEx As New R_Exception
            Dim loResult As PublicAPIInfoResultDTO = Nothing

            Try
                Dim loClient = GetClient(pcClientId, pcCustomerId)
                If loClient Is Nothing Then
                    loEx.Add("4006", "Client not registered")
                    Exit Try
                End If
                loResult = New PublicAPIInfoResultDTO With {.CCUSTOMER_ID = loClient.CCUSTOMER_ID,
                                                           .CAPPLICATION_ID = loClient.CAPPLICATION_ID}
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loResult
        End Function

        ''' <summary>
        ''' Builds a new instance on each call; the class keeps no state, so nothing is shared
        ''' between calls.
        ''' </summary>
        Public Shared Function PublicGetAPIInfoByClientId(pcClientId As String, pcCustomerId As String) As PublicAPIInfoResultDTO
            Return New TokenManagementCls().GetPublicAPIInfoByClientId(pcClientId, pcCustomerId)
        End Function

        ''' <summary>
        ''' Nothing ids become empty strings. With no row FirstOrDefault returns Nothing, and with
        ''' several rows only the first is used.
        ''' </summary>
        Private Function GetClient(pcClientId As String, pcCustomerId As String) As PublicAPIClientDTO
            Dim loDb As New R_Db()
            Return loDb.SqlExecObjectQuery(Of PublicAPIClientDTO)(C_CLIENT_QUERY, loDb.GetConnection(), True,
                                                                  If(pcClientId, "").Trim(), If(pcCustomerId, "").Trim()).FirstOrDefault()
        End Function

        ''' <summary>
        ''' Private row shape, so CCLIENT_SECRET stays inside this class.
        ''' </summary>
        Private Class PublicAPIClientDTO
            Public Property CCUSTOMER_ID As String
            Public Property CAPPLICATION_ID As String
            Public Property CCLIENT_SECRET As String
        End Class
    End Class
End Namespace
