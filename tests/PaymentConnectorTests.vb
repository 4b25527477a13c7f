Imports System.Text.RegularExpressions
Imports Calrevel.Loyalty.Client.PaymentConnector
Imports Xunit

''' <summary>
''' PMServiceInterfaceV2.Request takes the host's 2 x n name/value array and returns True or False.
''' Its answer comes back in outParms as name/value columns, where a name may appear more than once.
''' </summary>
Public Class PaymentConnectorTests
    ''' <summary>
    ''' The 2 x n InParms array the payment host passes, from NAME=VALUE pairs.
    ''' </summary>
    Private Shared Function InParms(ParamArray pairs() As String) As Object(,)
        ' Each pair is split at its first "=": "AMOUNT=1250" gives the name "AMOUNT" in row 0 and
        ' the value "1250" in row 1.
        Dim parms(1, pairs.Length - 1) As Object
        For i As Integer = 0 To pairs.Length - 1
            parms(0, i) = Split(pairs(i), "=", 2)(0)
            parms(1, i) = Split(pairs(i), "=", 2)(1)
        Next
        Return parms
    End Function

    ''' <summary>
    ''' Returns every value stored under the name, in column order. Tests can therefore check that a
    ''' name appears once, or not at all.
    ''' </summary>
    Private Shared Function OutValues(ByVal outParms As Object(,), ByVal name As String) As List(Of String)
        OutValues = New List(Of String)
        For i As Integer = 0 To outParms.GetUpperBound(1)
            If CStr(outParms(0, i)) = name Then OutValues.Add(CStr(outParms(1, i)))
        Next
    End Function

    Private Shared Function Pay(ByVal requestType As String, ByRef outParms As Object(,), ParamArray pairs() As String) As Boolean
        ' Each call starts from an empty 2 x 0 array, so no values carry over from an earlier
        ' call.
        outParms = New Object(1, -1) {}
        Return New visLoyaltyClient.PMServiceInterfaceV2().Request(requestType, InParms(pairs), outParms)
    End Function

    ''' <summary>
    ''' AMOUNT is given in hundredths: 1250 is printed as 12.50. RETURN_PAYTRANSREF must equal the
    ''' MsgID the connector wrote in its answer, which the test reads from the log.
    ''' </summary>
    <Fact>
    Public Sub PurchaseIsAcceptedWithTheConnectorsMessageId()
        TestDatabase.Reset()
        TestDatabase.AddConfig("-", "-", "-", "visLOYALVISTA", loggingLevel:=2)
        Dim outParms As Object(,) = Nothing
        Dim result As Boolean
        Dim log As String = TestDatabase.CaptureLog(Sub() result = Pay("PURCHASE", outParms, "AMOUNT=1250", "MEMBER_CARDNUMBER=6001", "MEMBERSHIPID=M1", "APP_ID=POS", "CLIENT_ID=T1", "APPLICATION_TRANSACTION=77"))

        Assert.True(result)
        Assert.Equal({"00"}, OutValues(outParms, "RESPONSE_CODE"))
        Dim answeredId As String = Regex.Match(log, "<MsgID>([^<]+)</MsgID>").Groups(1).Value
        Assert.NotEqual("", answeredId)
        Assert.Equal({answeredId}, OutValues(outParms, "RETURN_PAYTRANSREF"))
        Assert.Contains("|AMOUNT=12.50|", OutValues(outParms, "PRINT_DATA").Single())
        Assert.Single(OutValues(outParms, "TRANSACTION_DATA"))
    End Sub

    ''' <summary>
    ''' VOIDREFUND returns the amount negated, 1250 becoming "-12.5", and prints the transaction
    ''' type as VOID.
    ''' </summary>
    <Fact>
    Public Sub VoidRefundIsSentAsANegativeVoid()
        TestDatabase.Reset()
        TestDatabase.AddConfig("-", "-", "-", "visLOYALVISTA")
        Dim outParms As Object(,) = Nothing

        Assert.True(Pay("VOIDREFUND", outParms, "AMOUNT=1250", "MEMBERSHIPID=M1", "APP_ID=POS", "CLIENT_ID=T1", "APPLICATION_TRANSACTION=77"))
        Assert.Equal({"-12.5"}, OutValues(outParms, "Amount"))
        Assert.Equal({"00"}, OutValues(outParms, "RESPONSE_CODE"))
        Assert.Contains("|TRANSACTIONTYPE=VOID|", OutValues(outParms, "PRINT_DATA").Single())
    End Sub

    ''' <summary>
    ''' BALANCE is refused with code 5001 and the bank-system description.
    ''' </summary>
    <Fact>
    Public Sub UnsupportedRequestTypeReportsError5001()
        Dim outParms As Object(,) = Nothing

        Assert.False(Pay("BALANCE", outParms, "AMOUNT=1250", "APP_ID=POS"))
        Assert.Equal({"5001"}, OutValues(outParms, "ERROR_CODE"))
        Assert.Equal({"Request not supported by this bank system"}, OutValues(outParms, "ERROR_DESCRIPTION"))
    End Sub

    ''' <summary>
    ''' The configuration row names the connector "OtherLoyalty", and the request fails with
    ''' SM-5002. With STORE_FAILED_POINTS_PAYMENTS=Y, one row keeps the application transaction, the
    ''' membership id with its braces, the card, the VPM number and the app id. Without that flag no
    ''' row is written.
    ''' </summary>
    <Fact>
    Public Sub FailedConnectorReportsSM5002AndStoresThePaymentOnlyWhenAskedTo()
        TestDatabase.Reset()
        TestDatabase.AddConfig("-", "-", "-", "OtherLoyalty")
        Dim outParms As Object(,) = Nothing
        Dim pairs As String() = {"AMOUNT=1250", "MEMBER_CARDNUMBER=6001", "MEMBERSHIPID={M1}", "APP_ID=POS", "CLIENT_ID=T1", "APPLICATION_TRANSACTION=77", "PAYMENT_TRANSNUMBER_VPM=PAY-1", "MAX_RETRY_ATTEMPTS=2"}

        Assert.False(Pay("PURCHASE", outParms, pairs.Concat({"STORE_FAILED_POINTS_PAYMENTS=Y"}).ToArray()))
        Assert.Equal({"SM-5002"}, OutValues(outParms, "ERROR_CODE"))
        Dim stored = TestDatabase.Rows("SELECT FailedPointsPayment_lgnNumber, FailedPointsPayment_strMembershipId, FailedPointsPayment_strCardNumber, FailedPointsPayment_strVpmNumber, FailedPointsPayment_strAppId FROM tblLoyaltyFailedPointsPayment")
        Assert.Equal({"77", "{M1}", "6001", "PAY-1", "POS"}, stored.Single().Select(Function(value) CStr(value)))

        TestDatabase.Execute("DELETE FROM tblLoyaltyFailedPointsPayment")
        Assert.False(Pay("PURCHASE", outParms, pairs))
        Assert.Empty(TestDatabase.Rows("SELECT * FROM tblLoyaltyFailedPointsPayment"))
    End Sub

    ''' <summary>
    ''' A purchase with no AMOUNT fails with the error handler's code SM-VBError.
    ''' </summary>
    <Fact>
    Public Sub PurchaseWithoutAmountReportsTheErrorHandlersCode()
        TestDatabase.Reset()
        TestDatabase.AddConfig("-", "-", "-", "visLOYALVISTA")
        Dim outParms As Object(,) = Nothing

        Assert.False(Pay("PURCHASE", outParms, "MEMBERSHIPID=M1", "APP_ID=POS", "CLIENT_ID=T1", "APPLICATION_TRANSACTION=77"))
        Assert.Equal({"SM-VBError"}, OutValues(outParms, "ERROR_CODE"))
    End Sub

    ''' <summary>
    ''' ParamArrayGetValue ignores case and takes the first match, so "Amount" gives "1" rather than
    ''' "2"; a missing name gives "--". AddErrorToArray appends four columns after the existing
    ''' four, at indexes 4 to 7, and keeps the earlier ones. In Configuration, "abc" for the retry
    ''' count gives 1, and "y" counts as true while "Yes" does not.
    ''' </summary>
    <Fact>
    Public Sub ParameterArrayAndConfigurationRules()
        Dim parms As String(,) = {{"AMOUNT", "amount", "MAX_RETRY_ATTEMPTS", "STORE_FAILED_POINTS_PAYMENTS"}, {"1", "2", "abc", "y"}}
        Assert.Equal("1", Helpers.ParamArrayGetValue(parms, "Amount"))
        Assert.Equal("--", Helpers.ParamArrayGetValue(parms, "CARD_NO"))

        Helpers.AddErrorToArray(parms, "E1", "Source", "Description", "Base")
        Assert.Equal({"ERROR_CODE", "ERROR_DESCRIPTION", "ERROR_SOURCE", "ERROR_DESCRIPTION_BASE"}, Enumerable.Range(4, 4).Select(Function(i) parms(0, i)))
        Assert.Equal({"E1", "Description", "Source", "Base"}, Enumerable.Range(4, 4).Select(Function(i) parms(1, i)))
        Assert.Equal("AMOUNT", parms(0, 0))

        Dim config As New Configuration(parms)
        Assert.Equal(1, config.MaxRetryAttempts)
        Assert.True(config.StoreFailedPointsPayments)
        config = New Configuration({{"STORE_FAILED_POINTS_PAYMENTS"}, {"Yes"}})
        Assert.Equal(1, config.MaxRetryAttempts)
        Assert.False(config.StoreFailedPointsPayments)
    End Sub
End Class
