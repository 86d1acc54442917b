' Holds one package row as auto-implemented properties with no logic: the same string fields as
' getPriorityPackageInListResultDTO (identifiers, receiver, category, status, and a time, by and
' note for each of the central, tower and tenant stages) plus IPACKAGE_CATEGORY_PRIORITY. That
' field is the only Integer, so when unset it reads 0, where unset strings read Nothing.
Partial Public Class getPriorityPackageInCTListResultDTO_V2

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

    Public Property IPACKAGE_CATEGORY_PRIORITY As Integer

End Class
