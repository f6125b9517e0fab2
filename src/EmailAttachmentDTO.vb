''' <summary>
''' A GST_EMAIL_ATTACHMENT row.
''' </summary>
Public Class EmailAttachmentDTO
    Public Property CFILE_NAME As String
    Public Property CFILE_EXTENSION As String
    Public Property OFILE As Byte()
End Class
