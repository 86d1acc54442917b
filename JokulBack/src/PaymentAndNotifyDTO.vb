' Plain property containers for a payment flow with no behaviour of their own. PaymentDTO holds a
' payment request; the RESULT classes model an order with line items, request headers and a
' payment reply; NotifyBodyDTO and NotifyHeaderDTO hold a notification's body and header values.
' Lowercase names map one to one onto JSON keys under Newtonsoft.Json, which uses property names
' as keys by default. Amount is an Integer in PaymentDTO and in the notification order but a
' String in Order_RESULT_DTO, so values moved between them need converting.
Imports REL_BackEnd
Imports R_BackEnd
Imports R_Web.API
Imports Newtonsoft.Json

Public Class PaymentDTO
    Public Property CLOGIN_ID As String
    Public Property CREQUEST_TIMESTAMP As String
    Public Property CREQUEST_SIGNATURE As String
    Public Property CREQUEST_TYPE As String
    Public Property CREF_CO_ID As String
    Public Property CREF_NO As String
    Public Property CCURRENCY_CODE As String
    Public Property IAMOUNT As Integer
    Public Property CREQUEST_ID As String
    Public Property CWEB_APP As String
    ''' <summary>
    ''' Empty-string defaults mean unset codes serialize as "" rather than null.
    ''' </summary>
    Public Property CDRIVING_RANGE_CODE As String = ""
    Public Property CAGENT_CODE As String = ""
    Public Property CCUSTOMERNAME As String
    Public Property CEMAIL As String
    Public Property CPHONE As String
    Public Property CADDRESS As String
    Public Property CCOUNTRY As String
End Class
Public Class Line_RESULT_DTO
    Public Property name As String
    Public Property price As String
    Public Property quantity As String

End Class
Public Class Order_RESULT_DTO
    ''' <summary>
    ''' The Integer literal 0 is implicitly converted on assignment, so the default amount is the
    ''' string "0".
    ''' </summary>
    Public Property amount As String = 0
    Public Property invoice_number As String = ""
    Public Property currency As String = ""
    Public Property session_id As String = ""
    Public Property callback_url As String = ""
    ''' <summary>
    ''' This list has no initializer and stays Nothing until a list is assigned, so adding items
    ''' first fails.
    ''' </summary>
    Public Property line_items As List(Of Line_RESULT_DTO)
    Public Property auto_redirect As Boolean = False
End Class
Public Class Response_Payment_RESULT_DTO
    Public Property payment_method_types As List(Of String)
    Public Property payment_due_date As Integer
    Public Property token_id As String
    Public Property url As String
    Public Property expired_date As String

End Class
Public Class Headers_RESULT_DTO
    Public Property request_id As String
    Public Property signature As String
    ''' <summary>
    ''' Brackets let the keyword Date be used as a property name, so the serialized key is still
    ''' "date".
    ''' </summary>
    Public Property [date] As String
    Public Property client_id As String
End Class


Public Class order_NotifyBodyDTO
    Public Property invoice_number As String
    Public Property amount As Integer

End Class
Public Class virtual_account_info_NotifyBodyDTO
    Public Property virtual_account_number As String = ""

End Class
Public Class identifier_NotifyBodyDTO
    Public Property name As String
    Public Property value As String

End Class
Public Class virtual_account_payment_NotifyBodyDTO
    Public Property reference_number As String = ""
    Public Property [date] As String
    ''' <summary>
    ''' Stays Nothing when the notification carries no identifier array.
    ''' </summary>
    Public Property identifier As List(Of identifier_NotifyBodyDTO)

End Class
Public Class transaction_NotifyBodyDTO
    Public Property status As String
    Public Property original_request_id As String
    Public Property [date] As String

End Class
Public Class card_NotifyBodyDTO
    Public Property token As String = ""

End Class
Public Class card_payment_NotifyBodyDTO
    ''' <summary>
    ''' If Newtonsoft.Json fills this object, fields missing from the input keep these "" defaults
    ''' instead of Nothing.
    ''' </summary>
    Public Property masked_card_number As String = ""
    Public Property approval_code As String = ""
    Public Property response_code As String = ""
    Public Property response_message As String = ""
    Public Property payment_id As String = ""

End Class
''' <summary>
''' Each section is a separate object, and any section absent from the input stays Nothing, so check
''' it before reading its fields.
''' </summary>
Public Class NotifyBodyDTO
    Public Property acquirer As item_NotifyBodyDTO
    Public Property service As item_NotifyBodyDTO
    Public Property channel As item_NotifyBodyDTO
    Public Property order As order_NotifyBodyDTO
    Public Property virtual_account_info As virtual_account_info_NotifyBodyDTO
    Public Property virtual_account_payment As virtual_account_payment_NotifyBodyDTO
    Public Property transaction As transaction_NotifyBodyDTO
    Public Property card As card_NotifyBodyDTO
    Public Property card_payment As card_payment_NotifyBodyDTO
End Class
Public Class NotifyHeaderDTO
    Public Property Signature As String
    Public Property Request_Timestamp As String
    Public Property Client_Id As String
    Public Property Request_Id As String
    Public Property Content_Type As String
    Public Property NotifyPath As String
End Class
