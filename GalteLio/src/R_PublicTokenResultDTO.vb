''' <summary>
''' Public token response; the token text sits in data.CTOKEN, and errors come from the base class.
''' </summary>
Public Class R_PublicTokenResultDTO
    Inherits R_PublicResultBaseDTO
    Public Property data As R_PublicTokenResultData
End Class

Public Class R_PublicTokenResultData
    Public Property CTOKEN As String
End Class
