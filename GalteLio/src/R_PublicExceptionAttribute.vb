Imports R_Common

Public Class R_PublicExceptionResultDTO
    Inherits R_PublicResultBaseDTO
End Class

Public Class R_PublicExceptionAttribute
    ''' <summary>
    ''' The public API's error body: the first collected error's number and description.
    ''' </summary>
    Public Shared Function ConvertExceptiontoWebApiException(poEx As R_Exception) As R_PublicExceptionResultDTO
        Dim loResult As New R_PublicExceptionResultDTO
        Dim loError = poEx.ErrorList.FirstOrDefault()

        If loError IsNot Nothing Then
            loResult.error = New R_PublicError With {.code = loError.ErrNo, .message = loError.ErrDescp}
        End If

        Return loResult
    End Function
End Class
