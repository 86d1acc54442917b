''' <summary>
''' Holds a property key and a vendor key as input. getVendorDetailResultDTO holds a wider record
''' sharing those keys, plus company, address, contact, opening-hour, weekday, sharing-fee and
''' payment fields.
''' </summary>
Public Class getVendorDetailDTO
    Public Property CPROPERTY_ID As String
    Public Property CVENDOR_ID As String
End Class

''' <summary>
''' Boolean, Integer, Decimal and Date members are not nullable. So an unset flag reads False,
''' IDELIVERY_INTERVAL and NSHARING_PERCENTAGE read 0, and dates read Date.MinValue, and none of
''' these can be told apart from a real value.
''' </summary>
Public Class getVendorDetailResultDTO
    Public Property CCOMPANY_ID As String
    Public Property CPROPERTY_ID As String
    Public Property CVENDOR_ID As String
    Public Property CVENDOR_NAME As String
    Public Property CADDRESS As String
    Public Property CCOUNTRY_ID As String
    Public Property CSTATE_ID As String
    Public Property CCITY As String
    Public Property CZIP_CODE As String
    Public Property CVENDOR_EMAIL As String
    Public Property CPHONE_NO As String
    Public Property CCONTACT_NAME As String
    Public Property CCONTACT_PHONE_NUMBER As String
    Public Property CCONTACT_EMAIL As String
    Public Property LTENANT As Boolean
    Public Property LACTIVE As Boolean
    ''' <summary>
    ''' Opening and closing hours are Strings, so no time parsing or ordering check happens in this
    ''' class.
    ''' </summary>
    Public Property COPEN_HOUR As String
    Public Property CCLOSE_HOUR As String
    Public Property LMONDAY As Boolean
    Public Property LTUESDAY As Boolean
    Public Property LWEDNESDAY As Boolean
    Public Property LTHURSDAY As Boolean
    Public Property LFRIDAY As Boolean
    Public Property LSATURDAY As Boolean
    Public Property LSUNDAY As Boolean
    Public Property IDELIVERY_INTERVAL As Integer
    Public Property LSHARING_FEE As Boolean
    Public Property CSHARING_TYPE As String
    Public Property NSHARING_PERCENTAGE As Decimal
    Public Property CCREATE_BY As String
    Public Property DCREATE_DATE As Date
    Public Property CUPDATE_BY As String
    Public Property DUPDATE_DATE As Date
    Public Property LDELETE As Boolean
    Public Property LPAY_DIRECT_TO_VENDOR As Boolean
    Public Property LPAY_GATEWAY As Boolean
    Public Property CDESCRIPTION_HEADER As String
    Public Property CDESCRIPTION_DETAIL As String
End Class
