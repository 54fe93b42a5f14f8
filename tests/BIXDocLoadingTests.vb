Imports System.Xml
Imports Xunit
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.wad.WADServices
Imports com.sap.bi.et.wad.wadconst

Public Class BIXDocLoadingTests

    <Fact>
    Public Sub LoadXMLForcingNamespacesDeclaresAnUndeclaredPrefix()
        Dim lDoc As New BExXMLDoc
        Dim lText As String = "<bi:item name='A'><bi:param name='P'/></bi:item>"
        ' The text is passed by reference and comes back with the bi declaration written into it,
        ' as the Contains check on lText shows.
        WADsBIXDoc.LoadXMLForcingNamespaces(lDoc, lText)
        Assert.Equal(BINamespaceManager.WADNamespaceURI, lDoc.DocumentElement.NamespaceURI)
        Assert.Contains("xmlns:bi=", lText)
        ' The overload returns a new document. The '>' inside the caption survives, so adding the
        ' declaration is not thrown off by that character in an attribute value.
        lDoc = WADsBIXDoc.LoadXMLForcingNamespaces("<bi:item name='X' caption='a>b'><bi:param name='Y'/></bi:item>")
        Assert.Equal(BINamespaceManager.WADNamespaceURI, lDoc.DocumentElement.NamespaceURI)
        Assert.Equal("a>b", lDoc.DocumentElement.GetAttribute("caption"))
    End Sub

    <Fact>
    Public Sub LoadXMLForcingNamespacesPrefersADeclarationFoundInTheText()
        Dim lTable As New Hashtable
        lTable.Add("ri", "urn:default")
        ' The table offers urn:default for ri. Yet ri:y, which in plain XML would be undeclared
        ' because the declaration sits only on its sibling x, ends up in urn:mine. So a
        ' declaration found anywhere in the text beats the table.
        Dim lDoc As BExXMLDoc = WADsBIXDoc.LoadXMLForcingNamespaces("<root><x xmlns:ri='urn:mine'/><ri:y/></root>", lTable)
        Assert.Equal("urn:mine", lDoc.DocumentElement.LastChild.NamespaceURI)
    End Sub

    <Fact>
    Public Sub MakeBIXMLSubTreeXMLDocumentGivesNothingAndTheMessageForNonXml()
        Dim lMsg As String = ""
        ' Unparsable text gives Nothing and a non-empty message through the ByRef argument. The
        ' second call shows the message argument can be left out.
        Assert.Null(WADsBIXDoc.MakeBIXMLSubTreeXMLDocument("<a", lMsg))
        Assert.NotEqual("", lMsg)
        Assert.Equal("item", WADsBIXDoc.MakeBIXMLSubTreeXMLDocument("<bi:item name='A'/>").DocumentElement.LocalName)
    End Sub

    <Fact>
    Public Sub IsBIXMLSubTreeAndIsBIXMLSnippetTellXmlFromText()
        ' A subtree needs one parsable root element, while a snippet may have several top-level
        ' nodes, such as two elements with whitespace between them.
        Assert.True(WADsBIXDoc.isBIXMLSubTree("<bi:item name='A'/>"))
        Assert.False(WADsBIXDoc.isBIXMLSubTree("<a"))
        Assert.True(WADsBIXDoc.isBIXMLSnippet("<a/> <bi:b/>"))
        Assert.False(WADsBIXDoc.isBIXMLSnippet("<a"))
    End Sub

    <Fact>
    Public Sub MakeBIXMLFragmentRootXMLDocumentWrapsSeveralNodes()
        ' The two top-level elements become children of a bi:fragment root. SelectNodes("*")
        ' counts elements only, so the whitespace between them does not affect the count of 2.
        Dim lDoc As XmlDocument = WADsBIXDoc.MakeBIXMLFragmentRootXMLDocument("<a/> <b/>")
        Assert.Equal("bi:fragment", lDoc.DocumentElement.Name)
        Assert.Equal(2, lDoc.DocumentElement.SelectNodes("*").Count)
    End Sub

    <Fact>
    Public Sub FakeInsertNSPPutsAnUnprefixedTreeIntoTheNamespace()
        ' Every unprefixed element, the child y as well as the root x, gets prefix p and namespace
        ' urn:p.
        Dim lEl As XmlElement = WADsBIXDoc.FakeInsertNSP("<x a='1'><y/></x>", "p", "urn:p")
        Assert.Equal("p:x", lEl.Name)
        Assert.Equal("urn:p", lEl.FirstChild.NamespaceURI)
        Assert.Equal("p:y", lEl.FirstChild.Name)
        ' A tree whose elements already carry a prefix, and text that is not XML, both give
        ' Nothing instead of an element.
        Assert.Null(WADsBIXDoc.FakeInsertNSP("<q:x/>", "p", "urn:p"))
        Assert.Null(WADsBIXDoc.FakeInsertNSP("text", "p", "urn:p"))
    End Sub

    <Fact>
    Public Sub SetParameterXMLContentReplacesTheChildrenWithTheXmlAndKeepsThemForText()
        Dim lParam As XmlElement = Root("<bi:param name='P' value='v'><old/></bi:param>")
        WADsBIXDoc.setParameterXMLContent(lParam, "<a><b/></a>")
        ' The old child is replaced. InnerXml writes empty elements as "<b />", with a space,
        ' which is why the expected text differs from the input.
        Assert.Equal("<a><b /></a>", lParam.InnerXml)
        WADsBIXDoc.setParameterXMLContent(lParam, "no xml")
        ' Text that is not XML leaves the children from the previous call untouched instead of
        ' clearing them.
        Assert.Equal("<a><b /></a>", lParam.InnerXml)
    End Sub

    <Fact>
    Public Sub StripBINSPDeclarationRemovesTheBiDeclaration()
        Dim lText As String = "<bi:a xmlns:bi=""" & BINamespaceManager.WADNamespaceURI & """/>"
        ' The expected result has no space before "/>", so the space in front of the declaration
        ' is removed along with it.
        Assert.Equal("<bi:a/>", WADsBIXDoc.StripBINSPDeclaration(lText))
    End Sub

End Class
