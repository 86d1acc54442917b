' Returns the stored secret for an API client id from the auth database.
Imports R_AuthProviderBack
Imports R_BackEnd
Imports R_Common

Public Class AuthCls
    Public Function GetClientSecretKey(pcClientId As String) As String
        Dim lcClientSecretKey As String = ""
        Dim loEx As R_Exception

        loEx = New R_Exception()

        Try
            ' Reads CCLIENT_SECRET from the credentials record fetched for the client id over a
            ' connection opened with an empty name.
            lcClientSecretKey = R_AuthDBHelper.R_GetAPIClientCredentials(New R_Db().GetConnection(""), pcClientId).CCLIENT_SECRET
        Catch ex As Exception
            loEx.Add(ex)
        End Try

        loEx.ThrowExceptionIfErrors()
        Return lcClientSecretKey
    End Function
End Class
