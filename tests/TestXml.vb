Imports System.Xml
Imports com.sap.bi.et.wad.wadconst

''' <summary>
''' Template XML for the tests: the text gets the bi, m and h declarations on its root.
''' </summary>
Friend Module TestXml
    Friend Function Doc(ByVal iXml As String) As XmlDocument
        Dim lDoc As New XmlDocument
        Dim lAt As Integer = iXml.IndexOfAny(New Char() {" "c, "/"c, ">"c})
        lDoc.LoadXml(iXml.Substring(0, lAt) & " " & BINamespaceManager.standardnmsdeclaration & iXml.Substring(lAt))
        Return lDoc
    End Function

    Friend Function Root(ByVal iXml As String) As XmlElement
        Return Doc(iXml).DocumentElement
    End Function

    Friend Function Sel(ByVal iNode As XmlNode, ByVal iXPath As String) As XmlElement
        Return CType(iNode.SelectSingleNode(iXPath, BINamespaceManager.xmlnsmgr), XmlElement)
    End Function
End Module
