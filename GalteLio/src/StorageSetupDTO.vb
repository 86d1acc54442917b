''' <summary>
''' Storage setup
''' </summary>
Public Class StorageSetupDTO

    ''' <summary>
    ''' Both values are plain strings; no allowed set is enforced here.
    ''' </summary>
    Public Property CSTORAGE_TYPE As String
    Public Property CSTORAGE_PROVIDER_ID As String
End Class
