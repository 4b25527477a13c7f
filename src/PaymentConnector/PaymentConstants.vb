Namespace PaymentConnector
    ''' <summary>
    ''' Names used in the parameter arrays exchanged with payment connectors.
    ''' </summary>
    Module PaymentConstants

        ' Module
        Friend Const MODULE_NAME As String = "PMServiceInterfaceV2"

        ' Error Cases which could not be mapped to PayTech Case IDs
        Friend Const LOYALTYSYSTEMOFFLINE As String = "-5006"

        ' Input Parameters
        Friend Const INPARM_AMOUNT As String = "AMOUNT"
        ''' <summary>
        ''' Every name here is a plain string key. A caller must pass exactly this text, because the
        ''' arrays hold the name as a string and not the constant.
        ''' </summary>
        Friend Const INPARM_CARD_TYPE As String = "CARD_TYPE"
        ''' <summary>
        ''' CARD_NO, CARD_CVC and CARD_TRACK2 are the names GetTraceInfo masks. A new sensitive
        ''' input has to be added to that Select Case.
        ''' </summary>
        Friend Const INPARM_CARD_NO As String = "CARD_NO"
        Friend Const INPARM_CARD_EXPIRY As String = "CARD_EXPIRY"
        Friend Const INPARM_CARD_VALID_FROM As String = "CARD_VALID_FROM"
        Friend Const INPARM_CARD_ISSUE_NO As String = "CARD_ISSUE_NO"
        Friend Const INPARM_CARD_CVC As String = "CARD_CVC"
        Friend Const INPARM_CARD_TRACK2 As String = "CARD_TRACK2"
        ''' <summary>
        ''' CARD_TRACK2LRC is its own key. It is a different string from CARD_TRACK2, so it is not
        ''' the same name as any of the three listed above.
        ''' </summary>
        Friend Const INPARM_CARD_TRACK2LRC As String = "CARD_TRACK2LRC"
        ''' <summary>
        ''' The key text differs from the constant name. Searching for "POINTSALREADYUSED" finds the
        ''' wire name, and searching for INPARM_POINTSUSED finds only the code uses.
        ''' </summary>
        Friend Const INPARM_POINTSUSED As String = "POINTSALREADYUSED"
        ''' <summary>
        ''' Likewise, INPARM_MEMBERID stands for "MEMBERSHIPID", while HISTORY_MEMBERID below stands
        ''' for "MEMBERID", so the two sets use different text for the member.
        ''' </summary>
        Friend Const INPARM_MEMBERID As String = "MEMBERSHIPID"
        Friend Const INPARM_APP_ID As String = "APP_ID"
        Friend Const INPARM_CLIENT_ID As String = "CLIENT_ID"
        Friend Const INPARM_APPLICATION_TRANSACTION As String = "APPLICATION_TRANSACTION"
        Friend Const INPARM_TERMINAL_ID As String = "TERMINAL_ID"
        Friend Const INPARM_OPERATOR_ID As String = "OPERATOR_ID"
        Friend Const INPARM_OPERATOR_NUMBER As String = "OPERATOR_NUMBER"
        Friend Const INPARM_PAYMENT_TYPE As String = "PAYMENT_TYPE"
        Friend Const INPARM_PAYMENT_TRANSNUMBER As String = "PAYMENT_TRANSNUMBER"
        ''' <summary>
        ''' PAYMENT_TRANSNUMBER_VPM is a separate key. Setting PAYMENT_TRANSNUMBER does not fill it,
        ''' and each is read under its own name.
        ''' </summary>
        Friend Const INPARM_PAYMENT_TRANSNUMBER_VPM As String = "PAYMENT_TRANSNUMBER_VPM"
        ''' <summary>
        ''' The constant is BALTYPE, but the key is "MEMBER_BALANCETYPEID".
        ''' </summary>
        Friend Const INPARM_BALTYPE As String = "MEMBER_BALANCETYPEID"
        Friend Const INPARM_MEMBERCARDNUMBER As String = "MEMBER_CARDNUMBER"
        Friend Const INPARM_LANGIETFCODE As String = "LANGIETFCODE"

        Friend Const INPARM_MAX_RETRY_ATTEMPTS As String = "MAX_RETRY_ATTEMPTS"
        ''' <summary>
        ''' The constant name is singular, but the key text ends in "PAYMENTS". The plural string is
        ''' the one in the arrays.
        ''' </summary>
        Friend Const INPARM_STORE_FAILED_POINTS_PAYMENT As String = "STORE_FAILED_POINTS_PAYMENTS"

        ' Output Parameters
        Friend Const OUTPARM_RESPONSE_CODE As String = "RESPONSE_CODE"
        Friend Const OUTPARM_RESPONSE_TEXT As String = "RESPONSE_TEXT"
        ''' <summary>
        ''' Each _BASE key sits next to its plain counterpart as a distinct name, so RESPONSE_TEXT
        ''' and RESPONSE_TEXT_BASE can hold different values in one array.
        ''' </summary>
        Friend Const OUTPARM_RESPONSE_TEXT_BASE As String = "RESPONSE_TEXT_BASE"
        Friend Const OUTPARM_PRINT_DATA As String = "PRINT_DATA"
        ''' <summary>
        ''' OUTPARM_HISTORY_DATA is stored under "TRANSACTION_DATA", and OUTPARM_PAYTRANSREF under
        ''' "RETURN_PAYTRANSREF". The key text, not the constant name, is what appears in the array.
        ''' </summary>
        Friend Const OUTPARM_HISTORY_DATA As String = "TRANSACTION_DATA"
        Friend Const OUTPARM_PAYTRANSREF As String = "RETURN_PAYTRANSREF"
        Friend Const OUTPARM_CONNECTOR_SIGNATURE As String = "CONNECTOR_SIGNATURE"
        Friend Const OUTPARM_ERROR_CODE As String = "ERROR_CODE"
        Friend Const OUTPARM_ERROR_DESCRIPTION As String = "ERROR_DESCRIPTION"
        Friend Const OUTPARM_ERROR_DESCRIPTION_BASE As String = "ERROR_DESCRIPTION_BASE"
        Friend Const OUTPARM_ERROR_SOURCE As String = "ERROR_SOURCE"
        Friend Const OUTPARM_ERROR_DETAIL As String = "ERROR_DETAIL"

        ' Request types
        Friend Const REQTYP_PURCHASE As String = "PURCHASE"
        Friend Const REQTYP_REFUND As String = "REFUND"
        Friend Const REQTYP_VOID As String = "VOID"
        ''' <summary>
        ''' REQTYP_REDEEM is matched as the string "POINTSPAYMENT", not "REDEEM".
        ''' </summary>
        Friend Const REQTYP_REDEEM As String = "POINTSPAYMENT"

        'Error codes/strings
        Friend Const ERR_INTERNAL_ERROR_CODE As String = "SM-VBError"
        ''' <summary>
        ''' Some codes are bare digits and others carry an "SM-" prefix. Codes compare as whole
        ''' strings, so "SM-5002" (third-party) and "5002" (connection) are different codes despite
        ''' the shared digits.
        ''' </summary>
        Friend Const ERR_UNKNOWN_REQTYP_CODE As String = "5001"
        Friend Const ERR_UNKNOWN_REQTYP_DESC As String = "Request not supported by this bank system"

        Friend Const ERR_CONNECTION_ERROR_CODE As String = "5002"
        Friend Const ERR_CONNECTION_ERROR_DESC As String = "There were problems connecting to the server payment module"

        Friend Const ERR_TIMEOUT_CODE As String = "5003"
        Friend Const ERR_TIMEOUT_DESC As String = "This request could not connect to the bank, and has timed out"

        Friend Const ERR_3RDPARTY_CODE As String = "SM-5002"
        Friend Const ERR_3RDPARTY_DESC As String = "Error occured within Loyalty Processing component."

        Friend Const ERR_NOREFUND_CODE As String = "5007"
        Friend Const ERR_NOREFUND_DESC As String = "Refunds not supported on anything but POS and Call Centre"

        ''' <summary>
        ''' This code has no paired description constant in this module, unlike the other numbered
        ''' errors here.
        ''' </summary>
        Friend Const ERR_INPARM_INVALID_SETTING_CODE As String = "SM-5003"

        Friend Const PROGRAMNAME As String = "VISPLM"

        ' Payment History record components
        Friend Const HISTORY_DATETIME As String = "DATETIME"
        Friend Const HISTORY_CARDCATEGORY As String = "CARDCATEGORY"
        Friend Const HISTORY_CARDTYPE As String = "CARDTYPE"
        Friend Const HISTORY_ISSUENO As String = "ISSUENO"
        ''' <summary>
        ''' HISTORY_AMOUNT has the same text, "AMOUNT", as INPARM_AMOUNT. A key read as a string
        ''' alone does not show which of the two sets it came from.
        ''' </summary>
        Friend Const HISTORY_AMOUNT As String = "AMOUNT"
        Friend Const HISTORY_TRANSACTIONTYPE As String = "TRANSACTIONTYPE"
        Friend Const HISTORY_RESPONSECODE As String = "RESPONSECODE"
        Friend Const HISTORY_RESPONSEDESC As String = "RESPONSEDESC"
        ''' <summary>
        ''' Local date and local time are separate components, alongside the single DATETIME
        ''' component above.
        ''' </summary>
        Friend Const HISTORY_LOCALTRANSACTIONDATE As String = "LOCALTRANSACTIONDATE"
        Friend Const HISTORY_LOCALTRANSACTIONTIME As String = "LOCALTRANSACTIONTIME"
        Friend Const HISTORY_CONNECTORNAME As String = "CONNECTORNAME"
        Friend Const HISTORY_CARDNO As String = "CARDNO"
        ''' <summary>
        ''' The history keys for message ID and transaction number are "LOYALTYMSGID" and
        ''' "TRANSACTIONNO", which differ from the constant names.
        ''' </summary>
        Friend Const HISTORY_MSGID As String = "LOYALTYMSGID"
        Friend Const HISTORY_MEMBERID As String = "MEMBERID"
        Friend Const HISTORY_TXNNO As String = "TRANSACTIONNO"
        Friend Const HISTORY_USERID As String = "USERID"
        Friend Const HISTORY_WORKSTATION As String = "WORKSTATION"


        ''' <summary>
        ''' What ParamArrayGetValue returns for a missing name.
        ''' </summary>
        Friend Const PA_NO_VALUE As String = "--"
        ''' <summary>
        ''' Kept as two-character strings, so the leading zero is part of the value.
        ''' </summary>
        Friend Const RET_DECLINED As String = "05"
        ''' <summary>
        ''' Read against OUTPARM_RESPONSE_CODE values: "00" is accepted and "05" is declined. Any
        ''' other code matches neither constant.
        ''' </summary>
        Friend Const RET_ACCEPTED As String = "00"

    End Module
End Namespace
