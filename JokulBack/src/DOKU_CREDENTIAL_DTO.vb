''' <summary>
''' Groups a client identifier and key, endpoint URL and path strings, an expiry, and currency and
''' locale settings into one object of auto-properties with no logic.
''' </summary>
Public Class DOKU_CREDENTIAL_DTO

    Public Property CCLIENT_ID As String
    Public Property CCLIENT_SECRET_KEY As String
    Public Property CJOKUL_API_URL As String
    Public Property CJOKUL_PAYMENT_PATH As String
    Public Property CJOKUL_CHEKCSTATUS_PATH As String
    Public Property CBASH_URL_DOMAIN As String
    Public Property CSUCCESS_PATH As String
    Public Property CFAILED_PATH As String
    ''' <summary>
    ''' Left at 0 when never assigned, since it is an Integer.
    ''' </summary>
    Public Property CEXPIRED_TIME As Integer
    Public Property CCURRENCY_CODE As String
    Public Property CADDRESS As String
    Public Property CCOUNTRY As String
    Public Property CLANGUAGE_ID As String

End Class
