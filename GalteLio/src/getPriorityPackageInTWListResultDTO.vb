''' <summary>
''' Holds one result row as plain auto-implemented properties with no logic of its own: company,
''' property, unit and tenant identifiers, receiver and package category details, a unique code,
''' three sets of time, by and note fields, and a transaction status code and name. Every value,
''' times included, is a String, so nothing here parses or validates them.
''' </summary>
Public Class getPriorityPackageInTWListResultDTO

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
