' Reads the payment connector's retry limit and its flag for storing failed points payments from a
' two-row name/value string array. This happens once, when the object is built, and both settings
' are read-only afterwards.
Imports System.Globalization

Namespace PaymentConnector
    Friend Class Configuration

#Region "Private Fields"

        Private _maxRetryAttempts As Integer
        Private _storeFailedPointsPayments As Boolean

#End Region

#Region "Constructors"

        Public Sub New(parameters As String(,))
            ParseSettings(parameters)
        End Sub

#End Region

#Region "Public Properties"

        Public ReadOnly Property MaxRetryAttempts As Integer
            Get
                Return _maxRetryAttempts
            End Get
        End Property

        Public ReadOnly Property StoreFailedPointsPayments As Boolean
            Get
                Return _storeFailedPointsPayments
            End Get
        End Property

#End Region

#Region "Private Methods"

        Private Sub ParseSettings(parameters As String(,))
            ' If the setting is absent or not a whole number, TryParse fails and the limit falls
            ' back to 1. A value of "3" gives 3, and zero or negative numbers are kept as parsed.
            If Not Integer.TryParse(ParamArrayGetValue(parameters, INPARM_MAX_RETRY_ATTEMPTS), _maxRetryAttempts) Then _maxRetryAttempts = 1
            ' The comparison ignores case, so only "Y" or "y" turns storing on; "N", "YES" or any
            ' other text leaves it off.
            _storeFailedPointsPayments = String.Compare(ParamArrayGetValue(parameters, INPARM_STORE_FAILED_POINTS_PAYMENT), "Y", True, CultureInfo.InvariantCulture) = 0
        End Sub
#End Region

    End Class
End Namespace
