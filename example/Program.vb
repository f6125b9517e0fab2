Imports log4net
Imports R_EmailEngine

''' <summary>
''' Sends the queued mail: no argument sends every message, --priority only the priority ones, any
''' other argument the message with that id.
''' </summary>
Module Program
    Function Main(ByVal args() As String) As Integer
        Config.BasicConfigurator.Configure(LogManager.GetRepository(Reflection.Assembly.GetEntryAssembly()))
        Dim loSender As New R_Sender
        Try
            If args.Length = 0 Then
                loSender.R_SendAll()
            ElseIf args(0) = "--priority" Then
                loSender.R_SendAll(True)
            Else
                loSender.R_SendById(args(0))
            End If
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
        Return 0
    End Function
End Module
