' Defines request objects that copy their inputs into a LoyaltyRequest's named parameters and turn
' the reply parameters back into a typed response. A subclass supplies a request name, fills the
' request in BuildRequest and reads the reply in ParseResponse, so BuildRequest belongs before the
' call and ParseResponse after it. VoidPointsPayment identifies the payment to void by cinema
' transaction number and payment transaction number, plus either a membership id or a card number.
' Its parsed response carries the returned code and description, falling back to -1 and an empty
' string when either is absent.
Namespace Requests
    ''' <summary>
    ''' Base class for an INPUT request
    ''' </summary>
    Public MustInherit Class BaseRequest(Of TResponse)

        ''' <summary>
        ''' Name of the request
        ''' </summary>
        ''' <returns></returns>
        Friend MustOverride ReadOnly Property RequestName As String

        ''' <summary>
        ''' The request is indicating it has to add itselft to the CM Request
        ''' </summary>
        ''' <param name="request"></param>
        Friend MustOverride Sub BuildRequest(ByVal request As LoyaltyRequest)

        ''' <summary>
        ''' The response has arrived and we map the correct response
        ''' </summary>
        ''' <param name="response"></param>
        ''' <returns></returns>
        Friend MustOverride Function ParseResponse(ByVal response As LoyaltyRequest) As TResponse

    End Class

    Public Class VoidPointsPayment
        Inherits BaseRequest(Of Responses.VoidPointsPaymentResponse)

        Private ReadOnly _cinemaTransactionNumber As Int32
        Private ReadOnly _membershipId As String
        Private ReadOnly _cardNumber As String
        Private ReadOnly _paymentTransactionNumber As String

        ''' <summary>
        ''' Private so that instances come only from the two factories, each of which leaves one of
        ''' membership id and card number as Nothing.
        ''' </summary>
        Private Sub New(ByVal cinemaTransactionNumber As Int32, ByVal membershipId As String, cardNumber As String, ByVal paymentTransactionNumber As String)
            _cinemaTransactionNumber = cinemaTransactionNumber
            _membershipId = membershipId
            _cardNumber = cardNumber
            _paymentTransactionNumber = paymentTransactionNumber
        End Sub

        ''' <summary>
        ''' Keys the void on the membership id; the card number stays Nothing.
        ''' </summary>
        Public Shared Function NewRequestForMembership(ByVal cinemaTransactionNumber As Int32, ByVal membershipId As String, ByVal paymentTransactionNumber As String) As VoidPointsPayment

            Return New VoidPointsPayment(cinemaTransactionNumber, membershipId, Nothing, paymentTransactionNumber)
        End Function

        ''' <summary>
        ''' Keys the void on the card number; the membership id stays Nothing.
        ''' </summary>
        Public Shared Function NewRequestForCard(ByVal cinemaTransactionNumber As Int32, cardNumber As String, ByVal paymentTransactionNumber As String) As VoidPointsPayment

            Return New VoidPointsPayment(cinemaTransactionNumber, Nothing, cardNumber, paymentTransactionNumber)
        End Function

        Friend Overrides ReadOnly Property RequestName As String
            Get
                Return "VOIDPOINTSPAYMENT"
            End Get
        End Property

        ''' <summary>
        ''' Writes all four values, so both MembershipId and CardNumber are set even when one of
        ''' them is Nothing.
        ''' </summary>
        Friend Overrides Sub BuildRequest(request As LoyaltyRequest)
            request("TransNo") = _cinemaTransactionNumber
            request("MembershipId") = _membershipId
            request("CardNumber") = _cardNumber
            request("CalrevelPaymentTransNumber") = _paymentTransactionNumber
        End Sub

        ''' <summary>
        ''' Reads ResponseParams, not the request parameters. A missing code gives -1, which
        ''' BaseResponse.Success reports as failure because only 0 succeeds; a non-numeric code
        ''' makes Convert.ToInt32 throw.
        ''' </summary>
        Friend Overrides Function ParseResponse(response As LoyaltyRequest) As Responses.VoidPointsPaymentResponse

            ' The same variable receives both lookups; each lookup overwrites it.
            Dim responseParam As Param = Nothing
            Dim code As Int32 = -1
            If response.ResponseParams.TryGetItem(Constants.ResponseFields.ResponseCode, responseParam) Then
                code = Convert.ToInt32(responseParam.Value)
            End If

            Dim message As String = String.Empty
            If response.ResponseParams.TryGetItem(Constants.ResponseFields.ResponseDescription, responseParam) Then
                message = Convert.ToString(responseParam.Value)
            End If

            Return New Responses.VoidPointsPaymentResponse(code, message)
        End Function

    End Class

End Namespace
