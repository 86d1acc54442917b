' Holds one result entry, all as string properties: identity and location fields, receiver and
' package category data, and a unique code. It then has three stage groups (central, tower,
' tenant), each with a time, a by and a note, followed by the transaction status code and name.
' Because the class is Partial, another declaration of the same class can add members, and unset
' properties read as Nothing.
Partial Public Class getPriorityPackageInCTListResultDTO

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
