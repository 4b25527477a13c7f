' Exposes a COM entry point that turns a POS purchase, refund or void into a call on the loyalty
' system and returns the results as name/value pairs. Request copies the caller's object arrays
' into string arrays, adds trace text and normalises the request type. It passes the supported
' types to Process and then copies the string output back. Process reads the inputs, builds a
' LoyaltyRequest whose amount sign depends on the type, and calls it with retries. It can store a
' failed call for a later void, then appends the response code, text, reference, print data and
' connector signature. Runtime errors in both methods are caught and recorded as error entries in
' the string output array.
Imports Calrevel.Loyalty.Client
Imports System.Runtime.InteropServices
Imports Calrevel.Loyalty.Client.PaymentConnector
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Namespace Global.visLoyaltyClient
    ''' <summary>
    '''     This version of the connector is using the second version of the CinemaMember API to 
    '''     communicate with the CM system.
    '''     
    '''     It allows voiding points payment from the POS if these failed to be applied for an
    '''     unknown reason to the cinema member.
    '''     
    ''' </summary>
    <ProgId("Calrevel.Loyalty.Client.PMServiceInterfaceV2")>
    <Guid("5C9254C5-ABB3-4030-886C-1CC4D6F079D1")>
    <ComVisible(True)>
    Public Class PMServiceInterfaceV2
        ''' <summary>
        ''' Holds the card fields read from the input. Process later uses only Num and Type, sending
        ''' Num as CardNumber and passing Type to the loyalty call.
        ''' </summary>
        Private Structure CardData
            Public Num As String
            Public Type As String
            Public Cat As String
            Public ExpISO As String
            Public ExpYear As String
            Public ExpMonth As String
            Public Track2 As String
            Public IssueNo As String
            Public CVC As String
            Public ValidFromISO As String
        End Structure

        ''' <summary>
        ''' Sent back unchanged as the last output row of every Process run that reaches its end.
        ''' </summary>
        Private Const ConnectorSignature As String = "20150410.001"

        ''' <summary>
        ''' COM entry point. InParms and OutParms are 2-D arrays of name/value pairs. Returns True
        ''' only when Process returns True. OutParms is replaced with the collected output either way,
        ''' and for an unsupported request type.
        ''' </summary>
        Public Function Request(ByVal RequestType As String, ByVal InParms(,) As Object, ByRef OutParms(,) As Object) As Boolean
            ' HandleError records an internal-error entry built from Err.Source, Err.Number and
            ' Err.Description, then jumps to the end of the function.
            On Error GoTo HandleError

            ' Nothing elements stay Nothing and the rest are converted with ToString. Both
            ' incoming arrays must be allocated, because GetLength on Nothing raises an error.
            Dim sInParms(InParms.GetLength(0) - 1, InParms.GetLength(1) - 1) As String
            Dim sOutParms(OutParms.GetLength(0) - 1, OutParms.GetLength(1) - 1) As String

            For i As Integer = 0 To InParms.GetLength(0) - 1
                For j As Integer = 0 To InParms.GetLength(1) - 1
                    sInParms(i, j) = If(InParms(i, j) IsNot Nothing, InParms(i, j).ToString(), Nothing)
                Next
            Next

            For i As Integer = 0 To OutParms.GetLength(0) - 1
                For j As Integer = 0 To OutParms.GetLength(1) - 1
                    sOutParms(i, j) = If(OutParms(i, j) IsNot Nothing, OutParms(i, j).ToString(), Nothing)
                Next
            Next

            Dim sFuncName As String
            Request = False
            ' Trimming and upper-casing lets the comparisons below ignore case and surrounding
            ' spaces.
            RequestType = UCase(Trim(RequestType))
            ' Collects the assembly name, path, version, request type and the traced inputs, and
            ' stores them as TRACEINFO_1 before any dispatch.
            sFuncName = My.Application.Info.AssemblyName & ".PMServiceInterfaceV2.Request" & vbCrLf
            sFuncName = sFuncName + "Filename=" & My.Application.Info.DirectoryPath & "\" & My.Application.Info.AssemblyName & " " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision & vbCrLf
            sFuncName = sFuncName + "Request Type= " & RequestType & vbCrLf

            sFuncName = sFuncName & Helpers.GetTraceInfo(sInParms, "INPUT")

            Helpers.AddToOutputArray(sOutParms, "TRACEINFO_1", sFuncName)

            ' Any type that contains REQTYP_VOID in a text comparison is collapsed to exactly
            ' REQTYP_VOID, so longer void variants are still routed to Process. A nonzero InStr
            ' position counts as True.
            If InStr(1, RequestType, REQTYP_VOID, CompareMethod.Text) Then
                RequestType = REQTYP_VOID
            End If
            ' Only purchase, refund and void reach Process. Any other type adds an
            ' unknown-request-type error, and Request stays False.
            Select Case RequestType
                Case REQTYP_PURCHASE, REQTYP_REFUND, REQTYP_VOID
                    Request = Process(sInParms, sOutParms, RequestType)
                Case Else
                    Helpers.AddErrorToArray(sOutParms, ERR_UNKNOWN_REQTYP_CODE, ".Request", ERR_UNKNOWN_REQTYP_DESC, Nothing)
            End Select

            ' The caller's array is replaced with one sized like sOutParms, because Process may
            ' have grown it. Empty strings are returned as Nothing.
            ReDim OutParms(sOutParms.GetLength(0) - 1, sOutParms.GetLength(1) - 1)
            For i As Integer = 0 To sOutParms.GetLength(0) - 1
                For j As Integer = 0 To sOutParms.GetLength(1) - 1
                    OutParms(i, j) = If(String.IsNullOrEmpty(sOutParms(i, j)), Nothing, sOutParms(i, j))
                Next
            Next

            Exit Function
HandleError:
            Call Helpers.AddErrorToArray(sOutParms, ERR_INTERNAL_ERROR_CODE, ".Request/" & Err.Source, CStr(Err.Number) & Err.Description, Nothing)
            Resume Exit_Function
Exit_Function:
        End Function

        ''' <summary>
        ''' Treats the input as hundredths. For example, 1250 / 100 gives 12.5.
        ''' </summary>
        Private Function CCurFromLng(ByVal nValue As Integer) As Decimal
            Return New Decimal(nValue / 100)
        End Function

        Private Function Process(ByVal InParms(,) As String, ByRef OutParms(,) As String, requestType As String) As Boolean
            Dim Amount As Integer = 0
            Dim Points As Decimal = 0
            Dim responseCode As String = Nothing
            Dim responseDescription As String = Nothing
            Dim responseDescriptionBase As String = Nothing
            Dim refNumber As String = Nothing

            Dim Mode As String = Nothing
            Dim MemberId As String = Nothing
            Dim CardNumber As String = ""
            Dim CustomerName As String = ""

            Process = False

            Dim Config As Configuration
            Dim cinTransNo As String
            Dim operatorNumber As String
            Dim workstationId As String

            Dim lpReturnValue As Integer
            Dim memberBalanceTypeID As String
            Dim paymentType As String = Nothing
            Dim requestedPaymentType As String

            Dim voidPaymentTransNumber As String

            Dim LoyaltyRequest As LoyaltyRequest

            Dim UB As Integer
            Dim attempts As Int32

            Dim clientID As String

            On Error GoTo HandleError
            Config = New Configuration(InParms)

            ' get input parameters
            Amount = Helpers.ParamArrayGetValue(InParms, INPARM_AMOUNT)
            ' The amount arrives in hundredths, so an Amount of 1250 becomes 12.5 points.
            Points = CCurFromLng(Amount)
            ' Uses the member card number when present and falls back to the generic card number.
            ' MemberId is overwritten below with the member id input, so this value survives only
            ' in card.Num.
            MemberId = Helpers.ParamArrayGetValue(InParms, INPARM_MEMBERCARDNUMBER)
            If MemberId = "" Then
                MemberId = Helpers.ParamArrayGetValue(InParms, INPARM_CARD_NO)
            End If
            Dim card As CardData
            With card
                .Num = MemberId
                .ExpISO = Helpers.ParamArrayGetValue(InParms, INPARM_CARD_EXPIRY)
                .Type = Helpers.ParamArrayGetValue(InParms, INPARM_CARD_TYPE)
                .Cat = Helpers.ParamArrayGetValue(InParms, "CARD_CATEGORY")
                .ValidFromISO = Helpers.ParamArrayGetValue(InParms, INPARM_CARD_VALID_FROM)
                .IssueNo = Helpers.ParamArrayGetValue(InParms, INPARM_CARD_ISSUE_NO)
                .Track2 = Helpers.ParamArrayGetValue(InParms, INPARM_CARD_TRACK2LRC)
                .CVC = Helpers.ParamArrayGetValue(InParms, INPARM_CARD_CVC)
                ' Mid takes characters 5-6 as the month and 3-4 as a two-digit year, which fits an
                ' ExpISO that starts with a four-digit year.
                .ExpMonth = Mid(.ExpISO, 5, 2)
                .ExpYear = Mid(.ExpISO, 3, 2)
            End With
            ' Defaults to "0" further down when the input carries PA_NO_VALUE.
            Dim PointsAlreadyUsed As String = Helpers.ParamArrayGetValue(InParms, INPARM_POINTSUSED)

            MemberId = Helpers.ParamArrayGetValue(InParms, INPARM_MEMBERID)

            ' Uses the terminal id unless it is the PA_NO_VALUE marker, in which case the client
            ' id is used. The operator number falls back to the operator id in the same way.
            workstationId = If(Helpers.ParamArrayGetValue(InParms, INPARM_TERMINAL_ID) = PA_NO_VALUE, Helpers.ParamArrayGetValue(InParms, INPARM_CLIENT_ID), Helpers.ParamArrayGetValue(InParms, INPARM_TERMINAL_ID))
            operatorNumber = If(Helpers.ParamArrayGetValue(InParms, INPARM_OPERATOR_NUMBER) = PA_NO_VALUE, Helpers.ParamArrayGetValue(InParms, INPARM_OPERATOR_ID), Helpers.ParamArrayGetValue(InParms, INPARM_OPERATOR_NUMBER))

            requestedPaymentType = Helpers.ParamArrayGetValue(InParms, INPARM_PAYMENT_TYPE)

            Mode = Helpers.ParamArrayGetValue(InParms, INPARM_APP_ID)
            clientID = Helpers.ParamArrayGetValue(InParms, INPARM_CLIENT_ID)
            cinTransNo = Helpers.ParamArrayGetValue(InParms, INPARM_APPLICATION_TRANSACTION)

            ' When no payment transaction number is supplied, a new GUID string is used. This
            ' gives every call a number under which a failed payment can later be stored and
            ' voided.
            voidPaymentTransNumber = Helpers.ParamArrayGetValue(InParms, INPARM_PAYMENT_TRANSNUMBER_VPM)
            If String.IsNullOrEmpty(voidPaymentTransNumber) OrElse voidPaymentTransNumber = PA_NO_VALUE Then
                voidPaymentTransNumber = Guid.NewGuid.ToString
            End If
            memberBalanceTypeID = Helpers.ParamArrayGetValue(InParms, INPARM_BALTYPE)
            Dim languageIetfCode = Helpers.ParamArrayGetValue(InParms, INPARM_LANGIETFCODE)

            LoyaltyRequest = New LoyaltyRequest
            With LoyaltyRequest
                .AppID = Mode
                .ClientId = clientID
                If PointsAlreadyUsed = PA_NO_VALUE Then PointsAlreadyUsed = "0"
                .RequestParams("PointsAlreadyUsed") = PointsAlreadyUsed
                .RequestParams("TransNo") = cinTransNo
                .RequestParams("CalrevelPaymentTransNumber") = voidPaymentTransNumber
                .RequestParams("CardNumber") = card.Num
                .RequestParams("CardCode") = ""
                .RequestParams("MembershipID") = MemberId
                .RequestParams("UserID") = operatorNumber
                .RequestParams("WorkstationID") = workstationId
                .RequestParams("BalanceTypeID") = memberBalanceTypeID
                .RequestParams("LANGIETFCODE") = languageIetfCode
                ' A purchase sends the positive amount, while refund and void send it negated; all
                ' three use REQTYP_REDEEM. Str adds a leading space for positive numbers, which
                ' Trim removes: 12.5 becomes "12.5", and for a refund it becomes "-12.5".
                Select Case requestType
                    Case REQTYP_PURCHASE
                        paymentType = REQTYP_REDEEM
                        .RequestParams("Amount") = Trim(Str(Points))
                    Case REQTYP_REFUND, REQTYP_VOID
                        .RequestParams("Amount") = Trim(Str(Points * -1))
                        paymentType = REQTYP_REDEEM
                End Select

                ' Do...Loop While always makes at least one call, and with MaxRetryAttempts = 3 it
                ' makes at most three. A retry happens on a nonzero return value or on response
                ' code -5006.
                Dim retry As Boolean = False
                attempts = 0
                Do
                    ' responseCode is updated only when the reply contains a ResponseCode
                    ' parameter. Otherwise the value from an earlier attempt remains.
                    lpReturnValue = .Request(card.Type, paymentType)
                    If .ResponseParams IsNot Nothing Then
                        Dim Param As Param
                        If .ResponseParams.TryGetItem(Constants.ResponseFields.ResponseCode, Param) Then
                            responseCode = CStr(Param.Value)
                        End If
                    End If
                    ' A retry is needed for a nonzero call result or for the offline response
                    ' code. The loop stops when no retry is needed or when attempts reaches
                    ' Config.MaxRetryAttempts.
                    retry = (lpReturnValue <> 0 OrElse responseCode = LOYALTYSYSTEMOFFLINE)
                    attempts += 1
                Loop While retry AndAlso attempts < Config.MaxRetryAttempts

                'Store void info
                If retry AndAlso Config.StoreFailedPointsPayments Then
                    ' A retry flag still set after the loop means the last attempt failed. With
                    ' StoreFailedPointsPayments on, the identifiers are stored so the payment can
                    ' be voided later. Integer.Parse raises an error on a non-numeric transaction
                    ' number, which sends control to HandleError.
                    Dim failedVoidInfo As New Database.StorePaymentsForLaterVoidRequest With {
                        .AppId = Mode,
                        .CinemaTransNo = Integer.Parse(cinTransNo),
                        .MembershipId = MemberId,
                        .CardNumber = card.Num,
                        .PaymentTransNumber = voidPaymentTransNumber
                    }
                    Database.StorePaymentForLaterVoid(failedVoidInfo)
                End If

                ' Names are upper-cased before they are matched. Recognised fields go into locals,
                ' and every other parameter is copied to the output as it arrived.
                If .ResponseParams IsNot Nothing Then
                    For Each Param As Param In .ResponseParams
                        Select Case UCase(Param.Name)
                            Case Constants.ResponseFields.ResponseCode
                                responseCode = CStr(Param.Value)
                            Case Constants.ResponseFields.ResponseDescription
                                responseDescription = CStr(Param.Value)
                            Case "MSGID"
                                refNumber = CStr(Param.Value)
                            Case "CARDNUMBER"
                                CardNumber = CStr(Param.Value)
                            Case "MEMBERNAME"
                                CustomerName = CStr(Param.Value)
                            Case "RESPONSEDESCBASE"
                                responseDescriptionBase = CStr(Param.Value)
                            Case Else
                                Helpers.AddToOutputArray(OutParms, Param.Name, CStr(Param.Value))
                        End Select
                    Next
                End If

                ' A nonzero call result replaces the code with the third-party error, adds an
                ' error row, and leaves Process False. Otherwise a code of "0" maps to
                ' RET_ACCEPTED, and anything else, including a missing code, maps to RET_DECLINED.
                ' Both of those outcomes append payment history and return True.
                If lpReturnValue <> 0 Then
                    responseCode = ERR_3RDPARTY_CODE
                    responseDescription = ERR_3RDPARTY_DESC & ". Details: " & responseDescription
                    Helpers.AddErrorToArray(OutParms, responseCode, ERR_3RDPARTY_CODE, responseDescription, Nothing)
                Else
                    If responseCode <> "0" Then
                        responseCode = RET_DECLINED
                    Else
                        responseCode = RET_ACCEPTED
                    End If

                    Call Helpers.AppendPaymentHistory(OutParms, requestType, card.Num, Amount, refNumber, MemberId, cinTransNo, operatorNumber, workstationId, responseCode, responseDescription)
                    Process = True
                End If
            End With

            On Error Resume Next
            ' If OutParms has no second dimension to measure, the error is trapped and UB becomes
            ' -1, so new rows start at index 0.
            UB = UBound(OutParms, 2)
            If Err.Number <> 0 Then
                UB = -1
            End If
            On Error GoTo HandleError

            ' Rows are columns of a 2 x n array, with row 0 as the name and row 1 as the value.
            ' ReDim Preserve can only grow the last dimension, so the first must already be 0 to
            ' 1. For example, UB = 4 fills columns 5 to 7, or 5 to 8 when a base description
            ' exists.
            If String.IsNullOrEmpty(responseDescriptionBase) Then
                ReDim Preserve OutParms(1, UB + 3)

                OutParms(0, UB + 1) = OUTPARM_RESPONSE_CODE
                OutParms(1, UB + 1) = responseCode

                OutParms(0, UB + 2) = OUTPARM_RESPONSE_TEXT
                OutParms(1, UB + 2) = responseDescription

                OutParms(0, UB + 3) = OUTPARM_PAYTRANSREF
                OutParms(1, UB + 3) = refNumber
            Else
                ReDim Preserve OutParms(1, UB + 4)

                OutParms(0, UB + 1) = OUTPARM_RESPONSE_CODE
                OutParms(1, UB + 1) = responseCode

                OutParms(0, UB + 2) = OUTPARM_RESPONSE_TEXT
                OutParms(1, UB + 2) = responseDescription

                OutParms(0, UB + 3) = OUTPARM_PAYTRANSREF
                OutParms(1, UB + 3) = refNumber

                OutParms(0, UB + 4) = OUTPARM_RESPONSE_TEXT_BASE
                OutParms(1, UB + 4) = responseDescriptionBase
            End If

            ' Builds a pipe-delimited key=value record. In VB6 format, nn means minutes. The
            ' escaped dot in the amount pattern is a literal, so the last two digits of the
            ' hundredths value follow it: 1250 prints as "12.50".
            Dim PrintData As String
            PrintData = "|MSGID=" & refNumber & _
                               "|DATETIME=" & VB6.Format(Now, "mm-dd-yyyy hh:nn:ss") & _
                               "|MEMBERCARDNUMBER=" & CardNumber & _
                               "|MEMBERNAME=" & CustomerName & _
                               "|MEMBERID=" & MemberId & _
                               "|AMOUNT=" & VB6.Format(Amount, "######\.00") & _
                               "|TRANSACTIONTYPE=" & requestType & _
                               "|TRANSACTIONNO=" & cinTransNo & _
                               "|REFERENCE=" & refNumber & _
                               "|OPERATOR=" & operatorNumber & _
                               "|"

            Call Helpers.AddToOutputArray(OutParms, OUTPARM_PRINT_DATA, PrintData)

            ' Appended last, after the print data.
            Call Helpers.AddToOutputArray(OutParms, OUTPARM_CONNECTOR_SIGNATURE, ConnectorSignature)

            Exit Function

' Records an internal error carrying Err.Source and Err.Description in the string output, which
' Request then copies back to the caller.
HandleError:
            Call Helpers.AddErrorToArray(OutParms, ERR_INTERNAL_ERROR_CODE, Err.Source, "ERROR Encountered in Loyalty Module PM Interface: " & Err.Description, Nothing)

        End Function
    End Class
End Namespace
