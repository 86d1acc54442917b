''' <summary>
''' Holds the same string fields as the cancel-package input, plus a cancel note, all settable
''' strings.
''' </summary>
Public Class cancelPackageOutDTO
    Public Property CPROPERTY_ID As String
    Public Property CREFERENCE_NO As String
    Public Property CBUILDING_ID As String
    Public Property CUNIT_ID As String
    Public Property CPOSITION_NAME As String
    Public Property CCANCEL_NOTE As String
    Public Property CUPDATE_BY As String


End Class
