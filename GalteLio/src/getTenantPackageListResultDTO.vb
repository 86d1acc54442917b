''' <summary>
''' Holds a flat record of twenty-six auto-implemented String properties with no logic, so time
''' values stay text and any parsing lies with the code using it. Unlike
''' getPriorityPackageOutTWListResultDTO it adds a tenant time and by pair, a unique code, a
''' receiver name, a package type and a building id, but has no note fields. Unset properties stay
''' Nothing.
''' </summary>
Public Class getTenantPackageListResultDTO
    Public Property CCOMPANY_ID As String
    Public Property CPROPERTY_ID As String
    Public Property CREFERENCE_NO As String
    Public Property CBUILDING_ID As String
    Public Property CBUILDING_NAME As String
    Public Property CUNIT_ID As String
    Public Property CTENANT_ID As String
    Public Property CPOSITION_NAME As String
    Public Property CPACKAGE_TYPE As String
    Public Property CPACKAGE_CATEGORY As String
    Public Property CPACKAGE_CATEGORY_NAME As String
    Public Property CUNIQUE_CODE As String
    Public Property CCENTRAL_DPT_TIME As String
    Public Property CCENTRAL_DPT_BY As String
    Public Property CTOWER_DPT_TIME As String
    Public Property CTOWER_DPT_BY As String
    Public Property CEXPEDITION_DPT_TIME As String
    Public Property CEXPEDITION_DPT_BY As String
    Public Property CTENANT_DPT_TIME As String
    Public Property CTENANT_DPT_BY As String
    Public Property CCANCEL_TIME As String
    Public Property CCANCEL_BY As String
    Public Property CTRANSACTION_STATUS_CODE As String
    Public Property CTRANSACTION_STATUS_NAME As String
    Public Property CRECEIVER_NAME As String
    Public Property CSENDER_NAME As String
End Class
