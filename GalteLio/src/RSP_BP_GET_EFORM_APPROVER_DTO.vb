' Describes one approver entry: who the approver is, their notes and position, when the entry was
' updated, and a status code with its name.
Imports R_Common

Public Class RSP_BP_GET_EFORM_APPROVER_DTO
    Public Property CUSER_ID As String
    Public Property CUSER_NAME As String
    Public Property TNOTES As String
    Public Property CPOSITION As String
    ''' <summary>
    ''' Date is a value type, so an unset value holds Date.MinValue rather than Nothing.
    ''' </summary>
    Public Property DUPDATE_DATE As Date
    Public Property CAPPROVAL_STATUS As String
    Public Property CAPPROVAL_STATUS_NAME As String

End Class
