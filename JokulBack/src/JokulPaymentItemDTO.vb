' Sections of the gateway's JSON that JOKUL_PAYMENT_DTO.vb, JOKUL_PAYMENT_RESULT_DTO.vb,
' JOKUL_STATUS_REQUEST_result_DTO.vb, PaymentAndNotifyDTO.vb and JokulError.vb refer to. Lower-case names are
' the JSON keys.

''' <summary>
''' customer of a payment request.
''' </summary>
Public Class CustomerPaymentDTO
    Public Property id As String
    Public Property name As String
    Public Property email As String
    Public Property phone As String
    Public Property address As String
    Public Property country As String
End Class

''' <summary>
''' One element of order.line_items of a payment request.
''' </summary>
Public Class Line_itemsPaymentDTO
    Public Property name As String
    Public Property price As Integer
    Public Property quantity As Integer
End Class

''' <summary>
''' customer of the gateway's answer to a payment request: the customer as the gateway stored it.
''' </summary>
Public Class Customer_RESULT_DTO
    Public Property id As String
    Public Property name As String
    Public Property email As String
    Public Property phone As String
    Public Property address As String
    Public Property country As String
End Class

''' <summary>
''' acquirer, service and channel of a notification or status answer: only an id.
''' </summary>
Public Class item_NotifyBodyDTO
    Public Property id As String
End Class

''' <summary>
''' One element of virtual_account_payment.identifier of a status answer.
''' </summary>
Public Class Identifier
    Public Property name As String
    Public Property value As String
End Class

''' <summary>
''' error of a gateway error answer, e.g. {"error":{"code":"data_not_found","message":"..."}}.
''' </summary>
Public Class error_JokulStatusError
    Public Property code As String
    Public Property message As String
    Public Property type As String
    Public Property detail As detail_JokulStatusError
End Class
