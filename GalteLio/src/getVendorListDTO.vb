''' <summary>
''' Request for listing the vendors of one property. CFILTER is passed on as a free-form string and
''' is not parsed here.
''' </summary>
Public Class getVendorListDTO
    ''' <summary>
    ''' Property Key
    ''' </summary>
    ''' <returns>CPROPERTY_ID</returns>
    Public Property CPROPERTY_ID As String
    ''' <summary>
    ''' Filter
    ''' </summary>
    ''' <returns>CFILTER</returns>
    Public Property CFILTER As String
End Class
''' <summary>
''' One row per vendor. LACTIVE is a plain Boolean, so a row that never sets it reads as inactive.
''' </summary>
Public Class getVendorListResultDTO
    ''' <summary>
    ''' Company Key
    ''' </summary>
    ''' <returns>CCOMPANY_ID</returns>
    Public Property CCOMPANY_ID As String
    ''' <summary>
    ''' Property Key
    ''' </summary>
    ''' <returns>CPROPERTY_ID</returns>
    Public Property CPROPERTY_ID As String
    ''' <summary>
    ''' Vendor Key
    ''' </summary>
    ''' <returns>CVENDOR_ID</returns>
    Public Property CVENDOR_ID As String
    ''' <summary>
    ''' Vendor name
    ''' </summary>
    ''' <returns>CVENDOR_NAME</returns>
    Public Property CVENDOR_NAME As String
    ''' <summary>
    ''' Is the Vendor active
    ''' </summary>
    ''' <returns>LACTIVE</returns>
    Public Property LACTIVE As Boolean
End Class
