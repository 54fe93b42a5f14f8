#Region "Imports"
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl
Imports System.Xml
Imports com.sap.bi.et.wad.wadconst
Imports System.Text.RegularExpressions
Imports System.Xml.XPath
#End Region

''' <summary>
''' Layer for dealing with WAD's XML stuff
''' </summary>
''' <remarks></remarks>

Public Class WADsBIXDoc

#Region "Simple Version for Meta"
    ' only returns EX_PARAM(ameters)
    Public Class Simple
        ''' <summary>
        ''' An indexed name such as "CHART_TYPE[2]" becomes the path of that param, as
        ''' getExistingParameterNode reads it; other names stay as they are.
        ''' </summary>
        Private Shared Function IndexedNameToXPath(ByVal iParamName As String) As String
            Dim lName As String = Nothing
            Dim lIndex As Integer
            If iParamName.IndexOfAny(New Char() {":"c, "/"c}) = -1 AndAlso isIndexedParameter(iParamName, lName, lIndex) Then
                Return "bi:param[@name='" & lName & "' and @index='" & lIndex & "']"
            End If
            Return iParamName
        End Function

        Public Shared Sub setParameter(ByVal iNode As XmlElement, ByVal iParamName As String, ByVal iValue As String)
            iParamName = IndexedNameToXPath(iParamName)
            If iParamName.IndexOfAny(New Char() {":"c, "/"c}) = -1 Then
                WADsBIXDoc.CreateOverwriteParamAttribute(iNode, iParamName, "value", iValue)
            ElseIf iParamName.IndexOf("bi:") <> -1 Then
                ' The path must lead to the param element itself, since "/@value" is appended
                ' to it.
                BExXMLServices.BExXMLShared.SetXPATHCreating(iNode, BINamespaceManager.xmlnsmgr, iParamName & "/@value", iValue)
            Else
                BExXMLServices.BExXMLShared.SetXPATHCreating(iNode, BINamespaceManager.xmlnsmgr, CanonizeXPATH(iParamName) & "/@value", iValue)
            End If
        End Sub

        ''' <summary>
        ''' Returns whether the document changed; an attribute that already holds iValue is left
        ''' alone and reports False.
        ''' </summary>
        Public Shared Function setParameterIfDistinct(ByVal iNode As XmlElement, ByVal iParamName As String, ByVal iValue As String) As Boolean
            iParamName = IndexedNameToXPath(iParamName)
            If iParamName.IndexOfAny(New Char() {":"c, "/"c}) = -1 Then
                Return WADsBIXDoc.CreateOverwriteParamAttributeIfDistinct(iNode, iParamName, "value", iValue)
            ElseIf iParamName.IndexOf("bi:") <> -1 Then
                Return BExXMLServices.BExXMLShared.SetXPATHCreatingIfDistinct(iNode, BINamespaceManager.xmlnsmgr, iParamName & "/@value", iValue)
            Else
                Return BExXMLServices.BExXMLShared.SetXPATHCreatingIfDistinct(iNode, BINamespaceManager.xmlnsmgr, CanonizeXPATH(iParamName) & "/@value", iValue)
            End If
        End Function

        Public Shared Sub setParameter(ByVal iNode As XmlElement, ByVal iParamName As String, ByVal iValue As String, ByVal iText As String)
            iParamName = IndexedNameToXPath(iParamName)
            If iParamName.IndexOfAny(New Char() {":"c, "/"c}) = -1 Then
                ' The second call finds the node the first one created, so value and text end
                ' up on the same param.
                WADsBIXDoc.CreateOverwriteParamAttribute(iNode, iParamName, "value", iValue)
                WADsBIXDoc.CreateOverwriteParamAttribute(iNode, iParamName, "text", iText)

            ElseIf iParamName.IndexOf("bi:") <> -1 Then
                BExXMLServices.BExXMLShared.SetXPATHCreating(iNode, BINamespaceManager.xmlnsmgr, iParamName & "/@value", iValue)
                BExXMLServices.BExXMLShared.SetXPATHCreating(iNode, BINamespaceManager.xmlnsmgr, iParamName & "/@text", iText)
            Else
                BExXMLServices.BExXMLShared.SetXPATHCreating(iNode, BINamespaceManager.xmlnsmgr, CanonizeXPATH(iParamName) & "/@value", iValue)
                BExXMLServices.BExXMLShared.SetXPATHCreating(iNode, BINamespaceManager.xmlnsmgr, CanonizeXPATH(iParamName) & "/@text", iText)
            End If
        End Sub

        ''' <summary>
        ''' A plain name removes every param of that name, whatever its index or type.
        ''' </summary>
        Public Shared Sub RemoveParameter(ByVal iNode As XmlElement, ByVal iParamName As String)
            iParamName = IndexedNameToXPath(iParamName)
            If iParamName.IndexOfAny(New Char() {":"c, "/"c}) = -1 Then
                WADsBIXDoc.RemoveXPathNodes(iNode, "bi:param[@name='" & iParamName & "']")
            ElseIf iParamName.IndexOf("bi:") <> -1 Then
                WADsBIXDoc.RemoveXPathNodes(iNode, iParamName)
            Else
                WADsBIXDoc.RemoveXPathNodes(iNode, WADsBIXDoc.CanonizeXPATH(iParamName))
            End If
        End Sub

        ''' <summary>
        ''' gets the parameter node #iParamName# and returns its value or the default value
        ''' </summary>
        ''' <param name="iXMLNode"></param>
        ''' <param name="iParamName">
        ''' if iParamName contains ':' or '/' the node is considered an XPATH
        ''' </param>
        ''' <param name="iDefaultValue">the default value to be returned if the parameter node is not found</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function getParameterValueOrDefault(ByVal iXMLNode As XmlElement, ByVal iParamName As String, ByVal iDefaultValue As String) As String
            iParamName = IndexedNameToXPath(iParamName)
            ' Plain names read the value attribute directly; a param that exists without a
            ' value attribute yields "" rather than iDefaultValue.
            If iParamName.IndexOfAny(New Char() {":"c, "/"c}) = -1 Then
                Return WADsBIXDoc.GetParamValue(iXMLNode, iParamName, iDefaultValue)
            Else
                If iParamName.IndexOf("bi:") <> -1 Then
                    Dim pr As Object = BExXMLServices.BExXMLShared.GetXPATHValueOrDBNULL(iXMLNode, BINamespaceManager.xmlnsmgr, iParamName & "/@value")
                    ' DBNull marks a missing node; an existing but empty value comes back as
                    ' "".
                    If pr Is System.DBNull.Value Then
                        Return iDefaultValue
                    Else
                        Return pr
                    End If
                Else
                    iParamName = WADsBIXDoc.CanonizeXPATH(iParamName)
                    Dim pr As Object = BExXMLServices.BExXMLShared.GetXPATHValueOrDBNULL(iXMLNode, BINamespaceManager.xmlnsmgr, iParamName & "/@value")
                    If pr Is System.DBNull.Value Then
                        Return iDefaultValue
                    Else
                        Return pr
                    End If
                End If
            End If
        End Function
        ''' <summary>
        '''alter of dp node id necessary
        ''' </summary>
        ''' <param name="iBodyNode">parent  node</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function AlterDpNodePositionsIfNecessary(ByRef iBodyNode As XmlNode) As Boolean
            Dim bAltered As Boolean = False
            Dim pParentNode As XmlNode = iBodyNode
            Do Until pParentNode.ParentNode Is Nothing And pParentNode.ParentNode Is iBodyNode.OwnerDocument.FirstChild
                If WADsBIXDoc.isDPNode(pParentNode) Then
                    Dim CloneNode As XmlNode = pParentNode.CloneNode(True)
                    Dim ChildNodes As XmlNodeList = CloneNode.ChildNodes
                    Dim pTagNode As XmlNode
                    Dim CloneNodes As New List(Of XmlNode)
                    For Each pTagNode In ChildNodes
                        If Not WADsBIXDoc.isParamNode(pTagNode) Then
                            CloneNodes.Add(pTagNode)
                        Else
                            Continue For
                        End If
                    Next
                    For Each pTagNode In CloneNodes
                        CloneNode.RemoveChild(pTagNode)
                    Next
                    iBodyNode.InsertAfter(CloneNode, iBodyNode.LastChild)
                    ' The params moved with the copy; only the other content stays in place.
                    For Each pTagNode In pParentNode.ChildNodes.Cast(Of XmlNode).Where(AddressOf WADsBIXDoc.isParamNode).ToList()
                        pParentNode.RemoveChild(pTagNode)
                    Next
                    BExXMLServices.BExXMLShared.StripNode(pParentNode)
                    bAltered = True
                End If
                If Not pParentNode.ParentNode Is Nothing Then
                    pParentNode = pParentNode.ParentNode
                Else
                    Return bAltered
                End If
            Loop
            Return bAltered
        End Function
        Public Shared Function hasParameterValue(ByVal iNode As XmlElement, ByVal iParamName As String) As Boolean
            Dim pn As XmlElement = getExistingParameterNode(iNode, iParamName)
            If pn Is Nothing Then
                Return False
            End If

            ' "%NV%" counts as no value.
            If pn.HasAttribute("value") AndAlso pn.GetAttribute("value") <> WADConst.cNotValueRepresen Then
                Return True
            End If
            ' cmd_data_provider is never downcast to EX_PARAM
            If Not pn.FirstChild Is Nothing AndAlso (pn.FirstChild.LocalName <> "param" Or pn.FirstChild.NamespaceURI <> BINamespaceManager.WADNamespaceURI) Then
                Return True
            End If
            Return False
        End Function

        Public Shared Function getExistingParameterNode(ByVal iNode As XmlElement, ByVal iParamName As String) As XmlElement
            If iParamName.IndexOfAny(New Char() {":"c, "/"c}) = -1 Then
                ' checking for index-addressing
                Dim IndexedParameterName As String
                Dim IndexedParameterIndex As Integer
                ' An indexed name such as "CHART_TYPE[3]" becomes bi:param[@name='CHART_TYPE'
                ' and @index='3'], which the recursive call then takes through the XPath
                ' branch.
                If isIndexedParameter(iParamName, IndexedParameterName, IndexedParameterIndex) Then
                    Return getExistingParameterNode(iNode, "bi:param[@name='" & IndexedParameterName & "' and @index='" & IndexedParameterIndex & "']")
                End If
                Return WADsBIXDoc.GetParamNode(iNode, iParamName)
            ElseIf iParamName.IndexOf("bi:") <> -1 Then
                Return iNode.SelectSingleNode(iParamName, bi.et.wad.wadconst.BINamespaceManager.xmlnsmgr)
            Else
                Return iNode.SelectSingleNode(WADsBIXDoc.CanonizeXPATH(iParamName), bi.et.wad.wadconst.BINamespaceManager.xmlnsmgr)
            End If
        End Function

        Public Shared Function getParameterNode(ByVal iNode As XmlElement, ByVal iParamName As String) As XmlElement
            Return getExistingParameterNode(iNode, iParamName)
        End Function

        ''' <summary>
        ''' Splits "NAME[n]" into NAME and n. When the bracket content is not an Integer it
        ''' returns False and the caller looks up the whole name, brackets included, as a plain
        ''' name.
        ''' </summary>
        Private Shared Function isIndexedParameter(ByVal iPN As String, ByRef eParamName As String, ByRef eIndex As Integer) As Boolean
            ' parameter:[ name ]
            Dim i As Integer
            Dim j As Integer
            Dim pr As String
            i = InStr(iPN, "[")
            j = InStr(iPN, "]")
            If i <> 0 AndAlso j <> 0 Then
                'EXTENDED PARAMETERS MAYBE AS (CHART_TYPE_EX, CHART_ATTRIBUTS_EX) 
                If i < j Then
                    eParamName = Mid(iPN, 1, i - 1)
                End If
                pr = Mid(iPN, i + 1, j - i - 1)
                Try
                    ' Integer.Parse accepts surrounding whitespace and a sign, so "NAME[ 2 ]"
                    ' is read as index 2.
                    eIndex = Integer.Parse(pr)
                    Return True
                Catch ex As Exception
                    Log.Debug.Fail("Illegal value in bracket", "")
                    Return False
                End Try
            End If
        End Function

        ''' <summary>
        ''' gets the parameter node #iParamName# and returns its node, if it does not exist an empty parameter node is created
        ''' </summary>
        ''' <mkdoc></mkdoc>
        Public Shared Function getParameterNodeCreating(ByVal iNode As XmlElement, ByVal iParamName As String) As XmlElement
            ' Lookup comes first, so an existing node is never duplicated.
            Dim r As XmlElement = getExistingParameterNode(iNode, iParamName)
            If Not (r Is Nothing) Then
                Return r
            End If
            'EXTENDED PARAMETERS MAYBE AS (CHART_TYPE_EX, CHART_ATTRIBUTS_EX) 
            If iParamName.IndexOfAny(New Char() {":"c, "/"c}) = -1 Then
                ' checking for index-addressing
                Dim IndexedParameterName As String
                Dim IndexedParameterIndex As Integer
                If isIndexedParameter(iParamName, IndexedParameterName, IndexedParameterIndex) Then
                    Return getParameterNodeCreating(iNode, "bi:param[@name='" & IndexedParameterName & "' and @index='" & IndexedParameterIndex & "']")
                End If
                ' A new plain param carries only the name attribute, no value.
                Return WADsBIXDoc.CreateEmptyParamIfMissing(iNode, iParamName)
            ElseIf iParamName.IndexOf("bi:") <> -1 Then
                Return BExXMLServices.BExXMLShared.SetXPATHCreatingElement(iNode, BINamespaceManager.xmlnsmgr, iParamName)
            Else
                iParamName = WADsBIXDoc.CanonizeXPATH(iParamName)
                Return BExXMLServices.BExXMLShared.SetXPATHCreatingElement(iNode, BINamespaceManager.xmlnsmgr, iParamName)
            End If

        End Function
    End Class
#End Region

    Private Shared Function CanonizeXPATH(ByVal iXPATH As String) As String
        Log.Debug.Assert(iXPATH.IndexOf("/") <> -1, "No information provided", "")
        ' param[@name='value']/param[@name='value2']
        ' allow for ../text() 

        Dim IP() As String = iXPATH.Split("/"c)
        Dim r As String = ""
        For Each pt As String In IP
            Dim i As Integer
            Dim actT As String = ""
            ' An empty step, as between the slashes of "//", adds a slash so the descendant
            ' step survives.
            If pt = "" Then
                r = r & "/"
                Continue For
            ElseIf pt.StartsWith(".") Then
                actT = pt
            ElseIf pt.StartsWith("@") Then
                actT = pt
            Else

                ' A predicate in the step is merged into the name test; the step keeps its own
                ' closing bracket after " and ".
                i = pt.IndexOf("[")
                Dim so As String = ""
                If i > -1 Then
                    so = pt.Substring(i + 1)
                    actT = "bi:param[@name='" & pt.Substring(0, i) & "' and " & so
                Else
                    actT = "bi:param[@name='" & pt & "']"
                End If
            End If
            If r <> "" Then
                r = r & "/" & actT
            Else
                r = actT
            End If
        Next
        Return r

    End Function

    ''' <summary>
    ''' Sets the atrribute #iXPath# of #iParentNode# to #iValue#, if the attribute does not exist it is created
    ''' </summary>
    ''' <remarks>Rewrite to XML Namespaces</remarks>
    Public Shared Sub SetXPATHCreating(ByVal iParentNode As XmlNode, ByVal iXPath As String, ByVal iValue As String)
        ' Only the plain-name form gets "/@value" added here; a "bi:" or short path must
        ' already name its target, such as ".../@value".
        If iXPath.IndexOfAny(New Char() {":"c, "/"c}) = -1 Then
            BExXMLServices.BExXMLShared.SetXPATHCreating(iParentNode, BINamespaceManager.xmlnsmgr, "bi:param[@name='" & iXPath & "']/@value", iValue)
        ElseIf iXPath.IndexOf("bi:") <> -1 Then
            BExXMLServices.BExXMLShared.SetXPATHCreating(iParentNode, BINamespaceManager.xmlnsmgr, iXPath, iValue)
        Else
            BExXMLServices.BExXMLShared.SetXPATHCreating(iParentNode, BINamespaceManager.xmlnsmgr, CanonizeXPATH(iXPath), iValue)
        End If

    End Sub

    ''' <summary>
    ''' Returns The value of the Node if the node exists or DBNull.Value if it does not exist
    ''' </summary>
    ''' <remarks>Rewrite to XML Namespaces</remarks>
    Public Shared Function GetXPATHValueorDBNull(ByVal iParentNode As XmlElement, ByVal iXPath As String) As Object
        Return BExXMLServices.BExXMLShared.GetXPATHValueOrDBNULL(iParentNode, BINamespaceManager.xmlnsmgr, iXPath)
    End Function

    ''' <summary>
    ''' Appends without looking for an existing param of that name, so a second call adds a
    ''' second node.
    ''' </summary>
    Private Shared Sub CreateParam(ByVal iParentNode As XmlNode, ByVal iName As String, ByVal iValue As String)
        Dim sParamNode As XmlElement = iParentNode.OwnerDocument.CreateElement("bi", "param", BINamespaceManager.WADNamespaceURI)
        sParamNode.SetAttribute("name", iName)
        sParamNode.SetAttribute("value", iValue)
        iParentNode.AppendChild(sParamNode)
    End Sub

    ''' <summary>
    ''' Creates or overwrites an attribute of a parameter node on #ixpath#
    ''' </summary>
    ''' <remarks>Rewrite to XML Namespaces</remarks>
    Public Shared Sub CreateOverwriteAttribute(ByVal iParentNode As XmlNode, ByVal ixpath As String, ByVal iAttrName As String, ByVal iValue As String)
        ' A path that finds nothing leaves the document unchanged; the node found must be an
        ' element or the cast throws.
        Dim id As XmlNode = iParentNode.SelectSingleNode(ixpath, bi.et.wad.wadconst.BINamespaceManager.xmlnsmgr)
        If id Is Nothing Then
            Exit Sub
        End If
        CType(id, XmlElement).SetAttribute(iAttrName, iValue)
    End Sub
    ''' <summary>
    ''' Creates an empty parameter node if is missing
    ''' </summary>
    ''' <remarks>Rewrite to XML Namespaces</remarks>
    Public Shared Function CreateEmptyParamIfMissing(ByVal iParentNode As XmlNode, ByVal iName As String) As XmlElement
        Dim sn As XmlElement = iParentNode.SelectSingleNode("bi:param[@name='" & iName & "']", bi.et.wad.wadconst.BINamespaceManager.xmlnsmgr)

        If sn Is Nothing Then
            Dim sparamnode As XmlElement = iParentNode.OwnerDocument.CreateElement("bi", "param", BINamespaceManager.WADNamespaceURI)
            sparamnode.SetAttribute("name", iName)
            iParentNode.AppendChild(sparamnode)
            sn = sparamnode
        End If
        Return sn
    End Function

    ''' <summary>
    ''' Creates or overwrites an attribute of a parameter node on
    ''' </summary>
    ''' <remarks>Rewrite to XML Namespaces</remarks>
    Public Shared Sub CreateOverwriteParamAttribute(ByVal iParentNode As XmlNode, ByVal iName As String, ByVal iAttrName As String, ByVal iValueAttr As String)
        Dim sn As XmlNode = iParentNode.SelectSingleNode("bi:param[@name='" & iName & "']", bi.et.wad.wadconst.BINamespaceManager.xmlnsmgr)
        If sn Is Nothing Then
            Dim sparamnode As XmlElement = iParentNode.OwnerDocument.CreateElement("bi", "param", BINamespaceManager.WADNamespaceURI)
            sparamnode.SetAttribute("name", iName)
            ' A new param gets an empty value first so it always carries one; when iAttrName
            ' is "value" the next line overwrites it.
            sparamnode.SetAttribute("value", "")
            sparamnode.SetAttribute(iAttrName, iValueAttr)
            iParentNode.AppendChild(sparamnode)
        Else
            CType(sn, XmlElement).SetAttribute(iAttrName, iValueAttr)
        End If
    End Sub
    ''' <summary>
    ''' Creates or overwrites an attribute of a parameter node on
    ''' </summary>
    ''' <remarks>Rewrite to XML Namespaces</remarks>
    Public Shared Function CreateOverwriteParamAttributeIfDistinct(ByVal iParentNode As XmlNode, ByVal iName As String, ByVal iAttrName As String, ByVal iValueAttr As String) As Boolean
        Dim sn As XmlNode = iParentNode.SelectSingleNode("bi:param[@name='" & iName & "']", bi.et.wad.wadconst.BINamespaceManager.xmlnsmgr)
        If sn Is Nothing Then
            Dim sparamnode As XmlElement = iParentNode.OwnerDocument.CreateElement("bi", "param", BINamespaceManager.WADNamespaceURI)
            sparamnode.SetAttribute("name", iName)
            sparamnode.SetAttribute("value", "")
            sparamnode.SetAttribute(iAttrName, iValueAttr)
            iParentNode.AppendChild(sparamnode)
            Return True
        ElseIf CType(sn, XmlElement).HasAttribute(iAttrName) AndAlso CType(sn, XmlElement).GetAttribute(iAttrName) = iValueAttr Then
            Return False
        Else
            CType(sn, XmlElement).SetAttribute(iAttrName, iValueAttr)
            Return True
        End If
    End Function
    ''' <summary>
    ''' Creates or overwrites a parameter node
    ''' </summary>
    ''' <remarks>Rewrite to XML Namespaces</remarks>
    Public Shared Function CreateOverwriteParam(ByVal iParentNode As XmlNode, ByVal iName As String, ByVal iValue As String, Optional ByVal iText As String = Nothing) As XmlElement
        Dim sn As XmlNode = iParentNode.SelectSingleNode("bi:param[@name='" & iName & "']", bi.et.wad.wadconst.BINamespaceManager.xmlnsmgr)
        If sn Is Nothing Then
            Dim sparamnode As XmlElement = iParentNode.OwnerDocument.CreateElement("bi", "param", BINamespaceManager.WADNamespaceURI)
            sparamnode.SetAttribute("name", iName)
            sparamnode.SetAttribute("value", iValue)
            WADsBIXDoc.SetText(sparamnode, iText)
            iParentNode.AppendChild(sparamnode)
            Return sparamnode
        Else
            CType(sn, XmlElement).SetAttribute("value", iValue)
            ' Omitting iText on an existing param removes its text and textlang.
            WADsBIXDoc.SetText(CType(sn, XmlElement), iText)
            Return CType(sn, XmlElement)
        End If
    End Function

    ''' <summary>
    ''' text and textlang receive the same string; Nothing removes both.
    ''' </summary>
    Public Shared Sub SetText(ByVal iNode As XmlElement, ByVal iText As String)
        If iText Is Nothing Then
            iNode.RemoveAttribute("text")
            iNode.RemoveAttribute("textlang")
        Else
            iNode.SetAttribute("text", iText)
            iNode.SetAttribute("textlang", iText)
        End If
    End Sub

    ''' <summary>
    ''' Copies a BIP Node's Childnodes except the BI Parameters to the other
    ''' </summary>
    ''' <remarks>Sure to provide namespace definitions ?!#7771</remarks>
    Public Shared Sub CopyChildren(ByVal iTo As XmlNode, ByVal IFrom As XmlNode)
        ' Within one document AppendChild moves nodes out of IFrom; across documents
        ' ImportNode copies them deeply and IFrom is unchanged, since a node of another
        ' document cannot be appended without import.
        If iTo.OwnerDocument Is IFrom.OwnerDocument Then
            While IFrom.FirstChild IsNot Nothing
                iTo.AppendChild(IFrom.FirstChild)
            End While
        Else
            For Each st As XmlNode In IFrom.ChildNodes
                iTo.AppendChild(iTo.OwnerDocument.ImportNode(st, True))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies a BIP Node's BI Parameters to the other
    ''' </summary>
    ''' <remarks>Sure to provide namespace definitions ?!#7771</remarks>
    Public Shared Sub CopyBIParam(ByVal iTo As XmlNode, ByVal iFrom As XmlNode)
        ' Every child is copied, parameters and other content alike.
        CopyChildren(iTo, iFrom)
    End Sub

    Public Shared Sub CopyAttribs(ByVal iTo As XmlNode, ByVal iFrom As XmlNode)
        CopyChildren(iTo, iFrom)
    End Sub

    ''' <summary>
    ''' Copies a BIP Node's BI Parameters to the other
    ''' </summary>
    ''' <remarks>Sure to provide namespace definitions ?!#7771</remarks>
    Public Shared Sub CopyBIParamReplacing(ByVal iTo As XmlNode, ByVal iFrom As XmlNode)
        ' copies iFrom's Children to iTo.children. (iTo.children will be removed completely beforehand
        RemoveBIParamChildNodes(iTo)
        ' Only iTo's bi:param children were removed above; its other children stay and the
        ' copies follow them.
        CopyBIParam(iTo, iFrom)
    End Sub
    ''' <summary>
    ''' finds all the node like iSubtractNode in the XML Namespace ofr iModifiedNode 
    ''' from iModifiedNode's subtree and removes them (by name)
    ''' </summary>
    ''' <param name="iModifiedNode">XML node whose children with the same name as in iSubtractNode will be removed</param>
    ''' <param name="iSubtractNode">XML subtree defining the paths to be removed. These paths must be path-unique </param>
    ''' <remarks></remarks>
    Public Shared Sub removeMatchingBIParamChildNodes(ByVal iModifiedNode As XmlElement, ByVal iSubtractNode As XmlElement)
        Dim ParamNodes As XmlNodeList = iSubtractNode.SelectNodes("./bi:param", bi.et.wad.wadconst.BINamespaceManager.xmlnsmgr)
        For Each ParamNode As XmlNode In ParamNodes
            ' Matching is by name only, so all same-named params in iModifiedNode go, whatever
            ' their type or index.
            RemoveXPathNodes(iModifiedNode, "./bi:param[@name='" & CType(ParamNode, XmlElement).GetAttribute("name") & "']")
        Next
    End Sub
    Public Shared Sub RemoveBIParamChildNodes(ByVal iNode As XmlNode)
        RemoveXPathNodes(iNode, "./bi:param")
    End Sub

    Public Shared Sub RemoveSpuriosBIParamChildNodes(ByVal iMItemNode As XmlElement)
        ' Works only on item, data_provider, command or their parameter containers.
        If iMItemNode Is Nothing OrElse Not WADsBIXDoc.isMItemNode(iMItemNode, True) Then
            Log.Debug.Fail("NEVER", "")
            Exit Sub
        End If
        Dim type As String = iMItemNode.GetAttribute(wadconst.WADConst.C_StrType)
        Dim IMI As wadconst.WADcMetadata.MItemEntry = wadconst.WADcMetadata.getAllMItem(type)

        ' The scan repeats until a full pass removes nothing, since each removal changes the
        ' children the node list is built from.
        Dim somethingHappened As Boolean = True
        While somethingHappened
            Dim params As XmlNodeList = iMItemNode.SelectNodes("./bi:param[@name]", wadconst.BINamespaceManager.xmlnsmgr)
            somethingHappened = False
            For Each p As XmlElement In params
                Dim pname As String = p.GetAttribute("name")
                Dim cme As wadconst.WADcMetadata.ParamChildEntry
                Dim found As Boolean = False
                ' Names are compared exactly with the metadata entries for the item's type; a
                ' param without an entry there is removed.
                For Each cme In IMI.ItemParam
                    If cme.ParamName = pname Then
                        found = True
                        Exit For
                    End If
                Next
                If Not found Then
                    ' not even a synonym (could happen in case of Server-update)
                    somethingHappened = True
                    WADsBIXDoc.Simple.RemoveParameter(iMItemNode, pname)
                End If

            Next
        End While
    End Sub

    ''' <summary>
    ''' Removes the Xpath node #iXPath# starting at #iNode#
    ''' </summary>
    ''' <remarks>Rewrite to XML Namespaces</remarks>
    Public Shared Sub RemoveXPathNodes(ByVal iNode As XmlNode, ByVal iXPath As String)

        Dim tn As XmlNode

        ' One match is taken and removed per round until none is left, so the tree is never
        ' changed while a node list over it is being read.
        Do
            tn = iNode.SelectSingleNode(iXPath, wadconst.BINamespaceManager.xmlnsmgr)
            If tn Is Nothing = False Then
                tn.ParentNode.RemoveChild(tn)
            End If
        Loop While tn Is Nothing = False

    End Sub
    ''' <summary>
    ''' Given an XPATH this generates a string-array of attribute-values. The values being unique
    ''' </summary>
    ''' <param name="pNode">Root of the subtree to get </param>
    ''' <param name="iXPath">Path to the nodes </param>
    ''' <param name="iAttr">Name of the attribute to collect the values from</param>
    ''' <returns>unique array of attribute-values. The array may be empty but not Nothing</returns>
    ''' <remarks>Rewrite to XML Namespaces</remarks>
    Public Shared Function GetUniqueAttribValueStringArray(ByVal pNode As XmlDocument, ByVal iXPath As String, ByVal iAttr As String) As String()
        Dim aNodeList As ArrayList = New ArrayList
        Dim aNode As XmlNode
        Dim aNodes As XmlNodeList = pNode.SelectNodes(iXPath, BINamespaceManager.xmlnsmgr)
        For Each aNode In aNodes
            ' A node without the attribute contributes "", collected like any other value;
            ' order is that of first appearance.
            If Not aNodeList.Contains(CType(aNode, XmlElement).GetAttribute(iAttr)) Then
                aNodeList.Add(CType(aNode, XmlElement).GetAttribute(iAttr))
            End If
        Next
        Return CType(aNodeList.ToArray(GetType(String)), String())
    End Function

    ''' <summary>
    ''' implemented in BXDoc
    ''' </summary>
    Public Shared Function Clone(ByVal iXMLNode As XmlNode) As XmlNode
        Log.Debug.Fail("NIY", "")
    End Function

    ''' <summary>
    ''' gets the parameter node #iAttrName# (or Nothing) suting iAttrName
    ''' </summary>
    ''' <remarks>Rewrite to XML Namespaces</remarks>
    Public Shared Function GetParamNode(ByVal ixmlnode As XmlElement, ByVal iAttrName As String) As XmlElement
        ' Returns the first param of that name among direct children; with indexed params that
        ' is whichever comes first.
        Return ixmlnode.SelectSingleNode("bi:param[@name='" & iAttrName & "']", BINamespaceManager.xmlnsmgr)
    End Function

    ''' <summary>
    ''' gets the parameter #name# of #ixmlnode#, but cares about indirection
    ''' </summary>
    ''' <remarks>Rewrite to XML Namespaces</remarks>
    Public Shared Function GetParamValue(ByVal ixmlnode As XmlElement, ByVal iName As String, ByVal iDefault As String) As String
        Dim r As String
        Try
            ' When the node is itself the named bi:param, its own value is read. The check
            ' uses the prefixed name "bi:param", so a param under another prefix is searched
            ' among its children instead.
            If ixmlnode.Name = "bi:param" AndAlso ixmlnode.GetAttribute("name") = iName Then
                r = ixmlnode.GetAttribute("value")
            Else
                Dim XPath As String = "bi:param[@name='" & iName & "']"
                Dim n As XmlElement = ixmlnode.SelectSingleNode(XPath, BINamespaceManager.xmlnsmgr)
                ' A missing param leaves n as Nothing and the call throws, which the Catch
                ' turns into iDefault; an existing param without value returns "".
                r = n.GetAttribute("value")
            End If
            Return r
        Catch ex As Exception
            r = iDefault
            Return r
        End Try
    End Function

    ''' <summary>
    ''' Finds all nodes with "name='#iId#'"
    ''' </summary>
    ''' <param name="iXMLNodeset">nodeset to search through</param>
    ''' <param name="iID">ID to match by</param>
    ''' <returns>element or nothing if not found</returns>
    Public Shared Function FindByID(ByVal iXMLNodeset As XmlNodeList, ByVal iID As String) As XmlElement
        Dim iXMLNode As XmlElement
        ' Every node in the list must be an element, or the loop cast throws; the first match
        ' is returned.
        For Each iXMLNode In iXMLNodeset
            If iXMLNode.GetAttribute("name") = iID Then
                Return iXMLNode
            End If
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Adds all namespaces of iString to aHashtable overriding namespace of the same name already present, and returns the result
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub SupersedeExtractedNamespaces(ByVal aHashTable As Hashtable, ByVal iString As String)

        ' An empty text leaves the table untouched.
        If iString = String.Empty Then
            Exit Sub
        End If

        Dim m As Match
        ' prefix      
        Dim Entry As DictionaryEntry
        Dim hi As Hashtable = New Hashtable

        ' Only prefixed declarations match; a default xmlns="..." is not collected. Example:
        ' xmlns:ri='x' yields key "ri" with value "x".
        Dim namespaceRegex As New Regex("xmlns:([a-zA-Z0-9_]+)=[""']([^'""]+)[""']")
        ' get all namespace declarations
        m = namespaceRegex.Match(iString)
        Do While (Not (m) Is Nothing) AndAlso m.Success
            ' pick only the first found namespace prefix name value pair
            If Not hi.ContainsKey(m.Groups.Item(1).Value) Then
                hi.Add(m.Groups.Item(1).Value, m.Groups.Item(2).Value)
            End If
            m = m.NextMatch()
        Loop
        Dim hie As System.Collections.IDictionaryEnumerator
        hie = hi.GetEnumerator
        Do While hie.MoveNext
            Entry = hie.Current
            ' Remove then Add replaces an existing entry instead of throwing on the duplicate
            ' key.
            If aHashTable.ContainsKey(Entry.Key) Then
                aHashTable.Remove(Entry.Key)
            End If
            aHashTable.Add(Entry.Key, Entry.Value)
        Loop


    End Sub

    ''' <summary>
    ''' finds a node with the same name and type as iParamnode in iParentNode and returns it
    ''' if found, else nothing/null is returned 
    ''' </summary>
    ''' <remarks>Rewrite to XML Namespaces</remarks>
    Public Shared Function GetMatchingParamNode(ByVal iParentNode As XmlElement, ByVal iParamNode As XmlElement) As XmlElement
        Dim sname As String = iParamNode.GetAttribute("name")
        Dim stype As String = iParamNode.GetAttribute("type")
        Dim sindex As String = iParamNode.GetAttribute("index")
        Dim r As XmlNode
        ' The key is the name plus type and index where the source has them; a source without
        ' type and index matches any param of that name.
        If stype <> String.Empty And sindex <> String.Empty Then
            r = iParentNode.SelectSingleNode("bi:param[@name='" & sname & "' and @type='" & stype & "' and @index='" & sindex & "']", bi.et.wad.wadconst.BINamespaceManager.xmlnsmgr)
        ElseIf stype <> String.Empty Then
            r = iParentNode.SelectSingleNode("bi:param[@name='" & sname & "' and @type='" & stype & "']", bi.et.wad.wadconst.BINamespaceManager.xmlnsmgr)
        ElseIf sindex <> String.Empty Then
            r = iParentNode.SelectSingleNode("bi:param[@name='" & sname & "' and @index='" & sindex & "']", bi.et.wad.wadconst.BINamespaceManager.xmlnsmgr)
        Else
            r = iParentNode.SelectSingleNode("bi:param[@name='" & sname & "']", bi.et.wad.wadconst.BINamespaceManager.xmlnsmgr)
        End If
        Dim re As XmlElement = CType(r, XmlElement)
        ' Logged when the source has no index and a param of that name exists but the typed
        ' query missed it, meaning the types differ.
        If r Is Nothing AndAlso sindex = String.Empty AndAlso iParentNode.SelectSingleNode("bi:param[@name='" & sname & "']", bi.et.wad.wadconst.BINamespaceManager.xmlnsmgr) IsNot Nothing Then
            Log.Debug.Fail("Mismatch in typisation and/or index !" & iParamNode.OuterXml, "")
            Log.Push("$ Mismatch in Typisation or Index : " & iParentNode.InnerXml)
        End If
        If re IsNot Nothing Then
            ' A name-only match may still carry a type or index the source lacks; these
            ' asserts flag that.
            Log.Debug.Assert(re.GetAttribute("type") = stype, "No information provided", "")
            Log.Debug.Assert(re.GetAttribute("index") = sindex, "No information provided", "")
        End If
        Return re
    End Function

    ''' <summary>
    ''' finds a node with the same name and type as iParamnode in iParentNode and returns it
    ''' if found, else nothing/null is returned 
    ''' </summary>
    ''' <remarks>Rewrite to XML Namespaces</remarks>
    Public Shared Function GetOrCreateMatchingParamNode(ByVal iParentNode As XmlElement, ByVal iParamNode As XmlElement, Optional ByVal iCopyDeep As Boolean = True) As XmlElement
        Dim pn As XmlElement = GetMatchingParamNode(iParentNode, iParamNode)
        If pn Is Nothing Then
            ' The clone belongs to iParamNode's document, so iParentNode must be in the same
            ' document for AppendChild.
            Dim r As XmlNode = iParamNode.CloneNode(iCopyDeep)
            iParentNode.AppendChild(r)
            Return CType(r, XmlElement)
        Else

            ' may want to copy attribs but not deep
            If iParamNode.GetAttribute("value") <> String.Empty AndAlso pn.GetAttribute("value") <> iParamNode.GetAttribute("value") Then
                Log.Push(Log.Level.Warning, "$ overwriting value: " & vbNewLine & pn.OuterXml & " with value of " & vbNewLine & iParamNode.OuterXml, Nothing)
                pn.SetAttribute("value", iParamNode.GetAttribute("value"))
            End If

            Return pn
        End If

    End Function

#Region "common item.dp definitions"
    ''' <summary>
    ''' Default prefix table for LoadXMLForcingNamespaces; its entries may be replaced by
    ''' declarations read from loaded texts.
    ''' </summary>
    Private Shared msNamespaceHash As New Hashtable

    ''' <summary>
    ''' Entries come in pairs, long name then short name; with integer division an odd count
    ''' would drop the last name.
    ''' </summary>
    Private Shared sNamesMap() As String = {"ANALYSIS_ITEM", "AI", "DROPDOWN_LIST_ITEM", "DD", "BUTTON_GROUP_ITEM", "BTN", _
                                         "FILTER_ITEM", "FLT", "CHART_ITEM", "CHA", "MAP_ITEM", "MAP", "REPORT_ITEM", "RD"}

    ''' <summary>
    ''' Capacity only; the table grows as ConstructNewShortName stores new types.
    ''' </summary>
    Private Shared sShortNames As New Hashtable(40)

    ''' <summary>
    ''' 14 entries give 7 pairs; for example pair index 2 maps "BUTTON_GROUP_ITEM" to "BTN".
    ''' </summary>
    Shared Sub New()
        msNamespaceHash.Add("bi", "http://xml.sap.com/2005/01/bi/wad/bisp")
        msNamespaceHash.Add("jsp", "http://java.sun.com/JSP/Page")
        msNamespaceHash.Add("ri", "http://bi.sap.com/bi/ri")
        For i As Integer = 0 To sNamesMap.Length \ 2 - 1
            ' [i*2] : long name
            ' [i*2+1] : short name
            Log.Debug.Assert(Not sShortNames.ContainsKey(sNamesMap(i * 2 + 1)), "Duplicate key in standard items " & sNamesMap(i * 2 + 1), "")
            sShortNames.Add(sNamesMap(i * 2), sNamesMap(i * 2 + 1))
        Next
    End Sub

#End Region


    ''' <summary>
    ''' Loads an XML String and forces the document to contain common namespaces if the namespace is 
    ''' not declared, but the prefix, adds namespace attributes to the iParsedString
    ''' </summary>
    ''' <param name="r"></param>
    ''' <param name="aParsedString"></param>
    ''' <param name="iNamespaces"></param>
    ''' <mkdoc></mkdoc>
    Public Shared Sub LoadXMLForcingNamespaces(ByVal r As BExXMLDoc, ByRef aParsedString As String, Optional ByVal iNamespaces As Hashtable = Nothing)

        If iNamespaces Is Nothing Then
            iNamespaces = msNamespaceHash
        End If

        ' The same text serves as document and as sample for namespace declarations; since
        ' aParsedString is ByRef, the caller gets back the text with any added declarations.
        LoadXMLForcingNamespaces(r, aParsedString, aParsedString, iNamespaces)

    End Sub

    Public Shared Function LoadXMLForcingNamespaces(ByVal aParsedString As String, Optional ByVal iNamespaces As Hashtable = Nothing) As BExXMLDoc
        If iNamespaces Is Nothing Then
            iNamespaces = msNamespaceHash
        End If

        Dim result As New BExXMLDoc
        aParsedString = BExFileServices.ForceUTF8EncodingDeclarationinXML(aParsedString)
        LoadXMLForcingNamespaces(result, aParsedString, aParsedString, iNamespaces)
        Return result

    End Function

    ''' <summary>
    ''' Parses the text, and on an undeclared-prefix error adds a declaration for that prefix to
    ''' the first tag and tries again. Each round fixes one prefix, so a text with three
    ''' undeclared prefixes parses on the fourth attempt. aParsedString is ByRef and ends up
    ''' holding the patched text.
    ''' </summary>
    Private Shared Sub LoadXMLForcingNamespaces(ByVal r As BExXMLDoc, ByRef aParsedString As String, ByVal iSample As String, ByVal iNamespaces As Hashtable)
        Dim m As Match
        Dim newstr As String
        Try
            aParsedString = BExFileServices.ForceUTF8EncodingDeclarationinXML(aParsedString)
            r.LoadXml(aParsedString)
        Catch ex As Xml.XmlException
            ' The prefix is read from the message text of the XmlException, so only errors
            ' whose message matches this pattern are repaired; any other parse error is logged
            ' below and rethrown to the caller.
            m = Regex.Match(ex.Message, "'([^']+)' is an undeclared (?:namespace|prefix)")
            If m.Success Then

                ' Declarations found in the sample text override the table entries for the
                ' same prefix. When iNamespaces is the shared msNamespaceHash, that change
                ' stays for every later load that uses the defaults.
                SupersedeExtractedNamespaces(iNamespaces, iSample)

                Dim n As String = m.Groups.Item(1).Value
                Dim ns As String
                If iNamespaces.ContainsKey(n) Then
                    ns = CStr(iNamespaces.Item(n))
                Else
                    ' A prefix declared neither in the sample nor in the table is bound to the
                    ' WAD namespace.
                    ns = BINamespaceManager.WADNamespaceURI
                End If
                Log.Push("Replacing unknown Namespace " & n & " with " & ns)
                ' Only a text whose root is self-closing ends in "/>", so then the declaration
                ' goes before that "/>"; otherwise it goes before the closing ">" of the first
                ' tag.
                If aParsedString.EndsWith("/>") Then
                    ' The pattern is anchored at the start and the character after "<" may not
                    ' be "?", so the text must begin with the root tag; a leading processing
                    ' instruction leaves the text unchanged.
                    newstr = Regex.Replace(aParsedString, "^\s*(<[^?](?:[^>""']|""[^""]*""|'[^']*')+)/>", "$1 xmlns:" & n & "=""" & ns & """ />")
                Else
                    newstr = Regex.Replace(aParsedString, "^\s*(<[^?](?:[^>""']|""[^""]*""|'[^']*')+)>", "$1 xmlns:" & n & "=""" & ns & """ >")
                End If
                ' An unchanged text means the declaration could not be placed; the original
                ' exception is rethrown so the retry cannot run again on the same text.
                If newstr = aParsedString Then
                    Log.Push("Replacement failed! " & aParsedString)
                    Throw ex
                End If
                aParsedString = newstr

                ' The sample is passed as empty, so SupersedeExtractedNamespaces returns at
                ' once on the retries and only the first round reads declarations from the
                ' text.
                LoadXMLForcingNamespaces(r, aParsedString, "", iNamespaces)

            Else
                Log.Trace.Exception(ex, Nothing)
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' a string that would yield an XMLDocument if the BIContainer Namespace declaration were prepended
    ''' </summary>
    ''' <param name="ls">xmlstring</param>
    ''' <param name="eMsg">parameter to get the error message if parsing fails, Nothing if parsing success</param>
    ''' <returns>returns XML Documentsubtree or nothing if Parsing failed</returns>
    ''' <remarks>This function does not verify if the Parentnode is a BI-XML-Tag in the WAD Namespace. THIS MUSNT BE! Metadata is AS BI-Namespace as well</remarks>
    Public Shared Function MakeBIXMLSubTreeXMLDocument(ByVal ls As String, Optional ByRef eMsg As String = Nothing) As Xml.XmlDocument
        ' works, if no namespace is declared but xmlns:bi or a non bi-namespacedeclaration is there or the namespace is bi_namespace
        ' if just <bi  stuff is thrown in, we are busted => Misspelled namespaces blow.
        Dim xd As BExXMLDoc

        Try
            ' Nothing is returned only when an exception escapes the load, such as an
            ' undeclared prefix that could not be patched.
            xd = LoadXMLForcingNamespaces(ls)
            Return xd
        Catch ex As System.Exception
            Log.Debug.Exception("$ ls is not xml " & ls, ex)
            ' eMsg is filled only when the caller passes a non-Nothing value, so pass "" to
            ' receive the message.
            If Not (eMsg Is Nothing) Then
                eMsg = ex.Message
            End If
            Return Nothing
        End Try
    End Function

    Public Shared Function isBIXMLSubTree(ByVal ls As String) As Boolean
        Return Not (MakeBIXMLSubTreeXMLDocument(ls) Is Nothing)
    End Function

    ''' <param name="eMsg">parameter to get the error message if parsing fails, Nothing if parsing success</param>
    ''' <remarks>Check if it is an BI  / WAD storable Snippet. It will be if it does not parse
    ''' to a valid XML Fragment unless a valid NSP Declaration is added to its Topmost NODE
    ''' probably the root node may not have a BA Namespace and has to be treated separately</remarks>
    ''' <returns>true if can be stored</returns>
    Public Shared Function isBIXMLSnippet(ByVal iMaybeXMLSnippet As String, Optional ByRef eMsg As String = Nothing) As Boolean
        ' works, if no namespace is declared but xmlns:bi or a non bi-namespacedeclaration is there or the namespace is bi_namespace
        ' if just <bi  stuff is thrown in, we are busted => Misspelled namespaces blow.
        Return Not (MakeBIXMLFragmentRootXMLDocument(iMaybeXMLSnippet) Is Nothing)
    End Function

    ''' <summary>
    ''' Expects Something like "<a/> <b/>" and do his best to make a Document out of this...
    ''' THIS IS BOTTOM LINE... better check the string before
    ''' </summary>        
    ''' <param name="iPotentialXMLSnippet">the string, may be just a WAD-NS Tag or two or a NSP-declared one in WAD-NS or a Tree in NSP or a WNSTag and a non-ns string following</param>         
    ''' <remarks>used to be private #weg </remarks>
    ''' 
    Public Shared Function MakeBIXMLFragmentRootXMLDocument(ByVal iPotentialXMLSnippet As String) As XmlDocument
        ' A snippet already wrapped would be wrapped a second time.
        Log.Trace.Assert(Not iPotentialXMLSnippet.StartsWith("<bi:fragment"), "No information provided")
        Dim xd As String
        ' The wrapper root lets several top-level nodes and the text between them parse as one
        ' document. Example: "<a/> <b/>" becomes "<bi:fragment ...><a/> <b/></bi:fragment>"
        ' with the standard declarations on the wrapper.
        xd = "<bi:fragment " & BINamespaceManager.standardnmsdeclaration & ">" & iPotentialXMLSnippet & "</bi:fragment>"

        Log.Push("$ make XMLSnippet")
        BExTrace.WriteLineNumber(iPotentialXMLSnippet, TraceLevel.Verbose)
        Return MakeBIXMLSubTreeXMLDocument(xd)
    End Function


    ''' <summary>
    ''' Returns the tag defining the BI Context the #iNode# belongs to .. A BI context is either
    ''' A data_provider Node or a command Node or an item Node
    ''' iNODE may be the Item Node itself (default) or the item Node is not returned (only params)
    ''' </summary>
    ''' <remarks>Plebs don't want to get cmd_item_parameters or cmd_item_parameters</remarks>
    Public Shared Function GetBIContextElement(ByVal iNode As XmlNode, Optional ByVal iItemParameterUnAware As Boolean = False) As XmlElement
        ' The node itself counts when it is a context tag; with iItemParameterUnAware set, the
        ' two parameter containers are skipped at this level.
        If iNode.NamespaceURI = BINamespaceManager.WADNamespaceURI Then
            If iNode.LocalName = "item" Or iNode.LocalName = "command" Or iNode.LocalName = "data_provider" _
                Or (iNode.LocalName = "cmd_item_parameters" And Not iItemParameterUnAware) _
                Or (iNode.LocalName = "cmd_data_provider_parameters" And Not iItemParameterUnAware) Then
                Return CType(iNode, XmlElement)
                ' not a param
            End If
        End If

        ' Reaching a node without parent, such as the document, means there is no context.
        If iNode.ParentNode Is Nothing Then
            Return Nothing
            ' root Found
        End If
        Return GetBIContextElement(iNode.ParentNode, iItemParameterUnAware)
    End Function

    ''' <summary>
    ''' Returns the first dataprovider of the BI Context for an arbitrary node
    ''' </summary>
    Public Shared Function getPrimaryTargetDataProviderName(ByVal iXMLNode As XmlNode) As String
        If iXMLNode Is Nothing Then
            Return Nothing
        End If
        ' getContextElement
        Dim bie As XmlElement = GetBIContextElement(iXMLNode, False)
        If bie Is Nothing Then Return Nothing
        ' Commands name their data provider in TARGET_DATA_PROVIDER_REF, items and data
        ' providers in DATA_PROVIDER_REF; a missing param gives "".
        If bie.LocalName = "command" Then
            Return WADsBIXDoc.Simple.getParameterValueOrDefault(bie, "TARGET_DATA_PROVIDER_REF", "")
        Else
            Return WADsBIXDoc.Simple.getParameterValueOrDefault(bie, "DATA_PROVIDER_REF", "")
        End If

    End Function

    Public Shared Function dereferenceItemRefToItemNode(ByVal iXmlNode As XmlNode) As XmlElement
        Log.Debug.Assert(WADsBIXDoc.isParamNode(iXmlNode), "No information provided", "")
        Dim s As String = CType(iXmlNode, XmlElement).GetAttribute("value")
        ' An empty or "%NV%" reference means none.
        If s = String.Empty OrElse s = WADConst.cNotValueRepresen Then
            Return Nothing
        End If
        ' The reference is upper-cased before matching, so only items whose name attribute is
        ' upper case can be found; the search covers the whole document.
        Return CType(iXmlNode.OwnerDocument.SelectSingleNode("//bi:item[@name='" & s.ToUpper & "']", bi.et.wad.wadconst.BINamespaceManager.xmlnsmgr), XmlElement)
    End Function
    Public Shared Function dereferenceDPRefToDPNode(ByVal iXmlNode As XmlNode) As XmlElement
        Log.Debug.Assert(WADsBIXDoc.isParamNode(iXmlNode), "No information provided", "")
        Dim s As String = CType(iXmlNode, XmlElement).GetAttribute("value")
        If s = String.Empty OrElse s = WADConst.cNotValueRepresen Then
            Return Nothing
        End If
        ' Upper-cased as for items, so only data providers with upper-case names are found.
        Return CType(iXmlNode.OwnerDocument.SelectSingleNode("//bi:data_provider[@name='" & s.ToUpper & "']", bi.et.wad.wadconst.BINamespaceManager.xmlnsmgr), XmlElement)
    End Function
    ''' <summary>
    ''' BI Context or parameters of a BI Context
    ''' </summary>
    ''' <param name="iXMLNode"></param>
    ''' <param name="iItemDPParameters">False Item- or DP-Node only</param>
    ''' <remarks>Plebs don't want to get cmd_item_parameters</remarks>
    Public Shared Function isMItemNode(ByVal iXMLNode As XmlNode, Optional ByVal iItemDPParameters As Boolean = False) As Boolean
        ' Only elements in the WAD namespace qualify; the parameter containers count only when
        ' iItemDPParameters is set.
        If iXMLNode.NodeType = XmlNodeType.Element AndAlso iXMLNode.NamespaceURI = BINamespaceManager.WADNamespaceURI Then
            If iXMLNode.LocalName = "data_provider" Or iXMLNode.LocalName = "item" Or iXMLNode.LocalName = "command" _
                Or (iItemDPParameters And iXMLNode.LocalName = "cmd_item_parameters") _
                Or (iItemDPParameters And iXMLNode.LocalName = "cmd_data_provider_parameters") Then
                Return True
                ' not an Item(Element)
            End If
        End If
        Return False
    End Function

    Public Shared Function isCommandNode(ByVal iXMLNode As XmlNode) As Boolean
        If iXMLNode.NodeType = XmlNodeType.Element AndAlso iXMLNode.NamespaceURI = BINamespaceManager.WADNamespaceURI _
        AndAlso iXMLNode.LocalName = "command" Then
            Return True
        End If
        Return False
    End Function

    Public Shared Function isDPNode(ByVal iXMLNode As XmlNode, Optional ByVal iItemParameters As Boolean = False) As Boolean
        If iXMLNode.NodeType = XmlNodeType.Element AndAlso iXMLNode.NamespaceURI = BINamespaceManager.WADNamespaceURI _
        AndAlso (iXMLNode.LocalName = "data_provider" _
        Or (iItemParameters And iXMLNode.LocalName = "cmd_item_parameters") Or (iItemParameters And iXMLNode.LocalName = "cmd_data_provider_parameters")) Then
            Return True
        End If
        Return False
    End Function
    Public Shared Function isItemNode(ByVal iXMLNode As XmlNode, Optional ByVal iItemParameters As Boolean = False) As Boolean
        If iXMLNode.NodeType = XmlNodeType.Element AndAlso iXMLNode.NamespaceURI = BINamespaceManager.WADNamespaceURI _
        AndAlso iXMLNode.LocalName = "item" Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' has to be an Element and must be in the WAD Namespace
    ''' </summary>
    ''' <param name="iXMLNode"></param>
    ''' <remarks></remarks>
    Public Shared Function isParamNode(ByVal iXMLNode As XmlNode) As Boolean
        If iXMLNode.NodeType = XmlNodeType.Element AndAlso iXMLNode.NamespaceURI = BINamespaceManager.WADNamespaceURI _
        AndAlso iXMLNode.LocalName = "param" Then
            Return True
        End If
        Return False
    End Function

    Public Shared Function getParamXPath(ByVal iNode As XmlElement) As String
        If iNode Is Nothing Then
            ' Nothing yields "unknown" rather than "".
            Return "unknown"
        End If
        Dim bic As XmlElement = GetBIContextElement(iNode)
        Return WADsBIXDoc.GetTagXPath(iNode, bic)
    End Function


    ''' <summary>
    ''' Gets the related node of iNode that is contained in iTargetNode
    ''' Defaults to Nothing (if iNode Is Nothing)
    ''' </summary>
    ''' <param name="iTargetNode">Node to search in</param>
    ''' <param name="iParentNode">Parent Node of iNode</param>
    ''' <param name="iNode">The Node to be searched for</param>
    ''' <returns>null if nothing was found </returns> <remarks></remarks>
    Public Shared Function getCorrespondingNode(ByVal iTargetNode As XmlElement, ByVal iParentNode As XmlElement, ByVal iNode As XmlElement) As XmlElement
        ' XPATH between This and iParentNode

        Log.Debug.Assert(iTargetNode.LocalName = iParentNode.LocalName, "No information provided", "")

        If iNode Is Nothing Then
            Return Nothing
        End If

        ' The path is built relative to iParentNode and evaluated under iTargetNode, so
        ' iTargetNode must mirror iParentNode's structure down to iNode.
        Dim XPath As String = BExXMLServices.BExXMLShared.ConstructXPATH(iNode, iParentNode)
        Return CType(iTargetNode.SelectSingleNode(XPath, bi.et.wad.wadconst.BINamespaceManager.xmlnsmgr), XmlElement)

    End Function
    ''' <summary>
    ''' Determines how many siblings of a node exist that have the same name but a different attributes name
    ''' only used for tagnames in the WAD Namespace, where we assume the 'name' or 'type' attribute to be the only key-attribute
    ''' </summary>
    ''' <param name="iElement">interesting node</param>
    ''' <defaults>".."</defaults>
    ''' <returns>number of siblings or 0 if root</returns>
    Private Shared Function countPrecedingSiblings(ByVal iElement As XmlElement, ByVal iNameAttributeValue As String) As String

        Dim sTagName As String = iElement.Name
        Dim count As Integer = -1
        Dim currNode As XmlNode = iElement
        Do While Not (currNode.PreviousSibling Is Nothing)
            currNode = currNode.PreviousSibling
            ' This must work for WAD and BEx Tags, check for NameAttribValue !!! see the above statement as well
            If currNode.NodeType = XmlNodeType.Element _
            AndAlso currNode.Name = sTagName _
            AndAlso CType(currNode, XmlElement).HasAttribute("name") _
            AndAlso CType(currNode, XmlElement).GetAttribute("name") = iNameAttributeValue Then
                count += 1
            End If
        Loop
        ' The node itself is the one after count + 1 like-named siblings.
        If count >= 0 Then
            Return (count + 2).ToString
        End If
        Return ""
    End Function

    ''' <summary>
    ''' returns the XpATH (Namespace qualified ) leading from #iParent, default (nothing) root node# to #iXMLNode#
    ''' </summary>
    ''' <param name="iXMLNode">The node the XPATH should point to</param>
    ''' <param name="iParent">The node the XPATH is measured from, nothing </param>
    ''' <remarks></remarks>
    Public Shared Function GetTagXPath(ByVal iXMLNode As XmlElement, ByVal iParent As XmlElement) As String
        If iXMLNode Is Nothing Then
            Return ""
        End If
        If iXMLNode.Name = String.Empty Then
            Return ""
        End If

        Dim IPXpath As String
        Dim r As String
        r = iXMLNode.Name

        'get tagname and tagposition
        Dim sTagName As String
        sTagName = iXMLNode.Name
        Dim sTagPosition As String
        Dim sName As String
        If iXMLNode.HasAttribute("name") Then
            sName = iXMLNode.GetAttribute("name")
        End If
        Dim sIndex As String = ""
        If iXMLNode.HasAttribute("index") Then
            sIndex = iXMLNode.GetAttribute("index")
        End If

        sTagPosition = countPrecedingSiblings(iXMLNode, sName)

        'build node id (last node)
        If sName <> String.Empty OrElse sIndex <> String.Empty Then
            r = r & "["
            If sName <> String.Empty Then
                r = r & "@name='" & sName & "'"
            End If
            If sName <> String.Empty AndAlso sIndex <> String.Empty Then
                r = r & " and "
            End If
            If sIndex <> String.Empty Then
                r = r & "@index='" & sIndex & "'"
            End If
            r = r & "]"
        End If

        ' < Probably never in use (WAD)
        'build node id with position if param has no name
        If sTagPosition <> String.Empty AndAlso sIndex = String.Empty Then
            r = r & "[" & sTagPosition & "]"
        End If

        'get parent construct default xpath and concat iXMLNode XPath
        If iXMLNode IsNot iParent AndAlso Not iXMLNode.Name = "" Then
            IPXpath = GetTagXPath(TryCast(iXMLNode.ParentNode, XmlElement), iParent)
            IPXpath = IPXpath + "/" + r
        Else
            IPXpath = r
        End If

        Return IPXpath
    End Function

    ''' <summary>
    ''' Called by xms:nsp()
    ''' </summary>
    ''' <param name="iStr">ISTR</param>
    ''' <returns>casted node <see cref="#ParamLazy" /></returns>         
    ''' <remarks>This function partly shadows out the functionality of the BEx-XMLDoc Class</remarks>
    Public Shared Function FakeInsertNSP(ByVal iStr As String, ByVal iPrefix As String, ByVal iNSURI As String) As XML.XmlElement

        Dim xString As String
        xString = iStr
        ' Text not starting with "<", including text with leading whitespace, yields Nothing.
        If xString.StartsWith("<") Then
            Dim i As Integer

            ' The first of '>', '/', ':' or space ends the first tag name. Example: "<abc
            ' x='1'/>" stops at 4 and becomes "<abc xmlns="uri"  x='1'/>".
            i = xString.IndexOfAny(New Char() {">"c, "/"c, ":"c, " "c}, 0)
            If i = -1 Then
                BExTrace.WriteLineFATAL("iStr not well-formed for nsp-insertion: ", iStr)
                Log.Debug.Fail("FATAL", "")
                Return Nothing
            End If
            ' A colon there means the first tag is already prefixed, which this method
            ' refuses.
            If xString(i) = ":" Then
                BExTrace.WriteLineFATAL("iStr does not start with nsp-less node(!), FATAL ", iStr)
                Log.Debug.Fail("FATAL", "")
                Return Nothing
            End If
            ' add xmlns Attribute
            xString = xString.Substring(0, i) & " xmlns=""" & iNSURI & """ " & xString.Substring(i)


            Dim iTmpDoc As New BExXMLDoc
            ' The default declaration puts every unprefixed tag of iStr in iNSURI; a parse
            ' error is not caught here.
            iTmpDoc.LoadXml(xString)
            ' Will fail if there is contamination
            BExXMLServices.BExXMLShared.ForcePrefix(iTmpDoc.DocumentElement, iPrefix, iNSURI)

            Return iTmpDoc.DocumentElement
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Retrieve the inner XML of the value Parameter or the Value attribute
    ''' The value Attribute is woefully prioritised against any value Parameters
    ''' </summary>
    ''' <param name="iParam"></param>
    ''' <returns>"internal" or nothing</returns>
    ''' <remarks></remarks>
    Private Shared Function getParamValueXMLContent(ByVal iParam As XmlElement, ByVal iNSURI As String) As String
        ' A value other than "internal" is returned as it is; "internal" marks content held in
        ' the first child.
        If iParam.HasAttribute("value") Then
            If iParam.GetAttribute("value") <> "internal" Then
                Return iParam.GetAttribute("value")
            End If
        End If

        Dim iTmpDoc As New BExXMLDoc(iParam.FirstChild)
        ' Will fail if there is contamination
        BExXMLServices.BExXMLShared.ForcePrefix(iTmpDoc.DocumentElement, "", iNSURI)
        Return iTmpDoc.OuterXml
    End Function
    ''' <summary>
    ''' If iStr contains nsp-less params a namespace for nsp-less params is faked temporarily, the iStr is parsed into an xml document
    ''' and the XML Tag(s) is (are) put into iParam and the value attribute is set to "internal"
    ''' 
    ''' </summary>
    ''' <param name="iParam">The node iStr is written to, must be EX_PARAM</param>
    ''' <param name="iStr">a string containing one or more like "<nothing/><tags/>"</param>
    ''' <param name="iNSURI">Namespace URI toa assign to nsp-less tags in iStr</param>
    ''' <remarks></remarks>
    Private Shared Sub setParameterXMLContent(ByVal iParam As Xml.XmlElement, ByVal iStr As String, ByVal iPrefix As String, ByVal iNSURI As String)

        Dim i As Xml.XmlElement

        i = FakeInsertNSP(iStr, iPrefix, iNSURI)
        ' Children are cleared before the result is checked, so when conversion yields Nothing
        ' the param ends with no children and its value unchanged.
        BExXMLShared.removeAllChildren(iParam)
        If i Is Nothing Then
            Exit Sub
        End If
        i = CType(iParam.OwnerDocument.ImportNode(i, True), XmlElement)
        ' With a Nothing reference node InsertBefore appends; after the clearing this is the
        ' only child.
        iParam.InsertBefore(i, Nothing)
        ' "internal" tells getParamValueXMLContent to read the child content.
        iParam.SetAttribute("value", "internal")

    End Sub

    Public Shared Sub setParameterXMLContent(ByVal iParam As Xml.XmlElement, ByVal iStr As String)

        Dim xd As BExXMLDoc = New BExXMLDoc
        Dim xn As Xml.XmlElement
        Try
            ' Loading comes before clearing, so text that is not XML leaves the param as it
            ' was; this overload never sets value to "internal".
            xd.LoadXml(iStr)
        Catch anException As System.Exception
            Log.Debug.Exception("Attempt to load nonxml as param value: " & iStr, anException)
            Exit Sub
        End Try
        xn = xd.DocumentElement
        BExXMLShared.removeAllChildren(iParam)
        xn = CType(iParam.OwnerDocument.ImportNode(xn, True), XmlElement)
        iParam.InsertBefore(xn, Nothing)
    End Sub

    ''' <summary>
    ''' returns the number of command node children this node has or 0
    ''' (used for CommandGroups )
    ''' </summary>
    Public Shared Function countCommandChildren(ByVal iXMLNode As XmlNode) As Integer
        Log.Debug.Assert(Not iXMLNode Is Nothing, "No information provided", "")
        Dim i As Integer
        ' Direct children only.
        For Each subNode As XmlNode In iXMLNode.ChildNodes
            If isCommandNode(subNode) Then
                i += 1
            End If
        Next
        Return i
    End Function
    ''' <summary>
    ''' returns the first command node child or nothing if no child is present
    ''' </summary>
    ''' <param name="iParentNode"></param>
    ''' <remarks></remarks>
    Public Shared Function getFirstCommandChild(ByVal iParentNode As XmlElement) As XmlElement
        Return getNthCommandChild(iParentNode, 0)
    End Function

    ''' <summary>
    ''' returns the iIndex-th command node child or nothing if no child is present
    ''' </summary>
    Public Shared Function getNthCommandChild(ByVal iXMLNode As XmlNode, ByVal iIndex As Integer) As XmlElement
        ' iIndex is zero-based among command children; an index past the last one gives
        ' Nothing.
        If iIndex < 0 Then
            Return Nothing
        End If
        Log.Debug.Assert(Not iXMLNode Is Nothing, "No information provided", "")
        Dim i As Integer
        Dim childN As XmlNode
        i = 0
        For Each subNode As XmlNode In iXMLNode.ChildNodes()
            If isCommandNode(subNode) Then
                If i = iIndex Then
                    childN = subNode
                    Exit For
                End If
                i += 1
            End If
        Next
        Return CType(childN, XmlElement)
    End Function

    Public Shared Function GetDPTechName(ByVal iDPNode As XmlElement, ByVal iDefaultValue As String) As String
        ' initial state
        Dim istate As String = WADsBIXDoc.Simple.getParameterValueOrDefault(iDPNode, wadconst.WADCN.C_Initial_State, WADConst.cNotValueRepresen)
        Dim sinfopnode As XmlElement = WADsBIXDoc.Simple.getParameterNode(iDPNode, wadconst.WADCN.C_Initial_State)
        ' Without an initial-state param the default is returned.
        If sinfopnode Is Nothing Then
            Return iDefaultValue
        End If
        ' The source name is a sub-param of the initial-state param named after the state;
        ' query views and views both read the view entry.
        Select Case istate
            Case wadconst.WADCN.C_QueryView, wadconst.WADCN.C_View
                Return WADsBIXDoc.Simple.getParameterValueOrDefault(sinfopnode, wadconst.WADCN.C_View, iDefaultValue)
            Case wadconst.WADCN.C_Query
                Return WADsBIXDoc.Simple.getParameterValueOrDefault(sinfopnode, wadconst.WADCN.C_Query, iDefaultValue)
            Case wadconst.WADCN.C_Selection_Object
                Return WADsBIXDoc.Simple.getParameterValueOrDefault(sinfopnode, wadconst.WADCN.C_Selection_Object, iDefaultValue)
            Case wadconst.WADCN.C_Infoprovider
                Return WADsBIXDoc.Simple.getParameterValueOrDefault(sinfopnode, wadconst.WADCN.C_Infoprovider, iDefaultValue)
            Case Else
                ' An unknown state, including a param without value, falls through to the
                ' default.
                Log.Debug.Fail("Unknown infoprovider type", "")
        End Select
        Return iDefaultValue
    End Function

    ''' <summary>
    ''' Copies a full tree
    ''' </summary>
    ''' <param name="isrcXMLNode"></param>
    ''' <param name="cParentNode"></param>
    ''' <param name="iGen">if Nothing, it is just cloned else it is converted to bi:#iGen#</param>
    ''' <remarks></remarks>
    Private Shared Function CloneNodeGeneric(ByVal isrcXMLNode As XmlNode, ByRef cParentNode As XmlNode, ByVal iGen As String) As XmlNode

        ' With no parent a new document is created and handed back through the ByRef
        ' parameter.
        If cParentNode Is Nothing Then

            If isrcXMLNode.NodeType = XmlNodeType.Document Then
                cParentNode = New BExXMLDoc
            Else
                cParentNode = New BExXMLDoc
            End If
        End If
        Dim xdoc As XmlDocument
        If cParentNode.NodeType = XmlNodeType.Document Then
            xdoc = CType(cParentNode, XmlDocument)
        Else
            xdoc = cParentNode.OwnerDocument
        End If
        Dim newNode As XmlNode
        If iGen = String.Empty Then
            ' Shallow import: attributes come along, children do not; callers add them one by
            ' one.
            newNode = xdoc.ImportNode(isrcXMLNode, False)
        Else
            ' An element cannot be renamed in place, so a new bi: element is built and the
            ' attributes are copied by qualified name.
            newNode = xdoc.CreateElement("bi:" & iGen, BINamespaceManager.WADNamespaceURI)
            Dim attrib As XmlAttribute
            For Each attrib In isrcXMLNode.Attributes
                CType(newNode, XmlElement).SetAttribute(attrib.Name, attrib.Value)
            Next
        End If

        cParentNode.AppendChild(newNode)
        Return newNode
    End Function

    ''' <summary>
    ''' copies a node including SUBTREE
    ''' </summary>
    ''' <param name="isrcXMLNode">Source Node (with Subtree)</param>
    ''' <param name="cPArentNode">Parent Node of Source Node in target Document</param>
    ''' <remarks></remarks>
    Private Shared Sub CloneAndCopyNode(ByVal isrcXMLNode As XmlNode, ByRef cPArentNode As XmlNode)

        If cPArentNode Is Nothing Then
            If isrcXMLNode.NodeType = XmlNodeType.Document Then
                cPArentNode = New XmlDocument(CType(isrcXMLNode, XmlDocument).NameTable)
            Else
                cPArentNode = New XmlDocument(isrcXMLNode.OwnerDocument.NameTable)
            End If
        End If
        Dim xdoc As XmlDocument
        If cPArentNode.NodeType = XmlNodeType.Document Then
            xdoc = CType(cPArentNode, XmlDocument)
        Else
            xdoc = cPArentNode.OwnerDocument
        End If
        ' Used for text, CDATA and comments; a shallow import still keeps their content.
        Dim newEl As XmlNode = xdoc.ImportNode(isrcXMLNode, False)
        cPArentNode.AppendChild(newEl)
    End Sub
    ''' <summary>
    ''' Refines all tagnames 
    ''' </summary>
    ''' <param name="iXMLNode">The Node to be canonized</param>
    ''' <param name="iParentNode">the Parent node of the newly created node must exist and the Function returns it </param>
    ''' <param name="iParentNode"></param>
    ''' <remarks>Scope: WAD Namespace
    ''' A function performing the inverse function is DeCanonize
    ''' </remarks>
    Public Shared Function Canonize(ByVal iXMLNode As XmlNode) As XmlDocument
        ' Nothing as parent makes CloneNodeGeneric create the result document, which is
        ' returned.
        Return CType(Canonize(iXMLNode, Nothing), XmlDocument)
    End Function
    ''' <summary>
    ''' Refines all tagnames of the subtree and appends the result to iParentNode
    ''' </summary>
    Public Shared Function Canonize(ByVal iXMLNode As XmlNode, ByRef iParentNode As XmlNode) As XmlNode

        ' copies the tree as canonized DOM, smart but not so sweet: BExXmlDoc.basedocument contains the namespace definitions

        ' must never import nodes, only create from scratch
        ' shortname in the hashtable or namespaceprefix of bi
        ' works for Params: only: name, type
        If iXMLNode.NodeType = XmlNodeType.Document Then
            ' A document without root element gives Nothing.
            iXMLNode = CType(iXMLNode, XmlDocument).DocumentElement
            If iXMLNode Is Nothing Then Return Nothing
        End If

        Dim cNode As XmlNode
        Dim generic As String

        ' Tags outside the WAD namespace, and WAD tags not listed in WADShortNames.def, are
        ' copied unchanged.
        If iXMLNode.NamespaceURI <> BINamespaceManager.WADNamespaceURI OrElse Not wadconst.WADShortNames.def.ContainsKey(iXMLNode.LocalName) Then
            ' this is a extra tag in another Namespace and WAD Namespace Tag not in Config File
            cNode = CloneNodeGeneric(iXMLNode, iParentNode, Nothing)
        Else
            ' A listed tag becomes its generic tag and keeps its own local name as an
            ' attribute: name for "param", type otherwise. Example: a WAD tag X mapped to
            ' "item" becomes <bi:item type="X">.
            generic = wadconst.WADShortNames.def.Item(iXMLNode.LocalName)
            cNode = CloneNodeGeneric(iXMLNode, iParentNode, generic)
            Select Case generic
                Case "param"
                    ' Set after the attributes were copied, so an existing name or type
                    ' attribute is overwritten.
                    CType(cNode, XmlElement).SetAttribute("name", iXMLNode.LocalName)
                    CType(cNode, XmlElement).Prefix = "bi"
                Case "command"
                    CType(cNode, XmlElement).SetAttribute("type", iXMLNode.LocalName)
                    CType(cNode, XmlElement).Prefix = "bi"
                Case "item"
                    CType(cNode, XmlElement).SetAttribute("type", iXMLNode.LocalName)
                    CType(cNode, XmlElement).Prefix = "bi"
                Case "data_provider"
                    CType(cNode, XmlElement).SetAttribute("type", iXMLNode.LocalName)
                    CType(cNode, XmlElement).Prefix = "bi"
                Case Else
                    Log.Trace.Fail("Unknown generic tag type : " & generic, "")
            End Select
        End If
        Dim cChildNode As XmlNode
        For Each cChildNode In iXMLNode.ChildNodes()
            If TypeOf cChildNode Is XmlElement Then
                Canonize(cChildNode, cNode)
            Else
                ' move up cdata,texts, comments
                CloneAndCopyNode(cChildNode, cNode)
            End If
        Next

        ' Returns iParentNode, not the new node; for a top-level call with Nothing that is the
        ' newly created document.
        Return iParentNode
    End Function

    ''' <summary>
    ''' Refines all tagnames 
    ''' </summary>
    ''' <param name="iXMLNode">The Node to be canonized</param>
    ''' <param name="iParentNode">the Parent node of the newly created node, may be Nothing to receive a new tree method must exist and the Function returns it </param>
    ''' <remarks>Scope: WAD Namespace
    ''' A function performing the inverse function is DeCanonize
    ''' </remarks>
    Public Shared Function DeCanonize(ByVal iXMLNode As XmlNode, Optional ByVal iParentNode As XmlNode = Nothing) As XmlNode

        ' copies the tree as canonized DOM, smart but not so sweet: BExXmlDoc.basedocument contains the namespace definitions

        ' must never import nodes, only create from scratch
        ' shortname in the hashtable or namespaceprefix of bi
        ' works for Params: only: name, type
        If iXMLNode.NodeType = XmlNodeType.Document Then
            iXMLNode = CType(iXMLNode, XmlDocument).DocumentElement
            If iXMLNode Is Nothing Then Return Nothing
        End If

        Dim cNode As XmlNode
        Dim idname As String = "" ' id or generic name

        If iXMLNode.NamespaceURI <> BINamespaceManager.WADNamespaceURI OrElse Not (iXMLNode.LocalName = "param" OrElse iXMLNode.LocalName = "item" OrElse iXMLNode.LocalName = "command" OrElse iXMLNode.LocalName = "data_provider") Then
            ' this is a extra tag in another Namespace and WAD Namespace Tag not in Config File
            cNode = CloneNodeGeneric(iXMLNode, iParentNode, Nothing)
        Else
            ' param is keyed by its name attribute, item, command and data_provider by type.
            Select Case iXMLNode.LocalName
                Case "param"
                    idname = "name"
                Case "item", "command", "data_provider"
                    idname = "type"
                    ' tagtype name attribute
                Case Else
                    Log.Trace.Fail("not implemented? ", "")
                    ' fail. do nothing point
            End Select
            ' decanonize params if attribute is there 
            If idname <> String.Empty _
            AndAlso wadconst.WADShortNames.def.ContainsKey(CType(iXMLNode, XmlElement).GetAttribute(idname)) Then
                ' Only values listed in WADShortNames.def turn back into tag names, and the
                ' key attribute is dropped. Example: <bi:param name="X"> becomes <bi:X>. Other
                ' values stay generic.
                cNode = CloneNodeGeneric(iXMLNode, iParentNode, CType(iXMLNode, XmlElement).GetAttribute(idname))
                CType(cNode, XmlElement).RemoveAttribute(idname)
            Else
                cNode = CloneNodeGeneric(iXMLNode, iParentNode, Nothing)
            End If

        End If
        Dim cChildNode As XmlNode
        For Each cChildNode In iXMLNode.ChildNodes()
            If TypeOf cChildNode Is XmlElement Then
                DeCanonize(cChildNode, cNode)
            Else
                ' move up cdata,texts, comments
                CloneAndCopyNode(cChildNode, cNode)
            End If

        Next

        ' iParentNode is ByVal, but CloneNodeGeneric fills this local copy, so a call with
        ' Nothing returns the new document.
        Return iParentNode
    End Function
    ''' <summary>
    ''' Removes the NSP Declaration (if it matches a template)
    ''' </summary>
    ''' <remarks>template is <$BINamespaceManager.StandardBINamespaceDeclaration /></remarks>
    Public Shared Function StripBINSPDeclaration(ByVal iString As String) As String
        ' Only the exact form with one leading space and double quotes is removed.
        Return iString.Replace(" xmlns:bi=""" & BINamespaceManager.WADNamespaceURI & """", "")
    End Function
    ''' <summary>
    ''' gets the primary datapro[iDPNode]
    ''' </summary>
    ''' <param name="ixmlnode">may be param or item node</param>
    ''' <returns>the datapro</returns>        
    ''' <remarks>does NOT work on item or param with Servervalues!</remarks>
    Public Shared Function getPrimaryDPName(ByVal ixmlnode As XmlElement) As String
        ' This is used to evaluate the parameter ITEM_DataProvider
        Return WADsBIXDoc.Simple.getParameterValueOrDefault(ixmlnode, wadconst.WADCN.C_data_provider_ref, WADConst.cNotValueRepresen)
    End Function

    Enum EnumNameType
        DPName = 1
        ItemName = 2
    End Enum

    ''' <summary>
    ''' Assures that iNode is an Mitem- or a Param Node
    ''' </summary>
    ''' <mkdoc></mkdoc>
    Public Shared Function GetNameType(ByVal iNode As XmlElement) As EnumNameType
        Log.Trace.Assert(Not iNode Is Nothing, "No information provided")
        ' Everything that is not a data_provider, params included, counts as an item name.
        If iNode.LocalName = "data_provider" Then
            Return EnumNameType.DPName
        Else
            Return EnumNameType.ItemName
        End If
    End Function
    ''' <summary>
    ''' Returns a default name depending on the passed prefix
    ''' </summary>
    ''' <param name="iType">The default prefix to be passed (itemtype)</param>
    ''' <remarks></remarks>
    ''' 
    Private Shared Function GetShortNameProposal(ByVal iType As String) As String
        ' Known types take the stored short name; unknown ones get one built and stored.
        If sShortNames.ContainsKey(iType) Then
            Return CStr(sShortNames.Item(iType))
        Else
            Return ConstructNewShortName(iType)
        End If
    End Function

    Private Shared Function ConstructNewShortName(ByVal iType As String) As String
        ' construct short name
        Dim n1stLetter As String = iType.Substring(0, 1)
        Dim n1stFirstTwo As String = iType.Substring(0, 2)
        For i As Integer = 1 To iType.Length - 1
            If iType(i - 1) = "_"c Then
                n1stLetter &= iType(i)
                n1stFirstTwo &= iType(i)
            ElseIf i > 1 AndAlso iType(i - 2) = "_"c Then
                n1stFirstTwo &= iType(i)
            End If
        Next
        ' The table is checked again under the lock because another thread may have stored
        ' this type meanwhile.
        SyncLock (sShortNames) ' Sync.If does not increase insert time for short names
            If sShortNames.ContainsKey(iType) Then
                Return CStr(sShortNames.Item(iType))
            Else
                ' A short name already used by another type is not reused; when both forms are
                ' taken the full type name is returned and nothing is stored.
                If Not sShortNames.ContainsValue(n1stLetter) Then
                    sShortNames.Add(iType, n1stLetter)
                    Return n1stLetter
                End If
                If Not sShortNames.ContainsValue(n1stFirstTwo) Then
                    sShortNames.Add(iType, n1stFirstTwo)
                    Return n1stFirstTwo
                End If
            End If
        End SyncLock
        Return iType
    End Function

    ''' <param name="ixDoc">The Document in which the names are unique</param>
    ''' <param name="iNameType">type of name we want to check for</param>
    ''' <param name="iPrefix">the name prefix that is to be checked for</param>        
    ''' <remarks></remarks>
    Public Shared Function GenerateInitialName(ByVal ixDoc As XmlDocument, ByVal iNameType As EnumNameType, Optional ByVal iPrefix As String = Nothing) As String
        Dim sNameProposal As String
        Dim idx As Integer
        Select Case iNameType
            Case EnumNameType.DPName


                Select Case iPrefix
                    Case "DATA_AREA_DATA_PROVIDER"
                        iPrefix = "DP"
                    Case "DATA_AREA_DATA_PROVIDER"
                        iPrefix = "DA"
                    Case "SELECTOR_DATA_PROVIDER"
                        iPrefix = "FI"
                    Case Else
                        iPrefix = "DP"
                End Select
                iPrefix = "DP"
            Case Else
                ' With proposals on, known item types map to their short names, e.g.
                ' "CHART_ITEM" becomes "CHA".
                If wadconst.PubSettings.AppSettings.ShortNameProposals AndAlso Not String.IsNullOrEmpty(iPrefix) Then
                    iPrefix = GetShortNameProposal(iPrefix)
                End If
        End Select
        ' An empty or missing prefix becomes "ITEM".
        If String.IsNullOrEmpty(iPrefix) Then
            iPrefix = "ITEM"
        End If
        If iPrefix.Length > 27 Then
            iPrefix = iPrefix.Substring(0, 27)
        End If
        idx = 1
        sNameProposal = iPrefix & "_" & idx.ToString
        ' Numbers count up from 1 until the name is free; with CHA_1 and CHA_2 taken the
        ' proposal is CHA_3.
        Do Until IsUniqueName(ixDoc, iNameType, sNameProposal, Nothing)
            idx += 1
            sNameProposal = iPrefix & "_" & idx.ToString
        Loop
        Return sNameProposal
    End Function

    Public Shared Function IsLegalName(ByVal iNameType As WADsBIXDoc.EnumNameType, ByVal iNameProposal As String) As Boolean
        ' must not be Empty String
        If iNameProposal = String.Empty Then
            Return False
        End If
        ' must not start or end with '_'
        If iNameProposal.EndsWith("_") Or iNameProposal.StartsWith("_") Then
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Determine if a name in an XMLDoc is Unique
    ''' </summary>
    ''' <param name="ixDoc">The XMLDoc to check in or Nothing for the other form (next Function)</param>
    ''' <param name="iNameType">What kind of uniqueness should be checked for ?</param>
    ''' <param name="iNameProposal">Name proposal or naem to check on uniqueness</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsUniqueName(ByVal ixDoc As XmlDocument, ByVal iNameType As WADsBIXDoc.EnumNameType, ByVal iNameProposal As String, Optional ByVal iCurrentNode As XmlElement = Nothing) As Boolean
        ' check current names in DOM
        Dim colDP As XmlNodeList
        Dim colMI As XmlNodeList
        Dim lXDoc As XmlDocument
        ' Without ixDoc, iCurrentNode supplies the document and must not be Nothing.
        If ixDoc Is Nothing Then
            lXDoc = iCurrentNode.OwnerDocument

        Else
            lXDoc = ixDoc
        End If
        ' Empty names and names containing "?" are reported unique without lookup.
        If iNameProposal = String.Empty OrElse iNameProposal.IndexOf("?") > -1 Then
            Return True
        End If
        Select Case iNameType
            Case WADsBIXDoc.EnumNameType.DPName
                ' Items and data providers share one name space, so a name held by the other
                ' kind is never unique.
                colDP = lXDoc.SelectNodes("//bi:data_provider[@name='" & iNameProposal & "']", bi.et.wad.wadconst.BINamespaceManager.xmlnsmgr)
                colMI = lXDoc.SelectNodes("//bi:item[@name='" & iNameProposal & "']", bi.et.wad.wadconst.BINamespaceManager.xmlnsmgr)
                If Not (colMI Is Nothing) AndAlso colMI.Count > 0 Then
                    Return False
                End If
            Case WADsBIXDoc.EnumNameType.ItemName
                colDP = lXDoc.SelectNodes("//bi:item[@name='" & iNameProposal & "']", bi.et.wad.wadconst.BINamespaceManager.xmlnsmgr)
                colMI = lXDoc.SelectNodes("//bi:data_provider[@name='" & iNameProposal & "']", bi.et.wad.wadconst.BINamespaceManager.xmlnsmgr)
                If Not (colMI Is Nothing) AndAlso colMI.Count > 0 Then
                    Return False
                End If
            Case Else
                Log.Trace.Assert(False, "No information provided")
        End Select
        If colDP Is Nothing Or colDP.Count = 0 Then
            ' ok
            Return True
        End If
        ' Two or more holders mean the name is already duplicated.
        If colDP.Count > 1 Then
            Return False
        End If
        ' last case 
        If Not iCurrentNode Is Nothing AndAlso colDP.Item(0) Is iCurrentNode Then
            Return True
        ElseIf colDP.Count > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Moves the children of a collection around thus they are ordered according to their
    ''' index-attribute
    ''' </summary>
    ''' <param name="iNode"></param>
    ''' <remarks></remarks>
    Public Shared Sub AlignCollectionMembersByIndex(ByVal iNode As XmlElement)
        ' Every param child must carry an integer index attribute, or CInt throws.
        Dim i, index As Integer
        Dim aChildNode As XmlNode
        Dim prevNode As XmlNode
        Dim aChildNodeByIndex As Hashtable
        Dim aIndexSort As ArrayList
        aChildNodeByIndex = New Hashtable
        aIndexSort = New ArrayList
        Dim bOutOfOrder As Boolean = False
        'check uniqueness of indices
        AssureUniqueCollectionMemberIndices(iNode)

        ' Duplicates were renumbered just before, since the Hashtable keyed by index would
        ' throw on a repeated key.
        For Each aChildNode In iNode.ChildNodes
            If isParamNode(aChildNode) Then
                index = CInt(CType(aChildNode, XmlElement).GetAttribute("index"))
                aChildNodeByIndex.Add(index, aChildNode)
                ' The flag is set once an index is lower than the one before it; otherwise the
                ' children are already ascending and nothing moves.
                If i > index Then
                    bOutOfOrder = True
                End If
                i = index
                aIndexSort.Add(index)
            End If
        Next


        If Not bOutOfOrder Then
            Exit Sub
        End If

        ' Sort (make sure the indices are sorted, they may be numbered differently from the order of the children
        aIndexSort.Sort()

        prevNode = Nothing
        ' InsertAfter with Nothing puts the node first, then each next one goes after the
        ' previous, so params end at the front in index order with other children after them.
        ' Example: indices 3,1,2 become 1,2,3.
        For Each index In aIndexSort
            aChildNode = CType(aChildNodeByIndex.Item(index), XmlNode)
            ' I'm going to use System.Xml.XmlNode.insertAfter to == move the child, not re-create it
            prevNode = iNode.InsertAfter(aChildNode, prevNode)
        Next
    End Sub


    ' Makes sure that there are no child nodes which have identical index values.
    ' CAUTION: this does not necessarily align the indices of the current set of items with the range(start value, start value + <number of Children>)
    Public Shared Sub AssureUniqueCollectionMemberIndices(ByVal iNode As XmlElement)
        Dim index As Integer
        Dim aChildNode As XmlNode
        Dim IndexList As ArrayList

        IndexList = New ArrayList
        If iNode.ChildNodes Is Nothing Then Exit Sub
        For Each aChildNode In iNode.ChildNodes
            If isParamNode(aChildNode) Then
                index = CInt(CType(aChildNode, XmlElement).GetAttribute("index"))
                ' The first holder of an index keeps it; later ones get the lowest index no
                ' param uses. Example: 1,1,3 becomes 1,2,3.
                If IndexList.Contains(index) Then
                    ' GetNextFreeIndex reads the current tree, so an index just assigned is
                    ' already taken for the next duplicate.
                    CType(aChildNode, XmlElement).SetAttribute("index", GetNextFreeIndex(iNode).ToString)
                    Continue For
                Else
                    IndexList.Add(index)
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the lowest index not yet used by a parameter child
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function GetNextFreeIndex(ByVal iParentTagNode As XmlElement) As Integer
        Log.Debug.Assert(Not iParentTagNode Is Nothing, "No information provided", "")
        Dim i As Integer

        ' Indices are 1-based; only direct bi:param children are looked at.
        For i = 1 To 9999
            If iParentTagNode.SelectSingleNode("bi:param[@index='" & i.ToString & "']", wadconst.BINamespaceManager.xmlnsmgr) Is Nothing Then
                Return i
            End If
        Next
        Log.Debug.Assert(False, "Index > 9999, Index Space Exhausted", "")
    End Function


#Region "experimental stuff if it is to go somewhere else you can can it"
    Public Class WADTagLocation
        ''' <summary>
        ''' Usesd by getTagLocation to count the number of elements in a subtree with a given name
        ''' that preceed the node
        ''' </summary>
        ''' <param name="iNode"></param>
        ''' <param name="iName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function countPrecedingSiblingWithName(ByVal iNode As XmlNode, ByVal iName As String) As Integer
            Dim pnn As XmlNode = iNode
            If pnn Is Nothing Then
                Return 0
            End If
            Dim count As Integer = 0
            Do While Not pnn.PreviousSibling Is Nothing
                pnn = pnn.PreviousSibling
                ' Compares qualified names, so the same local name under another prefix does
                ' not count.
                If pnn.NodeType = XmlNodeType.Element AndAlso pnn.Name = iName Then
                    count += 1
                End If
            Loop
            Return count
        End Function

        ''' <summary>
        ''' Usesd by getTagLocation to count the number of elements in a subtree
        ''' that preceed the node
        ''' </summary>
        ''' <param name="iNode"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function CountPrecedingSiblings(ByVal iNode As XmlNode) As Integer
            Dim pnn As XmlNode = iNode
            If pnn Is Nothing Then
                Return 0
            End If
            Dim count As Integer = 0
            Do While Not pnn.PreviousSibling Is Nothing
                pnn = pnn.PreviousSibling
                If pnn.NodeType = XmlNodeType.Element Then
                    count += 1
                End If
            Loop
            Return count
        End Function


        ''' <summary>
        ''' returns the XpATH leading from default (nothing) root node to #iXMLNode#
        ''' </summary>
        ''' <param name="iXMLNode"></param>
        ''' <remarks></remarks>
        ''' <remarks>Rewrite to XML Namespaces</remarks>
        Public Shared Function GetTagLocation(ByVal iXMLNode As XmlNode) As String
            ' Builds "tag[k|p|id]" steps from the root down, where k is the position among
            ' same-named siblings and p among all element siblings, both from 1. Example: the
            ' third bi:item, fifth element, named CHART_1 gives "bi:item[3|5|@id='CHART_1']".
            ' The result is a location string, not an XPath.
            If iXMLNode Is Nothing Then
                Return ""
            End If
            If iXMLNode.Name = String.Empty Then
                Return ""
            End If

            Dim IPXpath As String
            Dim r As String
            r = iXMLNode.Name & "["

            'get tagname and tagposition
            Dim sTagName As String
            sTagName = iXMLNode.Name
            Dim sIndex, sPos As Integer
            sIndex = 1 + countPrecedingSiblingWithName(iXMLNode, sTagName)
            sPos = 1 + CountPrecedingSiblings(iXMLNode)
            r = r & sIndex.ToString & "|" & sPos.ToString & "|"

            'build node id (last node)
            Dim sID As String
            ' An id attribute wins; otherwise data_provider and item use name, command uses
            ' type and param uses name.
            If iXMLNode.NodeType = XmlNodeType.Element Then
                'get id of node
                sID = CType(iXMLNode, XmlElement).GetAttribute("id", "")
                If sID <> String.Empty Then
                    r = r & "@id='" & sID & "'"
                Else
                    Dim nt As String = iXMLNode.LocalName

                    Select Case nt
                        Case "data_provider", "item"
                            sID = CType(iXMLNode, XmlElement).GetAttribute("name")
                            ' add nametests etc for relevant tags
                            If sID <> String.Empty Then
                                r = r & "@id='" & sID & "'"
                            End If
                        Case "command"
                            sID = CType(iXMLNode, XmlElement).GetAttribute("type")
                            ' add nametests etc for relevant tags
                            If sID <> String.Empty Then
                                r = r & "@type='" & sID & "'"
                            End If
                        Case "param"
                            ' add nametests etc for relevant tags
                            sID = CType(iXMLNode, XmlElement).GetAttribute("name")
                            If sID <> String.Empty Then
                                r = r & "@name='" & sID & "'"
                            End If
                    End Select
                End If
            End If
            r = r + "]"

            If Not iXMLNode.ParentNode Is Nothing Then
                iXMLNode = iXMLNode.ParentNode
                'get parent construct default xpath and concat iXMLNode XPath
                If iXMLNode IsNot Nothing AndAlso Not iXMLNode.Name = "" AndAlso Not iXMLNode.NodeType = XmlNodeType.Document Then
                    IPXpath = GetTagLocation(iXMLNode)
                    IPXpath = IPXpath + "/" + r
                Else
                    IPXpath = r
                End If
            Else
                IPXpath = r
            End If

            Return IPXpath
        End Function
        ''' <summary>
        ''' returns the Fairly unambiguous Location Path of the Node
        ''' </summary>
        ''' <param name="iXMLNode"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ''' <remarks>Rewrite to XML Namespaces</remarks>
        Public Shared Function GetTagLocation(ByVal iXMLNode As XPathNavigator) As String
            If iXMLNode Is Nothing Then
                Return ""
            End If
            If iXMLNode.Name = String.Empty Then
                Return ""
            End If

            Dim IPXpath As String
            Dim r As String
            r = iXMLNode.Name & "["

            'get tagname and tagposition
            Dim sTagName As String
            sTagName = iXMLNode.Name
            Dim sIndex, sPos As Integer
            ' Same counts as the XmlNode form, taken with XPath on the navigator.
            sIndex = CInt(iXMLNode.Evaluate("1+count(./preceding-sibling::*[name()='" & sTagName & "'])"))
            sPos = CInt(iXMLNode.Evaluate("1+count(./preceding-sibling::*)"))
            r = r & sIndex.ToString & "|" & sPos.ToString & "|"

            'build node id (last node)
            Dim sID As String
            'get id of node
            sID = iXMLNode.GetAttribute("id", "")

            If sID = "" Then
                sID = iXMLNode.GetAttribute("name", "")
            End If

            If sID <> String.Empty Then
                r = r & "@id='" & sID & "'"
            End If
            r = r + "]"

            ' MoveToParent moves the caller's navigator; pass a clone to keep its position.
            If iXMLNode.MoveToParent <> False Then

                ' get parent node
                'get parent construct default xpath and concat iXMLNode XPath
                If iXMLNode.Name <> "" Then
                    IPXpath = GetTagLocation(iXMLNode)
                    IPXpath = IPXpath + "/" + r
                Else
                    IPXpath = r
                End If
            Else
                IPXpath = r
            End If

            Return IPXpath
        End Function


        ''' <summary>
        ''' not in use, advantage: fill up data members, deprecated by the following class
        ''' </summary>
        ''' <remarks></remarks>
        Friend Structure WADMDItemLocation
            ' First seach with Wildcards for OBJECic and type
            ' per name if type is speciied, else per id
            'if type is "*", it is assumed to be repository, else report
            Public OBJECTCAT As String
            'If type is not "*', it is assumed to be report if 
            Public MDITEMTYPE As String
            Public ID As String
            Public DEPTH As Integer
            Public TagLocation As String
            Public Overrides Function ToString() As String
                ' Fields joined with ':' in this order.
                Return OBJECTCAT & ":" & MDITEMTYPE & ":" & ID & ":" & TagLocation & ":" & DEPTH.ToString
            End Function
        End Structure
    End Class
#End Region

End Class
