' Extends the two partial classes getPriorityPackageInCTListResultDTO_V2 and
' getPriorityPackageInCTListResultDTO with the same eight tower and modification properties, which
' have the same names and types in both.
Imports System.ComponentModel.DataAnnotations

Partial Public Class getPriorityPackageInCTListResultDTO_V2
    Public Property CTRANSACTION_STATUS As String
    Public Property CTOWER_STORAGE_ID As String
    Public Property CTOWER_NOTE As String
    Public Property LMODIFY As Boolean
    Public Property CACCEPTED_BY As String
    Public Property CMODIFIED_BY As String
    ''' <summary>
    ''' Date is a value type, so when nothing sets this property it holds Date's default, the first
    ''' day of year 1, rather than Nothing.
    ''' </summary>
    Public Property DMODIFIED_DATE As Date
    Public Property IROWN As Integer

End Class

Partial Public Class getPriorityPackageInCTListResultDTO
    Public Property CTRANSACTION_STATUS As String
    Public Property CTOWER_STORAGE_ID As String
    Public Property CTOWER_NOTE As String
    Public Property LMODIFY As Boolean
    Public Property CACCEPTED_BY As String
    Public Property CMODIFIED_BY As String
    Public Property DMODIFIED_DATE As Date
    Public Property IROWN As Integer

End Class
