' Plain property containers with no logic of their own carry the detail of an incoming package
' record. A header object holds identifiers, names, category and status. Three further classes
' with an identical member layout describe the central, tower and tenant stages; only their field
' prefixes differ. Times and storage locations are kept as strings, while the audit dates are Date
' values.
Imports R_Common
Imports R_Front_BackEnd

''' <summary>
''' The company, property and reference number fields identify the record. The paired code and name
''' fields hold each code next to its display text.
''' </summary>
Public Class getPackageInHeaderDetailData
    Public Property CCOMPANY_ID As String
    Public Property CPROPERTY_ID As String
    Public Property CREFERENCE_NO As String
    Public Property CBUILDING_ID As String
    Public Property CUNIT_ID As String
    Public Property CTENANT_ID As String
    Public Property CRECEIVER_NAME As String
    Public Property CPOSITION_NAME As String
    Public Property CBUILDING_NAME As String
    Public Property CPACKAGE_CATEGORY As String
    Public Property CPACKAGE_CATEGORY_NAME As String
    Public Property CUNIQUE_CODE As String
    Public Property CTRANSACTION_STATUS_CODE As String
    Public Property CTRANSACTION_STATUS_NAME As String
    Public Property CUPDATE_BY As String
    ''' <summary>
    ''' Date is a value type, so an unset field holds Date.MinValue rather than Nothing.
    ''' </summary>
    Public Property DUPDATE_DATE As Date
End Class

''' <summary>
''' The stage fields hold when the package was dispatched, by whom, the storage location and a note.
''' The four fields after them record acceptance and modification details.
''' </summary>
Public Class getPackageInCentralDetailData
    Public Property CCENTRAL_DPT_TIME As String
    Public Property CCENTRAL_DPT_BY As String
    Public Property CCENTRAL_STORAGE_ID As String
    Public Property CCENTRAL_NOTE As String
    ''' <summary>
    ''' A Boolean that is never assigned stays False.
    ''' </summary>
    Public Property LMODIFY As Boolean
    Public Property CACCEPTED_BY As String
    Public Property CMODIFIED_BY As String
    Public Property DMODIFIED_DATE As Date
End Class

''' <summary>
''' Has the same shape as the central class, so any change to one layout usually needs matching
''' edits to the other two.
''' </summary>
Public Class getPackageInTowerDetailData
    Public Property CTOWER_DPT_TIME As String
    Public Property CTOWER_DPT_BY As String
    Public Property CTOWER_STORAGE_ID As String
    Public Property CTOWER_NOTE As String
    Public Property LMODIFY As Boolean
    Public Property CACCEPTED_BY As String
    Public Property CMODIFIED_BY As String
    Public Property DMODIFIED_DATE As Date
End Class

''' <summary>
''' Tenant-stage counterpart with the same eight-member layout.
''' </summary>
Public Class getPackageInTenantDetailData
    Public Property CTENANT_DPT_TIME As String
    Public Property CTENANT_DPT_BY As String
    Public Property CTENANT_STORAGE_ID As String
    Public Property CTENANT_NOTE As String
    Public Property LMODIFY As Boolean
    Public Property CACCEPTED_BY As String
    Public Property CMODIFIED_BY As String
    Public Property DMODIFIED_DATE As Date
End Class
