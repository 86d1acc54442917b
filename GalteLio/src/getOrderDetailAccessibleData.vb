''' <summary>
''' Holds three Boolean flags and one string, with no behaviour.
''' </summary>
Public Class getOrderDetailAccessibleData

    Public Property LACCEPT As Boolean
    Public Property LDELIVER As Boolean
    Public Property LCANCEL As Boolean
    Public Property CACCESSIBLE_NAME As String

End Class
