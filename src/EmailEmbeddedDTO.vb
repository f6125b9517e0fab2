''' <summary>
''' A GST_EMAIL_EMBEDDED row.
''' </summary>
Public Class EmailEmbeddedDTO
    Public Property CFILE_ID As String
    Public Property OFILE As Byte()
End Class
