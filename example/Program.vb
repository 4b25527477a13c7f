Imports Calrevel.Loyalty.Client

''' <summary>
''' Does the host's part: calls the payment connector, a loyalty request or a typed void from the
''' command line and prints what comes back.
''' </summary>
Module Program
    ''' <summary>
    ''' Main picks a mode from the first argument, compared case-insensitively. An unknown or
    ''' missing mode prints the three usage lines and returns 1; every handled mode returns 0. The
    ''' arguments after the mode are read by position, so each mode needs at least as many as its
    ''' usage line shows.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        Select Case If(args.Length > 0, LCase(args(0)), "")
            Case "payment"
                Payment(args(1), args.Skip(2).ToArray())
            Case "loyalty"
                Loyalty(args(1), args(2), args(3), args(4), args.Skip(5).ToArray())
            Case "void"
                ' Only AppId is set on the submitter. The transaction number in the third argument
                ' must parse as an integer for CInt.
                Dim submitter As New Loyalty With {.AppId = args(1)}
                Dim response = submitter.Submit(Requests.VoidPointsPayment.NewRequestForMembership(CInt(args(2)), args(3), args(4)))
                Console.WriteLine("Success=" & response.Success & " Code=" & response.Code & " Message=" & response.Message)
            Case Else
                Console.WriteLine("payment REQUESTTYPE NAME=VALUE...")
                Console.WriteLine("loyalty APPID CLIENTID CARDTYPE REQUESTTYPE Name=Value...")
                Console.WriteLine("void APPID TRANSNO MEMBERSHIPID PAYMENTTRANSNUMBER")
                Return 1
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Builds the 2 x n array the payment host passes: row 0 holds the names and row 1 the values.
    ''' Each pair is split at its first "=" only, so "MSG=a=b" gives the name "MSG" and the value
    ''' "a=b". Each pair must contain "=".
    ''' </summary>
    Private Sub Payment(ByVal requestType As String, ByVal pairs As String())
        Dim inParms(1, pairs.Length - 1) As Object
        For i As Integer = 0 To pairs.Length - 1
            inParms(0, i) = Split(pairs(i), "=", 2)(0)
            inParms(1, i) = Split(pairs(i), "=", 2)(1)
        Next
        ' outParms starts as a 2 x 0 array with upper bound -1, so the print loop below runs zero
        ' times unless the connector leaves entries in it.
        Dim outParms(,) As Object = New Object(1, -1) {}
        Dim result As Boolean = New visLoyaltyClient.PMServiceInterfaceV2().Request(requestType, inParms, outParms)
        Console.WriteLine("Result=" & result)
        For i As Integer = 0 To outParms.GetUpperBound(1)
            Console.WriteLine(outParms(0, i) & "=" & outParms(1, i))
        Next
    End Sub

    ''' <summary>
    ''' Loads the NAME=VALUE pairs as request params, using the same first-"=" split, and prints the
    ''' code that Request returns. It then prints the response params, then each DataItem with its
    ''' params indented, and last the accumulated LastErrList.
    ''' </summary>
    Private Sub Loyalty(ByVal appId As String, ByVal clientId As String, ByVal cardType As String, ByVal requestType As String, ByVal pairs As String())
        Dim request As New LoyaltyRequest With {.AppID = appId, .ClientId = clientId}
        For Each pair As String In pairs
            request.RequestParams(Split(pair, "=", 2)(0)) = Split(pair, "=", 2)(1)
        Next
        Console.WriteLine("Return=" & request.Request(cardType, requestType))
        For Each responseParam As Param In request.ResponseParams
            Console.WriteLine(responseParam.Name & "=" & responseParam.Value)
        Next
        For Each item As DataItem In request.ResponseData
            Console.WriteLine("DataItem " & item.ItemType)
            For Each itemParam As Param In item.Params
                Console.WriteLine("  " & itemParam.Name & "=" & itemParam.Value)
            Next
        Next
        Console.WriteLine("LastErrList=" & request.LastErrList)
    End Sub
End Module
