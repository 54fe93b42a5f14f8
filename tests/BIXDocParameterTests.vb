Imports System.Xml
Imports Xunit
Imports com.sap.bi.et.wad.WADServices

''' <summary>
''' The parameter calls of WADsBIXDoc beyond those of Simple.
''' </summary>
Public Class BIXDocParameterTests

    <Fact>
    Public Sub CreateOverwriteParamSetsValueAndTextOrDropsTheText()
        Dim lItem As XmlElement = Root("<bi:item name='I'/>")
        ' The first call sets value 1 and text T. The second call, with no text, reuses the same
        ' param, sets value 2, removes the text attribute, and returns that param. Only one child
        ' remains.
        WADsBIXDoc.CreateOverwriteParam(lItem, "P", "1", "T")
        Dim lParam As XmlElement = WADsBIXDoc.CreateOverwriteParam(lItem, "P", "2")
        Assert.Same(Sel(lItem, "bi:param[@name='P']"), lParam)
        Assert.Equal("2", lParam.GetAttribute("value"))
        Assert.False(lParam.HasAttribute("text"))
        Assert.Equal(1, lItem.ChildNodes.Count)
    End Sub

    <Fact>
    Public Sub CreateOverwriteParamAttributeCreatesAParamWithValueOrSetsTheAttribute()
        Dim lItem As XmlElement = Root("<bi:item name='I'/>")
        ' Setting only the text attribute on a missing param creates it with an empty value
        ' attribute as well.
        WADsBIXDoc.CreateOverwriteParamAttribute(lItem, "P", "text", "T")
        Assert.Equal("", Sel(lItem, "bi:param[@name='P']").GetAttribute("value"))
        ' The IfDistinct form returns False when the attribute already holds the value. It returns
        ' True both when it changes a value (T to U) and when it has to create the param (Q).
        Assert.False(WADsBIXDoc.CreateOverwriteParamAttributeIfDistinct(lItem, "P", "text", "T"))
        Assert.True(WADsBIXDoc.CreateOverwriteParamAttributeIfDistinct(lItem, "P", "text", "U"))
        Assert.True(WADsBIXDoc.CreateOverwriteParamAttributeIfDistinct(lItem, "Q", "value", "V"))
        Assert.Equal("U", Sel(lItem, "bi:param[@name='P']").GetAttribute("text"))
        Assert.Equal("V", Sel(lItem, "bi:param[@name='Q']").GetAttribute("value"))
    End Sub

    <Fact>
    Public Sub CreateOverwriteAttributeSetsTheAttributeOfAnExistingNodeOnly()
        Dim lItem As XmlElement = Root("<bi:item name='I'><bi:param name='P'/></bi:item>")
        ' The path is evaluated under the item. Only a node that already exists gets the
        ' attribute: the path for the missing Q creates nothing, so the item keeps one child.
        WADsBIXDoc.CreateOverwriteAttribute(lItem, "bi:param[@name='P']", "index", "1")
        WADsBIXDoc.CreateOverwriteAttribute(lItem, "bi:param[@name='Q']", "index", "1")
        Assert.Equal("1", Sel(lItem, "bi:param[@name='P']").GetAttribute("index"))
        Assert.Equal(1, lItem.ChildNodes.Count)
    End Sub

    <Fact>
    Public Sub CreateEmptyParamIfMissingKeepsAnExistingParam()
        Dim lItem As XmlElement = Root("<bi:item name='I'><bi:param name='P' value='v'/></bi:item>")
        ' An existing param comes back as it is, with its value. A missing one is added under the
        ' item, without a value attribute, and returned.
        Assert.Equal("v", WADsBIXDoc.CreateEmptyParamIfMissing(lItem, "P").GetAttribute("value"))
        Dim lNew As XmlElement = WADsBIXDoc.CreateEmptyParamIfMissing(lItem, "Q")
        Assert.False(lNew.HasAttribute("value"))
        Assert.Same(Sel(lItem, "bi:param[@name='Q']"), lNew)
    End Sub

    <Fact>
    Public Sub GetParamValueReadsAChildParamTheParamItselfOrTheDefault()
        Dim lItem As XmlElement = Root("<bi:item name='I'><bi:param name='P' value='v'/><bi:param name='E'/></bi:item>")
        Assert.Equal("v", WADsBIXDoc.GetParamValue(lItem, "P", "d"))
        ' Passing the param named P itself, not its parent, also reads its value.
        Assert.Equal("v", WADsBIXDoc.GetParamValue(Sel(lItem, "bi:param[@name='P']"), "P", "d"))
        ' A param that exists but has no value attribute gives an empty string, not the default.
        ' Only a missing param (X) gives "d".
        Assert.Equal("", WADsBIXDoc.GetParamValue(lItem, "E", "d"))
        Assert.Equal("d", WADsBIXDoc.GetParamValue(lItem, "X", "d"))
    End Sub

    <Fact>
    Public Sub SetXPATHCreatingBuildsThePathAndGetXPATHValueorDBNullReadsIt()
        Dim lItem As XmlElement = Root("<bi:item name='I'/>")
        ' A path that selects nothing gives DBNull.Value, not Nothing or an empty string.
        Assert.Same(DBNull.Value, WADsBIXDoc.GetXPATHValueorDBNull(lItem, "bi:param[@name='P']/@value"))
        ' A bare name sets the value of a param of that name. "A/B/@value" builds params A and
        ' then B nested inside it. A full predicate creates its param with both the name and the
        ' index attributes, then sets the text attribute.
        WADsBIXDoc.SetXPATHCreating(lItem, "P", "1")
        WADsBIXDoc.SetXPATHCreating(lItem, "A/B/@value", "2")
        WADsBIXDoc.SetXPATHCreating(lItem, "bi:param[@name='C' and @index='3']/@text", "3")
        Assert.Equal("1", WADsBIXDoc.GetXPATHValueorDBNull(lItem, "bi:param[@name='P']/@value"))
        Assert.Equal("2", WADsBIXDoc.GetXPATHValueorDBNull(lItem, "bi:param[@name='A']/bi:param[@name='B']/@value"))
        Assert.Equal("3", WADsBIXDoc.GetXPATHValueorDBNull(lItem, "bi:param[@name='C' and @index='3']/@text"))
    End Sub

    <Fact>
    Public Sub GetMatchingParamNodeMatchesByNameTypeAndIndex()
        Dim lItem As XmlElement = Root("<bi:item name='I'><bi:param name='P' type='T' index='1'/><bi:param name='P' type='T' index='2'/></bi:item>")
        Dim lWanted As XmlElement = Root("<bi:param name='P' type='T' index='2'/>")
        ' Name, type and index together pick the second param.
        Assert.Same(lItem.ChildNodes(1), WADsBIXDoc.GetMatchingParamNode(lItem, lWanted))
        ' A different type gives Nothing even though the name matches.
        Assert.Null(WADsBIXDoc.GetMatchingParamNode(lItem, Root("<bi:param name='P' type='U'/>")))
        ' A wanted node without type or index matches the first P, so attributes missing from the
        ' wanted node are not compared.
        Assert.Same(lItem.ChildNodes(0), WADsBIXDoc.GetMatchingParamNode(lItem, Root("<bi:param name='P'/>")))
    End Sub

    <Fact>
    Public Sub GetOrCreateMatchingParamNodeAppendsACopyOrTakesOverTheValue()
        Dim lItem As XmlElement = Root("<bi:item name='I'><bi:param name='P' value='old'/><bi:param name='Q' value=''/></bi:item>")
        ' The existing P takes over the wanted node's value "new". There is no R, so a copy of the
        ' wanted node, child S included, is appended as the last child and returned.
        Dim lFound As XmlElement = WADsBIXDoc.GetOrCreateMatchingParamNode(lItem, Elem(lItem, "<bi:param name='P' value='new'/>"))
        Assert.Equal("new", lFound.GetAttribute("value"))
        Dim lNew As XmlElement = WADsBIXDoc.GetOrCreateMatchingParamNode(lItem, Elem(lItem, "<bi:param name='R' value='r'><bi:param name='S'/></bi:param>"))
        Assert.Same(lItem.LastChild, lNew)
        Assert.Equal(1, lNew.ChildNodes.Count)
    End Sub

    <Fact>
    Public Sub CopyBIParamReplacingReplacesTheParamsAndKeepsOtherChildren()
        Dim lTo As XmlElement = Root("<bi:item name='I'><bi:param name='OLD'/><other/></bi:item>")
        Dim lFrom As XmlElement = Root("<bi:item name='J'><bi:param name='NEW'/></bi:item>")
        ' The target's params are replaced while its non-param child stays. The source lies in
        ' another document and still holds its param afterwards.
        WADsBIXDoc.CopyBIParamReplacing(lTo, lFrom)
        Assert.Null(Sel(lTo, "bi:param[@name='OLD']"))
        Assert.NotNull(Sel(lTo, "bi:param[@name='NEW']"))
        Assert.NotNull(lTo.SelectSingleNode("other"))
        Assert.NotNull(Sel(lFrom, "bi:param[@name='NEW']"))
        Dim lDoc As XmlDocument = Doc("<bi:t><bi:item name='T'/><bi:item name='F'><bi:param name='N1'/><bi:param name='N2'/><bi:param name='N3'/></bi:item></bi:t>")
        ' When both items sit in one document, the source's params end up in the target in their
        ' order N1, N2, N3, and the source is left with no children.
        WADsBIXDoc.CopyBIParamReplacing(lDoc.DocumentElement.FirstChild, lDoc.DocumentElement.LastChild)
        Assert.Equal("N1N2N3", String.Concat(From n As XmlElement In lDoc.DocumentElement.FirstChild.ChildNodes Select n.GetAttribute("name")))
        Assert.False(lDoc.DocumentElement.LastChild.HasChildNodes)
    End Sub

    <Fact>
    Public Sub RemoveMatchingBIParamChildNodesAndRemoveXPathNodesRemoveEveryMatch()
        Dim lItem As XmlElement = Root("<bi:item name='I'><bi:param name='P' index='1'/><bi:param name='P' index='2'/><bi:param name='Q'/><bi:param name='R'/></bi:item>")
        ' The template's P has no index, so both P params go whatever their index, and four
        ' children become two.
        WADsBIXDoc.removeMatchingBIParamChildNodes(lItem, Root("<bi:item><bi:param name='P'/></bi:item>"))
        Assert.Equal(2, lItem.ChildNodes.Count)
        WADsBIXDoc.RemoveXPathNodes(lItem, "bi:param[@name='Q']")
        Assert.Equal("R", CType(lItem.FirstChild, XmlElement).GetAttribute("name"))
        Assert.Equal(1, lItem.ChildNodes.Count)
    End Sub

    <Fact>
    Public Sub GetUniqueAttribValueStringArrayListsEachValueOnceInOrder()
        Dim lDoc As XmlDocument = Doc("<bi:t><bi:item name='B'/><bi:item name='A'/><bi:item name='B'/><bi:item/></bi:t>")
        ' Values come once each in the order first seen. The item with no name adds an empty
        ' string, not a gap.
        Assert.Equal(New String() {"B", "A", ""}, WADsBIXDoc.GetUniqueAttribValueStringArray(lDoc, "//bi:item", "name"))
    End Sub

    <Fact>
    Public Sub FindByIDGivesTheFirstElementOfThatNameOrNothing()
        Dim lDoc As XmlDocument = Doc("<bi:t><bi:item name='A'/><bi:item name='B'/></bi:t>")
        ' Elements are matched by their name attribute. The first match is returned, or Nothing
        ' when no element has that name.
        Assert.Same(lDoc.DocumentElement.LastChild, WADsBIXDoc.FindByID(lDoc.DocumentElement.ChildNodes, "B"))
        Assert.Null(WADsBIXDoc.FindByID(lDoc.DocumentElement.ChildNodes, "C"))
    End Sub

    ''' <summary>
    ''' Deep-imports the parsed node into the owner's document, so the result can be appended to
    ''' that node's tree. It is not appended here.
    ''' </summary>
    Private Shared Function Elem(ByVal iOwner As XmlNode, ByVal iXml As String) As XmlElement
        Return CType(iOwner.OwnerDocument.ImportNode(Root(iXml), True), XmlElement)
    End Function

End Class
