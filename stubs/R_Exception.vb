' Stand-in for R_Common.R_Exception of the maker's framework, which can't be had here: an exception
' that collects the errors of a call and is thrown once at its end.
Namespace R_Common

    Public Class R_Error
        Public Property ErrNo As String
        Public Property ErrDescp As String
    End Class

    Public Class R_Exception
        Inherits Exception

        Private ReadOnly moErrors As New List(Of R_Error)

        Public Sub Add(ByVal poEx As Exception)
            If TypeOf poEx Is R_Exception Then
                moErrors.AddRange(CType(poEx, R_Exception).GetErrorList())
            Else
                Add(poEx.GetType().Name, poEx.Message)
            End If
        End Sub

        Public Sub Add(ByVal pcErrNo As String, ByVal pcErrDescp As String)
            moErrors.Add(New R_Error With {.ErrNo = pcErrNo, .ErrDescp = pcErrDescp})
        End Sub

        Public ReadOnly Property Haserror As Boolean
            Get
                Return moErrors.Count > 0
            End Get
        End Property

        Public Function GetErrorList() As List(Of R_Error)
            Return moErrors
        End Function

        Public Overrides ReadOnly Property Message As String
            Get
                Return String.Join("; ", moErrors.Select(Function(e) e.ErrNo & ": " & e.ErrDescp))
            End Get
        End Property

        Public Sub ThrowExceptionIfErrors()
            If Haserror Then
                Throw Me
            End If
        End Sub

    End Class

End Namespace
