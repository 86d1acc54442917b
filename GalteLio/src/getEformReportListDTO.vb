''' <summary>
''' Bundles report filter criteria as plain properties: a period range, single-transaction and
''' single-unit selections beside all-items flags, and seven independent status flags that stay
''' False until set.
''' </summary>
Public Class getEformReportListDTO
    Public Property CPROPERTY_ID As String
    Public Property CPERIOD_FROM As String
    Public Property CPERIOD_TO As String
    Public Property CREPORT_TYPE As String
    ''' <summary>
    ''' Nothing here ties this flag to CTRANSACTION_CODE, so both can be set together.
    ''' </summary>
    Public Property LALL_EFORM As Boolean
    Public Property CTRANSACTION_CODE As String
    Public Property LALL_UNIT As Boolean
    Public Property CUNIT_ID As String
    Public Property CTENANT_ID As String
    Public Property LDRAFT As Boolean
    Public Property LOPEN As Boolean
    Public Property LINPROGRESS As Boolean
    Public Property LAPPROVED As Boolean
    Public Property LCLOSED As Boolean
    Public Property LREJECTED As Boolean
    Public Property LCANCELLED As Boolean
    Public Property CLANG_ID As String
End Class
