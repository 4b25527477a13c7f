''' <summary>
''' Keeps Param objects keyed by name, matching names without regard to case. Both Add overloads go
''' through CreateParameter, which builds the Param, replaces any entry with the same name and
''' returns the stored instance. Item, TryGetItem and Delete look entries up by name, and
''' enumeration yields the Param objects.
''' </summary>
<System.Runtime.InteropServices.ProgId("visLoyaltyClient.Params")> Public Class Params
    Implements System.Collections.IEnumerable

    Private mcolFields As Dictionary(Of String, Param)

    Public Sub New()
        mcolFields = New Dictionary(Of String, Param)(StringComparer.InvariantCultureIgnoreCase)
    End Sub
    Public Function Add(ByVal Name As String, ByVal Value As Object) As Param
        Return CreateParameter(Name, Value, False)
    End Function
    ''' <summary>
    ''' This overload is chosen when the argument is typed as IEnumerable(Of Object), so the Param
    ''' gets its list flag turned on, unlike with the Object overload.
    ''' </summary>
    Public Function Add(ByVal name As String, ByVal value As IEnumerable(Of Object)) As Param
        Return CreateParameter(name, value, True)
    End Function
    Public Function Count() As Integer
        Count = mcolFields.Count
    End Function
    Public Sub Delete(ByVal Key As String)
        mcolFields.Remove(Key)
    End Sub
    Public Function Item(ByVal Key As String) As Param
        If mcolFields Is Nothing Then
            Return Nothing
        Else
            ' Dictionary.Item throws KeyNotFoundException for an unknown name instead of returning
            ' Nothing; TryGetItem avoids that.
            Return mcolFields.Item(UCase(Key))
        End If
    End Function
    Public Function TryGetItem(ByVal key As String, ByRef item As Param) As Boolean
        TryGetItem = mcolFields.TryGetValue(key, item)
    End Function
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        GetEnumerator = mcolFields.Values.GetEnumerator
    End Function
    Private Function CreateParameter(ByVal name As String, ByVal value As Object, ByVal parseToMultipleInstances As Boolean) As Param
        Dim newParam As New Param(parseToMultipleInstances)
        newParam.Name = name
        newParam.Value = value
        On Error Resume Next
        mcolFields.Remove(UCase(name))
        On Error GoTo 0
        ' Keys are stored upper-cased while Param.Name keeps the caller's casing, so adding
        ' "amount" after "Amount" replaces the first entry.
        mcolFields.Add(UCase(name), newParam)
        Return mcolFields.Item(UCase(name))
    End Function
End Class
