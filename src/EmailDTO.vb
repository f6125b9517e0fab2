''' <summary>
''' A GST_EMAIL_OUTBOX row; CCREATE_DATE is DCREATE_DATE as yyyyMMdd from the query.
''' </summary>
Public Class EmailDTO
    Public Property CEMAIL_ID As String
    Public Property CSMTP_ID As String
    Public Property CEMAIL_FROM As String
    Public Property CEMAIL_TO As String
    Public Property CEMAIL_CC As String
    Public Property CEMAIL_BCC As String
    Public Property CEMAIL_SUBJECT As String
    Public Property CEMAIL_BODY As String
    Public Property LFLAG_HTML As Boolean
    Public Property LFLAG_ACTIVE As Boolean
    ''' <summary>
    ''' The tests store this as yyyyMMdd text and expect a message valid only until yesterday to be
    ''' deleted unsent.
    ''' </summary>
    Public Property CVALID_UNTIL As String
    Public Property CSTATUS As String
    ''' <summary>
    ''' Held as yyyyMMdd text; the tests expect CSTATUS 01 with today's date here to be skipped, and
    ''' with an earlier date to be sent.
    ''' </summary>
    Public Property CPROCESS_DATE As String
    Public Property CCREATE_DATE As String
    Public Property Attachments As List(Of EmailAttachmentDTO)
    Public Property Embeddeds As List(Of EmailEmbeddedDTO)
End Class
