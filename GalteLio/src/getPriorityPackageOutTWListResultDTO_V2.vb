''' <summary>
''' Carries the same String result fields as getPriorityPackageOutListResultDTO: identifiers,
''' time/by/note triples for tower, central, expedition and cancellation, then status code and name.
''' It adds IPACKAGE_CATEGORY_PRIORITY, the only non-String member. That member is an Integer that
''' reads 0 when never set, so it can be compared numerically, whereas the time fields stay text.
''' </summary>
Public Class getPriorityPackageOutTWListResultDTO_V2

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
    Public Property IPACKAGE_CATEGORY_PRIORITY As Integer
End Class
