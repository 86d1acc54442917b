''' <summary>
''' Models a result as message strings plus a response grouping order, payment, customer and header
''' parts.
''' </summary>
Public Class JOKUL_PAYMENT_RESULT_DTO
    Public Property message As List(Of String)
    Public Property response As Response_RESULT_DTO
End Class
Public Class Response_RESULT_DTO
    Public Property order As Order_RESULT_DTO
    Public Property payment As Response_Payment_RESULT_DTO
    Public Property customer As Customer_RESULT_DTO
    ''' <summary>
    ''' Starts as an empty string, not Nothing.
    ''' </summary>
    Public Property uuid As String = ""
    Public Property headers As Headers_RESULT_DTO
End Class
