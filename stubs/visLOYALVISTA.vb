Imports System.Xml

' Stand-in for the loyalty connector visLOYALVISTA.LoyaltyRequest, which talks to the head-office
' loyalty server. That server can't be had, so this connector answers every request itself: it
' echoes the request parameters and DataItems back with ResponseCode 0 ("OK"), or -1 ("Request not
' supported") for RTNBASEDATA, since it holds no base data.
Namespace visLOYALVISTA
    Public Class LoyaltyRequest
        ''' <summary>
        ''' RequestData is one request document or, with BATCH=Y| in SystemSettings, several back to
        ''' back. A document that does not parse gives -4999 with the parser's message.
        ''' </summary>
        Public Function Request(ByVal SystemSettings As String, ByVal RequestData As String, ByRef RequestResponse As String) As Integer
            Dim documents As New List(Of String)
            If InStr(SystemSettings, "BATCH=Y|", CompareMethod.Text) > 0 Then
                For Each part As String In RequestData.Split(New String() {"<?xml"}, StringSplitOptions.RemoveEmptyEntries)
                    documents.Add("<?xml" & part)
                Next
            Else
                documents.Add(RequestData)
            End If

            Dim requests As New List(Of XmlDocument)
            Try
                For Each document As String In documents
                    Dim requestDoc As New XmlDocument
                    requestDoc.LoadXml(document)
                    requests.Add(requestDoc)
                Next
            Catch ex As XmlException
                RequestResponse = ex.Message
                Return -4999
            End Try

            Dim answer As New XmlDocument
            answer.AppendChild(answer.CreateXmlDeclaration("1.0", Nothing, Nothing))
            Dim root As XmlElement = answer.AppendChild(answer.CreateElement("CalrevelLoyaltyMsg"))
            Dim msgType As String = requests(0).DocumentElement.SelectSingleNode("MsgType").InnerText
            AddElement(root, "MsgID", Guid.NewGuid().ToString("N"))
            AddElement(root, "MsgType", msgType)
            AddElement(root, "MsgTime", Now.ToString("yyyyMMddHHmmss"))
            AddElement(root, "MsgResponseReq", "N")

            Dim paramList As XmlElement = root.AppendChild(answer.CreateElement("DataItem"))
            paramList.SetAttribute("DataItemType", "MsgParamList")
            Dim notSupported As Boolean = String.Equals(msgType, "RTNBASEDATA", StringComparison.OrdinalIgnoreCase)
            AddElement(paramList, "Param", If(notSupported, "-1", "0")).SetAttribute("Name", "ResponseCode")
            AddElement(paramList, "Param", If(notSupported, "Request not supported", "OK")).SetAttribute("Name", "ResponseDesc")
            For Each requestDoc As XmlDocument In requests
                For Each param As XmlNode In requestDoc.SelectNodes("/*/DataItem[@DataItemType='MsgParamList']/Param")
                    paramList.AppendChild(answer.ImportNode(param, True))
                Next
            Next
            For Each requestDoc As XmlDocument In requests
                For Each dataItem As XmlNode In requestDoc.SelectNodes("/*/DataItem[not(@DataItemType='MsgParamList')]")
                    root.AppendChild(answer.ImportNode(dataItem, True))
                Next
            Next

            RequestResponse = answer.OuterXml
            Return 0
        End Function

        Private Shared Function AddElement(ByVal parent As XmlElement, ByVal name As String, ByVal text As String) As XmlElement
            Dim element As XmlElement = parent.AppendChild(parent.OwnerDocument.CreateElement(name))
            element.InnerText = text
            Return element
        End Function
    End Class
End Namespace
