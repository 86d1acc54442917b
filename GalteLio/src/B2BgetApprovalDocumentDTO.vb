''' <summary>
''' Request for one approval document, with every identifier held as text, including ReplaceForID.
''' </summary>
Public Class B2BgetApprovalDocumentDTO
    Public Property UsrId As String
    Public Property CoId As String
    Public Property DeptCd As String
    Public Property TrTyp As String
    Public Property StrTyp As String
    Public Property RefNo As String
    Public Property ReplaceForID As String
End Class
