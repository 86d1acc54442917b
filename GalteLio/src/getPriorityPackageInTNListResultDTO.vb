''' <summary>
''' Row shape for a priority package list result: company, property, building, unit and tenant, the
''' receiver and position, the package category and unique code, a _TIME, _BY and _NOTE trio for
''' each of the central, tower and tenant DPT steps, and a transaction status code and name. The _V2
''' class repeats every field of the older class and adds IPACKAGE_CATEGORY_PRIORITY.
''' </summary>
Public Class getPriorityPackageInTNListResultDTO_V2
    Public Property CCOMPANY_ID As String
    Public Property CPROPERTY_ID As String
    Public Property CREFERENCE_NO As String
    Public Property CBUILDING_NAME As String
    Public Property CUNIT_ID As String
    Public Property CTENANT_ID As String
    Public Property CRECEIVER_NAME As String
    Public Property CPOSITION_NAME As String
    Public Property CPACKAGE_CATEGORY_ID As String
    Public Property CPACKAGE_CATEGORY_NAME As String
    Public Property CUNIQUE_CODE As String
    ''' <summary>
    ''' Step times are plain strings, so nothing here parses or orders them; comparing steps needs
    ''' converting first.
    ''' </summary>
    Public Property CCENTRAL_DPT_TIME As String
    Public Property CCENTRAL_DPT_BY As String
    Public Property CCENTRAL_DPT_NOTE As String
    Public Property CTOWER_DPT_TIME As String
    Public Property CTOWER_DPT_BY As String
    Public Property CTOWER_DPT_NOTE As String
    Public Property CTENANT_DPT_TIME As String
    Public Property CTENANT_DPT_BY As String
    Public Property CTENANT_DPT_NOTE As String
    Public Property CTRANSACTION_STATUS_CODE As String
    Public Property CTRANSACTION_STATUS_NAME As String
    ''' <summary>
    ''' The only numeric field in the row; as an Integer it reads 0 when never set,
    ''' indistinguishable from a real priority of 0.
    ''' </summary>
    Public Property IPACKAGE_CATEGORY_PRIORITY As Integer
End Class
Public Class getPriorityPackageInTNListResultDTO
    Public Property CCOMPANY_ID As String
    Public Property CPROPERTY_ID As String
    Public Property CREFERENCE_NO As String
    Public Property CBUILDING_NAME As String
    Public Property CUNIT_ID As String
    Public Property CTENANT_ID As String
    Public Property CRECEIVER_NAME As String
    Public Property CPOSITION_NAME As String
    Public Property CPACKAGE_CATEGORY_ID As String
    Public Property CPACKAGE_CATEGORY_NAME As String
    Public Property CUNIQUE_CODE As String
    Public Property CCENTRAL_DPT_TIME As String
    Public Property CCENTRAL_DPT_BY As String
    Public Property CCENTRAL_DPT_NOTE As String
    Public Property CTOWER_DPT_TIME As String
    Public Property CTOWER_DPT_BY As String
    Public Property CTOWER_DPT_NOTE As String
    Public Property CTENANT_DPT_TIME As String
    Public Property CTENANT_DPT_BY As String
    Public Property CTENANT_DPT_NOTE As String
    Public Property CTRANSACTION_STATUS_CODE As String
    Public Property CTRANSACTION_STATUS_NAME As String
End Class
