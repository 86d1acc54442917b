''' <summary>
''' Groups three lists. satuData and duaData each hold one CCOMPANY_ID, and tigaData holds one
''' CUSER_ID.
''' </summary>
Public Class asdDTO
    Public Property satuDTO As List(Of satuData)
    Public Property duaDTO As List(Of duaData)
    Public Property tigaDTO As List(Of tigaData)
End Class

Public Class satuData

    Public Property CCOMPANY_ID As String
End Class

Public Class duaData

    Public Property CCOMPANY_ID As String
End Class

Public Class tigaData

    Public Property CUSER_ID As String
End Class
