''' <summary>
''' Key of a property's gateway configuration (RSP_BF_GET_PROPERTY_CONFIG_JOKUL).
''' </summary>
Public Class CONFIG_JOKUL_DTO
    Public Property CPROPERTY_ID As String
End Class

''' <summary>
''' One property's gateway configuration, a row of RSP_BF_GET_PROPERTY_CONFIG_JOKUL, filled by
''' column name. The callers copy it into DOKU_CREDENTIAL_DTO.
''' </summary>
Public Class CONFIG_JOKUL_ResultDTO
    Public Property CCLIENT_ID As String
    Public Property CCLIENT_SECRET_KEY As String
    Public Property CJOKUL_API_URL As String
    Public Property CJOKUL_PAYMENT_PATH As String
    Public Property CJOKUL_CHECKSTATUS_PATH As String
    Public Property CBASH_URL_DOMAIN As String
    Public Property CSUCCESS_PATH As String
    Public Property CFAILED_PATH As String
    ''' <summary>
    ''' Minutes, as text: the callers turn it into the Integer DOKU_CREDENTIAL_DTO.CEXPIRED_TIME.
    ''' </summary>
    Public Property CEXPIRED_TIME As String
    Public Property CCURRENCY_CODE As String
    Public Property CADDRESS As String
    Public Property CCOUNTRY As String
    Public Property CLANGUAGE_ID As String
End Class
