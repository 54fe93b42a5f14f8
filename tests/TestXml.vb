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

''' <summary>
''' Runs iAction while WAD_BW_TEXTS names a text file with the given lines (class, number, short
''' text, long text, tab-separated).
''' </summary>
Friend Module BackendTexts
    Friend Sub WithBackendTexts(ByVal iLines() As String, ByVal iAction As Action)
        Dim lFN As String = IO.Path.GetTempFileName()
        IO.File.WriteAllLines(lFN, iLines)
        Environment.SetEnvironmentVariable("WAD_BW_TEXTS", lFN)
        Try
            iAction()
        Finally
            Environment.SetEnvironmentVariable("WAD_BW_TEXTS", Nothing)
            IO.File.Delete(lFN)
        End Try
    End Sub
End Module
