Namespace Responses
    ''' <summary>
    ''' Base Class for a <see cref="Requests.BaseRequest(Of TResponse)"/> result
    ''' </summary>
    Public MustInherit Class BaseResponse

        Private ReadOnly _code As Int32
        Private ReadOnly _message As String

        ''' <summary>
        ''' True, if the request was successful
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property Success As Boolean
            Get
                ' Only code 0 counts as success. Any other value, including the -1 default set
                ' when no code came back, is a failure.
                Return Code = 0
            End Get
        End Property

        ''' <summary>
        ''' Returned code
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property Code As Int32
            Get
                Return _code
            End Get
        End Property

        ''' <summary>
        ''' More detailed error message on error
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property Message As String
            Get
                Return _message
            End Get
        End Property

        ''' <summary>
        ''' Protected, so only derived response types are created. Code and message are fixed at
        ''' construction.
        ''' </summary>
        Protected Sub New(ByVal code As Int32, ByVal message As String)
            _code = code
            _message = message
        End Sub

    End Class

    ''' <summary>
    ''' Adds nothing to the base code and message.
    ''' </summary>
    Public Class VoidPointsPaymentResponse
        Inherits BaseResponse

        Public Sub New(code As Int32, message As String)
            MyBase.New(code, message)
        End Sub

    End Class

End Namespace
