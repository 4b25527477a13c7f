' Stand-in for the maker's logging component Calrevel.Common.Config: writes each message to
' standard error.
Namespace Calrevel.Common
    Public Class Config
        Public Shared Sub LogMessage(ByVal source As String, ByVal message As String, ByVal ex As Exception)
            Console.Error.WriteLine(source & ": " & message & If(ex Is Nothing, "", " " & ex.Message))
        End Sub
    End Class
End Namespace
