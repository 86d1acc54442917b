''' <summary>
''' Holds property, login, language and transaction identifiers, a string reference date and a
''' reference number, an integer sequence and quantity, work items as one string, and approval
''' notes.
''' </summary>
Public Class submitOngoingEFormDTO

    Public Property CPROPERTY_ID As String
    Public Property CUSER_LOGIN_ID As String
    Public Property CLANGUAGE_ID As String
    Public Property CTRANSACTION_CODE As String
    Public Property CREFERENCE_DATE As String
    Public Property CREFERENCE_NO As String
    Public Property ISEQ_NO As Integer
    Public Property CWORK_ITEM_LIST As String
    Public Property IQTY As Integer
    Public Property CUSER_APPR_NOTES As String

End Class
