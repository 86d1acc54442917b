''' <summary>
''' Carries three string values, each Nothing until a caller sets it.
''' </summary>
Public Class getTenantOrderListDTO

    Public Property CPROPERTY_ID As String
    Public Property CTENANT_ID As String
    Public Property CTRANSACTION_STATUS As String

End Class
