' Converts between bi:text elements in an XML tree and an inline notation
' "[bi:text;name=value;...;text]" carried in plain text nodes. biTextNodesToString walks a node,
' its later siblings and all their descendants, serializing each bi:text element via
' biTextNodeToString and replacing it with a text node. textNodesToBiText walks the same way and
' passes every text node to textNodeToBIText, which splits its content with the shared pattern
' into strings and new bi:text elements. A "]" inside element text is swapped for the cBracketUC
' literal when serializing and restored when parsing, so the notation's own terminator stays
' unambiguous.
Option Explicit On
Imports System.Xml, System.Collections, System.Text.RegularExpressions
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.common.appl

Public Class WADsBIText

#Region "Constants"


    ''' <summary>
    ''' Literal six-character marker, not a character escape, since VB string literals do not
    ''' interpret backslash sequences; it replaces "]" in serialized text.
    ''' </summary>
    Private Const cBracketUC As String = "\u002C"

#End Region


    ''' <summary>
    ''' Groups 1 and 2 hold the required first attribute name and value, groups 4 and 5 an optional
    ''' second pair, and group 6 the text up to the closing bracket; values must be letters, digits
    ''' or underscores, and at most two attributes are recognized.
    ''' </summary>
    Private Shared sTextMap As New Regex("\[bi:text;([^=]+)=([a-z0-9A-Z_]+);(([^=\]]+)=([a-z0-9A-Z_]+);)?([^\]]*)]")

    Public Shared Function hasBWText(ByVal iNode As XmlElement) As Boolean
        ' True when the node itself or any descendant is a bi:text element, with the prefix
        ' resolved through the shared namespace manager.
        Return iNode.SelectSingleNode("descendant-or-self::bi:text", WADConst.BINamespaceManager.xmlnsmgr) IsNot Nothing
    End Function


    Private Shared Function isBiTextNode(ByVal iXMLNode As XmlNode) As Boolean

        ' Matches on local name and namespace URI, so any prefix bound to that namespace
        ' qualifies.
        If iXMLNode.NodeType <> XmlNodeType.Element OrElse _
           iXMLNode.LocalName <> "text" OrElse _
           iXMLNode.NamespaceURI <> WADConst.cNameSpaceWADBISP Then
            Return False
        End If

        Return True

    End Function


    ''' <summary>
    ''' Returns how many bi:text elements were replaced across the node, its later siblings and all
    ''' their descendants; a null node ends each branch of the recursion with 0.
    ''' </summary>
    Public Shared Function biTextNodesToString(ByVal iXMLNode As XmlNode, Optional ByVal iTechMode As Boolean = False) As Integer

        If iXMLNode Is Nothing Then
            Return 0
        End If

        Dim lFirstChild As XmlNode
        Dim lNextSibling As XmlNode

        ' Both neighbours are captured before any replacement, so the walk still continues from
        ' the original positions after this node leaves the tree.
        lNextSibling = iXMLNode.NextSibling
        lFirstChild = iXMLNode.FirstChild
        biTextNodesToString = 0

        ' Processing the actual node here :

        If iXMLNode.NodeType = XmlNodeType.Element _
        AndAlso isBiTextNode(iXMLNode) Then

            biTextNodeToTextNode(CType(iXMLNode, XmlElement), iTechMode)
            biTextNodesToString = biTextNodesToString + 1
        End If

        ' Recursive call on siblings/children

        biTextNodesToString = biTextNodesToString + biTextNodesToString(lNextSibling, iTechMode)
        biTextNodesToString = biTextNodesToString + biTextNodesToString(lFirstChild, iTechMode)

    End Function

    ''' <summary>
    ''' Counts every text node visited, whether or not it held any bracket notation.
    ''' </summary>
    Public Shared Function textNodesToBiText(ByVal iXMLNode As XmlNode) As Integer

        If iXMLNode Is Nothing Then
            Return 0
        End If

        Dim lFirstChild As XmlNode
        Dim lNextSibling As XmlNode

        lNextSibling = iXMLNode.NextSibling
        lFirstChild = iXMLNode.FirstChild
        textNodesToBiText = 0

        ' Processing the actual node here :

        If iXMLNode.NodeType = XmlNodeType.Text Then

            textNodeToBIText(CType(iXMLNode, XmlText))
            textNodesToBiText = textNodesToBiText + 1

        End If

        ' Recursive call on siblings/children

        textNodesToBiText = textNodesToBiText + textNodesToBiText(lNextSibling)
        textNodesToBiText = textNodesToBiText + textNodesToBiText(lFirstChild)

    End Function

    Public Shared Function replaceBWTextString(ByVal iNode As XmlNode, ByVal iRecurse As Boolean, ByVal cHashMap As Hashtable) As Boolean
    End Function

    Public Shared Function biTextNodeToString(ByVal ibiTextNode As XmlElement, ByVal iTechMode As Boolean) As String

        Dim lText As String = ibiTextNode.InnerText

        'Focus tag doesn't have a text content, just an attribute
        Dim lAtt As XmlAttribute
        ' Attributes are written in document order; for example, k="v" with text "xy" gives
        ' "[bi:text;k=v;xy]".
        Dim lFirstTag As String = "[bi:text;"
        For Each lAtt In ibiTextNode.Attributes
            lFirstTag = lFirstTag & lAtt.Name & "=" & lAtt.Value & ";"
        Next

        ' InnerText joins all descendant text, so any nested markup inside the element is
        ' flattened.
        biTextNodeToString = lFirstTag & escapeBracket(lText) & "]"

    End Function


    Private Shared Function texttoBINode(ByVal iString As String, ByVal iAnyNode As XmlNode) As XmlElement
        Dim lRfMatch As Match = sTextMap.Match(iString)
        If lRfMatch Is Nothing Or Not lRfMatch.Success Then
            Return Nothing
        End If

        Dim lTextType As String = lRfMatch.Groups(1).Value
        Dim lTextTypeValue As String = lRfMatch.Groups(2).Value
        Dim lParameterType As String = lRfMatch.Groups(4).Value
        Dim lParameterValue As String = lRfMatch.Groups(5).Value
        Dim lTextValue As String = lRfMatch.Groups(6).Value

        lTextValue = unEscapeBracket(lTextValue)
        Dim lElement As XmlElement
        ' Created in the source node's document so that it can take that node's place directly.
        lElement = iAnyNode.OwnerDocument.CreateElement("bi", "text", WADConst.cNameSpaceWADBISP)

        lElement.SetAttribute(lTextType, lTextTypeValue)
        ' Group 4 is empty when the optional second pair was absent.
        If lParameterType <> String.Empty Then
            lElement.SetAttribute(lParameterType, lParameterValue)
        End If

        If lTextValue <> String.Empty Then
            lElement.InnerText = lTextValue
        End If

        texttoBINode = lElement
    End Function

    Private Shared Function texttoObjectList(ByVal iString As String, ByVal iAnyDocumentNode As XmlNode) As Object()
        Dim lLastIndex As Integer = 0
        Dim lRfMatch As Match = sTextMap.Match(iString, lLastIndex)
        Dim lObjectList As ArrayList = New ArrayList

        ' Example: "ab[bi:text;k=v;xy]cd" has one 16-character match at index 2, giving "ab", then
        ' a bi:text element with k="v" and text "xy", then the tail "cd" from lLastIndex 18.
        While Not lRfMatch Is Nothing AndAlso lRfMatch.Success
            If lRfMatch.Index > lLastIndex Then
                lObjectList.Add(iString.Substring(lLastIndex, lRfMatch.Index - lLastIndex))
            End If

            Dim lNewelement As XmlNode = texttoBINode(lRfMatch.Value, iAnyDocumentNode)
            lObjectList.Add(lNewelement)
            lLastIndex = lRfMatch.Index + lRfMatch.Length
            lRfMatch = lRfMatch.NextMatch
        End While

        ' lLastIndex stays 0 only when nothing matched, and the empty result then leaves the
        ' caller's node untouched.
        If lLastIndex > 0 Then
            If lLastIndex < iString.Length Then
                lObjectList.Add(iString.Substring(lLastIndex))
            End If
        Else
            Return New Object() {}
        End If

        Return lObjectList.ToArray()
    End Function

    Private Shared Function escapeBracket(ByVal iStr As String) As String
        Return (iStr.Replace("]", cBracketUC))
    End Function

    Private Shared Function unEscapeBracket(ByVal iStr As String) As String
        Return (iStr.Replace(cBracketUC, "]"))
    End Function

    Public Shared Function textNodeToBIText(ByVal iTextNode As XmlText, ByVal iNode As XmlElement) As XmlNode

        Log.Debug.Fail("NIY", "")

        'replace the text-node by the bind of the text and the reporting property
        Dim lBiNode As XmlElement = texttoBINode(iTextNode.InnerText, iTextNode)

        If lBiNode IsNot Nothing Then
            BExXMLShared.replaceNode(iTextNode, lBiNode)
        End If
        Return Nothing
    End Function

    Public Shared Function textNodeToBIText(ByVal iTextNode As XmlText) As XmlNode
        Dim lNewNode, lReturnValue, lLastNewNode As XmlNode
        Dim lObj As Object
        Dim lNewObjList() As Object = texttoObjectList(iTextNode.InnerText, iTextNode)
        lReturnValue = Nothing
        For Each lObj In lNewObjList
            If TypeOf lObj Is String Then
                lNewNode = iTextNode.OwnerDocument.CreateTextNode(lObj)
            Else
                Log.Debug.Assert(TypeOf lObj Is XmlNode AndAlso DirectCast(lObj, XmlNode).NodeType = XmlNodeType.Element, "No information provided", "")
                lNewNode = lObj
            End If

            ' The first piece takes the original node's place, and each later piece goes after the
            ' previous one, which keeps the original order.
            If lReturnValue Is Nothing Then
                lReturnValue = BExXMLShared.replaceNode(iTextNode, lNewNode)
                lLastNewNode = lReturnValue
            Else
                lLastNewNode.ParentNode.InsertAfter(lNewNode, lLastNewNode)
                lLastNewNode = lNewNode
            End If
        Next

        ' Nothing when the text held no notation, because the loop then never runs.
        Return lReturnValue
    End Function

    Public Shared Function biTextNodeToTextNode(ByVal inode As XmlElement, ByVal iTechMode As Boolean) As XmlNode

        Dim lNewText As String
        lNewText = biTextNodeToString(inode, iTechMode)
        ' Returns whatever replaceWithTextNode yields for the new text node.
        biTextNodeToTextNode = BExXMLShared.replaceWithTextNode(inode, lNewText)

    End Function

End Class 'WADsBIText
