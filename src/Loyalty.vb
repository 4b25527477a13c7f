' Sends a typed request through a fresh LoyaltyRequest and returns the parsed response.
Imports Calrevel.Loyalty.Support
Public Class Loyalty
    Private _AppId As String

#Region " Properties "
    Public Property AppId() As String
        Get
            AppId = _AppId
        End Get
        Set(ByVal Value As String)
            _AppId = Value
        End Set
    End Property
#End Region
#Region " Methods (Initialize, Dispose... ) "

#End Region
#Region " Interface "

    ''' <summary>
    ''' The request object fills the parameters after they are cleared. The send uses the request's
    ''' name with an empty first argument. The same request object then parses the LoyaltyRequest
    ''' into TResponse.
    ''' </summary>
    Public Function Submit(Of TResponse)(ByVal request As Requests.BaseRequest(Of TResponse)) As TResponse
        Dim lnobjLoyaltyRequest As New LoyaltyRequest()


        lnobjLoyaltyRequest.AppID = AppId
        lnobjLoyaltyRequest.ResetParams()

        request.BuildRequest(lnobjLoyaltyRequest)
        lnobjLoyaltyRequest.Request(String.Empty, request.RequestName)

        Submit = request.ParseResponse(lnobjLoyaltyRequest)


    End Function
#End Region


End Class
