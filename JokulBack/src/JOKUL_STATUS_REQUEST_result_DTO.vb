''' <summary>
''' Models a status result as a tree of small classes: the root holds service, acquirer, channel,
''' transaction, order, virtual-account and card sections, each a class with only its own fields.
''' Sections left unassigned stay Nothing, so code reading them must check each one first.
''' </summary>
Public Class JokulStatusRequestResultDTO

    Public Property service As Service
    Public Property acquirer As acquirer
    Public Property channel As Channel
    Public Property transaction As Transaction
    Public Property order As Order
    Public Property virtual_account_info As VirtualAccountInfo
    Public Property virtual_account_payment As VirtualAccountPayment
    Public Property card As Card
    Public Property card_payment As Card_payment
End Class

Public Class Service
    Public Property id As String
End Class

Public Class acquirer
    Public Property id As String
End Class

Public Class Channel
    Public Property id As String
End Class

Public Class Transaction
    Public Property status As String
    ''' <summary>
    ''' Bracketed because Date is a reserved word in Visual Basic; the value stays a String and is
    ''' not parsed here.
    ''' </summary>
    Public Property [date] As String
    Public Property original_request_id As String
End Class

Public Class Order
    Public Property invoice_number As String
    ''' <summary>
    ''' Integer, like the amount in the request order.
    ''' </summary>
    Public Property amount As Integer
End Class

Public Class VirtualAccountInfo
    Public Property virtual_account_number As String
End Class

Public Class VirtualAccountPayment

    Public Property identifier As List(Of Identifier)

End Class

Public Class Card
    Public Property token As String
End Class

Public Class Card_payment
    Public Property masked_card_number As String
    Public Property approval_code As String
    Public Property response_code As String
    Public Property response_message As String
    Public Property payment_id As String
End Class
