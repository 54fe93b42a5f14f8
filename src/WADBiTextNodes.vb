' Converts a param element between two forms: a plain "value" attribute, or a bi:text child whose
' attributes hold lookup keys, flattened as "name=value;name=value". setCanonicText decides
' whether a node must be rewritten, and implSetCanonicText then picks the form through
' isCanonicString, building the child with toBiTextNode. toCanonicText and getDisplayText read a
' node back. The tech-name mode in the application settings makes the display text equal the
' canonic text.
Imports System.Xml
Imports System.Xml.XPath
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.wad
Imports com.sap.bi.et.wad.wadconst

Public Class WADBiTextNodes

    ''' <summary>
    ''' Returns True whenever the node was rewritten. The not-value marker, an empty node, or
    ''' tech-name mode always rewrite. Otherwise the node is rewritten only when its display text
    ''' differs from the new string.
    ''' </summary>
    Public Function setCanonicText(ByVal iParamNode as Xml.XmlElement, _
                                    byval iCanonicOrDirectString as String) as Boolean
        ' The marker clears any bi:text child and is stored as the value itself, bypassing the
        ' canonic check.
        If iCanonicOrDirectString = WADConst.cNotValueRepresen Then
            BExXMLShared.removeAllChildren(iParamNode)
            iParamNode.SetAttribute("value", WADConst.cNotValueRepresen)
            Return True

        End If
        ' A node with no real value is filled unconditionally.
        if isEmpty( iParamNode ) = True Then
            'Let if fill itself later
            implSetCanonicText(iParamNode, iCanonicOrDirectString)
            ' the node has been changed
            return True
        End If
        ' In tech-name mode the comparison below would test the canonic text against itself, so
        ' the node is rewritten directly.
        If PubSettings.AppSettings.BoolTechNameMode Then
            implSetCanonicText(iParamNode, iCanonicOrDirectString)
            Return True
        End If

        If GetDisplayText(iParamNode) <> iCanonicOrDirectString Then

            implSetCanonicText(iParamNode, iCanonicOrDirectString)
            Return True
        End if

        Return False

    End Function

	''' <summary>
	''' Empty means there is no "value" attribute, or the attribute holds the not-value marker.
	''' </summary>
	private shared function isEmpty( byval iparamnode as XmlElement ) as Boolean

		if iparamnode.HasAttribute( "value" ) = False then return true

		If iparamnode.GetAttribute( "value" ) = cNotValueRepresen then return true

		return false

	end function

    ''' <summary>
    ''' A canonic text becomes a bi:text child; any other text becomes the value, with no children.
    ''' </summary>
    private Shared Sub implSetCanonicText(ByVal iParamNode as XmlElement, _
                            ByVal iString As String)
        If isCanonicString(iString) Then
            toBiTextNode(iParamNode, iString)
        Else
            BExXMLShared.removeAllChildren(iParamNode)
            iParamNode.SetAttribute("value", iString)
        End If
    End Sub

    ''' <summary>
    ''' In tech-name mode this is the canonic text. Otherwise, for a param with no bi:text child, it
    ''' is the raw "value" attribute.
    ''' </summary>
    Public Shared Function getDisplayText(ByVal pParentNode As XmlNode) As String
        ' Will return Text Display String
        If PubSettings.AppSettings.BoolTechNameMode Then
            Return toCanonicText(pParentNode)
        End If

        If WADsBIXDoc.isParamNode(pParentNode) AndAlso _
                hasBiText(pParentNode) = False Then
            Return CType(pParentNode, XmlElement).GetAttribute("value")
        End If
    End Function

    ''' <summary>
    ''' The attribute=value pairs of the param's bi:text child joined by ";", else its value.
    ''' </summary>
    Public shared Function toCanonicText(ByVal iParamNode As XmlNode) As String
        If WADsBIXDoc.isParamNode(iParamNode) Then
            If Not hasBiText(iParamNode) Then Return CType(iParamNode, XmlElement).GetAttribute("value")
            Dim lPairs As New List(Of String)
            ' Attributes are read in document order, so bi:text with program="R" key="7" gives
            ' "program=R;key=7".
            For Each lAtt As XmlAttribute In iParamNode.SelectSingleNode("bi:text", BINamespaceManager.xmlnsmgr).Attributes
                lPairs.Add(lAtt.Name & "=" & lAtt.Value)
            Next
            Return String.Join(";", lPairs.ToArray)

        Else
            Log.Debug.Assert( false, "Not Implemented !", "" )
        End If
    End Function

    ''' <summary>
    ''' Replaces all children of the param with a single bi:text element built from the canonic
    ''' string. It returns True only for param nodes.
    ''' </summary>
    Public shared Function toBiTextNode( byval iParamNode as XmlElement, _
                            byval iString as String ) as Boolean
        if WADsBIXDoc.isParamNode( iParamNode ) Then
            BExXMLShared.removeAllChildren(iParamNode)
            Dim lText As XmlElement = iParamNode.OwnerDocument.CreateElement("bi", "text", WADConst.cNameSpaceWADBISP)
            ' Empty segments from ";;" or a trailing ";" are dropped. A value that itself contains
            ' ";" would be split here.
            For Each lPair As String In iString.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim lAt As Integer = lPair.IndexOf("="c)
                ' Splits at the first "=", so "key=a=b" gives key "a=b". Segments with no "=", or
                ' that start with "=", are skipped. Names and values are trimmed.
                If lAt > 0 Then lText.SetAttribute(lPair.Substring(0, lAt).Trim, lPair.Substring(lAt + 1).Trim)
            Next
            iParamNode.AppendChild(lText)
            Return True

        else
            Log.Debug.Assert( false, "Not Implemented !", "" )
        End If

    End Function

    ''' <summary>
    ''' A case-sensitive substring test anywhere in the string. "program=R;key=7" and
    ''' "msgclass=C;msgno=1" pass, while "Program=R" does not.
    ''' </summary>
    Public Shared Function isCanonicString(ByVal iString As String) As Boolean
        If (iString.IndexOf("program") >= 0 And iString.IndexOf("key") >= 0) OrElse _
            iString.IndexOf("localkey") >= 0 OrElse _
            (iString.IndexOf("msgclass") >= 0 And iString.IndexOf("msgno") >= 0) OrElse _
            iString.IndexOf("bextextkey") >= 0 Then
            Return True
        End if

        Return False
    End Function

    ''' <summary>
    ''' Looks only at direct children, through the shared bi namespace manager.
    ''' </summary>
    Public Shared Function hasBiText(ByVal iNode As XmlNode) As Boolean
        Return iNode.SelectSingleNode("bi:text", BINamespaceManager.xmlnsmgr) IsNot Nothing
    End Function
    ''' <summary>
    ''' True only for a param whose "name" is known to the metadata with ParamType "TEXT". Unknown
    ''' names give False.
    ''' </summary>
    Public Shared Function isBiTextCapableNode(ByVal iNode As XmlNode) As Boolean
        if WADsBIXDoc.isParamNode(iNode) = False then Return false

        dim lParamEntry as WADcMetadata.ParamEntry = _
                WADcMetadata.getParameter(CType(iNode, XmlElement).GetAttribute("name") )
        if lParamEntry is Nothing then return false

        if lParamEntry.ParamType = "TEXT" then return true

        return false
    End Function


End Class
