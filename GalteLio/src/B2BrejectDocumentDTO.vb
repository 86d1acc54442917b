''' <summary>
''' Request carrying the fields used to reject one document: user, company, department, transaction
''' types, reference number, replacement ID and reason.
''' </summary>
Public Class B2BrejectDocumentDTO
    Public Property UsrId As String
    Public Property CoId As String
    Public Property DeptCd As String
    Public Property TrTyp As String
    Public Property StrTyp As String
    Public Property RefNo As String
    Public Property ReplacementForID As String
    Public Property ReasonCode As String
    Public Property ReasonDescp As String
End Class
