''' <summary>
''' Holds one user-and-menu row with its creator and a typed creation date.
''' </summary>
Public Class getUserMenuApprListResultDTO
    Public Property CUSER_ID As String
    Public Property CUSER_NAME As String
    Public Property CMENU_ID As String
    Public Property CMENU_NAME As String
    Public Property CCREATE_BY As String
    Public Property DCREATE_DATE As Date
End Class
