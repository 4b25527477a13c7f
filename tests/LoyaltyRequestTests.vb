Imports Calrevel.Loyalty.Client
Imports Xunit

''' <summary>
''' The visLOYALVISTA connector answers by copying the request's params and DataItems into its
''' reply. Because of that, most assertions on response values here also show what the client sent.
''' Most tests reset the test database and add a configuration row first.
''' </summary>
Public Class LoyaltyRequestTests
    ''' <summary>
    ''' The ClientId "T1" and AppID "POS" match the specific configuration row and the stored
    ''' offline row that the tests check.
    ''' </summary>
    Private Shared Function NewRequest() As LoyaltyRequest
        Return New LoyaltyRequest With {.AppID = "POS", .ClientId = "T1"}
    End Function

    Private Shared Function Response(ByVal request As LoyaltyRequest, ByVal name As String) As String
        Return CStr(request.ResponseParams.Item(name).Value)
    End Function

    ''' <summary>
    ''' Two rows are configured: a "-" row with cinema 9999 and a row for client T1 and app POS with
    ''' cinema 1001. CinemaID coming back as 1001 shows the specific row is used over the "-" row,
    ''' and LoggingLevel 1 comes from that row too. The DataItem "Item" comes back as the first
    ''' ResponseData entry with its ItemCode.
    ''' </summary>
    <Fact>
    Public Sub RequestCarriesTheSpecificConfigurationRowAndParsesTheAnswer()
        TestDatabase.Reset()
        TestDatabase.AddConfig("-", "-", "-", "visLOYALVISTA", cinemaId:="9999")
        TestDatabase.AddConfig("T1", "POS", "-", "visLOYALVISTA", cinemaId:="1001", loggingLevel:=1)
        Dim request As LoyaltyRequest = NewRequest()
        request("CardNumber") = "6001"
        request.RequestData.Add("Item").Params.Add("ItemCode", "C1")

        Assert.Equal(0, request.Request("-", "MEMBERDETAILS"))
        Assert.Equal("0", Response(request, "ResponseCode"))
        Assert.NotEqual("", Response(request, "MsgID"))
        Assert.Equal("1001", Response(request, "CinemaID"))
        Assert.Equal("HO1", Response(request, "LoyaltyServer"))
        Assert.Equal("1", Response(request, "LoggingLevel"))
        Assert.Equal("6001", Response(request, "CardNumber"))
        Assert.Equal("Item", request.ResponseData.Item(0).ItemType)
        Assert.Equal("C1", request.ResponseData.Item(0).Params.Item("ItemCode").Value)
    End Sub

    ''' <summary>
    ''' The configuration comes from ClientSettings as ";"-separated LMC_ pairs, so CinemaID 2002 is
    ''' taken from LMC_strCinemaID. CALREVEL_INI is pointed at a path that does not exist and is
    ''' restored in Finally, so later tests see the original value.
    ''' </summary>
    <Fact>
    Public Sub ClientSettingsNeedNoDatabase()
        TestDatabase.Reset()
        Dim request As LoyaltyRequest = NewRequest()
        request.ClientSettings = "LMC_strConnectorProgId=visLOYALVISTA;LMC_strCinemaID=2002"
        Dim iniFile As String = Environment.GetEnvironmentVariable("CALREVEL_INI")
        Environment.SetEnvironmentVariable("CALREVEL_INI", "/nonexistent/Calrevel.ini")
        Try
            Assert.Equal(0, request.Request("-", "MEMBERDETAILS"))
        Finally
            Environment.SetEnvironmentVariable("CALREVEL_INI", iniFile)
        End Try
        Assert.Equal("0", Response(request, "ResponseCode"))
        Assert.Equal("2002", Response(request, "CinemaID"))
    End Sub

    ''' <summary>
    ''' The lower-case request type still goes out as MsgType RETURNMBR. The CardNumber set
    ''' beforehand comes back empty.
    ''' </summary>
    <Fact>
    Public Sub ReadCardReturnMemberIsSentAsReturnMemberWithoutCardNumber()
        TestDatabase.Reset()
        TestDatabase.AddConfig("-", "-", "-", "visLOYALVISTA")
        Dim request As LoyaltyRequest = NewRequest()
        request("CardNumber") = "6001"

        Assert.Equal(0, request.Request("-", "readcardreturnmbr"))
        Assert.Equal("RETURNMBR", Response(request, "MsgType"))
        Assert.Equal("", Response(request, "CardNumber"))
    End Sub

    ''' <summary>
    ''' With SkipParse the XMLRequest text goes to the connector as given. The whole answer is
    ''' returned in ResponseMsg, and ResponseData stays empty.
    ''' </summary>
    <Fact>
    Public Sub RawXmlRequestIsSentAsGivenAndAnswersRaw()
        TestDatabase.Reset()
        TestDatabase.AddConfig("-", "-", "-", "visLOYALVISTA")
        Dim request As LoyaltyRequest = NewRequest()
        request.SkipParse = True
        request("XMLRequest") = "<?xml version=""1.0""?><CalrevelLoyaltyMsg><MsgType>RAWTEST</MsgType><DataItem DataItemType=""MsgParamList""><Param Name=""Raw"">1</Param></DataItem></CalrevelLoyaltyMsg>"

        Assert.Equal(0, request.Request("-", "xmldatarequest"))
        Assert.Contains("<MsgType>RAWTEST</MsgType>", Response(request, "ResponseMsg"))
        Assert.Contains("<Param Name=""Raw"">1</Param>", Response(request, "ResponseMsg"))
        Assert.Equal(0, request.ResponseData.Count())

        ' Text that is not XML makes the connector return -4999. The client reports this as -3
        ' with the connection error description.
        request("XMLRequest") = "not xml"
        Assert.Equal(-3, request.Request("-", "xmldatarequest"))
        Assert.Equal("Error Connecting Remote Service to Loyalty Connector.", Response(request, "ResponseDesc"))
    End Sub

    ''' <summary>
    ''' The first call runs online. With OffLine set, TRANSUPD gets no MsgID back, which shows it
    ''' was not answered by the connector. Instead it is stored as one row with processed flag "N",
    ''' the app and client ids, and the XML message carrying the TransNo param.
    ''' </summary>
    <Fact>
    Public Sub OfflineTransactionUpdateIsStoredForLater()
        TestDatabase.Reset()
        TestDatabase.AddConfig("-", "-", "-", "visLOYALVISTA")
        Dim request As LoyaltyRequest = NewRequest()
        Assert.Equal(0, request.Request("-", "RETURNMBR"))
        request.OffLine = True
        request("TransNo") = "88"

        Assert.Equal(0, request.Request("-", "TRANSUPD"))
        Assert.False(request.ResponseParams.TryGetItem("MsgID", Nothing))
        Dim stored As Object() = TestDatabase.Rows("SELECT tblOffLineLoyalty_Processed, tblOffLineLoyalty_strAppId, tblOfflineLoyalty_strClientId, tblOffLineLoyalty_strXMLMessage FROM tblLoyaltyOfflineUpdate").Single()
        Assert.Equal({"N", "POS", "T1"}, stored.Take(3).Select(Function(value) CStr(value)))
        Assert.Contains("<MsgType>TRANSUPD</MsgType>", CStr(stored(3)))
        Assert.Contains("<Param Name=""TransNo"">88</Param>", CStr(stored(3)))
    End Sub

    ''' <summary>
    ''' A connect string to a path that cannot exist makes AddRequestToBuffer return -1 with the DB
    ''' engine error.
    ''' </summary>
    <Fact>
    Public Sub BufferedRequestsGoInOneCallAndTheBufferEmpties()
        Dim unconnected As LoyaltyRequest = NewRequest()
        unconnected.ConnectString = "Data Source=/nonexistent/loyalty.db"
        Assert.Equal(-1, unconnected.AddRequestToBuffer("-", "TRANSUPD"))
        Assert.Equal("Error Initialising Calrevel DB Engine Component", Response(unconnected, "ResponseDesc"))

        TestDatabase.Reset()
        TestDatabase.AddConfig("-", "-", "-", "visLOYALVISTA")
        Dim request As LoyaltyRequest = NewRequest()
        request("First") = "1"
        Assert.Equal(0, request.AddRequestToBuffer("-", "TRANSUPD"))
        request.ResetParams()
        request("Second") = "2"
        Assert.Equal(0, request.AddRequestToBuffer("-", "TRANSUPD"))

        ' First and Second come back in one answer, and the connector merges several documents
        ' only when the settings carry BATCH=Y|. After that run, Third comes back without First,
        ' so executing the buffer empties it.
        Assert.Equal(0, request.ExecuteRequestBuffer())
        Assert.Equal("1", Response(request, "First"))
        Assert.Equal("2", Response(request, "Second"))

        request.ResetParams()
        request("Third") = "3"
        Assert.Equal(0, request.AddRequestToBuffer("-", "TRANSUPD"))
        Assert.Equal(0, request.ExecuteRequestBuffer())
        Assert.Equal("3", Response(request, "Third"))
        Assert.False(request.ResponseParams.TryGetItem("First", Nothing))
    End Sub

    ''' <summary>
    ''' With no configuration row, RETURNMBR still returns 0 but carries ResponseCode -5006.
    ''' MEMBERDETAILS returns -4 and names the client and app in LastErrList.
    ''' </summary>
    <Fact>
    Public Sub MissingConfigurationIsOfflineForMemberRequestsAndAnErrorForOthers()
        TestDatabase.Reset()
        Dim request As LoyaltyRequest = NewRequest()

        Assert.Equal(0, request.Request("-", "RETURNMBR"))
        Assert.Equal("-5006", Response(request, "ResponseCode"))
        Assert.Equal(-4, request.Request("-", "MEMBERDETAILS"))
        Assert.Contains("No Loyalty Module Config data found for ClientId 'T1', AppId 'POS'", request.LastErrList)
    End Sub

    ''' <summary>
    ''' The connector answers RTNBASEDATA with -1, "Request not supported", yet the client returns 0
    ''' with ResponseCode "0". The request type matches in any letter case.
    ''' </summary>
    <Fact>
    Public Sub BaseDataNotSupportedIsSuccessInAnyCaseAndAnEmptyCodeIsUnexpected()
        TestDatabase.Reset()
        TestDatabase.AddConfig("-", "-", "-", "visLOYALVISTA")
        Dim request As LoyaltyRequest = NewRequest()

        Assert.Equal(0, request.Request("-", "RtnBaseData"))
        Assert.Equal("0", Response(request, "ResponseCode"))

        ' An empty ResponseCode (the stand-in echoes the request's) is Nothing after the XML
        ' conversion, and the failure that follows is not reported as success.
        TestDatabase.Reset()
        TestDatabase.AddConfig("-", "-", "-", "visLOYALVISTA", useXmlConversion:="Y")
        request = NewRequest()
        ' The request's empty ResponseCode is copied into the answer's param list after the
        ' connector's own "-1".
        request("ResponseCode") = ""
        Assert.Equal(-2, request.Request("-", "RTNBASEDATA"))
        Assert.Contains("Unexpected exception occurred in Request", request.LastErrList)
    End Sub

    ''' <summary>
    ''' No database is reset or configured here; everything comes from ClientSettings. The
    ''' compression flag is set in LMC_strUseXMLCompression and is already in the service settings,
    ''' and an empty LastErrList shows the call raised no error.
    ''' </summary>
    <Fact>
    Public Sub CompressionFlagAlreadyInTheSettingsIsNotAddedTwice()
        Dim request As LoyaltyRequest = NewRequest()
        request.ClientSettings = "LMC_strConnectorProgId=visLOYALVISTA;LMC_strUseXMLCompression=Y;LMC_strServiceSettings1=XMLCOMPRESSION=Y|"

        Assert.Equal(0, request.Request("-", "MEMBERDETAILS"))
        Assert.Equal("", request.LastErrList)
    End Sub

    ''' <summary>
    ''' With TranslateHOCodes, local codes are looked up in tblItem.Item_strMasterItemCode and
    ''' tblFilm.Film_strHOFilmCode. The log text before "Msg Received" is the outgoing message,
    ''' where C1 became HO-C1 and F1 became HO-F1. C9 has no row, so it goes out unchanged and adds
    ''' an error. The answer's codes come back translated to the local values.
    ''' </summary>
    <Fact>
    Public Sub LocalCodesGoOutAsHeadOfficeCodesAndComeBackLocal()
        TestDatabase.Reset()
        TestDatabase.AddConfig("-", "-", "-", "visLOYALVISTA", loggingLevel:=2, serviceSettings:="TranslateHOCodes=Y|TranslateDBAppId=HODB|")
        TestDatabase.Execute("INSERT INTO tblItem (Item_strItemId, Item_strMasterItemCode) VALUES (@p0, @p1)", "C1", "HO-C1")
        TestDatabase.Execute("INSERT INTO tblFilm (Film_strCode, Film_strHOFilmCode) VALUES (@p0, @p1)", "F1", "HO-F1")
        Dim request As LoyaltyRequest = NewRequest()
        Dim known As DataItem = request.RequestData.Add("Item")
        known.Params.Add("ItemGroup", "ITEM")
        known.Params.Add("ItemCode", "C1")
        known.Params.Add("FilmID", "F1")
        Dim unknown As DataItem = request.RequestData.Add("Item")
        unknown.Params.Add("ItemGroup", "ITEM")
        unknown.Params.Add("ItemCode", "C9")
        Dim result As Integer

        Dim log As String = TestDatabase.CaptureLog(Sub() result = request.Request("-", "MEMBERDETAILS"))
        Assert.Equal(0, result)
        Dim sent As String = log.Substring(0, log.IndexOf("Msg Received"))
        Assert.Contains("<Param Name=""ItemCode"">HO-C1</Param>", sent)
        Assert.Contains("<Param Name=""FilmID"">HO-F1</Param>", sent)
        Assert.Contains("<Param Name=""ItemCode"">C9</Param>", sent)
        Assert.Equal("C1", request.ResponseData.Item(0).Params.Item("ItemCode").Value)
        Assert.Equal("F1", request.ResponseData.Item(0).Params.Item("FilmID").Value)
        Assert.Equal("C9", request.ResponseData.Item(1).Params.Item("ItemCode").Value)
        Assert.Contains("Failed to Locate non-empty translation value for 'ITEM', Code 'C9'", request.LastErrList)
    End Sub

    ''' <summary>
    ''' The log shows "&amp;amp;amp;", meaning the message text held "&amp;amp;": the conversion
    ''' escaped once, and writing the XML escaped again. On the way back, entities are decoded
    ''' before bare ampersands become "and". "&amp;amp;lt;" gives "&lt;", while "Fish &amp;amp;
    ''' Chips" gives "Fish &amp; Chips" and then "Fish and Chips". Replacing ampersands first would
    ''' turn "&amp;lt;" into "andlt;".
    ''' </summary>
    <Fact>
    Public Sub XmlConversionEscapesOnceAndDecodesEntitiesBeforeAmpersands()
        TestDatabase.Reset()
        TestDatabase.AddConfig("-", "-", "-", "visLOYALVISTA", loggingLevel:=2, useXmlConversion:="Y")
        Dim request As LoyaltyRequest = NewRequest()
        request("Dish") = "Fish & Chips"
        request("Compare") = "a < b"
        Dim result As Integer

        Dim log As String = TestDatabase.CaptureLog(Sub() result = request.Request("-", "MEMBERDETAILS"))
        Assert.Equal(0, result)
        Assert.Contains("<Param Name=""Dish"">Fish &amp;amp; Chips</Param>", log)
        Assert.Contains("<Param Name=""Compare"">a &amp;lt; b</Param>", log)
        Assert.Equal("Fish and Chips", Response(request, "Dish"))
        Assert.Equal("a < b", Response(request, "Compare"))
    End Sub

    <Fact>
    Public Sub ParamsReplaceByNameAndSendEachValueOfAList()
        ' Adding "ROW" after "Row" replaces the first param rather than adding a second, and
        ' lookup ignores case. Item(1) on a one-item collection gives Nothing, so items are
        ' numbered from 0.
        Dim items As New DataItems
        Dim seats As DataItem = items.Add("Seats")
        seats.Params.Add("Row", "A")
        seats.Params.Add("ROW", "B")
        Assert.Equal(1, seats.Params.Count())
        Assert.Equal("B", seats.Params.Item("row").Value)
        Assert.Null(items.Item(1))

        TestDatabase.Reset()
        TestDatabase.AddConfig("-", "-", "-", "visLOYALVISTA")
        Dim request As LoyaltyRequest = NewRequest()
        request.SkipParse = True
        ' A list value goes out as one Param element per entry, all with the same name, inside one
        ' DataItem.
        request.RequestData.Add("Seats").Params.Add("Seat", New List(Of Object) From {"A1", "A2"})
        Assert.Equal(0, request.Request("-", "MEMBERDETAILS"))
        Assert.Contains("<DataItem DataItemType=""Seats""><Param Name=""Seat"">A1</Param><Param Name=""Seat"">A2</Param></DataItem>", Response(request, "ResponseMsg"))
    End Sub

    <Fact>
    Public Sub PipedEntitiesAndLoyaltyDates()
        ' Only entities preceded by "|" are decoded, so the trailing unpiped "&lt;" is left as it
        ' is. FormatLoyaltyDate writes year, month, day, hour, minute and second with no
        ' separators, each part after the year padded to two digits: minute 4 becomes "04".
        Assert.Equal("A<B>&""' &lt;", NewRequest().ParseXMLPipedEncodedToText("A|&lt;B|&gt;|&amp;|&quot;|&apos; &lt;"))
        Assert.Equal("20261216150405", LoyaltyRequest.FormatLoyaltyDate(New Date(2026, 12, 16, 15, 4, 5)))
    End Sub
End Class
