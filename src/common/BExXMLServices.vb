Imports System.Xml
Imports System.Text.RegularExpressions

Namespace Global.com.sap.bi.et.common.BExXMLServices

    ''' <summary>
    ''' The XML document of the designer.
    ''' </summary>
    Public Class BExXMLDoc
        Inherits XmlDocument

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' A document whose root element is a deep copy of iNode.
        ''' </summary>
        Public Sub New(ByVal iNode As XmlNode)
            MyBase.New()
            ' ImportNode with True makes a deep copy owned by this document, which AppendChild
            ' requires; iNode and its own document are left as they were.
            AppendChild(ImportNode(iNode, True))
        End Sub

        Public Sub LoadFileFN(ByVal iFN As String)
            ' Backslashes become the platform separator before loading.
            Load(BExFileServices.ResolveFilename(iFN))
        End Sub
    End Class

    ''' <summary>
    ''' Stateless helpers that edit XmlNode trees in place and build or follow relative paths
    ''' through them.
    ''' </summary>
    Public Class BExXMLShared

        ''' <summary>
        ''' Puts iNew in the place of iOld and returns it.
        ''' </summary>
        Public Shared Function replaceNode(ByVal iOld As XmlNode, ByVal iNew As XmlNode) As XmlNode
            ' iOld must have a parent; if iNew already sits in the tree, ReplaceChild first
            ' detaches it from there.
            iOld.ParentNode.ReplaceChild(iNew, iOld)
            Return iNew
        End Function

        Public Shared Function replaceWithTextNode(ByVal iEl As XmlElement, ByVal iText As String) As XmlNode
            ' The text node is created in iEl's own document, since ReplaceChild needs a node of
            ' the same document.
            Return replaceNode(iEl, iEl.OwnerDocument.CreateTextNode(iText))
        End Function

        Public Shared Sub removeAllChildren(ByVal iNode As XmlNode)
            ' Taking FirstChild again each time avoids walking the live ChildNodes list while it
            ' shrinks.
            While iNode.FirstChild IsNot Nothing
                iNode.RemoveChild(iNode.FirstChild)
            End While
        End Sub

        ''' <summary>
        ''' The children of iNode take its place.
        ''' </summary>
        Public Shared Sub StripNode(ByVal iNode As XmlNode)
            Dim lParent As XmlNode = iNode.ParentNode
            While iNode.FirstChild IsNot Nothing
                ' InsertBefore moves the first child out of iNode, so the loop ends once iNode is
                ' empty; order is kept, e.g. parent children A, N(x, y), B become A, x, y, B.
                lParent.InsertBefore(iNode.FirstChild, iNode)
            End While
            lParent.RemoveChild(iNode)
        End Sub

        ''' <summary>
        ''' Every element of namespace iURI in the subtree gets the prefix iPrefix.
        ''' </summary>
        Public Shared Sub ForcePrefix(ByVal iEl As XmlElement, ByVal iPrefix As String, ByVal iURI As String)
            If iEl.NamespaceURI = iURI Then
                ' Only the prefix changes; the namespace URI stays, which is why the match above
                ' compares URIs, not prefixes.
                iEl.Prefix = iPrefix
            End If
            ' Only element children are visited; text and comments keep their place, and a prefix
            ' change leaves the child list unchanged during the loop.
            For Each lChild As XmlNode In iEl.ChildNodes
                If TypeOf lChild Is XmlElement Then
                    ForcePrefix(CType(lChild, XmlElement), iPrefix, iURI)
                End If
            Next
        End Sub

        ''' <summary>
        ''' A relative path from iAncestor down to iNode that selects the node at the same place
        ''' in a tree of the same shape.
        ''' </summary>
        Public Shared Function ConstructXPATH(ByVal iNode As XmlNode, ByVal iAncestor As XmlNode) As String
            Dim lPath As String = String.Empty
            Dim lNode As XmlNode = iNode
            ' Stops at iAncestor itself; when iNode is iAncestor no step is built.
            While lNode IsNot Nothing AndAlso lNode IsNot iAncestor
                Dim lPos As Integer = 1
                Dim lSib As XmlNode = lNode.PreviousSibling
                While lSib IsNot Nothing
                    ' The position counts only earlier siblings with the same local name and
                    ' namespace, 1-based as in XPath; e.g. the third bi:item with other elements
                    ' between gives [3].
                    If lSib.NodeType = XmlNodeType.Element AndAlso lSib.LocalName = lNode.LocalName AndAlso lSib.NamespaceURI = lNode.NamespaceURI Then
                        lPos += 1
                    End If
                    lSib = lSib.PreviousSibling
                End While
                ' Matching by local-name() and namespace-uri() lets the path run without a
                ' namespace manager and whatever prefixes the other tree uses.
                Dim lStep As String = "*[local-name()='" & lNode.LocalName & "' and namespace-uri()='" & lNode.NamespaceURI & "'][" & lPos.ToString & "]"
                If lPath = String.Empty Then
                    lPath = lStep
                Else
                    ' Steps are prepended because the walk goes upward, e.g. parent step P and
                    ' child step C give "P/C".
                    lPath = lStep & "/" & lPath
                End If
                lNode = lNode.ParentNode
            End While
            ' "." selects iAncestor itself.
            If lPath = String.Empty Then Return "."
            Return lPath
        End Function

        ''' <summary>
        ''' The value of the attribute or the text of the element found; DBNull.Value when nothing
        ''' is found.
        ''' </summary>
        Public Shared Function GetXPATHValueOrDBNULL(ByVal iNode As XmlNode, ByVal iNSMgr As XmlNamespaceManager, ByVal iXPath As String) As Object
            ' The path may end in an element, an attribute or a text node.
            Dim lFound As XmlNode = iNode.SelectSingleNode(iXPath, iNSMgr)
            ' DBNull lets callers tell a missing node from an empty value.
            If lFound Is Nothing Then Return DBNull.Value
            ' An element yields InnerText, all descendant text joined; attributes and text nodes
            ' yield Value.
            If TypeOf lFound Is XmlElement Then Return lFound.InnerText
            Return lFound.Value
        End Function

        Public Shared Sub SetXPATHCreating(ByVal iNode As XmlNode, ByVal iNSMgr As XmlNamespaceManager, ByVal iXPath As String, ByVal iValue As String)
            Dim lSteps As List(Of String) = SplitSteps(iXPath)
            Dim lLast As String = lSteps(lSteps.Count - 1)
            ' A final attribute or text() step is not walked; it is set on the element the other
            ' steps reach, e.g. "bi:a/bi:b/@x" creates bi:a/bi:b as needed and then sets x.
            If lLast.StartsWith("@") OrElse lLast = "text()" Then lSteps.RemoveAt(lSteps.Count - 1)
            Dim lEl As XmlNode = WalkCreating(iNode, iNSMgr, lSteps)
            If lLast.StartsWith("@") Then
                CType(lEl, XmlElement).SetAttribute(lLast.Substring(1), iValue)
            Else
                ' InnerText replaces every child of the element with one text node.
                lEl.InnerText = iValue
            End If
        End Sub

        ''' <summary>
        ''' True when the value was missing or different and has been set.
        ''' </summary>
        Public Shared Function SetXPATHCreatingIfDistinct(ByVal iNode As XmlNode, ByVal iNSMgr As XmlNamespaceManager, ByVal iXPath As String, ByVal iValue As String) As Boolean
            Dim lOld As Object = GetXPATHValueOrDBNULL(iNode, iNSMgr, iXPath)
            ' A missing node always leads to a write, even for an empty iValue; a present equal
            ' value, "" included, returns False without touching the tree.
            If lOld IsNot DBNull.Value AndAlso CStr(lOld) = iValue Then Return False
            SetXPATHCreating(iNode, iNSMgr, iXPath, iValue)
            Return True
        End Function

        Public Shared Function SetXPATHCreatingElement(ByVal iNode As XmlNode, ByVal iNSMgr As XmlNamespaceManager, ByVal iXPath As String) As XmlElement
            ' Every step is walked or created and the last element reached is returned.
            Return CType(WalkCreating(iNode, iNSMgr, SplitSteps(iXPath)), XmlElement)
        End Function

        ''' <summary>
        ''' Follows the steps from iNode; an element step that finds nothing creates the element,
        ''' with the attributes its predicate names, e.g. bi:param[@name='A' and @index='2'].
        ''' </summary>
        Private Shared Function WalkCreating(ByVal iNode As XmlNode, ByVal iNSMgr As XmlNamespaceManager, ByVal iSteps As List(Of String)) As XmlNode
            Dim lCurrent As XmlNode = iNode
            For Each lStep As String In iSteps
                ' An existing match is reused, so only missing steps are created and repeating a
                ' call reaches the same nodes.
                Dim lNext As XmlNode = lCurrent.SelectSingleNode(lStep, iNSMgr)
                If lNext Is Nothing Then
                    Dim lName As String = lStep
                    Dim lPred As String = String.Empty
                    If lStep.IndexOf("["c) >= 0 Then
                        ' The element name is the text before the first "[", the predicate
                        ' everything from it on.
                        lName = lStep.Substring(0, lStep.IndexOf("["c))
                        lPred = lStep.Substring(lStep.IndexOf("["c))
                    End If
                    ' At the top lCurrent may be the document itself, whose OwnerDocument is
                    ' Nothing.
                    Dim lDoc As XmlDocument = If(TypeOf lCurrent Is XmlDocument, CType(lCurrent, XmlDocument), lCurrent.OwnerDocument)
                    Dim lNew As XmlElement
                    If lName.IndexOf(":"c) >= 0 Then
                        Dim lPrefix As String = lName.Substring(0, lName.IndexOf(":"c))
                        ' A prefixed name takes its namespace from iNSMgr; an unprefixed name gets
                        ' no namespace.
                        lNew = lDoc.CreateElement(lPrefix, lName.Substring(lPrefix.Length + 1), iNSMgr.LookupNamespace(lPrefix))
                    Else
                        lNew = lDoc.CreateElement(lName)
                    End If
                    ' Only @name='value' or @name="value" tests are copied; one of groups 2 and 3
                    ' is empty, so joining them gives the value, and positional tests such as [2]
                    ' are ignored.
                    For Each lMatch As Match In Regex.Matches(lPred, "@([\w:.-]+)\s*=\s*(?:'([^']*)'|""([^""]*)"")")
                        lNew.SetAttribute(lMatch.Groups(1).Value, lMatch.Groups(2).Value & lMatch.Groups(3).Value)
                    Next
                    ' The new element becomes the last child.
                    lNext = lCurrent.AppendChild(lNew)
                End If
                lCurrent = lNext
            Next
            Return lCurrent
        End Function

        ''' <summary>
        ''' Splits a path at the slashes that stand outside predicates and quotes; "." steps go.
        ''' </summary>
        Private Shared Function SplitSteps(ByVal iXPath As String) As List(Of String)
            Dim lSteps As New List(Of String)
            Dim lDepth As Integer = 0
            Dim lQuote As Char = Nothing
            Dim lStart As Integer = 0
            ' Running one past the end with an assumed "/" flushes the final step through the same
            ' branch.
            For i As Integer = 0 To iXPath.Length
                Dim c As Char = If(i < iXPath.Length, iXPath(i), "/"c)
                ' Inside quotes only the closing quote counts, so "a[@u='x/y']/b" splits into
                ' "a[@u='x/y']" and "b".
                If lQuote <> Nothing Then
                    If c = lQuote Then lQuote = Nothing
                ElseIf c = "'"c OrElse c = """"c Then
                    lQuote = c
                ElseIf c = "["c Then
                    lDepth += 1
                ElseIf c = "]"c Then
                    lDepth -= 1
                ElseIf c = "/"c AndAlso lDepth = 0 Then
                    Dim lStep As String = iXPath.Substring(lStart, i - lStart).Trim
                    ' Empty steps from a leading "/" or from "//" are dropped, so "/a" acts as the
                    ' relative "a".
                    If lStep <> String.Empty AndAlso lStep <> "." Then lSteps.Add(lStep)
                    lStart = i + 1
                End If
            Next
            Return lSteps
        End Function

    End Class

End Namespace
