''' <summary>
''' Holds one facility record: string codes and names, three boolean flags and icon image bytes. The
''' properties have no validation and no defaults beyond those of their types.
''' </summary>
Public Class getFacilityListResultDTO
    Property CPROPERTY_ID As String
    Property CFACILITY_CODE As String
    Property CFACILITY_NAME As String
    Property LACTIVE As Boolean
    Property CICON_CODE As String
    Property CICON_NAME As String
    Property OICON_IMAGE As Byte()
    Property LPAYMENT_FOR_TENANT As Boolean
    Property CPAYMENT_METHOD As String
    Property LFACILITY_RULES As Boolean
End Class
