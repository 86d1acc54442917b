' TEMPORARY: stand-ins for the e-form DTOs that issue 3 writes, with only what CommonCLS needs to compile.
Public Class GetTermAndConditionPar
    Public CPROPERTY_ID, CTRANSACTION_CODE As String
End Class
Public Class RSP_BP_GET_TERM_CONDITION_DTO
End Class
Public Class RSP_BP_GET_EFORM_DETAIL_DTO
End Class
Public Class GetEformAdminPar
    Public CPROPERTY_ID, CUSER_LOGIN_ID, CLANGUAGE_ID, CFORM_QR_CODE As String
End Class
Public Class RSP_BP_GET_EFORM_ADMIN_DTO
End Class
Public Class MaintainWorkingPermitPar
    Public CPROPERTY_ID, CTRANSACTION_CODE, CREFERENCE_DATE, CREFERENCE_NO, CUNIT_TYPE, CTENANT_ID, CPIC_NAME, CPHONE_NO, CWORK_SCH_DATE_FROM, CWORK_SCH_DATE_TO,
        CWORK_SCH_TIME_FROM, CWORK_SCH_TIME_TO, CVENDOR_NAME, CVENDOR_PIC, CVENDOR_PHONE_NO, CTERMCONDITION, CTRANSACTION_STATUS, COVT_FOR, COVT_ZONE, CACTION, COVT_DESC As String
    Public OWORKING_LIST As List(Of WorkingList)
End Class
Public Class WorkingList
    Public ISEQ_NO, CWORK_ITEM_LIST, IQTY, CDESCRIPTION As String
End Class
Public Class UpdateUserAddInfoPar
    Public CUSER_ID, CTOKEN_ID As String
End Class
Public Class UpdateReadTransactionPar
    Public CPROPERTY_ID, CTRANSACTION_CODE, CREFERENCE_NO, LREAD, CUSER_ID As String
End Class
