''' <summary>
''' Holds one package row as string properties with no logic: company, property, reference,
''' building, unit and tenant IDs, receiver, position, package category, unique code, a time, by and
''' note for each of the central, tower and tenant stages, and transaction status. Times stay as
''' text, so any date handling happens outside this class, and unset properties read Nothing.
''' </summary>
Public Class getPriorityPackageInListResultDTO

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
