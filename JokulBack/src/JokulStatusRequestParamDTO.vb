''' <summary>
''' Holds five parameters; login and reference start as empty strings and the update flag as False.
''' </summary>
Public Class JokulStatusRequestParamDTO
    Public Property CLOGIN_ID As String = ""
    Public Property CREF_CO_ID As String
    Public Property CREF_NO As String = ""
    Public Property RequestId As String
    Public Property LUpdatePayment As Boolean = False
End Class
