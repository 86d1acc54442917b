' Request and result shapes for viewing the detail of an outgoing package. The request carries two
' identifying fields. The result bundles four section objects: header, tower, central and
' expedition. The header adds a sender name and cancellation fields that the incoming header does
' not have.
Imports R_Common
Imports R_Front_BackEnd

''' <summary>
''' These two fields carry the same names as the property and reference identifiers in the outgoing
''' header.
''' </summary>
Public Class getPackageOutDetailDTO
    Public Property CPROPERTY_ID As String
    Public Property CREFERENCE_NO As String
End Class

''' <summary>
''' Each section is a separate reference, so an unfilled section stays Nothing.
''' </summary>
Public Class getPackageOutDetailResultDTO
    Public Property getPackageHeaderDetail As getPackageOutHeaderDetailData
    Public Property getPackageTowerDetail As getPackageOutTowerDetailData
    Public Property getPackageCentralDetail As getPackageOutCentralDetailData
    Public Property getPackageExpeditionDetail As getPackageOutExpeditionDetailData
End Class

Public Class getPackageOutHeaderDetailData
    Public Property CCOMPANY_ID As String
    Public Property CPROPERTY_ID As String
    Public Property CREFERENCE_NO As String
    Public Property CBUILDING_ID As String
    Public Property CUNIT_ID As String
    Public Property CTENANT_ID As String
    Public Property CSENDER_NAME As String
    Public Property CPOSITION_NAME As String
    Public Property CBUILDING_NAME As String
    Public Property CPACKAGE_CATEGORY As String
    Public Property CPACKAGE_CATEGORY_NAME As String
    Public Property CTRANSACTION_STATUS_CODE As String
    Public Property CTRANSACTION_STATUS_NAME As String
    ''' <summary>
    ''' Cancellation time is a string like the stage times, not a Date.
    ''' </summary>
    Public Property CCANCEL_TIME As String
    Public Property CCANCEL_BY As String
    Public Property CCANCEL_NOTE As String
    Public Property CUPDATE_BY As String
    Public Property DUPDATE_DATE As Date
End Class

''' <summary>
''' Member for member, this matches the incoming central detail class.
''' </summary>
Public Class getPackageOutCentralDetailData
    Public Property CCENTRAL_DPT_TIME As String
    Public Property CCENTRAL_DPT_BY As String
    Public Property CCENTRAL_STORAGE_ID As String
    Public Property CCENTRAL_NOTE As String
    Public Property LMODIFY As Boolean
    Public Property CACCEPTED_BY As String
    Public Property CMODIFIED_BY As String
    Public Property DMODIFIED_DATE As Date
End Class
