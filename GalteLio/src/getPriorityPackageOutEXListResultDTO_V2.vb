' Carries the same String fields as getPriorityPackageOutEXListResultDTO plus an Integer category
' priority; it is a separate class, not a subclass, so moving a row between the two means copying
' each property.
Imports R_Common
Imports R_Storage

Public Class getPriorityPackageOutEXListResultDTO_V2
    Public Property CCOMPANY_ID As String
    Public Property CPROPERTY_ID As String
    Public Property CREFERENCE_NO As String
    Public Property CBUILDING_NAME As String
    Public Property CUNIT_ID As String
    Public Property CTENANT_ID As String
    Public Property CSENDER_NAME As String
    Public Property CPOSITION_NAME As String
    Public Property CPACKAGE_CATEGORY_ID As String
    Public Property CPACKAGE_CATEGORY_NAME As String
    Public Property CTOWER_DPT_TIME As String
    Public Property CTOWER_DPT_BY As String
    Public Property CTOWER_DPT_NOTE As String
    Public Property CCENTRAL_DPT_TIME As String
    Public Property CCENTRAL_DPT_BY As String
    Public Property CCENTRAL_DPT_NOTE As String
    Public Property CEXPEDITION_DPT_TIME As String
    Public Property CEXPEDITION_DPT_BY As String
    Public Property CEXPEDITION_DPT_NOTE As String
    Public Property CCANCEL_TIME As String
    Public Property CCANCEL_BY As String
    Public Property CCANCEL_NOTE As String
    Public Property CTRANSACTION_STATUS_CODE As String
    Public Property CTRANSACTION_STATUS_NAME As String
    ''' <summary>
    ''' Unlike the String fields, an unset Integer defaults to 0, not Nothing, so a missing priority
    ''' reads the same as zero.
    ''' </summary>
    Public Property IPACKAGE_CATEGORY_PRIORITY As Integer
End Class
