' Holds two integer counts, outstanding and unread e-forms, each 0 when unset.
Imports R_Common

Public Class RSP_BP_GET_TOTAL_OUTSTANDING_EFORM_DTO
    Public Property ITOTAL_OUTSTANDING_EFORM As Integer
    Public Property ITOTAL_UNREAD_EFORM As Integer
End Class
