' Groups the detail data for one package into a single result object.
' getPackageOutDetailResultDTO_V2 holds a header section and three stage sections (tower, central,
' expedition), each a separate class. The classes carry only auto-properties and no logic, so the
' code that fills them decides which sections are present. The three stage classes share one
' eight-field layout and differ only in their name prefixes.
Imports System.ComponentModel.DataAnnotations


''' <summary>
''' Each section property stays Nothing until it is assigned, so a consumer must check for a missing
''' section before reading its fields.
''' </summary>
Public Class getPackageOutDetailResultDTO_V2
    Public Property getPackageHeaderDetail As getPackageOutHeaderDetailData_V2
    Public Property getPackageTowerDetail As getPackageOutTowerDetailData_V2
    Public Property getPackageCentralDetail As getPackageOutCentralDetailData_V2
    Public Property getPackageExpeditionDetail As getPackageOutExpeditionDetailData_V2
End Class

''' <summary>
''' Times such as CCANCEL_TIME are held as strings. DUPDATE_DATE is a Date and reads as
''' Date.MinValue if it is never set, and IPACKAGE_CATEGORY_PRIORITY defaults to 0.
''' </summary>
Public Class getPackageOutHeaderDetailData_V2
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
    Public Property CCANCEL_TIME As String
    Public Property CCANCEL_BY As String
    Public Property CCANCEL_NOTE As String
    Public Property CUPDATE_BY As String
    Public Property DUPDATE_DATE As Date
    Public Property IPACKAGE_CATEGORY_PRIORITY As Integer
End Class

''' <summary>
''' LMODIFY defaults to False and DMODIFIED_DATE to Date.MinValue when unset. The central and
''' expedition classes below repeat this layout, so a change here usually needs the same change
''' there.
''' </summary>
Public Class getPackageOutTowerDetailData_V2
    Public Property CTOWER_DPT_TIME As String
    Public Property CTOWER_DPT_BY As String
    Public Property CTOWER_STORAGE_ID As String
    Public Property CTOWER_NOTE As String
    Public Property LMODIFY As Boolean
    Public Property CACCEPTED_BY As String
    Public Property CMODIFIED_BY As String
    Public Property DMODIFIED_DATE As Date
End Class

Public Class getPackageOutCentralDetailData_V2
    Public Property CCENTRAL_DPT_TIME As String
    Public Property CCENTRAL_DPT_BY As String
    Public Property CCENTRAL_STORAGE_ID As String
    Public Property CCENTRAL_NOTE As String
    Public Property LMODIFY As Boolean
    Public Property CACCEPTED_BY As String
    Public Property CMODIFIED_BY As String
    Public Property DMODIFIED_DATE As Date
End Class

Public Class getPackageOutExpeditionDetailData_V2
    Public Property CEXPEDITION_DPT_TIME As String
    Public Property CEXPEDITION_DPT_BY As String
    Public Property CEXPEDITION_STORAGE_ID As String
    Public Property CEXPEDITION_NOTE As String
    Public Property LMODIFY As Boolean
    Public Property CACCEPTED_BY As String
    Public Property CMODIFIED_BY As String
    Public Property DMODIFIED_DATE As Date
End Class
