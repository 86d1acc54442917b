''' <summary>
''' Holds tenant details for a property as strings: ID, name, two identity numbers, address, two
''' phone numbers and email.
''' </summary>
Public Class getTenantPropertyResultDTO
    Property CPROPERTY_ID As String
    Property CTENANT_ID As String
    Property CTENANT_NAME As String
    Property CID_NO As String
    Property CNPWP_NO As String
    Property CTENANT_ADDRESS As String
    Property CPHONE_NO1 As String
    Property CPHONE_NO2 As String
    Property CEMAIL_ADDRESS As String
End Class
