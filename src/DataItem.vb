' Holds one typed item: a settable type string and a Params collection that the constructor
' creates, so Params is never Nothing.
Imports Calrevel.Loyalty.Support
Imports System.Runtime.InteropServices


<ProgId("visLoyaltyClient.DataItem")> _
Public Class DataItem

#Region " Fields "
    Private msType As String
    Private mParams As Params

#End Region
#Region " Properties "
    Public Property ItemType() As String
        Get
            Return msType
        End Get
        Set(ByVal Value As String)
            msType = Value
        End Set
    End Property
    ''' <summary>
    ''' Read-only, so callers can change the collection's contents but cannot swap in another
    ''' instance.
    ''' </summary>
    Public ReadOnly Property Params() As Params
        Get
            Params = mParams
        End Get

    End Property
#End Region
#Region " Methods (Initialize, Dispose... ) "
    Public Sub New()
        mParams = New Params()
    End Sub
#End Region
#Region " Interface "

#End Region

End Class
