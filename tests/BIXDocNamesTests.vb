Imports System.Xml
Imports Xunit
Imports com.sap.bi.et.wad.WADServices
Imports com.sap.bi.et.wad.wadconst

''' <summary>
''' Metadata, names of new items and data providers, and indexed collections.
''' </summary>
Public Class BIXDocNamesTests

    <Fact>
    Public Sub CanonizeThenDeCanonizeGivesTheTagsBack()
        ' The tag name CHART_ITEM becomes a bi:item with a type attribute, and the child tag
        ' CAPTION becomes a bi:param named CAPTION that keeps its value.
        Dim lDoc As XmlDocument = Doc("<bi:CHART_ITEM name='C'><bi:CAPTION value='x'/><bi:other/></bi:CHART_ITEM>")
        Dim lCanon As XmlDocument = WADsBIXDoc.Canonize(lDoc)
        Assert.Equal("CHART_ITEM", Sel(lCanon, "/bi:item").GetAttribute("type"))
        Assert.Equal("x", Sel(lCanon, "/bi:item/bi:param[@name='CAPTION']").GetAttribute("value"))
        ' DeCanonize returns a wider type, so the result is cast. It restores the tag names, drops
        ' the type attribute it had added, and keeps bi:other, which is not a param.
        Dim lBack As XmlDocument = CType(WADsBIXDoc.DeCanonize(lCanon), XmlDocument)
        Assert.Equal("C", Sel(lBack, "/bi:CHART_ITEM").GetAttribute("name"))
        Assert.False(Sel(lBack, "/bi:CHART_ITEM").HasAttribute("type"))
        Assert.Equal("x", Sel(lBack, "/bi:CHART_ITEM/bi:CAPTION").GetAttribute("value"))
        Assert.NotNull(Sel(lBack, "/bi:CHART_ITEM/bi:other"))
    End Sub

    <Fact>
    Public Sub RemoveSpuriosBIParamChildNodesDropsParamsThatTheTypeDoesNotList()
        ' The CHART_ITEM type knows CAPTION and CHART_TYPE but not BOGUS, so only BOGUS goes and
        ' two of the three children remain.
        Dim lItem As XmlElement = Root("<bi:item type='CHART_ITEM'><bi:param name='CAPTION'/><bi:param name='BOGUS'/><bi:param name='CHART_TYPE'/></bi:item>")
        WADsBIXDoc.RemoveSpuriosBIParamChildNodes(lItem)
        Assert.Null(Sel(lItem, "bi:param[@name='BOGUS']"))
        Assert.Equal(2, lItem.ChildNodes.Count)
    End Sub

    <Fact>
    Public Sub GenerateInitialNameProposesShortNamesAndCountsUp()
        Dim lDoc As XmlDocument = Doc("<bi:t/>")
        ' With short proposals on, CHART_ITEM proposes CHA and counting starts at 1. Once an item
        ' named CHA_1 exists, the next proposal is CHA_2.
        Assert.Equal("CHA_1", WADsBIXDoc.GenerateInitialName(lDoc, WADsBIXDoc.EnumNameType.ItemName, "CHART_ITEM"))
        lDoc.DocumentElement.InnerXml = "<bi:item xmlns:bi='" & BINamespaceManager.WADNamespaceURI & "' name='CHA_1'/>"
        Assert.Equal("CHA_2", WADsBIXDoc.GenerateInitialName(lDoc, WADsBIXDoc.EnumNameType.ItemName, "CHART_ITEM"))
        ' A type the test never set up still gets a short form, QNW. A data-provider name uses the
        ' DP stem. No type, or an empty one, falls back to ITEM.
        Assert.Equal("QNW_1", WADsBIXDoc.GenerateInitialName(lDoc, WADsBIXDoc.EnumNameType.ItemName, "QUITE_NEW_WIDGET"))
        Assert.Equal("DP_1", WADsBIXDoc.GenerateInitialName(lDoc, WADsBIXDoc.EnumNameType.DPName, "SELECTOR_DATA_PROVIDER"))
        Assert.Equal("ITEM_1", WADsBIXDoc.GenerateInitialName(lDoc, WADsBIXDoc.EnumNameType.ItemName))
        Assert.Equal("ITEM_1", WADsBIXDoc.GenerateInitialName(lDoc, WADsBIXDoc.EnumNameType.ItemName, ""))
    End Sub

    <Fact>
    Public Sub GenerateInitialNameWithoutProposalsTakesTheTypeCutTo27Characters()
        ' This is a shared application setting. The Finally block puts it back to True so later
        ' tests see short proposals again.
        PubSettings.AppSettings.ShortNameProposals = False
        Try
            Dim lDoc As XmlDocument = Doc("<bi:t/>")
            Assert.Equal("CHART_ITEM_1", WADsBIXDoc.GenerateInitialName(lDoc, WADsBIXDoc.EnumNameType.ItemName, "CHART_ITEM"))
            ' Without short proposals the whole type is the stem, but cut to 27 characters. The
            ' 30-character type keeps "ABCDEFGHIJKLMNOPQRSTUVWXYZ0" (26 letters plus 0), and "_1"
            ' is added after the cut.
            Assert.Equal("ABCDEFGHIJKLMNOPQRSTUVWXYZ0_1", WADsBIXDoc.GenerateInitialName(lDoc, WADsBIXDoc.EnumNameType.ItemName, "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123"))
            Assert.Equal("ITEM_1", WADsBIXDoc.GenerateInitialName(lDoc, WADsBIXDoc.EnumNameType.ItemName))
        Finally
            PubSettings.AppSettings.ShortNameProposals = True
        End Try
    End Sub

    <Fact>
    Public Sub IsUniqueNameSeesItemsAndDataProvidersAsOneNameSpace()
        Dim lDoc As XmlDocument = Doc("<bi:t><bi:item name='X'/><bi:data_provider name='Y'/></bi:t>")
        ' Item and data provider names share one space: a data provider may not take item X's
        ' name, and an item may not take data provider Y's.
        Assert.False(WADsBIXDoc.IsUniqueName(lDoc, WADsBIXDoc.EnumNameType.DPName, "X"))
        Assert.False(WADsBIXDoc.IsUniqueName(lDoc, WADsBIXDoc.EnumNameType.ItemName, "Y"))
        Assert.False(WADsBIXDoc.IsUniqueName(lDoc, WADsBIXDoc.EnumNameType.ItemName, "X"))
        ' Passing item X itself as the last argument, with Nothing as the document, gives True. So
        ' the node being named does not count against its own name.
        Assert.True(WADsBIXDoc.IsUniqueName(Nothing, WADsBIXDoc.EnumNameType.ItemName, "X", Sel(lDoc, "//bi:item")))
        Assert.True(WADsBIXDoc.IsUniqueName(lDoc, WADsBIXDoc.EnumNameType.ItemName, "Z"))
    End Sub

    <Fact>
    Public Sub IsLegalNameRefusesEmptyNamesAndOuterUnderscores()
        ' Empty names and names with a leading or trailing underscore are refused, while an
        ' underscore inside the name is allowed.
        Assert.False(WADsBIXDoc.IsLegalName(WADsBIXDoc.EnumNameType.ItemName, ""))
        Assert.False(WADsBIXDoc.IsLegalName(WADsBIXDoc.EnumNameType.ItemName, "_A"))
        Assert.False(WADsBIXDoc.IsLegalName(WADsBIXDoc.EnumNameType.ItemName, "A_"))
        Assert.True(WADsBIXDoc.IsLegalName(WADsBIXDoc.EnumNameType.ItemName, "A_B"))
    End Sub

    <Fact>
    Public Sub AlignCollectionMembersByIndexRenumbersDuplicatesAndSorts()
        ' b and c both hold index 1. The result keeps b at 1, moves c (later in document order) to
        ' 2, and sorts a, with 3, last. Because a already had 3, the test cannot tell bumping a
        ' duplicate apart from renumbering everything from 1.
        Dim lList As XmlElement = Root("<bi:param name='L'><bi:param name='a' index='3'/><bi:param name='b' index='1'/><bi:param name='c' index='1'/></bi:param>")
        WADsBIXDoc.AlignCollectionMembersByIndex(lList)
        Dim lOrder As String = ""
        For Each lChild As XmlElement In lList.ChildNodes
            lOrder &= lChild.GetAttribute("name") & lChild.GetAttribute("index")
        Next
        Assert.Equal("b1c2a3", lOrder)
    End Sub

    <Fact>
    Public Sub GetNextFreeIndexGivesTheLowestUnusedIndex()
        ' Indices 1 and 3 leave the gap 2, which comes back ahead of 4. A list with no members
        ' gives 1.
        Assert.Equal(2, WADsBIXDoc.GetNextFreeIndex(Root("<bi:param name='L'><bi:param index='1'/><bi:param index='3'/></bi:param>")))
        Assert.Equal(1, WADsBIXDoc.GetNextFreeIndex(Root("<bi:param name='L'/>")))
    End Sub

End Class
