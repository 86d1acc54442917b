''' <summary>
''' Row of RSP_BP_GET_EFORM_DETAIL, the procedure getEFormDetailResultDTO maps too.
''' </summary>
Public Class RSP_BP_GET_EFORM_DETAIL_DTO
    Inherits getEFormDetailResultDTO
End Class
