Imports Calrevel.Loyalty.Client
Imports Xunit

''' <summary>
''' The Loyalty submitter sends a typed void request and wraps the connector's ResponseCode and
''' ResponseDesc as Code and Message.
''' </summary>
Public Class LoyaltySubmitTests
    <Fact>
    Public Sub VoidPointsPaymentIsSentForMembershipOrCard()
        TestDatabase.Reset()
        TestDatabase.AddConfig("-", "-", "-", "visLOYALVISTA", loggingLevel:=2)
        Dim submitter As New Loyalty With {.AppId = "POS"}
        Dim response As Responses.VoidPointsPaymentResponse = Nothing

        ' A membership void goes out as VOIDPOINTSPAYMENT with MembershipId and
        ' CalrevelPaymentTransNumber. The card form below sends CardNumber instead.
        Dim log As String = TestDatabase.CaptureLog(Sub() response = submitter.Submit(Requests.VoidPointsPayment.NewRequestForMembership(77, "M1", "PAY-1")))
        Assert.True(response.Success)
        Assert.Equal(0, response.Code)
        Assert.Equal("OK", response.Message)
        Assert.Contains("<MsgType>VOIDPOINTSPAYMENT</MsgType>", log)
        Assert.Contains("<Param Name=""MembershipId"">M1</Param>", log)
        Assert.Contains("<Param Name=""CalrevelPaymentTransNumber"">PAY-1</Param>", log)

        log = TestDatabase.CaptureLog(Sub() response = submitter.Submit(Requests.VoidPointsPayment.NewRequestForCard(77, "6001", "PAY-1")))
        Assert.True(response.Success)
        Assert.Contains("<Param Name=""CardNumber"">6001</Param>", log)

        ' With no configuration row left, Success is false.
        TestDatabase.Reset()
        Assert.False(submitter.Submit(Requests.VoidPointsPayment.NewRequestForMembership(77, "M1", "PAY-1")).Success)
    End Sub
End Class
