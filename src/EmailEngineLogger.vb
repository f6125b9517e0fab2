Imports log4net

''' <summary>
''' The library's log4net logger. The library does not configure log4net; its caller does.
''' </summary>
Public Class EmailEngineLogger
    Public Shared ReadOnly Log As ILog = LogManager.GetLogger(GetType(EmailEngineLogger))
End Class
