Imports System.Xml
Imports Xunit
Imports com.sap.bi.et.wad.WADServices

''' <summary>
''' The parameter jobs of WADsBIXDoc.Simple, each with the four forms of a parameter name: plain,
''' indexed, a bi: path and a short path. Where lists the param that the name addresses.
''' </summary>
Public Class SimpleParameterTests

    ''' <summary>
    ''' Each row pairs a parameter name in one of the four forms with the XPath of the bi:param it
    ''' must reach. "CHART_TYPE[2]" becomes a name and index match, and the short "A/B" becomes the
    ''' same nested path as the full bi: form.
    ''' </summary>
    Public Shared ReadOnly Names As Object()() = {
        New Object() {"CAPTION", "bi:param[@name='CAPTION']"},
        New Object() {"CHART_TYPE[2]", "bi:param[@name='CHART_TYPE' and @index='2']"},
        New Object() {"bi:param[@name='A']/bi:param[@name='B']", "bi:param[@name='A']/bi:param[@name='B']"},
        New Object() {"A/B", "bi:param[@name='A']/bi:param[@name='B']"}}

    <Theory, MemberData(NameOf(Names))>
    Public Sub SetParameterCreatesTheParamAndOverwritesItsValue(ByVal iName As String, ByVal iWhere As String)
        Dim lItem As XmlElement = Root("<bi:item name='I'/>")
        WADsBIXDoc.Simple.setParameter(lItem, iName, "1")
        WADsBIXDoc.Simple.setParameter(lItem, iName, "2")
        ' Setting twice leaves the second value and exactly one matching param, so a repeat set
        ' overwrites the param instead of adding a sibling.
        Assert.Equal("2", Sel(lItem, iWhere).GetAttribute("value"))
        Assert.Equal(1, lItem.SelectNodes(iWhere, com.sap.bi.et.wad.wadconst.BINamespaceManager.xmlnsmgr).Count)
    End Sub

    <Theory, MemberData(NameOf(Names))>
    Public Sub SetParameterWithTextSetsValueAndTextOnOneParam(ByVal iName As String, ByVal iWhere As String)
        Dim lItem As XmlElement = Root("<bi:item name='I'/>")
        ' Value and text land on the same param element, and both are read back through the same
        ' XPath.
        WADsBIXDoc.Simple.setParameter(lItem, iName, "V", "T")
        Assert.Equal("V", Sel(lItem, iWhere).GetAttribute("value"))
        Assert.Equal("T", Sel(lItem, iWhere).GetAttribute("text"))
    End Sub

    <Theory, MemberData(NameOf(Names))>
    Public Sub SetParameterIfDistinctTellsWhetherItChangedSomething(ByVal iName As String, ByVal iWhere As String)
        Dim lItem As XmlElement = Root("<bi:item name='I'/>")
        ' The result is True when a param was created or its value changed, and False when the
        ' same value is set again.
        Assert.True(WADsBIXDoc.Simple.setParameterIfDistinct(lItem, iName, "V"))
        Assert.False(WADsBIXDoc.Simple.setParameterIfDistinct(lItem, iName, "V"))
        Assert.True(WADsBIXDoc.Simple.setParameterIfDistinct(lItem, iName, "W"))
        Assert.Equal("W", Sel(lItem, iWhere).GetAttribute("value"))
    End Sub

    <Theory, MemberData(NameOf(Names))>
    Public Sub GetParameterValueOrDefaultReadsTheValueOrGivesTheDefault(ByVal iName As String, ByVal iWhere As String)
        Dim lItem As XmlElement = Root("<bi:item name='I'/>")
        ' getParameterValueOrDefault yields the default while the param is missing, and the stored
        ' value once it is set.
        Assert.Equal("D", WADsBIXDoc.Simple.getParameterValueOrDefault(lItem, iName, "D"))
        WADsBIXDoc.Simple.setParameter(lItem, iName, "V")
        Assert.Equal("V", WADsBIXDoc.Simple.getParameterValueOrDefault(lItem, iName, "D"))
    End Sub

    <Theory, MemberData(NameOf(Names))>
    Public Sub HasParameterValueCountsNoValueMarkerAsNone(ByVal iName As String, ByVal iWhere As String)
        Dim lItem As XmlElement = Root("<bi:item name='I'/>")
        Assert.False(WADsBIXDoc.Simple.hasParameterValue(lItem, iName))
        ' "%NV%" is stored as a value but counts as no value, just like a missing param.
        WADsBIXDoc.Simple.setParameter(lItem, iName, "%NV%")
        Assert.False(WADsBIXDoc.Simple.hasParameterValue(lItem, iName))
        WADsBIXDoc.Simple.setParameter(lItem, iName, "V")
        Assert.True(WADsBIXDoc.Simple.hasParameterValue(lItem, iName))
    End Sub

    <Theory, MemberData(NameOf(Names))>
    Public Sub GetParameterNodeCreatingMakesTheParamOnceAndFindsItAfter(ByVal iName As String, ByVal iWhere As String)
        Dim lItem As XmlElement = Root("<bi:item name='I'/>")
        ' The creating lookup must return the very element the XPath finds. A second creating call
        ' or a plain getParameterNode must return that same object, not a new param.
        Dim lParam As XmlElement = WADsBIXDoc.Simple.getParameterNodeCreating(lItem, iName)
        Assert.Same(Sel(lItem, iWhere), lParam)
        Assert.Same(lParam, WADsBIXDoc.Simple.getParameterNodeCreating(lItem, iName))
        Assert.Same(lParam, WADsBIXDoc.Simple.getParameterNode(lItem, iName))
    End Sub

    <Theory, MemberData(NameOf(Names))>
    Public Sub RemoveParameterRemovesOnlyTheAddressedParam(ByVal iName As String, ByVal iWhere As String)
        ' A sibling param named OTHER is present from the start and must survive removal of the
        ' addressed param.
        Dim lItem As XmlElement = Root("<bi:item name='I'><bi:param name='OTHER' value='O'/></bi:item>")
        WADsBIXDoc.Simple.setParameter(lItem, iName, "V")
        WADsBIXDoc.Simple.RemoveParameter(lItem, iName)
        Assert.Null(Sel(lItem, iWhere))
        Assert.NotNull(Sel(lItem, "bi:param[@name='OTHER']"))
    End Sub

End Class
