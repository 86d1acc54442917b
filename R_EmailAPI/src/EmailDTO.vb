''' <summary>
''' One GST_EMAIL_OUTBOX row, filled by column name, with its attachment and embedded rows.
''' </summary>
Public Class EmailDTO
    Public Property CEMAIL_ID As String
    Public Property CEMAIL_FROM As String
    ''' <summary>
    ''' CEMAIL_TO, CEMAIL_CC and CEMAIL_BCC hold one address or several separated by ";" or ",".
    ''' </summary>
    Public Property CEMAIL_TO As String
    Public Property CEMAIL_CC As String
    Public Property CEMAIL_BCC As String
    Public Property CEMAIL_SUBJECT As String
    Public Property CEMAIL_BODY As String
    Public Property LFLAG_HTML As Boolean
    Public Property LFLAG_ACTIVE As Boolean
    ''' <summary>
    ''' 00 waiting, 01 taken by a run on CPROCESS_DATE.
    ''' </summary>
    Public Property CSTATUS As String
    ''' <summary>
    ''' yyyyMMdd, or blank for no end.
    ''' </summary>
    Public Property CVALID_UNTIL As String
    ''' <summary>
    ''' DCREATE_DATE as yyyyMMdd, selected as CCREATE_DATE by R_SendById.
    ''' </summary>
    Public Property CCREATE_DATE As String
    Public Property CPROCESS_DATE As String
    Public Property Attachments As List(Of EmailAttachmentDTO)
    Public Property Embeddeds As List(Of EmailEmbeddedDTO)
End Class

''' <summary>
''' One GST_EMAIL_ATTACHMENT row.
''' </summary>
Public Class EmailAttachmentDTO
    Public Property CFILE_NAME As String
    Public Property CFILE_EXTENSION As String
    Public Property OFILE As Byte()
End Class

''' <summary>
''' One GST_EMAIL_EMBEDDED row. R_SendById reads these rows but SendMail does not send them.
''' </summary>
Public Class EmailEmbeddedDTO
    Public Property CFILE_NAME As String
    Public Property CFILE_EXTENSION As String
    Public Property OFILE As Byte()
End Class
