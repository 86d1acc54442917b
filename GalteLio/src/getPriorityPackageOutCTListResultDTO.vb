''' <summary>
''' Two plain data holders each describe one outgoing package record. Each record has identifiers,
''' sender and position, package category, and a time, person and note for each of the tower,
''' central, expedition and cancel steps, plus a status code and name. The classes are auto-property
''' bags with no logic, so callers do any filling, validation or ordering.
''' </summary>
Public Class getPriorityPackageOutCTListResultDTO_V2
#Region "Property"

    Public Property CCOMPANY_ID As String
    Public Property CPROPERTY_ID As String
    Public Property CREFERENCE_NO As String
    Public Property CBUILDING_NAME As String
    Public Property CUNIT_ID As String
    Public Property CTENANT_ID As String
    Public Property CSENDER_NAME As String
    Public Property CPOSITION_NAME As String
    Public Property CPACKAGE_CATEGORY_ID As String
    Public Property CPACKAGE_CATEGORY_NAME As String
    ''' <summary>
    ''' Step times are stored as String, so these classes enforce no date format and keep whatever
    ''' text is assigned.
    ''' </summary>
    Public Property CTOWER_DPT_TIME As String
    Public Property CTOWER_DPT_BY As String
    Public Property CTOWER_DPT_NOTE As String
    Public Property CCENTRAL_DPT_TIME As String
    Public Property CCENTRAL_DPT_BY As String
    Public Property CCENTRAL_DPT_NOTE As String
    Public Property CEXPEDITION_DPT_TIME As String
    Public Property CEXPEDITION_DPT_BY As String
    Public Property CEXPEDITION_DPT_NOTE As String
    Public Property CCANCEL_TIME As String
    Public Property CCANCEL_BY As String
    Public Property CCANCEL_NOTE As String
    Public Property CTRANSACTION_STATUS_CODE As String
    Public Property CTRANSACTION_STATUS_NAME As String
    ''' <summary>
    ''' This is the only member the class below lacks, and the only non-String one. As an Integer it
    ''' defaults to 0 when never assigned, so callers cannot tell an unset value from a real
    ''' priority of 0.
    ''' </summary>
    Public Property IPACKAGE_CATEGORY_PRIORITY As Integer

#End Region
End Class
''' <summary>
''' It has the same String members as the V2 class but no category priority.
''' </summary>
Public Class getPriorityPackageOutCTListResultDTO
#Region "Property"

    Public Property CCOMPANY_ID As String
    Public Property CPROPERTY_ID As String
    Public Property CREFERENCE_NO As String
    Public Property CBUILDING_NAME As String
    Public Property CUNIT_ID As String
    Public Property CTENANT_ID As String
    Public Property CSENDER_NAME As String
    Public Property CPOSITION_NAME As String
    Public Property CPACKAGE_CATEGORY_ID As String
    Public Property CPACKAGE_CATEGORY_NAME As String
    Public Property CTOWER_DPT_TIME As String
    Public Property CTOWER_DPT_BY As String
    Public Property CTOWER_DPT_NOTE As String
    Public Property CCENTRAL_DPT_TIME As String
    Public Property CCENTRAL_DPT_BY As String
    Public Property CCENTRAL_DPT_NOTE As String
    Public Property CEXPEDITION_DPT_TIME As String
    Public Property CEXPEDITION_DPT_BY As String
    Public Property CEXPEDITION_DPT_NOTE As String
    Public Property CCANCEL_TIME As String
    Public Property CCANCEL_BY As String
    Public Property CCANCEL_NOTE As String
    Public Property CTRANSACTION_STATUS_CODE As String
    Public Property CTRANSACTION_STATUS_NAME As String

#End Region
End Class
