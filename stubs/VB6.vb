Imports System.Text.RegularExpressions

' Stand-in for Microsoft.VisualBasic.Compatibility.VB6 (the VB6 compatibility library, which Mono
' does not have): Format for VB6 date tokens (yyyy, mm, dd, hh, nn, ss in either case) and, for
' numbers, Microsoft.VisualBasic.Strings.Format.
Namespace Microsoft.VisualBasic.Compatibility
    Public Module VB6
        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            If Not TypeOf Expression Is Date Then Return Strings.Format(Expression, Style)
            Dim value As Date = CDate(Expression)
            Return Regex.Replace(Style, "yyyy|mm|dd|hh|nn|ss",
                Function(token As Match)
                    Select Case LCase(token.Value)
                        Case "yyyy" : Return value.Year.ToString("0000")
                        Case "mm" : Return value.Month.ToString("00")
                        Case "dd" : Return value.Day.ToString("00")
                        Case "hh" : Return value.Hour.ToString("00")
                        Case "nn" : Return value.Minute.ToString("00")
                        Case Else : Return value.Second.ToString("00")
                    End Select
                End Function, RegexOptions.IgnoreCase)
        End Function
    End Module
End Namespace
