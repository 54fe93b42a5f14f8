Imports System.Xml
Imports System.Xml.XPath
Imports Xunit
Imports com.sap.bi.et.wad.WADServices

''' <summary>
''' Finding the item, data provider or command that a node belongs to, and paths to nodes.
''' </summary>
Public Class BIXDocContextTests

    ''' <summary>
    ''' Fixture covering each case the context tests need. DP1 names its source in a nested QUERY
    ''' param, DP2 in a nested VIEW param, and DP3 has an unrecognised state with no nested param.
    ''' I1 refers to DP1 and to item 'i2', which is lower case while the item is named I2, so the
    ''' dereference test only passes if item lookup ignores case. I1 also holds command C1, which
    ''' targets DP2 and has a cmd_item_parameters block, and an empty command C2.
    ''' </summary>
    Private Const cTemplate As String =
        "<bi:template>" &
        "<bi:data_provider name='DP1'><bi:param name='INITIAL_STATE' value='QUERY'><bi:param name='QUERY' value='Q1'/></bi:param></bi:data_provider>" &
        "<bi:data_provider name='DP2'><bi:param name='INITIAL_STATE' value='QUERY_VIEW'><bi:param name='VIEW' value='V2'/></bi:param></bi:data_provider>" &
        "<bi:data_provider name='DP3'><bi:param name='INITIAL_STATE' value='ODD'/></bi:data_provider>" &
        "<bi:item name='I1'><bi:param name='DATA_PROVIDER_REF' value='DP1'/><bi:param name='ITEM_REF' value='i2'/>" &
        "<bi:command type='C1'><bi:param name='TARGET_DATA_PROVIDER_REF' value='DP2'/>" &
        "<bi:cmd_item_parameters><bi:param name='P' value='x'/></bi:cmd_item_parameters></bi:command>" &
        "<bi:command type='C2'/></bi:item>" &
        "<bi:item name='I2'/>" &
        "</bi:template>"

    <Fact>
    Public Sub GetBIContextElementClimbsToTheContextAndSkipsContainersWhenAsked()
        Dim lDoc As XmlDocument = Doc(cTemplate)
        Dim lParam As XmlElement = Sel(lDoc, "//bi:cmd_item_parameters/bi:param")
        ' Without the flag, the nearest context is the cmd_item_parameters container itself. With
        ' True that container is skipped and the command above it is returned. The template root
        ' lies in no context and gives Nothing.
        Assert.Equal("cmd_item_parameters", WADsBIXDoc.GetBIContextElement(lParam).LocalName)
        Assert.Equal("command", WADsBIXDoc.GetBIContextElement(lParam, True).LocalName)
        Assert.Null(WADsBIXDoc.GetBIContextElement(lDoc.DocumentElement))
    End Sub

    <Fact>
    Public Sub GetPrimaryTargetDataProviderNameReadsTheRefOfItemOrCommand()
        Dim lDoc As XmlDocument = Doc(cTemplate)
        ' Sel takes the first param child, so the first call passes I1's DATA_PROVIDER_REF param
        ' and gives DP1. The second passes C1's TARGET_DATA_PROVIDER_REF param, so a command's own
        ' target wins over its item's DP1 and gives DP2.
        Assert.Equal("DP1", WADsBIXDoc.getPrimaryTargetDataProviderName(Sel(lDoc, "//bi:item[@name='I1']/bi:param")))
        Assert.Equal("DP2", WADsBIXDoc.getPrimaryTargetDataProviderName(Sel(lDoc, "//bi:command[@type='C1']/bi:param")))
    End Sub

    <Fact>
    Public Sub DereferenceFindsTheItemOrDataProviderOfAReference()
        Dim lDoc As XmlDocument = Doc(cTemplate)
        Assert.Same(Sel(lDoc, "//bi:item[@name='I2']"), WADsBIXDoc.dereferenceItemRefToItemNode(Sel(lDoc, "//bi:param[@name='ITEM_REF']")))
        Assert.Same(Sel(lDoc, "//bi:data_provider[@name='DP1']"), WADsBIXDoc.dereferenceDPRefToDPNode(Sel(lDoc, "//bi:param[@name='DATA_PROVIDER_REF']")))
        ' A reference holding the %NV% marker, in a lone tree with no data providers, dereferences
        ' to Nothing rather than failing.
        Assert.Null(WADsBIXDoc.dereferenceDPRefToDPNode(Root("<bi:param name='DATA_PROVIDER_REF' value='%NV%'/>")))
    End Sub

    <Fact>
    Public Sub CountCommandChildrenAndGetNthCommandChildSeeOnlyCommands()
        Dim lItem As XmlElement = Sel(Doc(cTemplate), "//bi:item[@name='I1']")
        ' Param children of I1 are not counted, only its two commands. The index is zero-based: 1
        ' gives C2 and 2 is past the end, giving Nothing.
        Assert.Equal(2, WADsBIXDoc.countCommandChildren(lItem))
        Assert.Equal("C2", WADsBIXDoc.getNthCommandChild(lItem, 1).GetAttribute("type"))
        Assert.Equal("C1", WADsBIXDoc.getFirstCommandChild(lItem).GetAttribute("type"))
        Assert.Null(WADsBIXDoc.getNthCommandChild(lItem, 2))
    End Sub

    <Fact>
    Public Sub GetDPTechNameReadsTheSourceOfTheInitialState()
        Dim lDoc As XmlDocument = Doc(cTemplate)
        ' DP1 (QUERY) gives Q1 and DP2 (QUERY_VIEW) gives V2. DP3's unknown state gives the passed
        ' default "d", as does an item, which has no initial state at all.
        Assert.Equal("Q1", WADsBIXDoc.GetDPTechName(Sel(lDoc, "//bi:data_provider[@name='DP1']"), "d"))
        Assert.Equal("V2", WADsBIXDoc.GetDPTechName(Sel(lDoc, "//bi:data_provider[@name='DP2']"), "d"))
        Assert.Equal("d", WADsBIXDoc.GetDPTechName(Sel(lDoc, "//bi:data_provider[@name='DP3']"), "d"))
        Assert.Equal("d", WADsBIXDoc.GetDPTechName(Sel(lDoc, "//bi:item[@name='I2']"), "d"))
    End Sub

    <Fact>
    Public Sub GetPrimaryDPNameReadsTheDataProviderRefOrTheNoValueMarker()
        Dim lDoc As XmlDocument = Doc(cTemplate)
        Assert.Equal("DP1", WADsBIXDoc.getPrimaryDPName(Sel(lDoc, "//bi:item[@name='I1']")))
        ' I2 has no DATA_PROVIDER_REF param, so the no-value marker comes back instead of an empty
        ' string.
        Assert.Equal("%NV%", WADsBIXDoc.getPrimaryDPName(Sel(lDoc, "//bi:item[@name='I2']")))
    End Sub

    <Fact>
    Public Sub GetCorrespondingNodeFindsTheNodeAtTheSamePlaceInACopy()
        Dim lDoc As XmlDocument = Doc(cTemplate)
        ' Two separate parses of one text share no nodes, so Assert.Same proves the node was found
        ' by its place in the tree. The copy's root comes first, then the root of the node's own
        ' tree, then the node.
        Dim lCopy As XmlDocument = Doc(cTemplate)
        Dim lNode As XmlElement = Sel(lDoc, "//bi:cmd_item_parameters/bi:param")
        Assert.Same(Sel(lCopy, "//bi:cmd_item_parameters/bi:param"), WADsBIXDoc.getCorrespondingNode(lCopy.DocumentElement, lDoc.DocumentElement, lNode))
    End Sub

    <Fact>
    Public Sub GetParamXPathSelectsTheParamAgainFromItsContextsParent()
        ' Both P params share the name, so the path must tell them apart. The test only checks
        ' that the path, evaluated from the item's parent, selects exactly the second one, not how
        ' it is written.
        Dim lItem As XmlElement = Root("<bi:item name='I'><bi:param name='P' value='1'/><bi:param name='P' value='2'/><bi:param name='Q' index='3'/></bi:item>")
        Dim lSecond As XmlElement = CType(lItem.ChildNodes(1), XmlElement)
        Dim lPath As String = WADsBIXDoc.getParamXPath(lSecond)
        Assert.Same(lSecond, Sel(lItem.ParentNode, lPath))
        ' A param with an index attribute is matched by name and index together, and the path
        ' starts at the item, identified by its name. Nothing as input gives the text "unknown".
        Assert.Equal("bi:item[@name='I']/bi:param[@name='Q' and @index='3']", WADsBIXDoc.getParamXPath(CType(lItem.LastChild, XmlElement)))
        Assert.Equal("unknown", WADsBIXDoc.getParamXPath(Nothing))
    End Sub

    <Fact>
    Public Sub GetTagLocationDescribesEachStepFromTheRoot()
        ' Each step reads prefix:name[position among same-named siblings|position among all
        ' element siblings|identifying attribute]. Item B is the second bi:item but the third
        ' element, after x and A, so it gives 2|3. The root has no name and leaves the last field
        ' empty.
        Dim lDoc As XmlDocument = Doc("<bi:t><x/><bi:item name='A'/><bi:item name='B'><bi:param name='P'/></bi:item></bi:t>")
        Dim lParam As XmlElement = Sel(lDoc, "//bi:param")
        Assert.Equal("bi:t[1|1|]/bi:item[2|3|@id='B']/bi:param[1|1|@name='P']", WADsBIXDoc.WADTagLocation.GetTagLocation(lParam))
        ' The result differs by input type only in the param's step: from an XmlElement it shows
        ' @name, from a navigator @id. The item step shows @id either way.
        Assert.Equal("bi:t[1|1|]/bi:item[2|3|@id='B']/bi:param[1|1|@id='P']", WADsBIXDoc.WADTagLocation.GetTagLocation(lParam.CreateNavigator()))
    End Sub

    <Fact>
    Public Sub AlterDpNodePositionsIfNecessaryMovesTheDataProviderParamsBehindTheContent()
        ' The data provider wraps both its param and the body. After the call, body hangs directly
        ' under the root and the data provider, keeping only its param, sits inside body.
        Dim lDoc As XmlDocument = Doc("<bi:t><bi:data_provider name='DP'><bi:param name='P'/><body><x/></body></bi:data_provider></bi:t>")
        Dim lBody As XmlNode = lDoc.SelectSingleNode("//body")
        Assert.True(WADsBIXDoc.Simple.AlterDpNodePositionsIfNecessary(lBody))
        Dim lMoved As XmlElement = Sel(lBody, "bi:data_provider")
        Assert.Equal("DP", lMoved.GetAttribute("name"))
        Assert.Equal(1, lMoved.ChildNodes.Count)
        Assert.Same(lDoc.DocumentElement, lBody.ParentNode)
        Assert.Null(Sel(lDoc.DocumentElement, "bi:param"))
        ' The second call finds the data provider already behind the content and returns False, so
        ' the result tells whether anything moved.
        Assert.False(WADsBIXDoc.Simple.AlterDpNodePositionsIfNecessary(lBody))
    End Sub

End Class
