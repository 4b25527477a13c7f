' Builds loyalty request messages as XML, sends them through a connector component that is created
' at run time and called late-bound, and turns the XML reply back into parameter collections for
' the caller. A single send runs these steps in order: load settings (from a config table through
' the DB engine, or from a caller-supplied settings string), create the connector, build the
' message in a shared XmlDocument, optionally translate codes between local and HO codes, call the
' connector's Request method, and parse the reply. Request sends one message at a time.
' AddRequestToBuffer builds messages into a list, and ExecuteRequestBuffer sends that list as one
' batch and then empties it. Callers fill RequestParams and RequestData before sending and read
' ResponseParams, ResponseData and LastErrList afterwards; all of this state lives in instance
' fields and nothing here synchronizes access to them.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Calrevel.Common

''' <summary>
''' The ProgId attribute exposes the class to COM clients under this name, so they can create it by
''' ProgID.
''' </summary>
<ProgId("visLoyaltyClient.LoyaltyRequest")> _
Public Class LoyaltyRequest

    'this enumeration contains the constants for loyalty
    'messge statuses and descriptions.....
    Private Enum RET_STATUS
        ''' <summary>
        ''' RET_OK is also returned for TRANSUPD, RETURNMBR and REFUNDRECOGNITION when setup, the
        ''' call or parsing fails; in those cases the failure is carried as LoyaltySystemOffline in
        ''' the ResponseCode param instead.
        ''' </summary>
        RET_OK = 0
        ERR_INITCOMPONENTS = -1
        ERR_UNEXPECTED = -2
        ERR_CREATE_CONNECTOR = -3
        ERR_LOAD_SETTINGS = -4
        ERR_XML_CREATE = -5
        ERR_PARSE_RESPONSE = -6
    End Enum

    ''' <summary>
    ''' DB engine used for the config query and for offline inserts. It is supplied through
    ''' DBEngine, created by InitDBEngine, or created by WriteOfflineXML when still Nothing.
    ''' </summary>
    Private mDBEngine As Calrevel.Data.DCEngine

    ''' <summary>
    ''' mxmlDoc and mxmlRoot hold the outgoing message; InitXML replaces both before each build, and
    ''' CreateXMLRequest appends to mxmlRoot.
    ''' </summary>
    Private mxmlDoc As System.Xml.XmlDocument
    Private mxmlRoot As System.Xml.XmlNode

    ''' <summary>
    ''' Connector object created by InitCNN and called late-bound by CallRequest; it is typed Object
    ''' because its class is chosen from a ProgID at run time.
    ''' </summary>
    Private mCNN As Object
    Private msDBConnect As String
    ''' <summary>
    ''' Accumulates the 'Error In: ...; ' entries written by ErrorMgr; it is cleared at the start of
    ''' Request and ExecuteRequestBuffer, but not by AddRequestToBuffer.
    ''' </summary>
    Private msLastErrList As String

    ''' <summary>
    ''' Pipe-delimited KEY=VALUE| settings passed as the connector's first argument; mCNNSettings
    ''' holds the same pairs parsed into a collection for lookups such as the translation switch.
    ''' </summary>
    Private msCNNSettings As String
    ''' <summary>
    ''' When non-empty, InitCNN creates the connector on this server through DCOM instead of on the
    ''' local PC.
    ''' </summary>
    Private msRemoteSrvr As String
    Private msCNNProgId As String

    ''' <summary>
    ''' Cinema id, loyalty server and logging level come from settings and are written into the
    ''' MsgParamList of every built message. Logging level 1 logs only message timing; level 2 also
    ''' logs the message content.
    ''' </summary>
    Private msCinemaID As String
    Private msHOServer As String
    Private mnLoggingLevel As Integer

    ''' <summary>
    ''' Set by LoadSettings. mbUseLink routes calls through the link component, mbUseXmlConversion
    ''' escapes outgoing values and unescapes incoming ones, and mbXmlCompression adds
    ''' XMLCOMPRESSION=Y| to the connector settings.
    ''' </summary>
    Private mbUseLink As Boolean
    Private mbUseXmlConversion As Boolean
    Private mbXmlCompression As Boolean
    ''' <summary>
    ''' Request and response times as 14 digits (year, month, day, hour, minute, second), used in
    ''' MsgTime and in log entries.
    ''' </summary>
    Private msDateTime As String
    Private msResponseDateTime As String

    Private msClientId As String
    Private msAppID As String
    Private msCardType As String
    Private msWorkstationId As String
    Private msUserId As String

    ''' <summary>
    ''' When ClientSettings is non-empty, LoadSettings parses it instead of querying the config
    ''' table, and Request creates no DB engine for settings. ClientDataItems holds extra DataItem
    ''' XML that is appended to every built message.
    ''' </summary>
    Private msClientSettings As String
    Private msClientDataItems As String
    ''' <summary>
    ''' When True, the raw reply text (after any code translation) is returned whole in the
    ''' ResponseMsg param instead of being split into ResponseParams and ResponseData.
    ''' </summary>
    Private mbSkipParse As Boolean

    ''' <summary>
    ''' Translation is on only when the TranslateHOCodes setting starts with Y and TranslateDBAppId
    ''' is non-empty; the app id also selects the table layout used in TranslateHOCode.
    ''' </summary>
    Private mbTranslateHOCodes As Boolean
    Private mstrTranslateDBAppId As String

    ''' <summary>
    ''' When True, Request skips settings, DB and connector setup, and a TRANSUPD message is stored
    ''' in the offline table instead of being sent.
    ''' </summary>
    Private mbOffLine As Boolean = False

    ''' <summary>
    ''' Item(0) of mRequestParams is the MsgParamList data item whose params go into the message's
    ''' parameter block; Item(0) of mResponseParams receives the reply's header values and
    ''' MsgParamList params.
    ''' </summary>
    Dim mRequestParams As DataItems
    Dim mResponseParams As DataItems
    Dim mResponseData As DataItems
    Dim mRequestData As DataItems

    ''' <summary>
    ''' Selects which way TranslateHOCode maps codes: DirRequest turns local codes into HO codes,
    ''' and DirResponse turns HO codes back into local ones.
    ''' </summary>
    Private Enum RequestResponseDirection
        DirRequest = 0
        DirResponse = 1
    End Enum

    ''' <summary>
    ''' Both collections are rebuilt on each LoadSettings call by ParseDelimString and are keyed by
    ''' setting name.
    ''' </summary>
    Private mControlSettings As Collection
    Private mCNNSettings As Collection

    ''' <summary>
    ''' Complete XML messages waiting for ExecuteRequestBuffer, which joins them in queue order and
    ''' clears the list in its Finally block.
    ''' </summary>
    Private m_BufferedRequests As New List(Of String)

    Public Property AppID() As String
        Get
            AppID = msAppID
        End Get
        Set(ByVal Value As String)
            msAppID = Value
        End Set
    End Property

    Public Property ClientId() As String
        Get
            ClientId = msClientId
        End Get
        Set(ByVal Value As String)
            msClientId = Value
        End Set
    End Property

    ''' <summary>
    ''' Lets the caller supply an engine; InitDBEngine then uses it as given instead of creating and
    ''' connecting its own.
    ''' </summary>
    Public WriteOnly Property DBEngine() As Calrevel.Data.DCEngine
        Set(ByVal Value As Calrevel.Data.DCEngine)
            mDBEngine = Value
        End Set
    End Property

    ''' <summary>
    ''' Read by InitDBEngine only when it creates the engine; a non-empty value replaces the
    ''' INI-based connection settings.
    ''' </summary>
    Public WriteOnly Property ConnectString() As String
        Set(ByVal Value As String)
            msDBConnect = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds entries added by ErrorMgr since the last Request or ExecuteRequestBuffer started;
    ''' failures in AddRequestToBuffer add to it without clearing it.
    ''' </summary>
    Public ReadOnly Property LastErrList() As String
        Get
            LastErrList = msLastErrList
        End Get
    End Property

    Public Property ClientSettings() As String
        Get
            ClientSettings = msClientSettings
        End Get
        Set(ByVal Value As String)
            msClientSettings = Value
        End Set
    End Property

    Public Property ClientDataItems() As String
        Get
            ClientDataItems = msClientDataItems
        End Get
        Set(ByVal Value As String)
            msClientDataItems = Value
        End Set
    End Property

    Public Property SkipParse() As Boolean
        Get
            SkipParse = mbSkipParse
        End Get
        Set(ByVal value As Boolean)
            mbSkipParse = value
        End Set
    End Property

    Public Property OffLine() As Boolean
        Get
            Return mbOffLine
        End Get
        Set(ByVal value As Boolean)
            mbOffLine = value
        End Set
    End Property

    Public ReadOnly Property ResponseParams() As Params
        Get
            ' Returns Nothing until Request, AddRequestToBuffer or ExecuteRequestBuffer has run at
            ' least once on this instance.
            ResponseParams = If(mResponseParams Is Nothing, Nothing, mResponseParams.Item(0).Params)
        End Get
    End Property

    ''' <summary>
    ''' Default property, so obj("CardNumber") = value writes a param into the MsgParamList item,
    ''' and obj("CardNumber") reads it back.
    ''' </summary>
    Default Public Property RequestParams(ByVal ParamName As String) As Object
        Get
            Dim oParam As Param
            Dim value As Object = Nothing

            ' Any error while reading, such as an empty collection, is cleared and Nothing is
            ' returned; a DBNull value also comes back as Nothing.
            On Error GoTo ExitLine
            If mRequestParams Is Nothing Then
                Return value
            End If

            oParam = mRequestParams.Item(0).Params.Item(ParamName)
            If Not oParam Is Nothing Then
                value = oParam.Value
            End If

            If IsDBNull(value) Then
                Return Nothing
            End If

            Return value
ExitLine:
            Err.Clear()
            Return value

        End Get

        Set(ByVal Value As Object)

            'set the collection for the first time
            On Error Resume Next
            If mRequestParams Is Nothing Then
                mRequestParams = New DataItems
            End If

            mRequestParams.Add("MsgParamList")
            mRequestParams.Item(0).Params.Add(ParamName, Value)

        End Set
    End Property

    Public ReadOnly Property RequestData() As DataItems
        Get
            If mRequestData Is Nothing Then
                mRequestData = New DataItems
            End If
            RequestData = mRequestData
        End Get
    End Property

    Public ReadOnly Property ResponseData() As DataItems
        Get
            ResponseData = mResponseData
        End Get
    End Property

    ''' <summary>
    ''' Empty until a request has loaded settings on this instance.
    ''' </summary>
    Public ReadOnly Property CinemaId() As String
        Get
            CinemaId = msCinemaID
        End Get
    End Property

    ''' <summary>
    ''' Call this between requests: otherwise request params and data stay in place and are sent
    ''' again with the next message.
    ''' </summary>
    Public Sub ResetParams()

        'clear out all the existing collection data
        'on the client side.....
        If mRequestData Is Nothing Then
            mRequestData = New DataItems
        End If
        mRequestData.ClearAll()

        'if RequestParams is nothing, then will have
        'to just reinstantiate. 
        If mRequestParams Is Nothing Then
            mRequestParams = New DataItems
        Else
            mRequestParams.ClearAll()
        End If

        'primarily adding the base object
        'to the collection from here, where we know we
        'need it to be present before attempting to add objects to it.
        mRequestParams.Add("MsgParamList")

    End Sub

    ''' <summary>
    ''' Sends one message and returns 0 or a negative RET_STATUS. For TRANSUPD, RETURNMBR and
    ''' REFUNDRECOGNITION, failures in setup, in the call or in parsing still return RET_OK, with
    ''' ResponseCode set to LoyaltySystemOffline, so the caller reads the outcome from
    ''' ResponseParams. Other types get the negative code and a ResponseDesc. The order matters:
    ''' settings are loaded before the connector is created, and InitXML runs before
    ''' CreateXMLRequest. Offline mode skips the setup block, so the settings and connector come
    ''' from earlier online calls on this instance.
    ''' </summary>
    Public Function Request(ByVal CardType As String, ByVal RequestType As String) As Integer
        Dim sXML As String = ""
        Dim sResponse As String = ""
        Dim bBuildXml As Boolean
        Dim lRet As Integer
        Dim sMsg As String
        Dim bLinkInit As Boolean

        bLinkInit = False

        ' Any exception not handled further down is logged and returns ERR_UNEXPECTED.
        Try
            'Initialise error variables
            msLastErrList = ""
            ' The request time set here goes into MsgTime and the log; the response time stays
            ' empty until a reply arrives.
            msDateTime = FormatLoyaltyDate(Now())
            msResponseDateTime = ""
            msCardType = CardType


            'create response parameter collection each time
            mResponseParams = New DataItems
            mResponseParams.Add("ResponseParams")
            mResponseData = New DataItems
            mResponseParams.Item(0).Params.Add("ResponseDesc", "")
            mResponseParams.Item(0).Params.Add("ResponseMsg", "")

            'Initialise Related components
            bBuildXml = True
            'assigning card number value as within clients that opt for "read card numbers",
            'there may be unused null values within the card number field.....
            If LCase(RequestType) = "readcardreturnmbr" Then
                RequestParams("CardNumber") = String.Empty
                RequestType = "RETURNMBR"
            ElseIf LCase(RequestType) = "xmldatarequest" Then

                'in the case of the raw xml data interface requirement,
                'we will be utilising a "RequestParams" as XMLRequest containing
                'raw xml to be transmitted.
                sXML = CStr(RequestParams("XMLRequest"))
                bBuildXml = False
            End If


            ' Online only: DB, settings and connector setup. When ClientSettings is supplied, no
            ' DB engine is needed for the settings.
            If Not mbOffLine Then
                If msClientSettings = "" Then
                    If Not InitDBEngine() Then
                        mResponseParams.Item(0).Params.Add("ResponseDesc", "Error Initialising Calrevel DB Engine Component")
                        ' These three transactional types report the failure as
                        ' LoyaltySystemOffline in ResponseCode and return 0; the same pattern
                        ' repeats at each later failure point.
                        If UCase(RequestType) = "TRANSUPD" Or UCase(RequestType) = "RETURNMBR" Or UCase(RequestType) = "REFUNDRECOGNITION" Then ' TBA
                            mResponseParams.Item(0).Params.Add("ResponseCode", CStr(Constants.ResponseCodes.LoyaltySystemOffline))
                            Request = RET_STATUS.RET_OK 'we return ok to POS system
                            Exit Function
                        End If
                        Request = RET_STATUS.ERR_INITCOMPONENTS ' Else
                        Exit Function
                    End If
                End If


                'Initialise Related components

                If Not LoadSettings() Then
                    mResponseParams.Item(0).Params.Add("ResponseDesc", "Error Loading Loyalty Settings")
                    If UCase(RequestType) = "TRANSUPD" Or UCase(RequestType) = "RETURNMBR" Or UCase(RequestType) = "REFUNDRECOGNITION" Then ' TBA
                        mResponseParams.Item(0).Params.Add("ResponseCode", CStr(Constants.ResponseCodes.LoyaltySystemOffline))
                        Request = RET_STATUS.RET_OK 'we return ok to POS system
                        Exit Function
                    End If
                    Request = RET_STATUS.ERR_LOAD_SETTINGS ' Else
                    Exit Function
                End If

                ' InitCNN must follow LoadSettings because it uses the ProgID, server and link
                ' flag loaded there.
                If Not InitCNN() Then
                    mResponseParams.Item(0).Params.Add("ResponseDesc", "Error Initialising Loyalty Connector Component")
                    If UCase(RequestType) = "TRANSUPD" Or UCase(RequestType) = "RETURNMBR" Or UCase(RequestType) = "REFUNDRECOGNITION" Then ' TBA
                        mResponseParams.Item(0).Params.Add("ResponseCode", CStr(Constants.ResponseCodes.LoyaltySystemOffline))
                        Request = RET_STATUS.RET_OK 'we return ok to POS system
                        Exit Function
                    End If
                    Request = RET_STATUS.ERR_CREATE_CONNECTOR ' Else
                    Exit Function
                End If

                'check for requiresinitialization attribute
                Dim objAtts() As Attribute = Attribute.GetCustomAttributes(mCNN.GetType())
                For Each oAtt As Attribute In objAtts
                    'is this an instance of our custom attributes?
                    If TypeOf (oAtt) Is Calrevel.Loyalty.Support.RequiresInitializationAttribute Then
                        bLinkInit = True
                    End If
                Next

            End If 'off line

            ' Skipped for the raw XMLRequest path. Otherwise InitXML starts a new document, and
            ' CreateXMLRequest returns the finished message in sXML, translated when translation
            ' is on.
            If bBuildXml Then
                'Generate XML Request Document
                If Not InitXML() Then
                    mResponseParams.Item(0).Params.Add("ResponseDesc", "Error Initialising XML Component")
                    Request = RET_STATUS.ERR_INITCOMPONENTS
                    Exit Function
                End If

                If Not CreateXMLRequest(RequestType, sXML) Then
                    mResponseParams.Item(0).Params.Add("ResponseDesc", "Error Initialising XML Request")
                    Request = RET_STATUS.ERR_XML_CREATE
                    Exit Function
                End If
            End If

            If mbOffLine Then
                'off line and transaction update then we add record to off line table, else we just abort
                'for card return from HO
                If UCase(RequestType) = "TRANSUPD" Then
                    If Trim(sXML) <> "" Then
                        If WriteOfflineXML(sXML, msAppID, msClientId) Then
                            Request = RET_STATUS.RET_OK
                            Exit Function
                        End If
                    End If
                End If
            End If

            ' Level 1 logs only the direction and timing, level 2 also logs the message text, and
            ' any other value logs nothing.
            Select Case mnLoggingLevel
                Case 1
                    LogMsg("Sent")
                Case 2
                    LogMsg("Sent", sXML)
            End Select

            'Call action in Cinema Loyalty Integration Component

            Try
                ' With the link component, the configured connector ProgID is passed as a fourth
                ' argument; otherwise the connector is called directly with three arguments.
                If mbUseLink Then
                    lRet = CallRequest(msCNNSettings, sXML, sResponse, msCNNProgId)
                Else
                    lRet = CallRequest(msCNNSettings, sXML, sResponse)
                End If

            Catch exCall As Exception
                sMsg = "Error calling Request method on remote component: " & msCNNProgId & ". ErrorNumber:" & Err.Number & " " & Err.Description
                ErrorMgr(sMsg, exCall)
                mResponseParams.Item(0).Params.Add("ResponseDesc", sMsg)
                Select Case UCase(RequestType)
                    Case "TRANSUPD", "RETURNMBR", "REFUNDRECOGNITION"
                        If Not mbOffLine Then
                            mResponseParams.Item(0).Params.Add("ResponseCode", CStr(Constants.ResponseCodes.LoyaltySystemOffline))
                            Request = RET_STATUS.RET_OK
                            Exit Function
                        End If

                    Case Constants.RequestTypes.ReturnBaseData
                        If Not bLinkInit AndAlso Not mbOffLine Then
                            'interop process serial calls between POS & loyalty module
                            mResponseParams.Item(0).Params.Add("ResponseCode", CStr(Constants.ResponseCodes.LoyaltySystemOffline))
                            Request = RET_STATUS.RET_OK
                            Exit Function
                        End If
                End Select

                Request = RET_STATUS.ERR_UNEXPECTED
                Exit Function

            End Try
            ' Stamped after the call returns, so a received log entry shows both the request and
            ' the response times.
            msResponseDateTime = VB6.Format(Now, "YYYYMMDDHHNNSS")

            ' A return value of -4999 marks a failure in the remote link; the reply text then
            ' holds the error details rather than a message.
            If lRet = -4999 Then
                ErrorMgr(-4999, "Error in remote link component: " & sResponse, "Request")
                mResponseParams.Item(0).Params.Add("ResponseDesc", "Error Connecting Remote Service to Loyalty Connector.")
                Select Case UCase(RequestType)
                    Case "TRANSUPD", "RETURNMBR", "REFUNDRECOGNITION"
                        If Not mbOffLine Then
                            mResponseParams.Item(0).Params.Add("ResponseCode", CStr(Constants.ResponseCodes.LoyaltySystemOffline))
                            Request = RET_STATUS.RET_OK
                            Exit Function
                        End If
                End Select
                Request = RET_STATUS.ERR_CREATE_CONNECTOR
                Exit Function
            End If

            ' With SkipParse, the reply is not split into collections. Translation still runs on
            ' it when enabled, and the result goes whole into ResponseMsg. With translation off,
            ' the reply passes through unchecked.
            If mbSkipParse Then 'running thru codes, 
                If Not TranslateHOCodes(Nothing, sResponse, RequestResponseDirection.DirResponse) Then
                    Select Case UCase(RequestType)
                        Case "TRANSUPD", "RETURNMBR", "REFUNDRECOGNITION" ' TBA
                            mResponseParams.Item(0).Params.Add("ResponseCode", CStr(Constants.ResponseCodes.LoyaltySystemOffline))
                            Request = RET_STATUS.RET_OK 'we return ok to POS system
                            Exit Function
                    End Select
                    Request = RET_STATUS.ERR_PARSE_RESPONSE
                    Exit Function
                End If

                mResponseParams.Item(0).Params.Add("ResponseMsg", sResponse)
            Else
                ' ParseXMLResponse fills ResponseParams and ResponseData; a reply that is not
                ' well-formed XML fails at this point.
                If Not ParseXMLResponse(sResponse) Then
                    mResponseParams.Item(0).Params.Add("ResponseDesc", "Error Parsing Loyalty Response Message.")
                    Select Case UCase(RequestType)
                        Case "TRANSUPD", "RETURNMBR", "REFUNDRECOGNITION" 'TBA
                            mResponseParams.Item(0).Params.Add("ResponseCode", CStr(Constants.ResponseCodes.LoyaltySystemOffline))
                            Request = RET_STATUS.RET_OK 'we return ok to POS system
                            Exit Function
                    End Select

                    Request = RET_STATUS.ERR_PARSE_RESPONSE
                    Exit Function
                End If
            End If

            ' The upper-cased type is compared with the RequestTypes constant, so that constant
            ' has to be upper case for this branch to run.
            If UCase(RequestType) = Constants.RequestTypes.ReturnBaseData Then

                Dim oParam As Param = Nothing

                If mResponseParams.Item(0).Params.TryGetItem(Constants.ResponseFields.ResponseCode, oParam) AndAlso
                   Not oParam Is Nothing Then

                    Dim iRespCode As Int32

                    ' A RequestNotSupported reply is turned into Success when the connector has no
                    ' RequiresInitializationAttribute, so the caller sees Success instead. A
                    ' non-numeric code is left unchanged.
                    If Int32.TryParse(oParam.Value.ToString, iRespCode) AndAlso iRespCode = Constants.ResponseCodes.RequestNotSupported Then

                        If Not bLinkInit Then
                            oParam.Value = Constants.ResponseCodes.Success
                        End If
                    End If
                End If

            End If

            Select Case mnLoggingLevel
                Case 1
                    LogMsg("Received")
                Case 2
                    LogMsg("Received", sResponse)
            End Select

            ' Reaching this point means a reply was received and handled; the reply's own
            ' ResponseCode may still report a failure.
            Request = RET_STATUS.RET_OK
            Exit Function
        Catch ex As Exception
            ErrorMgr("Unexpected exception occurred in Request", ex)
            Request = RET_STATUS.ERR_UNEXPECTED
        End Try
    End Function


    ''' <summary>
    ''' Decodes only entities marked with a leading pipe. For example, 'A|&amp;amp;B|&amp;lt;C'
    ''' becomes 'A&amp;B&lt;C', while an unmarked '&amp;amp;' is left as it is. Nothing in this
    ''' class calls it.
    ''' </summary>
    Public Function ParseXMLPipedEncodedToText(ByVal ParseXml As String) As String
        Dim ParseText As String

        ParseText = ParseXml
        ParseText = ParseText.Replace("|&amp;", "&")
        ParseText = ParseText.Replace("|&lt;", "<")
        ParseText = ParseText.Replace("|&gt;", ">")
        ParseText = ParseText.Replace("|&quot;", """")
        ParseText = ParseText.Replace("|&apos;", "'")
        ParseXMLPipedEncodedToText = ParseText
    End Function

    ''' <summary>
    ''' The invariant culture fixes the digits and the 24-hour clock regardless of the machine's
    ''' locale; the result is 14 digits with no separators.
    ''' </summary>
    Public Shared Function FormatLoyaltyDate(ByVal dateToUse As Date) As String

        Return dateToUse.ToString("yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat)

    End Function

    ''' <summary>
    ''' Builds one message the same way Request does, then queues it instead of sending it. It loads
    ''' settings on every call but does not create the connector, and it does not reset the error
    ''' list, the response collections or the request time, so MsgTime uses the time from the last
    ''' Request or ExecuteRequestBuffer. Params and data are not cleared either, so ResetParams is
    ''' needed between buffered messages that differ.
    ''' </summary>
    Public Function AddRequestToBuffer(ByVal cardType As String, ByVal requestType As String) As Integer

        msCardType = cardType
        ' Created only if missing, so the error descriptions added below have a collection to go
        ' into.
        If mResponseParams Is Nothing Then
            mResponseParams = New DataItems
            mResponseParams.Add("ResponseParams")
        End If

        'Initialise Related components
        If msClientSettings = "" Then

            If Not InitDBEngine() Then

                mResponseParams.Item(0).Params.Add("ResponseDesc", "Error Initialising Calrevel DB Engine Component")
                Return RET_STATUS.ERR_INITCOMPONENTS

            End If

        End If

        'Initialise Related components
        If Not LoadSettings() Then
            mResponseParams.Item(0).Params.Add("ResponseDesc", "Error Loading Loyalty Settings")
            Return RET_STATUS.ERR_LOAD_SETTINGS
        End If

        'Generate XML Request Document
        If Not InitXML() Then
            mResponseParams.Item(0).Params.Add("ResponseDesc", "Error Initialising XML Component")
            Return RET_STATUS.ERR_INITCOMPONENTS
        End If

        Dim sXML As String

        ' CreateXMLRequest fills sXML through its ByRef argument. Each buffered string is a full
        ' document with its own XML declaration, because InitXML starts a new document each time.
        If Not CreateXMLRequest(requestType, sXML) Then
            mResponseParams.Item(0).Params.Add("ResponseDesc", "Error Initialising XML Request")
            Return RET_STATUS.ERR_XML_CREATE
        End If

        m_BufferedRequests.Add(sXML)

        Return RET_STATUS.RET_OK

    End Function

    ''' <summary>
    ''' Sends all queued messages in one connector call, with BATCH=Y| appended to the settings, and
    ''' parses the single reply. It relies on settings loaded by the last AddRequestToBuffer call,
    ''' and it skips Request's offline and transactional-type handling. An empty buffer sends an
    ''' empty string.
    ''' </summary>
    Public Function ExecuteRequestBuffer() As Integer

        Dim lRet As Integer
        Dim sMsg As String
        Dim sResponse As String

        Try

            msLastErrList = ""
            msDateTime = FormatLoyaltyDate(Now())
            msResponseDateTime = ""

            'create response parameter collection each time
            mResponseParams = New DataItems
            mResponseParams.Add("ResponseParams")
            mResponseData = New DataItems

            mResponseParams.Item(0).Params.Add("ResponseDesc", "")
            mResponseParams.Item(0).Params.Add("ResponseMsg", "")

            'Initialise Related components
            If Not InitCNN() Then
                mResponseParams.Item(0).Params.Add("ResponseDesc", "Error Initialising Loyalty Connector Component")
                Return RET_STATUS.ERR_CREATE_CONNECTOR
            End If

            ' The messages are joined in queue order with no separator between them.
            Dim bufferedReqString As New System.Text.StringBuilder

            For Each bufferedRequest As String In m_BufferedRequests
                bufferedReqString.Append(bufferedRequest)
            Next

            Select Case mnLoggingLevel
                Case 1
                    LogMsg("Sent")
                Case 2
                    LogMsg("Sent", bufferedReqString.ToString)
            End Select

            'Call action in Cinema Loyalty Integration Component

            Try

                ' Same link-or-direct choice as in Request; the BATCH flag is added only to the
                ' string passed to the connector, and msCNNSettings itself is not changed.
                If mbUseLink Then
                    lRet = CallRequest(msCNNSettings & "BATCH=Y|", bufferedReqString.ToString, sResponse, msCNNProgId)
                Else
                    lRet = CallRequest(msCNNSettings & "BATCH=Y|", bufferedReqString.ToString, sResponse)
                End If

            Catch ex As Exception

                sMsg = "Error calling Request method on remote component: " & msCNNProgId & ". " & ex.Message & ex.StackTrace

                ErrorMgr(0, sMsg, "ExecuteRequestBuffer")
                mResponseParams.Item(0).Params.Add("ResponseDesc", sMsg)
                Return RET_STATUS.ERR_UNEXPECTED

            End Try

            msResponseDateTime = VB6.Format(Now, "YYYYMMDDHHNNSS")

            If lRet = -4999 Then
                'the function ErrorMgr() will automatically Log error and add error
                'text to error string
                ErrorMgr(-4999, "Error in remote link component: " & sResponse, "ExecuteRequestBuffer")
                mResponseParams.Item(0).Params.Add("ResponseDesc", "Error Connecting Remote Service to Loyalty Connector.")
                Return RET_STATUS.ERR_CREATE_CONNECTOR
            End If

            If mbSkipParse Then 'running thru codes,

                If Not TranslateHOCodes(Nothing, sResponse, RequestResponseDirection.DirResponse) Then
                    Return RET_STATUS.ERR_PARSE_RESPONSE
                End If
                mResponseParams.Item(0).Params.Add("ResponseMsg", sResponse)
            Else

                If Not ParseXMLResponse(sResponse) Then
                    mResponseParams.Item(0).Params.Add("ResponseDesc", "Error Parsing Loyalty Response Message.")
                    Return RET_STATUS.ERR_PARSE_RESPONSE
                End If

            End If

            Select Case mnLoggingLevel
                Case 1
                    LogMsg("Received")
                Case 2
                    LogMsg("Received", sResponse)
            End Select

            Return RET_STATUS.RET_OK

        Finally
            ' Runs on every exit, including failures, so a batch is sent at most once and must be
            ' queued again to retry.
            Me.m_BufferedRequests.Clear()

        End Try

    End Function

    ''' <summary>
    ''' Appends 'Error In: &lt;source&gt; &lt;number&gt; &lt;message&gt;; ' to LastErrList and logs
    ''' the message alone; errors from logging are ignored. For example, source InitCNN with number
    ''' 0 adds 'Error In: InitCNN 0 ...; '.
    ''' </summary>
    Private Sub ErrorMgr(ByVal ErrNum As Integer, ByVal ErrMsg As String, ByVal ErrSource As String)

        On Error Resume Next

        msLastErrList = msLastErrList & "Error In: " & ErrSource & " " & ErrNum & " " & ErrMsg & "; "
        Config.LogMessage(APP_LOG_NAME, ErrMsg, Nothing)

    End Sub

    ''' <summary>
    ''' Overload for exceptions: both the list entry and the log text carry the exception message
    ''' and stack trace.
    ''' </summary>
    Private Sub ErrorMgr(ByVal message As String, ByVal ex As Exception)

        msLastErrList = msLastErrList & "Error In: " & message & " " & ex.Message & ex.StackTrace & "; "
        Config.LogMessage(APP_LOG_NAME, message & " " & ex.Message & ex.StackTrace, Nothing)

    End Sub

    ''' <summary>
    ''' Writes a header with the direction and the request time. 'Received' adds the response time,
    ''' and any non-empty content is appended after a line break.
    ''' </summary>
    Private Sub LogMsg(ByVal Direction As String, Optional ByVal msgContent As String = "")
        Dim strLogStr As String

        strLogStr = "visPLM Msg Log: " & "Msg " & Direction & "." & vbCrLf
        strLogStr = strLogStr & "Request Initiated: " & msDateTime & "."
        If Direction = "Received" Then
            strLogStr = strLogStr & "Response Received: " & msResponseDateTime
        End If

        If msgContent <> "" Then
            strLogStr = strLogStr & vbCrLf & "Msg Content Follows: " & vbCrLf & msgContent
        End If
        Config.LogMessage(APP_LOG_NAME, strLogStr, Nothing)
    End Sub

    ''' <summary>
    ''' Returns True at once when an engine already exists. Otherwise it creates one, configures it
    ''' from ConnectString or from INI settings under a fixed app id, and opens the connection,
    ''' which must return 1.
    ''' </summary>
    Private Function InitDBEngine() As Boolean

        InitDBEngine = False

        If mDBEngine Is Nothing Then

            On Error Resume Next
            mDBEngine = New Calrevel.Data.DCEngine
            If Err.Number <> 0 Or mDBEngine Is Nothing Then
                ErrorMgr(Err.Number, "Could Not Create DBEngine component - please ensure system is correctly installed. Details: " & Err.Description, "InitDBEngine")
                Exit Function
            End If

            If msDBConnect <> "" Then
                mDBEngine.ConnectionString = msDBConnect
                'then we will understand it as a DSN
                mDBEngine.UseINI = False
            Else

                mDBEngine.AppId = "CALREVEL"
                mDBEngine.UseINI = True
            End If

            If mDBEngine.OpenConnection("", "", "", "", "") <> 1 Then
                ErrorMgr(0, "Could Not Connect to Database.  Consult DB Engine Error Log for more detail.", "InitDBEngine")
                Exit Function
            End If
            InitDBEngine = True
        Else
            InitDBEngine = True
        End If

    End Function

    ''' <summary>
    ''' Always creates and opens a new INI-configured engine for AppID and hands it back through the
    ''' ByRef argument. The caller owns that engine; TranslateHOCodes disposes its own at the end.
    ''' </summary>
    Private Function InitDBEngineSpecific(ByVal AppID As String, ByRef DBEngine As Calrevel.Data.DCEngine) As Boolean

        InitDBEngineSpecific = False

        On Error Resume Next
        DBEngine = New Calrevel.Data.DCEngine
        If Err.Number <> 0 Or DBEngine Is Nothing Then
            ErrorMgr(Err.Number, "Could Not Create DBEngine component - please ensure system is correctly installed. Details: " & Err.Description, "InitDBEngineSpecific")
            Exit Function
        End If

        DBEngine.AppId = AppID
        DBEngine.UseINI = True

        If DBEngine.OpenConnection("", "", "", "", "") <> 1 Then
            ErrorMgr(0, "Could Not Connect to Database.  Consult DB Engine Error Log for more detail.", "InitDBEngineSpecific")
            Exit Function
        End If

        InitDBEngineSpecific = True

    End Function

    ''' <summary>
    ''' Replaces mxmlDoc with a new document that holds the XML declaration, the message root
    ''' element and a comment, and points mxmlRoot at that root. It must run before each
    ''' CreateXMLRequest, because CreateXMLRequest only appends to the root, and a reused document
    ''' would repeat the header nodes.
    ''' </summary>
    Private Function InitXML() As Boolean

        On Error GoTo ErrHandler
        Dim mxmlNode As System.Xml.XmlNode
        Dim mxmlPI As System.Xml.XmlNode

        InitXML = False

        'Create Document
        On Error Resume Next
        mxmlDoc = New System.Xml.XmlDocument

        If Err.Number <> 0 Then
            ErrorMgr(0, "Error Creating MSXML2.DOMDocument40 - Ensure MSXML40.dll is installed correctly.", "InitXML")
            GoTo ExitPoint
        End If

        'Add PI to document
        On Error GoTo ErrHandler

        mxmlDoc.PreserveWhitespace = False
        mxmlPI = mxmlDoc.CreateProcessingInstruction("xml", "version=" & Chr(34) & "1.0" & Chr(34))

        ' With no children yet, ChildNodes.Item(0) is Nothing and InsertBefore appends, so the
        ' declaration becomes the first node.
        mxmlDoc.InsertBefore(mxmlPI, mxmlDoc.ChildNodes.Item(0))

        'Add Root Nodes & Comment
        mxmlRoot = mxmlDoc.CreateNode("element", "CalrevelLoyaltyMsg", "")
        mxmlDoc.AppendChild(mxmlRoot)
        mxmlNode = mxmlDoc.CreateComment("Example Cinema Software - All Rights Reserved")
        mxmlRoot.AppendChild(mxmlNode)

        InitXML = True
        Exit Function
ErrHandler:
        ErrorMgr(Err.Number, Err.Description, "InitXML")
        Exit Function
ExitPoint:

    End Function

    ''' <summary>
    ''' Creates a new connector on every call and drops any earlier one. The ProgID is the link
    ''' component's when the link flag is on, otherwise the configured connector's; a remote server
    ''' name switches creation to DCOM. Errors are trapped, reported with the ProgID and location,
    ''' and the function returns False.
    ''' </summary>
    Private Function InitCNN() As Boolean
        Dim sTemp As String

        InitCNN = False

        'Create Object
        If Not mCNN Is Nothing Then mCNN = Nothing

        On Error Resume Next

        If mbUseLink Then

            sTemp = "visLoyalLink.LoyaltyRequest"
        Else

            sTemp = msCNNProgId
        End If

        If msRemoteSrvr = "" Then
            ' ProgIDs with the prefix checked here are built directly from the referenced class.
            ' Other local ProgIDs are resolved at run time; an unknown one yields no type, so
            ' CreateInstance raises and the error check below fires.
            If sTemp.ToLower.StartsWith("visloyalvista") Then
                mCNN = New visLOYALVISTA.LoyaltyRequest
            Else
                mCNN = Activator.CreateInstance(Type.GetTypeFromProgID(sTemp))

            End If
        Else
            ' Passing throwOnError True makes an unknown ProgID or server raise at once; Resume
            ' Next traps the error, and it is reported below.
            mCNN = Activator.CreateInstance(Type.GetTypeFromProgID(sTemp, msRemoteSrvr, True))
        End If

        If Err.Number <> 0 Or mCNN Is Nothing Then
            Dim msg As String = "Error Creating Loyalty Processing Component '" & sTemp & "'"

            If Not msRemoteSrvr = "" Then
                msg &= " on Remote Server '" & msRemoteSrvr & "' using DCOM. "
            Else
                msg &= " on Local PC using COM. "
            End If

            msg &= vbCrLf & "Error Desc: " & Err.Description

            ErrorMgr(Err.Number, msg, "InitCNN")
            Exit Function
        End If

        InitCNN = True

        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Calls the connector's Request(settings, data, response) through late binding. The
    ''' ParameterModifier marks the third argument ByRef, so the connector's reply is copied back
    ''' into args(2) and returned through RequestResponse. The function's result is the connector's
    ''' return code.
    ''' </summary>
    Private Function CallRequest(ByVal SystemSettings As String, ByVal RequestData As String, ByRef RequestResponse As String) As Integer

        Dim args() As String = New String() {SystemSettings, RequestData, RequestResponse}
        Dim modifiers As ParameterModifier = New ParameterModifier(3)

        modifiers(2) = True

        Dim parameters As ParameterModifier() = {modifiers}

        Dim ret As Integer = CInt(mCNN.GetType().InvokeMember("Request", _
    BindingFlags.InvokeMethod, _
    Nothing, _
    mCNN, _
    args, _
    parameters, _
    Nothing, _
    Nothing))

        RequestResponse = args(2)

        CallRequest = ret

    End Function

    ''' <summary>
    ''' Form used for the link component: identical except that the connector ProgID follows as a
    ''' fourth, by-value argument.
    ''' </summary>
    Private Function CallRequest(ByVal systemSettings As String, ByVal requestXmlData As String, ByRef requestResponse As String, ByVal progId As String) As Integer

        Dim args() As String = New String() {systemSettings, requestXmlData, requestResponse, progId}
        Dim modifiers As ParameterModifier = New ParameterModifier(4)

        modifiers(2) = True

        Dim parameters As ParameterModifier() = {modifiers}

        Dim ret As Integer = CInt(mCNN.GetType().InvokeMember("Request", _
        BindingFlags.InvokeMethod, _
        Nothing, _
        mCNN, _
        args, _
        parameters, _
        Nothing, _
        Nothing))

        requestResponse = args(2)

        CallRequest = ret

    End Function

    ''' <summary>
    ''' Maps item, ticket and film codes in a message between local and HO codes, in place. The
    ''' input is either a document, or, when XMLDoc is Nothing, a string that is parsed into a new
    ''' document returned through XMLDoc; either way the final XML is written back to XMLData. Only
    ''' direct children of the root with the listed DataItemType spellings are examined. The lookup
    ''' dictionary and DB engine are shared by every lookup in one call.
    ''' </summary>
    Private Function TranslateHOCodes(ByRef XMLDoc As System.Xml.XmlDocument, ByRef XMLData As String, ByVal Direction As RequestResponseDirection) As Boolean

        TranslateHOCodes = False
        Dim DBEngine As Calrevel.Data.DCEngine = Nothing
        Dim sValue As String
        Dim xDataItem As System.Xml.XmlNode
        Dim xDataNodeList As System.Xml.XmlNodeList
        Dim xTempNode As System.Xml.XmlNode
        Dim xRoot As System.Xml.XmlElement = Nothing
        Dim strItemType As String = Nothing
        Dim strColTranslations As Specialized.StringDictionary = Nothing

        On Error GoTo ErrHandler

        ' With translation off the XML passes through unchanged, and a string input is not even
        ' parsed.
        If Not mbTranslateHOCodes Or mstrTranslateDBAppId = "" Then
            If XMLDoc Is Nothing Then
            Else
                XMLData = XMLDoc.OuterXml
            End If
            TranslateHOCodes = True
            GoTo ExitLine
        End If

        If XMLDoc Is Nothing Then
            'get the xml doc  and root
            If Not InitXMLDocFromString(XMLData, XMLDoc, xRoot) Then
                GoTo ExitLine
            End If
        Else
            xRoot = XMLDoc.DocumentElement
            XMLData = XMLDoc.OuterXml
        End If

        ' XPath attribute tests are case-sensitive, so each filter lists the spellings it accepts;
        ' for example, DataItemType='item' would not match.
        xDataNodeList = xRoot.SelectNodes("DataItem[@DataItemType='Item' or @DataItemType='ITEM']")

        For Each xDataItem In xDataNodeList
            sValue = "" : strItemType = ""
            ' An item's code is translated only when the item also has an ItemGroup, and the
            ' upper-cased group selects the table; for example, ItemGroup 'Ticket' gives type
            ' TICKET. Film ids are always translated as FILM, with or without a group.
            xTempNode = xDataItem.SelectSingleNode("Param[@Name='ItemGroup' or @Name='ITEMGROUP']")
            If Not xTempNode Is Nothing Then

                strItemType = UCase(xTempNode.InnerText)
                xTempNode = xDataItem.SelectSingleNode("Param[@Name='ItemNumber' or @Name='ITEMNUMBER' or @Name='ItemCode' or @Name='ITEMCODE']")
                If Not xTempNode Is Nothing Then

                    sValue = xTempNode.InnerText
                    If sValue <> "" Then
                        sValue = TranslateHOCode(sValue, strColTranslations, strItemType, Direction, DBEngine)
                        xTempNode.InnerText = sValue
                    End If
                End If
            End If
            sValue = ""
            xTempNode = xDataItem.SelectSingleNode("Param[@Name='FilmID' or @Name='FILMID' or @Name='MovieId' or @Name='MovieID' or @Name='MOVIEID']")
            If Not xTempNode Is Nothing Then

                sValue = xTempNode.InnerText
                If sValue <> "" Then
                    sValue = TranslateHOCode(sValue, strColTranslations, "FILM", Direction, DBEngine)
                    xTempNode.InnerText = sValue
                End If
            End If

        Next

        ' Recognition data items get the same item and film handling as Item data items above.
        xDataNodeList = xRoot.SelectNodes("DataItem[@DataItemType='Recognition' or @DataItemType='RECOGNITION']")

        For Each xDataItem In xDataNodeList
            sValue = "" : strItemType = ""
            xTempNode = xDataItem.SelectSingleNode("Param[@Name='ItemGroup' or @Name='ITEMGROUP']")
            If Not xTempNode Is Nothing Then

                strItemType = UCase(xTempNode.InnerText)
                xTempNode = xDataItem.SelectSingleNode("Param[@Name='ItemNumber' or @Name='ITEMNUMBER' or @Name='ItemCode' or @Name='ITEMCODE']")
                If Not xTempNode Is Nothing Then

                    sValue = xTempNode.InnerText
                    If sValue <> "" Then
                        sValue = TranslateHOCode(sValue, strColTranslations, strItemType, Direction, DBEngine)
                        xTempNode.InnerText = sValue
                    End If
                End If
            End If
            sValue = ""
            xTempNode = xDataItem.SelectSingleNode("Param[@Name='FilmID' or @Name='FILMID' or @Name='MovieId' or @Name='MovieID' or @Name='MOVIEID']")
            If Not xTempNode Is Nothing Then

                sValue = xTempNode.InnerText
                If sValue <> "" Then
                    sValue = TranslateHOCode(sValue, strColTranslations, "FILM", Direction, DBEngine)
                    xTempNode.InnerText = sValue
                End If
            End If

        Next

        xDataNodeList = xRoot.SelectNodes("DataItem[@DataItemType='MembershipProgram' or @DataItemType='MEMBERSHIPPROGRAM']")

        ' Membership programs carry no group, so both their activate and renew codes are looked up
        ' as ITEM codes.
        For Each xDataItem In xDataNodeList
            'all items of concessions class
            strItemType = "ITEM" : sValue = ""
            xTempNode = xDataItem.SelectSingleNode("Param[@Name='ActivateItemCode' or @Name='ACTIVATEITEMCODE']")
            If Not xTempNode Is Nothing Then

                sValue = xTempNode.InnerText
                If sValue <> "" Then
                    sValue = TranslateHOCode(sValue, strColTranslations, strItemType, Direction, DBEngine)
                    xTempNode.InnerText = sValue
                End If
            End If
            xTempNode = xDataItem.SelectSingleNode("Param[@Name='RenewItemCode' or @Name='RENEWITEMCODE']")
            If Not xTempNode Is Nothing Then

                sValue = xTempNode.InnerText
                If sValue <> "" Then
                    sValue = TranslateHOCode(sValue, strColTranslations, strItemType, Direction, DBEngine)
                    xTempNode.InnerText = sValue
                End If
            End If

        Next

        ' The parameter list gets the same item and film handling, plus MemberItemID, which is
        ' looked up as ITEM.
        xDataNodeList = xRoot.SelectNodes("DataItem[@DataItemType='MsgParamList' or @DataItemType='MSGPARAMLIST']")

        For Each xDataItem In xDataNodeList
            sValue = "" : strItemType = ""
            xTempNode = xDataItem.SelectSingleNode("Param[@Name='ItemGroup' or @Name='ITEMGROUP']")
            If Not xTempNode Is Nothing Then

                strItemType = UCase(xTempNode.InnerText)
                xTempNode = xDataItem.SelectSingleNode("Param[@Name='ItemNumber' or @Name='ITEMNUMBER' or @Name='ItemCode' or @Name='ITEMCODE']")
                If Not xTempNode Is Nothing Then

                    sValue = xTempNode.InnerText
                    If sValue <> "" Then
                        sValue = TranslateHOCode(sValue, strColTranslations, strItemType, Direction, DBEngine)
                        xTempNode.InnerText = sValue
                    End If
                End If
            End If
            sValue = ""
            xTempNode = xDataItem.SelectSingleNode("Param[@Name='FilmID' or @Name='FILMID' or @Name='MovieId' or @Name='MovieID' or @Name='MOVIEID']")
            If Not xTempNode Is Nothing Then

                sValue = xTempNode.InnerText
                If sValue <> "" Then
                    sValue = TranslateHOCode(sValue, strColTranslations, "FILM", Direction, DBEngine)
                    xTempNode.InnerText = sValue
                End If
            End If
            sValue = ""
            xTempNode = xDataItem.SelectSingleNode("Param[@Name='MemberItemID' or @Name='MEMBERITEMID']")
            If Not xTempNode Is Nothing Then

                sValue = xTempNode.InnerText
                If sValue <> "" Then
                    sValue = TranslateHOCode(sValue, strColTranslations, "ITEM", Direction, DBEngine)
                    xTempNode.InnerText = sValue
                End If
            End If

        Next

        'now do limitations - movie
        xDataNodeList = xRoot.SelectNodes("DataItem[@DataItemType='Limitation' or @DataItemType='LIMITATION']")

        ' Limitation items and, further down, MbrTrans items hold only film codes, under Movie and
        ' movie_code respectively.
        For Each xDataItem In xDataNodeList
            strItemType = "FILM" : sValue = ""
            xTempNode = xDataItem.SelectSingleNode("Param[@Name='Movie' or @Name='MOVIE']")
            If Not xTempNode Is Nothing Then

                sValue = xTempNode.InnerText
                If sValue <> "" Then
                    sValue = TranslateHOCode(sValue, strColTranslations, strItemType, Direction, DBEngine)
                    xTempNode.InnerText = sValue
                End If
            End If
        Next

        'now do member transaction header table for film - movie_code param
        xDataNodeList = xRoot.SelectNodes("DataItem[@DataItemType='MbrTrans' or @DataItemType='MBRTRANS']")

        For Each xDataItem In xDataNodeList
            strItemType = "FILM" : sValue = ""
            xTempNode = xDataItem.SelectSingleNode("Param[@Name='movie_code' or @Name='MOVIE_CODE']")
            If Not xTempNode Is Nothing Then

                sValue = xTempNode.InnerText
                If sValue <> "" Then
                    sValue = TranslateHOCode(sValue, strColTranslations, strItemType, Direction, DBEngine)
                    xTempNode.InnerText = sValue
                End If
            End If
        Next

        'save string back out to doc
        XMLData = XMLDoc.OuterXml

        TranslateHOCodes = True

ExitLine:
        ' Runs on success and on failure; the engine released here is only the one TranslateHOCode
        ' opened during this call.
        If Not DBEngine Is Nothing Then DBEngine.Dispose() : DBEngine = Nothing
        Exit Function
ErrHandler:
        ErrorMgr(Err.Number, Err.Description, "TranslateHOCodes")
        Resume ExitLine
    End Function

    ''' <summary>
    ''' Looks up one code and returns its translation. It returns ValueIn unchanged when the item
    ''' type is unknown, no engine can be opened, the query fails or the match is empty. The table
    ''' and its two columns depend on the item type, the translation app id and the direction; the
    ''' response direction swaps the two columns used for requests. DBEng is opened on first need
    ''' and handed back, so later codes reuse it.
    ''' </summary>
    Private Function TranslateHOCode(ByVal ValueIn As String, ByRef colTranslations As Specialized.StringDictionary, ByVal ItemType As String, ByVal Direction As RequestResponseDirection, ByRef DBEng As Calrevel.Data.DCEngine) As String
        'this function assumes that Code is a Local Code and we need to translate to HO Code
        Dim bIsFilm As Boolean, bIsConcession As Boolean, bIsTicket As Boolean
        Dim dc As Calrevel.Data.DCList = Nothing
        Dim strSQL As String = Nothing
        Dim strDirection As String = Nothing, strLocalCodeFName As String = Nothing, strLocalTableName As String = Nothing
        Dim strHOCodeFName As String = Nothing
        Dim strNewValue As String = Nothing
        Dim strItemTypeValue As String = Nothing

        TranslateHOCode = ValueIn
        If ValueIn = "" Then GoTo ExitLine

        'create direction string
        If Direction = RequestResponseDirection.DirRequest Then
            strDirection = "Request - Local Code to HO Code"
        Else
            strDirection = "Response - HO Code to Local Code"
        End If

        ' Created here on first use; being ByRef, it is handed back to the caller for the
        ' following lookups in the same pass.
        If colTranslations Is Nothing Then colTranslations = New Specialized.StringDictionary

        'check if we have already looked up its value
        On Error Resume Next

        strItemTypeValue = colTranslations(UCase(ItemType) & "|" & ValueIn)
        If Err.Number <> 0 Then
            TranslateHOCode = strItemTypeValue
            GoTo ExitLine
        End If
        Err.Clear()

        'begin actual translation lookups here
        On Error GoTo ErrHandler

        ' ITEM, CONCESSION and CONCESSIONS count as concessions; TICKET, BOX, BOX OFFICE and
        ' BOXOFFICE count as tickets; FILM counts as film. Any other group leaves all three flags
        ' False and the value unchanged.
        Select Case UCase(ItemType)
            Case "ITEM", "CONCESSION", "CONCESSIONS"
                bIsConcession = True
            Case "TICKET", "BOX", "BOX OFFICE", "BOXOFFICE"
                bIsTicket = True
            Case "FILM"
                bIsFilm = True
        End Select

        'work out lookup table details here and which field in the table we are looking to find the translation in
        Select Case UCase(mstrTranslateDBAppId)
            Case "VISTAIT", "VISTAWEBCLIENT", "WEBFRAMEWORK"
                If bIsConcession Then
                    strLocalTableName = "tblConcessonItems"
                    If Direction = RequestResponseDirection.DirRequest Then
                        strLocalCodeFName = "Item_strID"
                        strHOCodeFName = "Item_strMasterItemCode"
                    ElseIf Direction = RequestResponseDirection.DirResponse Then
                        strLocalCodeFName = "Item_strMasterItemCode"
                        strHOCodeFName = "Item_strID"
                    End If
                ElseIf bIsTicket Then
                    strLocalTableName = "tblPricesAll"
                    If Direction = RequestResponseDirection.DirRequest Then
                        strLocalCodeFName = "Price_strTicket_Type_Code"
                        strHOCodeFName = "TType_strHOCode"
                    ElseIf Direction = RequestResponseDirection.DirResponse Then
                        strLocalCodeFName = "TType_strHOCode"
                        strHOCodeFName = "Price_strTicket_Type_Code"
                    End If
                ElseIf bIsFilm Then
                    strLocalTableName = "tblFilm"
                    If Direction = RequestResponseDirection.DirRequest Then
                        strLocalCodeFName = "Film_strCode"
                        strHOCodeFName = "Film_strHOFilmCode"
                    ElseIf Direction = RequestResponseDirection.DirResponse Then
                        strLocalCodeFName = "Film_strHOFilmCode"
                        strHOCodeFName = "Film_strCode"
                    End If
                End If
            Case Else
                If bIsConcession Then
                    strLocalTableName = "tblItem"
                    If Direction = RequestResponseDirection.DirRequest Then
                        strLocalCodeFName = "Item_strItemId"
                        strHOCodeFName = "Item_strMasterItemCode"
                    ElseIf Direction = RequestResponseDirection.DirResponse Then
                        strLocalCodeFName = "Item_strMasterItemCode"
                        strHOCodeFName = "Item_strItemId"
                    End If
                ElseIf bIsTicket Then
                    strLocalTableName = "tblTicketType"
                    If Direction = RequestResponseDirection.DirRequest Then
                        strLocalCodeFName = "TType_strCode"
                        strHOCodeFName = "TType_strHOCode"
                    ElseIf Direction = RequestResponseDirection.DirResponse Then
                        strLocalCodeFName = "TType_strHOCode"
                        strHOCodeFName = "TType_strCode"
                    End If
                ElseIf bIsFilm Then
                    strLocalTableName = "tblFilm"
                    If Direction = RequestResponseDirection.DirRequest Then
                        strLocalCodeFName = "Film_strCode"
                        strHOCodeFName = "Film_strHOFilmCode"
                    ElseIf Direction = RequestResponseDirection.DirResponse Then
                        strLocalCodeFName = "Film_strHOFilmCode"
                        strHOCodeFName = "Film_strCode"
                    End If
                End If
        End Select

        ' An empty table or column name means an unrecognised item type, so the original value is
        ' kept.
        If strLocalTableName = "" Or strHOCodeFName = "" Or strLocalCodeFName = "" Then GoTo ExitLine

        'get db connection
        If DBEng Is Nothing Then
            If Not InitDBEngineSpecific(mstrTranslateDBAppId, DBEng) Then GoTo ExitLine
        End If
        'get translated value for ValueIn code
        strSQL = "SELECT Top 1 " & strHOCodeFName & " As NewCode" & " FROM " & strLocalTableName & " WHERE IsNull(" & strLocalCodeFName & ",'') = " & Calrevel.Data.DCEngine.SQLServerStr(ValueIn)
        If Not DBEng.GetList(strSQL, dc) Then
            ErrorMgr(RET_STATUS.ERR_UNEXPECTED, "Failed to Read DB for translation using: " & strSQL, "TranslateHOCode")
            GoTo ExitLine
        End If

        ' No row, or an empty or NULL column, leaves strNewValue empty, which leads to the logged
        ' failure below.
        If dc.MoveNext Then
            strNewValue = CStr(CNull(dc.Fields("NewCode").Value, ""))
        End If

        If strNewValue <> "" Then
            TranslateHOCode = strNewValue
        Else
            ErrorMgr(RET_STATUS.ERR_UNEXPECTED, "Failed to Locate non-empty translation value for '" & ItemType & "', Code '" & ValueIn & "' Action: " & strDirection & ". Original value will be used.", "TranslateHOCode")
            GoTo ExitLine
        End If
ExitLine:
        If Not dc Is Nothing Then dc = Nothing
        'add to Collection
        If Not colTranslations.ContainsKey(UCase(ItemType) & "|" & TranslateHOCode) Then
            colTranslations.Add(UCase(ItemType) & "|" & TranslateHOCode, Nothing)
        End If
        Err.Clear()
        Exit Function
ErrHandler:
        ErrorMgr(Err.Number, Err.Description, "TranslateHOCode")
        Resume ExitLine
    End Function

    ''' <summary>
    ''' Replaces only DBNull; Nothing and all other values pass through unchanged.
    ''' </summary>
    Private Function CNull(ByVal ValueIn As Object, ByVal ReplaceIfNull As Object) As Object

        If IsDBNull(ValueIn) Then
            CNull = ReplaceIfNull
        Else
            CNull = ValueIn
        End If

    End Function

    ''' <summary>
    ''' Fills the document started by InitXML and returns the serialized XML through sXML. The
    ''' root's children, in order, are: MsgID (empty), MsgType, MsgTime, MsgResponseReq 'Y', then
    ''' the MsgParamList DataItem (CinemaID, LoyaltyServer and LoggingLevel followed by the caller's
    ''' params), then one DataItem per RequestData item, then any client DataItems. It returns False
    ''' when the client XML will not load or when translation fails.
    ''' </summary>
    Private Function CreateXMLRequest(ByVal RequestType As String, ByRef sXML As String) As Boolean

        Dim i As Integer
        Dim reqDataItem As DataItem
        Dim reqParam As Param
        Dim xmlElement As System.Xml.XmlElement
        Dim xmlElement2 As System.Xml.XmlElement
        Dim objNodeList As System.Xml.XmlNodeList
        Dim objNode As System.Xml.XmlNode
        Dim xmlClientDoc As System.Xml.XmlDocument
        Dim xmlRoot As System.Xml.XmlElement

        CreateXMLRequest = False

        Try

            With mxmlDoc

                'Create MsgID Node
                xmlElement2 = .CreateElement("MsgID")
                xmlElement2.InnerText = ""
                mxmlRoot.AppendChild(xmlElement2)

                'Create MsgType Node
                xmlElement2 = .CreateElement("MsgType")
                xmlElement2.InnerText = RequestType
                mxmlRoot.AppendChild(xmlElement2)

                'Create MsgTime Node
                xmlElement2 = .CreateElement("MsgTime")
                ' MsgTime is the request time set by Request or ExecuteRequestBuffer;
                ' AddRequestToBuffer does not set it.
                xmlElement2.InnerText = msDateTime
                mxmlRoot.AppendChild(xmlElement2)

                'Create MsgResponseReq Node
                xmlElement2 = .CreateElement("MsgResponseReq")
                xmlElement2.InnerText = "Y"
                mxmlRoot.AppendChild(xmlElement2)

                'add msgparams node from params class to MsgParamList
                xmlElement = .CreateElement("DataItem")
                mxmlRoot.AppendChild(xmlElement)

                xmlElement.SetAttribute("DataItemType", "MsgParamList")

                'make sure the cinema id is always added to MsgParamList
                xmlElement2 = .CreateElement("Param")
                xmlElement2.SetAttribute("Name", "CinemaID")
                xmlElement2.InnerText = msCinemaID
                xmlElement.AppendChild(xmlElement2)

                'add loyalty host server to MsgParamList
                xmlElement2 = .CreateElement("Param")
                xmlElement2.SetAttribute("Name", "LoyaltyServer")
                xmlElement2.InnerText = msHOServer
                xmlElement.AppendChild(xmlElement2)

                'add logging level to MsgParamList
                xmlElement2 = .CreateElement("Param")
                xmlElement2.SetAttribute("Name", "LoggingLevel")
                xmlElement2.InnerText = CStr(mnLoggingLevel)
                xmlElement.AppendChild(xmlElement2)

                If Not mRequestParams Is Nothing Then
                    For Each reqParam In mRequestParams.Item(0).Params

                        'add param to MsgParamList
                        AppendParameterToXmlElement(reqParam, xmlElement)

                    Next
                End If

                If Not mRequestData Is Nothing Then

                    'add req'd dataitems to Main Xml Doc
                    For Each reqDataItem In mRequestData
                        'Add Dataitem tag and attribute to rootnode
                        xmlElement = .CreateElement("DataItem")
                        mxmlRoot.AppendChild(xmlElement)

                        xmlElement.SetAttribute("DataItemType", reqDataItem.ItemType)

                        'add param to dataitem
                        For Each reqParam In reqDataItem.Params
                            AppendParameterToXmlElement(reqParam, xmlElement)
                        Next

                    Next 'dataitem
                End If

            End With 'vistaloyaltymsg

            'add all client dataitem xml - if present - into response message xml doc
            If msClientDataItems <> "" Then

                Try
                    xmlClientDoc = New System.Xml.XmlDocument

                    Try
                        xmlClientDoc.LoadXml(msClientDataItems)
                    Catch exLoad As Exception
                        ErrorMgr(0, "Could Not Load Client DataItem XML Nodes: " & msClientDataItems & vbCrLf & "  Details: " & exLoad.ToString(), "CreateXMLRequest")
                        CreateXMLRequest = False
                        Exit Function
                    End Try

                    xmlRoot = xmlClientDoc.DocumentElement
                    ' GetElementsByTagName searches the whole client document, so DataItem
                    ' elements at any depth are copied, each one as a direct child of the message
                    ' root.
                    objNodeList = xmlRoot.GetElementsByTagName("DataItem")

                    For i = 0 To objNodeList.Count - 1
                        If objNodeList.Item(i).NodeType = Xml.XmlNodeType.Element Then
                            objNode = objNodeList.Item(i)
                            ' ImportNode with deep True copies the node and its children into
                            ' mxmlDoc, since a node from another document cannot be appended
                            ' directly.
                            mxmlRoot.AppendChild(mxmlDoc.ImportNode(objNode, True))
                        End If
                    Next
                Catch Err As Exception
                    ErrorMgr(0, "Error Loading Client DataItem XML Nodes: " & msClientDataItems & vbCrLf & "  Details: " & Err.ToString(), "CreateXMLRequest")
                    CreateXMLRequest = False
                    Exit Function
                End Try
            End If


            ' This is the only place sXML is produced: TranslateHOCodes serializes mxmlDoc into it
            ' whether or not translation is switched on.
            If Not TranslateHOCodes(mxmlDoc, sXML, RequestResponseDirection.DirRequest) Then
                CreateXMLRequest = False
                Exit Function
            End If


            CreateXMLRequest = True

        Catch Err As Exception
            ' After an exception the result stays False, as set at the top of the function.
            ErrorMgr(0, Err.ToString(), "CreateXMLRequest")
        End Try

    End Function

    ''' <summary>
    ''' A param marked for multiple instances becomes one Param element per value, all with the same
    ''' Name; otherwise a single element holds its one value.
    ''' </summary>
    Private Sub AppendParameterToXmlElement(ByVal reqParam As Param, ByRef xmlElement As System.Xml.XmlElement)
        Dim xmlElement2 As System.Xml.XmlElement
        Dim instanceValue As Object

        If reqParam.ParseToMultipleInstances Then
            For Each instanceValue In reqParam.MultipleInstanceValues
                ' With XML conversion on, values are escaped here and then escaped again by
                ' InnerText on output; for example, A&B is stored as the text A&amp;B and
                ' serializes as A&amp;amp;B.
                xmlElement2 = CreateParameter(reqParam.Name, If(mbUseXmlConversion, ParseTextToXml(CStr(instanceValue)), CStr(instanceValue)))
                xmlElement.AppendChild(xmlElement2)
            Next
        Else
            xmlElement2 = CreateParameter(reqParam.Name, If(mbUseXmlConversion, ParseTextToXml(CStr(reqParam.Value)), CStr(reqParam.Value)))
            xmlElement.AppendChild(xmlElement2)
        End If

    End Sub

    ''' <summary>
    ''' Builds a Param element in mxmlDoc with its Name attribute. Because InnerText is used, markup
    ''' characters in the value are escaped on output rather than parsed.
    ''' </summary>
    Private Function CreateParameter(ByVal name As String, ByVal value As Object) As System.Xml.XmlElement
        Dim xmlElement As System.Xml.XmlElement

        xmlElement = mxmlDoc.CreateElement("Param")
        xmlElement.SetAttribute("Name", name)
        xmlElement.InnerText = CStr(value)
        CreateParameter = xmlElement

    End Function

    ''' <summary>
    ''' Loads the reply and translates its codes to local codes in place. It then copies MsgID,
    ''' MsgTime, MsgType and MsgResponseReq from the root, followed by every DataItem, into the
    ''' response collections. On any failure it returns False, and entries already added stay in the
    ''' collections.
    ''' </summary>
    Private Function ParseXMLResponse(ByVal XMLResponse As String) As Boolean

        On Error GoTo ErrHandler

        Dim i As Integer, j As Integer
        'data item objects.....
        Dim respDataItem As Calrevel.Loyalty.Client.DataItem

        Dim sItemType As String
        Dim bReturnValue As Boolean
        Dim xmlElement As System.Xml.XmlElement
        Dim xmlElement2 As System.Xml.XmlElement
        Dim objNode As System.Xml.XmlNode
        Dim objNodeListData, objNodeListParams As System.Xml.XmlNodeList

        'get the xml doc  and root
        Dim xRoot As System.Xml.XmlElement = Nothing, xDoc As System.Xml.XmlDocument = Nothing
        If Not InitXMLDocFromString(XMLResponse, xDoc, xRoot) Then
            GoTo ExitLine
        End If

        ' The empty string argument only receives serialized output, which is not needed here; the
        ' translated values are read from xDoc below.
        If Not TranslateHOCodes(xDoc, "", RequestResponseDirection.DirResponse) Then
            ErrorMgr(0, "Error: Translating XML Response: " & XMLResponse, "ParseXMLResponse")
            GoTo ExitLine
        End If

        'add mandatory response attributes
        'add msgid to params colletion from root

        objNode = xRoot.SelectSingleNode("MsgID")
        If Not objNode Is Nothing Then
            mResponseParams.Item(0).Params.Add("MsgID", objNode.InnerText)
        End If

        'add msgtime to params colletion from root

        objNode = xRoot.SelectSingleNode("MsgTime")
        If Not objNode Is Nothing Then
            mResponseParams.Item(0).Params.Add("MsgTime", objNode.InnerText)
        End If

        'add msgtype to params colletion from root

        objNode = xRoot.SelectSingleNode("MsgType")
        If Not objNode Is Nothing Then
            mResponseParams.Item(0).Params.Add("MsgType", objNode.InnerText)
        End If

        'add msgresponsereq to params colletion from root

        objNode = xRoot.SelectSingleNode("MsgResponseReq")
        If Not objNode Is Nothing Then
            mResponseParams.Item(0).Params.Add("MsgResponseReq", objNode.InnerText)
        End If

        On Error GoTo ErrHandler

        ' GetElementsByTagName finds DataItem elements at any depth, not only among the root's
        ' children.
        objNodeListData = xRoot.GetElementsByTagName("DataItem")

        For i = 0 To objNodeListData.Count - 1
            If objNodeListData.Item(i).NodeType = Xml.XmlNodeType.Element Then
                xmlElement = objNodeListData.Item(i)
                sItemType = xmlElement.GetAttribute("DataItemType")

                ' MsgParamList params, matched in any case, go into ResponseParams alongside the
                ' header values. Every other type becomes a new ResponseData item with its
                ' DataItemType kept as written; for example, DataItemType="Member" gives an item
                ' of type Member.
                Select Case UCase(sItemType)
                    Case "MSGPARAMLIST"
                        objNodeListParams = xmlElement.GetElementsByTagName("Param")
                        For j = 0 To objNodeListParams.Count - 1
                            If objNodeListParams.Item(j).NodeType = Xml.XmlNodeType.Element Then
                                xmlElement2 = objNodeListParams.Item(j)
                                mResponseParams.Item(0).Params.Add(xmlElement2.GetAttribute("Name"), If(mbUseXmlConversion, ParseXmlToText(xmlElement2.InnerText), xmlElement2.InnerText))
                            End If
                        Next

                    Case Else
                        objNodeListParams = xmlElement.GetElementsByTagName("Param")
                        respDataItem = mResponseData.Add(sItemType)
                        For j = 0 To objNodeListParams.Count - 1
                            If objNodeListParams.Item(j).NodeType = Xml.XmlNodeType.Element Then
                                xmlElement2 = objNodeListParams.Item(j)
                                respDataItem.Params.Add(xmlElement2.GetAttribute("Name"), If(mbUseXmlConversion, ParseXmlToText(xmlElement2.InnerText), xmlElement2.InnerText))
                            End If
                        Next
                End Select
            End If
        Next

        bReturnValue = True

ExitLine:
        If Not xDoc Is Nothing Then xDoc = Nothing
        Return bReturnValue

ErrHandler:
        ErrorMgr(Err.Number, Err.Description, "ParseXMLResponse")
        Resume ExitLine
    End Function

    ''' <summary>
    ''' Parses the text into a new document and returns the document and its root through the ByRef
    ''' arguments; on bad XML it logs the text with the details and returns False.
    ''' </summary>
    Private Function InitXMLDocFromString(ByVal XMLData As String, ByRef XMLDoc As System.Xml.XmlDocument, ByRef XMLRoot As System.Xml.XmlElement) As Boolean

        Try
            XMLDoc = New System.Xml.XmlDocument
            XMLDoc.LoadXml(XMLData)
            XMLRoot = XMLDoc.DocumentElement
            InitXMLDocFromString = True
        Catch ex As Exception
            ErrorMgr(0, "Error XML from XML: " & XMLData & vbCrLf & "  Details: " & ex.ToString(), "InitXMLDocFromString")
            InitXMLDocFromString = False
        End Try

    End Function

    ''' <summary>
    ''' Fills the connector, server, cinema, logging, link and conversion settings from either the
    ''' config table or the ClientSettings string, then sets the translation switch from the parsed
    ''' connector settings. The config-table path needs mDBEngine already opened by InitDBEngine.
    ''' Errors are trapped, and the function returns False.
    ''' </summary>
    Private Function LoadSettings() As Boolean

        Dim i As Integer, j As Integer
        Dim vSplit() As String
        Dim sField As String, sSQL As String, sValue As String

        On Error GoTo ErrHandler

        ' The collections and the settings string are reset on each call. Scalar fields are only
        ' overwritten when a value for them is present, so in the ClientSettings path an absent
        ' field keeps its earlier value.
        mControlSettings = New Collection
        mCNNSettings = New Collection
        msCNNSettings = ""

        LoadSettings = False

        If msClientSettings = "" Then

            With mDBEngine

                ' A '-' in a key column matches any client, app or card type. Only the first row
                ' after the DESC ordering is read; any further rows are ignored.
                sSQL = "SELECT * FROM tblLoyaltyModuleConfig WHERE UPPER(LMC_strClientId) IN ('-', " & _
                    Calrevel.Data.DCEngine.SQLServerStr(msClientId) & ") AND LMC_strApplicationId IN " & _
                    "('-', " & Calrevel.Data.DCEngine.SQLServerStr(msAppID) & ") AND LMC_strCardType IN ('-', " & _
                    Calrevel.Data.DCEngine.SQLServerStr(msCardType) & ") ORDER BY LMC_strClientId DESC,  " & _
                    "LMC_strApplicationId DESC, LMC_strCardType DESC"

                If Not .OpenResultSet(sSQL) Then

                    ' A network failure is also reported to the caller as
                    ' DataAccessResponse=NetworkFailure in ResponseParams.
                    If .NetworkFailure Then
                        mResponseParams.Item(0).Params.Add("DataAccessResponse", "NetworkFailure")
                    End If

                    ErrorMgr(0, "Error reading Loyalty Module Config data", "LoadSettings")
                    'n.b. no way of cleaning up here - leave it until we re-run Control Setup
                    GoTo ExitLine
                End If

                If Not .ResultsMoveNextRow Then
                    'open result set returned 0 rows - serious problem - exit without going means request will fail silently
                    ErrorMgr(0, "Error - No Loyalty Module Config data found for ClientId '" & msClientId & "', AppId '" & msAppID & "', CardType '" & msCardType & "'", "LoadSettings")
                    GoTo ExitLine
                End If

                msCNNProgId = Trim(CStr(.ResultsValueNoNull("LMC_strConnectorProgId")))
                ' A ProgID without a dot gets the class name appended; for example, Abc becomes
                ' Abc.LoyaltyRequest.
                If InStr(msCNNProgId, ".") = 0 Then msCNNProgId = msCNNProgId & ".LoyaltyRequest"
                msRemoteSrvr = Trim(CStr(.ResultsValueNoNull("LMC_strConnectorServer")))
                msHOServer = Trim(CStr(.ResultsValueNoNull("LMC_strHOServerID")))
                msCinemaID = Trim(CStr(.ResultsValueNoNull("LMC_strCinemaID")))
                ' This path converts with CInt; the ClientSettings path below uses Val, which
                ' takes leading digits, so '2x' gives 2.
                mnLoggingLevel = CInt(.ResultsValueNoNull("LMC_intLoggingLevel"))
                mbUseLink = UCase(CStr(.ResultsValueNoNull("LMC_strUseLoyalLink"))) = "Y"
                mbUseXmlConversion = UCase(CStr(.ResultsValueNoNull("LMC_strUseLoyalXmlConversion"))) = "Y"
                mbXmlCompression = UCase(CStr(.ResultsValueNoNull("LMC_strUseXMLCompression"))) = "Y"

                ParseDelimString(Trim(CStr(.ResultsValueNoNull("LMC_strControlSettings1"))), mControlSettings)

                'build connection string
                msCNNSettings =
                    CStr(.ResultsValueNoNull("LMC_strServiceSettings1")) & _
                    CStr(.ResultsValueNoNull("LMC_strServiceSettings2")) & _
                    CStr(.ResultsValueNoNull("LMC_strServiceSettings3"))

                ' Place the compression flag into the settings if compression is switched on.
                If mbXmlCompression And msCNNSettings.IndexOf("XMLCOMPRESSION") < 0 Then
                    ' For example, settings of 'A=1|' become 'A=1|XMLCOMPRESSION=Y|'; an existing
                    ' XMLCOMPRESSION entry is left as it is, whatever its value.
                    msCNNSettings &= "XMLCOMPRESSION=Y|"
                End If

                ParseDelimString(msCNNSettings, mCNNSettings)
            End With

        Else 'parse from existing client system settings string
            ' Entries are field=value pairs separated by semicolons, with field names matched in
            ' any case, e.g. LMC_intLoggingLevel=2;LMC_strUseLoyalLink=Y. The value is everything
            ' after the first '=', and entries without an '=' are skipped.
            vSplit = Split(msClientSettings, ";")
            If IsNothing(vSplit) Then
                Exit Function
            End If

            If Not IsArray(vSplit) Then
                Exit Function
            End If

            For i = 0 To UBound(vSplit)
                j = InStr(vSplit(i), "=")
                If j Then
                    sField = Mid(vSplit(i), 1, j - 1)
                    sValue = Mid(vSplit(i), j + 1)

                    Select Case Trim(LCase(sField))
                        Case "lmc_strconnectorprogid"
                            msCNNProgId = Trim(sValue)
                            If InStr(msCNNProgId, ".") = 0 Then msCNNProgId = msCNNProgId & ".LoyaltyRequest"
                        Case "lmc_strconnectorserver"
                            msRemoteSrvr = sValue
                        Case "lmc_strhoserverid"
                            msHOServer = sValue
                        Case "lmc_strcinemaid"
                            msCinemaID = sValue
                        Case "lmc_intlogginglevel"
                            mnLoggingLevel = CInt(Val(sValue))
                        Case "lmc_struseloyallink"
                            mbUseLink = UCase(sValue) = "Y"
                        Case "lmc_strcontrolsettings1"
                            ParseDelimString(Trim(sValue), mControlSettings)
                        Case "lmc_struseloyalxmlconversion"
                            mbUseXmlConversion = UCase(sValue) = "Y"
                        Case "lmc_strusexmlcompression"
                            mbXmlCompression = UCase(sValue) = "Y"
                        ' The service settings parts are joined in the order they appear in the
                        ' string, not in the order of their numbers.
                        Case "lmc_strservicesettings1", "lmc_strservicesettings2", "lmc_strservicesettings3"
                            'build connection string
                            msCNNSettings = msCNNSettings & sValue
                    End Select
                End If
            Next


            If mbXmlCompression And msCNNSettings.IndexOf("XMLCOMPRESSION") < 0 Then
                msCNNSettings &= "XMLCOMPRESSION=Y|"
            End If

            ParseDelimString(msCNNSettings, mCNNSettings)

        End If

        'switch for translating HO codes - can be turned on for non-implemented LW's to translate ticket type, 
        'concession item and film codes Local to HO
        mbTranslateHOCodes = False
        mstrTranslateDBAppId = ""
        ' Any value whose first letter is Y, in any case, switches translation on. The app id is
        ' upper-cased because TranslateHOCode compares it in upper case, and an empty id switches
        ' translation off again.
        If Mid(UCase(GetColValue("TranslateHOCodes", mCNNSettings, "N")), 1, 1) = "Y" Then
            mbTranslateHOCodes = True
            mstrTranslateDBAppId = UCase(GetColValue("TranslateDBAppId", mCNNSettings, ""))
            If mstrTranslateDBAppId = "" Then mbTranslateHOCodes = False
        End If


        LoadSettings = True

ExitLine:
        Exit Function
ErrHandler:
        ErrorMgr(Err.Number, Err.Description, "LoadSettings")
        Resume ExitLine
    End Function

    ''' <summary>
    ''' Splits 'KEY=VALUE|...' text into ColData, storing each value under its key. For example,
    ''' 'A=1|B=2' is padded to '|A=1|B=2|' and yields 1 under A and 2 under B. Text shorter than two
    ''' characters adds nothing. A pair without '=', an empty pair, or a key already in the
    ''' collection raises an error, which is logged and stops parsing; pairs added before it stay.
    ''' </summary>
    Private Sub ParseDelimString(ByVal InputData As String, ByRef ColData As Collection)

        Dim iPos    As Integer
        Dim iPosIn  As Integer
        Dim sString As String
        Dim sField  As String
        Dim sValue  As String

        On Error GoTo ErrHandler

        'Quick Validation
        If Len(InputData) < 2 Then Exit Sub
        If Left(InputData, 1) <> "|" Then InputData = "|" & InputData
        If Right(InputData, 1) <> "|" Then InputData = InputData & "|"

        'Then Parse It!
        sField = Left(InputData, 1)
        sString = Mid(InputData, 2)

        Do
            iPos = InStr(1, sString, sField)
            If iPos = 0 Then Exit Sub

            sValue = Left(sString, iPos - 1)
            iPosIn = InStr(1, sValue, "=")
            ColData.Add(Mid(sValue, iPosIn + 1), Left(sValue, iPosIn - 1))
            sString = Mid(sString, iPos + 1)
        Loop

ErrHandler:
        ErrorMgr(Err.Number, Err.Description, "ParseDelimString")

    End Sub

    ''' <summary>
    ''' A missing key makes Item raise; Resume Next then leaves vValue as Nothing, so the default is
    ''' returned, as it is for DBNull.
    ''' </summary>
    Private Function GetColValue(ByVal FieldName As String, ByVal ColData As Collection, Optional ByVal ValueIfNone As String = "") As String

        Dim vValue As Object

        On Error Resume Next
        vValue = ColData.Item(FieldName)

        If IsNothing(vValue) Then
            GetColValue = ValueIfNone
        ElseIf IsDBNull(vValue) Then
            GetColValue = ValueIfNone
        Else
            GetColValue = CStr(vValue)
        End If

    End Function

    ''' <summary>
    ''' Inserts the message into the offline table with the server's current time, Processed 'N',
    ''' the app id and the client id, and succeeds only if exactly one row was affected. When
    ''' mDBEngine is Nothing, it first opens one under the translation app id and keeps it in
    ''' mDBEngine.
    ''' </summary>
    Private Function WriteOfflineXML(ByVal strXML As String, ByVal strAppId As String, ByVal strClientId As String) As Boolean

        Dim strSQL As String

        On Error GoTo ErrHandler

        WriteOfflineXML = False

        If mDBEngine Is Nothing Then
            If Not InitDBEngineSpecific(mstrTranslateDBAppId, mDBEngine) Then Exit Function
        End If

        strSQL = "INSERT INTO tblLoyaltyOfflineUpdate (tblOffLineLoyalty_dtmDateTime, tblOffLineLoyalty_Processed, tblOffLineLoyalty_strAppId, tblOfflineLoyalty_strClientId, tblOffLineLoyalty_strXMLMessage) VALUES (getdate(), " & Calrevel.Data.DCEngine.SQLServerStr("N") & "," & Calrevel.Data.DCEngine.SQLServerStr(strAppId) & "," & Calrevel.Data.DCEngine.SQLServerStr(strClientId) & "," & Calrevel.Data.DCEngine.SQLServerStr(strXML) & " )"
        With mDBEngine

            If Not .Exec(strSQL) Then
                ErrorMgr(RET_STATUS.ERR_UNEXPECTED, "Failed to insert into Offline table: " & strSQL, "WriteOfflineXML")
                GoTo ExitLine
            End If

            If .ExecRowsAffected <> 1 Then
                .ResultsClear()
                ErrorMgr(RET_STATUS.ERR_UNEXPECTED, "Failed to insert into Loyalty Offline table: " & strXML, "WriteOfflineXML")
                GoTo ExitLine
            End If
            .ResultsClear()
        End With

        WriteOfflineXML = True

ExitLine:

        Exit Function

ErrHandler:
        ErrorMgr(Err.Number, Err.Description, "WriteOfflineXML")
        Resume ExitLine

    End Function

    ''' <summary>
    ''' '&amp;' is replaced first; if it were replaced later, it would also catch the '&amp;' of
    ''' entities just added, so '&lt;' would end up as '&amp;amp;lt;'.
    ''' </summary>
    Private Function ParseTextToXml(ByVal ParseText As String) As String

        ParseText = Replace(ParseText, "&", "&amp;")
        ParseText = Replace(ParseText, Chr(34), "&quot;")
        ParseText = Replace(ParseText, "<", "&lt;")
        ParseText = Replace(ParseText, ">", "&gt;")
        ParseText = Replace(ParseText, "'", "&apos;")
        ParseTextToXml = ParseText

    End Function

    ''' <summary>
    ''' The entities are decoded first, &amp;amp; and every ampersand left becoming the word and,
    ''' for example Fish &amp; Chips becomes Fish and Chips and a &amp;lt; b becomes a &lt; b.
    ''' </summary>
    Private Function ParseXmlToText(ByVal ParseXml As String) As String

        Dim ParseText As String
        ParseText = ParseXml


        ParseText = Replace(ParseText, "&amp;", "and")
        ParseText = Replace(ParseText, "&quot;", Chr(34))
        ParseText = Replace(ParseText, "&lt;", "<")
        ParseText = Replace(ParseText, "&gt;", ">")
        ParseText = Replace(ParseText, "&apos;", "'")
        ' Any '&' left after the known entities, such as the one starting '&#38;', becomes 'and';
        ' for example, '&#38;' gives 'and#38;'.
        ParseText = Replace(ParseText, "&", "and")
        ParseXmlToText = ParseText

    End Function

End Class
