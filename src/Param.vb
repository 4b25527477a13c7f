''' <summary>
''' Holds one named value for COM callers, registered under a ProgId, plus a flag that decides
''' whether MultipleInstanceValues exposes the value as a list. The flag can be set through the
''' constructor or later through its property.
''' </summary>
<System.Runtime.InteropServices.ProgId("visLoyaltyClient.Param")> Public Class Param
    Private msName As String
    Private mvValue As Object

    Public Sub New()
    End Sub
    Public Sub New(ByVal parseToMultipleInstances As Boolean)
        Me.ParseToMultipleInstances = parseToMultipleInstances
    End Sub
    Public Property Name() As String
        Get
            Name = msName
        End Get

        Set(ByVal Value As String)
            msName = Value
        End Set

    End Property
    Public Property Value() As Object
        Get
            Value = mvValue
        End Get

        Set(ByVal Value As Object)
            mvValue = Value
        End Set

    End Property
    Public Property ParseToMultipleInstances As Boolean = False
    Public ReadOnly Property MultipleInstanceValues As IEnumerable
        Get
            ' An empty ArrayList is the default, so the result is never Nothing. The stored value
            ' is returned only when the flag is on and the value implements IEnumerable.
            MultipleInstanceValues = New ArrayList
            If ParseToMultipleInstances AndAlso TypeOf mvValue Is IEnumerable Then
                MultipleInstanceValues = mvValue
            End If
        End Get
    End Property

End Class
