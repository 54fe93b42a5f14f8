Imports System.Xml
Imports Xunit
Imports com.sap.bi.et.common.BExSB
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.wad.WADServices
Imports com.sap.bi.et.wad.wadconst

Public Class MessagesTests

    Private Shared Function Source(ByVal iBody As String) As String
        ' The root carries the standard namespace declarations so the m: and h: prefixes in each
        ' test's body parse.
        Return "<root " & BINamespaceManager.standardnmsdeclaration & ">" & iBody & "</root>"
    End Function

    <Fact>
    Public Sub AddMessagesTurnsMessageAndMsgElementsIntoBiMessages()
        Dim lDoc As BExXMLDoc = Nothing
        Dim lSrc As String = Source(
            "<x><m:message msgtype='W' msgclass='CL' msgno='001' text='t &amp;1'><m:par nr='1' text='p1'/><m:par nr='2' text='p2'/></m:message></x>" &
            "<m:message msgtype='E' msgclass='CL' msgno='002' text='u' nodeAddress='here'/>" &
            "<h:msg level='ERROR' text='e'/><h:msg level='ABEND' text='a'/><h:msg level='WARNING' text='w'/>" &
            "<h:msg level='SUCCESS' text='s'><par text='1'/><par text='2'/><par text='3'/><par text='4'/><par text='5'/></h:msg>")
        ' The document starts as Nothing, and AddMessages creates it through the ByRef argument.
        ' The m:message nested inside x is found too. The total is 2 m:message plus 4 h:msg, which
        ' is 6.
        Assert.Equal(6, WADsMessages.AddMessages(lDoc, lSrc, "default"))
        Dim lMsgs As XmlNodeList = lDoc.SelectNodes("/bi:messages/bi:message", BINamespaceManager.xmlnsmgr)
        Assert.Equal(6, lMsgs.Count)
        Dim lFirst As XmlElement = CType(lMsgs(0), XmlElement)
        ' The stored text keeps the &1 placeholder unexpanded. With no nodeAddress in the source,
        ' the first message takes the passed "default".
        Assert.Equal("W|CL|001|t &1|default", lFirst.GetAttribute("msgtype") & "|" & lFirst.GetAttribute("msgclass") & "|" & lFirst.GetAttribute("msgno") & "|" & lFirst.GetAttribute("text") & "|" & lFirst.GetAttribute("nodeAddress"))
        Assert.Equal("p2", Sel(lFirst, "bi:par[@nr='2']").GetAttribute("text"))
        Assert.Equal("here", CType(lMsgs(1), XmlElement).GetAttribute("nodeAddress"))
        Dim lTypes As String = ""
        For i As Integer = 2 To 5
            lTypes &= CType(lMsgs(i), XmlElement).GetAttribute("msgtype")
        Next
        ' h:msg levels map ERROR to E, ABEND to A, WARNING to W, and SUCCESS to I, not S.
        Assert.Equal("EAWI", lTypes)
        ' The SUCCESS message had five par children and comes out with four.
        Assert.Equal(4, lMsgs(5).ChildNodes.Count)
    End Sub

    <Fact>
    Public Sub AddMessagesOfAnEmptyOrMalformedSourceAddsNoneButMakesTheDocument()
        Dim lDoc As BExXMLDoc = Nothing
        ' An empty source adds nothing and returns 0, but still creates a messages document.
        Assert.Equal(0, WADsMessages.AddMessages(lDoc, ""))
        Assert.Equal("messages", lDoc.DocumentElement.LocalName)
        ' Malformed text adds nothing and leaves the document created by the previous call empty.
        Assert.Equal(0, WADsMessages.AddMessages(lDoc, "<m:message"))
        Assert.False(lDoc.DocumentElement.HasChildNodes)
    End Sub

    <Fact>
    Public Sub XMLMsgIsABiMessageWithItsParameters()
        ' The arguments are type, class and number, followed by parameter texts. ToString gives
        ' message XML in which the parameters become bi:par children numbered from 1, so "b" gets
        ' nr 2.
        Dim lMsg As New WADsMessages.XMLMsg("E", "CL", "001", "a", "b")
        Dim lXml As New XmlDocument
        lXml.LoadXml(lMsg.ToString)
        Dim lEl As XmlElement = lXml.DocumentElement
        Assert.Equal("message", lEl.LocalName)
        Assert.Equal("E", lEl.GetAttribute("msgtype"))
        Assert.Equal("b", Sel(lEl, "bi:par[@nr='2']").GetAttribute("text"))
        Assert.Equal(2, lEl.ChildNodes.Count)
        Dim lDoc As BExXMLDoc = Nothing
        ' AddMessage creates the document through ByRef when it is Nothing and returns the count
        ' added, here 1.
        Assert.Equal(1, WADsMessages.AddMessage(lDoc, lMsg))
        Assert.Equal(1, lDoc.DocumentElement.ChildNodes.Count)
    End Sub

    <Fact>
    Public Sub AsIListGivesTheStateAndTheTextWithItsParameters()
        Dim lDoc As BExXMLDoc = Nothing
        ' The full word ERROR is accepted as the type here and maps to the error state, just as E
        ' does.
        WADsMessages.AddMessage(lDoc, New WADsMessages.XMLMsg("ERROR", "CL", "1", "x", "y"))
        WADsMessages.AddMessages(lDoc, Source("<m:message msgtype='S' text='&amp;1 and &amp;2' nodeAddress='n1'><m:par nr='1' text='one'/><m:par nr='2' text='two'/></m:message>" &
                                              "<m:message msgtype='A'/><m:message msgtype='W'/><m:message msgtype='?'/><m:message text='Hi &amp;1'><m:par text='X'/></m:message>"))
        Dim lList As IList = WADsMessages.AsIList(lDoc)
        Dim lStates() As BExSBMsg.EnumBEXSBState = {BExSBMsg.EnumBEXSBState.BEXSBSTATEError, BExSBMsg.EnumBEXSBState.BEXSBSTATESuccess,
            BExSBMsg.EnumBEXSBState.BEXSBSTATEAbend, BExSBMsg.EnumBEXSBState.BEXSBSTATEWarning, BExSBMsg.EnumBEXSBState.BEXSBSTATEInfo}
        ' Entries keep document order: the XMLMsg, then S, A, W and '?'. An unknown type such as
        ' '?' maps to Info.
        For i As Integer = 0 To 4
            Assert.Equal(lStates(i), CType(lList(i), BExSBMsg).fState)
        Next
        ' The display text fills &1 and &2 with the parameter texts. NodeAdress is read late-bound
        ' through the IList entry.
        Assert.Equal("one and two", CType(lList(1), BExSBMsg).MsgDisplayText)
        Assert.Equal("n1", lList(1).NodeAdress)
        ' The last message's par had no nr attribute and is stored with nr 1, which lets "Hi &1"
        ' display as "Hi X".
        Assert.Equal("X", Sel(lDoc.DocumentElement.LastChild, "bi:par[@nr='1']").GetAttribute("text"))
        Assert.Equal("Hi X", CType(lList(5), BExSBMsg).MsgDisplayText)
    End Sub

    <Fact>
    Public Sub SetCurrentMessagesNotifiesAndCurrentMessagesAsIListListsThem()
        Dim lCalls As Integer = 0
        ' The event is shared, so the handler is removed in Finally to keep it from counting in
        ' other tests.
        Dim lHandler As New WADsMessages.CurrentMessagesChangedEventHandler(Sub() lCalls += 1)
        AddHandler WADsMessages.CurrentMessagesChanged, lHandler
        Try
            ' The overload taking XML text replaces the current messages with the two it contains.
            ' The overload taking a document replaces them with its one message. Nothing clears
            ' them to 0. Each of the three calls raises the event once, giving 3.
            WADsMessages.SetCurrentMessages(Source("<m:message msgtype='E' text='a'/><m:message msgtype='W' text='b'/>"))
            Assert.Equal(2, WADsMessages.CurrentMessagesAsIList.Count)
            Dim lDoc As BExXMLDoc = Nothing
            WADsMessages.AddMessage(lDoc, New WADsMessages.XMLMsg("I", "", ""))
            WADsMessages.SetCurrentMessages(lDoc)
            Assert.Equal(1, WADsMessages.CurrentMessagesAsIList.Count)
            WADsMessages.SetCurrentMessages(CType(Nothing, BExXMLDoc))
            Assert.Equal(0, WADsMessages.CurrentMessagesAsIList.Count)
            Assert.Equal(3, lCalls)
        Finally
            RemoveHandler WADsMessages.CurrentMessagesChanged, lHandler
        End Try
    End Sub

    <Fact>
    Public Sub MessagesOfAKnownClassTakeTheBackendText()
        ' The single tab-separated entry registers a backend text for class CL and number 001
        ' only.
        WithBackendTexts(New String() {"CL" & vbTab & "001" & vbTab & "Backend &1" & vbTab & "long"},
            Sub()
                Dim lDoc As BExXMLDoc = Nothing
                WADsMessages.AddMessage(lDoc, New WADsMessages.XMLMsg("E", "CL", "001", "p"))
                WADsMessages.AddMessage(lDoc, New WADsMessages.XMLMsg("E", "OTHER", "001", "p"))
                ' A message of a known class stores the backend text with its placeholder
                ' unexpanded. The other class, given no text by XMLMsg, stores an empty string.
                Assert.Equal("Backend &1", CType(lDoc.DocumentElement.FirstChild, XmlElement).GetAttribute("text"))
                Assert.Equal("", CType(lDoc.DocumentElement.LastChild, XmlElement).GetAttribute("text"))
                Dim lFromDoc As BExXMLDoc = Nothing
                WADsMessages.AddMessages(lFromDoc, Source("<m:message msgtype='E' msgclass='CL' msgno='001' text='own'><m:par nr='1' text='p'/></m:message>" &
                                                          "<m:message msgtype='E' msgclass='NONE' msgno='001' text='own'/>"))
                ' The stored text of the CL message is overwritten after loading, yet it still
                ' displays "Backend p". So AsIList takes a known class's text from the backend at
                ' display time, while the unknown class NONE shows its own stored text.
                lFromDoc.DocumentElement.FirstChild.Attributes("text").Value = "changed"
                Dim lList As IList = WADsMessages.AsIList(lFromDoc)
                Assert.Equal("Backend p", CType(lList(0), BExSBMsg).MsgDisplayText)
                Assert.Equal("own", CType(lList(1), BExSBMsg).MsgDisplayText)
            End Sub)
    End Sub

End Class
