''' <summary>
''' A GSM_SMTP_CONFIG row.
''' </summary>
Public Class EmailConfigDTO
    Public Property CSMTP_SERVER As String
    ''' <summary>
    ''' Held as text, not a number; the tests store the server's port as a string.
    ''' </summary>
    Public Property CSMTP_PORT As String
    Public Property CSMTP_CREDENTIAL_USER As String
    Public Property CSMTP_CREDENTIAL_PASSWORD As String
    Public Property LSUPPORT_SSL As Boolean
End Class
