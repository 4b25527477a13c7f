' Groups the fixed strings and short numbers used to name a request type, the response code and
' description fields, and response code values.
Imports Calrevel.Loyalty.Support

Public Class Constants
    Public Class RequestTypes
        Public Const ReturnBaseData = "RTNBASEDATA"
    End Class

    Public Class ResponseFields
        Public Const ResponseCode = "RESPONSECODE"
        Public Const ResponseDescription = "RESPONSEDESC"
    End Class

    Public Class ResponseCodes
        ''' <summary>
        ''' Zero marks success; the other codes are negative.
        ''' </summary>
        Public Const Success = 0S
        Public Const RequestNotSupported = -1S
        Public Const LoyaltySystemOffline = -5006S
    End Class
End Class
