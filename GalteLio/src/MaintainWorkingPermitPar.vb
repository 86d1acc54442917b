Public Class MaintainWorkingPermitPar
    Inherits maintainWorkingPermitDTO

    Public Property OWORKING_LIST As List(Of WorkingList)
End Class

''' <summary>
''' One work item of the permit; a row of the RDT_WORKING_LIST table variable.
''' </summary>
Public Class WorkingList
    Public Property ISEQ_NO As Integer
    Public Property CWORK_ITEM_LIST As String
    Public Property IQTY As Integer
    Public Property CDESCRIPTION As String
End Class
