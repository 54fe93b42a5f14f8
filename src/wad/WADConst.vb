Imports System.Xml

Namespace Global.com.sap.bi.et.wad.wadconst

    Public Module WADConst
        ''' <summary>
        ''' The namespace of the template tags (prefix bi).
        ''' </summary>
        Public Const cNameSpaceWADBISP As String = "http://xml.sap.com/2005/01/bi/wad/bisp"
        ''' <summary>
        ''' Marks a parameter that has no value.
        ''' </summary>
        Public Const cNotValueRepresen As String = "%NV%"
        Public Const C_StrType As String = "type"
    End Module

    Public Class BINamespaceManager
        Public Const WADNamespaceURI As String = WADConst.cNameSpaceWADBISP
        Friend Const cMessageNamespaceURI As String = "http://xml.sap.com/2005/01/bi/wad/metadata/internal1"
        Friend Const cXHTMLNamespaceURI As String = "http://www.w3.org/1999/xhtml"

        ''' <summary>
        ''' The xmlns attributes for bi, m and h, as text.
        ''' </summary>
        Public Const standardnmsdeclaration As String = "xmlns:bi=""" & WADNamespaceURI & """ xmlns:m=""" & cMessageNamespaceURI & """ xmlns:h=""" & cXHTMLNamespaceURI & """"

        Public Shared ReadOnly xmlnsmgr As XmlNamespaceManager = CreateNamespaceManager()

        Private Shared Function CreateNamespaceManager() As XmlNamespaceManager
            Dim lMgr As New XmlNamespaceManager(New NameTable)
            lMgr.AddNamespace("bi", WADNamespaceURI)
            lMgr.AddNamespace("m", cMessageNamespaceURI)
            lMgr.AddNamespace("h", cXHTMLNamespaceURI)
            lMgr.AddNamespace("jsp", "http://java.sun.com/JSP/Page")
            lMgr.AddNamespace("ri", "http://bi.sap.com/bi/ri")
            Return lMgr
        End Function
    End Class

    ''' <summary>
    ''' Names of the parameters that describe a data provider's source.
    ''' </summary>
    Public Class WADCN
        Public Const C_data_provider_ref As String = "DATA_PROVIDER_REF"
        Public Const C_Initial_State As String = "INITIAL_STATE"
        Public Const C_QueryView As String = "QUERY_VIEW"
        Public Const C_View As String = "VIEW"
        Public Const C_Query As String = "QUERY"
        Public Const C_Selection_Object As String = "SELECTION_OBJECT"
        Public Const C_Infoprovider As String = "INFOPROVIDER"
    End Class

    Public Class PubSettings
        Public Class AppSettings
            Public Shared ShortNameProposals As Boolean = True
            Public Shared BoolTechNameMode As Boolean = False
        End Class
    End Class

    ''' <summary>
    ''' The item, data-provider and command types and the parameters that they take, read from
    ''' wadmetadata.xml beside the library.
    ''' </summary>
    Public Class WADcMetadata

        Public Class ParamChildEntry
            Public ParamName As String
        End Class

        Public Class MItemEntry
            Public ItemParam As New List(Of ParamChildEntry)
        End Class

        Public Class ParamEntry
            Public ParamType As String
        End Class

        Private Shared sItems As New Dictionary(Of String, MItemEntry)
        Private Shared sParams As New Dictionary(Of String, ParamEntry)
        ''' <summary>
        ''' Every type and parameter name, with "item", "data_provider", "command" or "param".
        ''' </summary>
        Friend Shared sKinds As New Dictionary(Of String, String)

        Shared Sub New()
            Dim lDoc As New XmlDocument
            lDoc.Load(IO.Path.Combine(info.WADDirectories.InstallDir, "wadmetadata.xml"))
            For Each lEl As XmlElement In lDoc.SelectNodes("/metadata/parameter")
                Dim lParam As New ParamEntry
                lParam.ParamType = lEl.GetAttribute("type")
                sParams(lEl.GetAttribute("name")) = lParam
                sKinds(lEl.GetAttribute("name")) = "param"
            Next
            For Each lEl As XmlElement In lDoc.SelectNodes("/metadata/item|/metadata/data_provider|/metadata/command")
                Dim lItem As New MItemEntry
                For Each lName As String In lEl.GetAttribute("params").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim lChild As New ParamChildEntry
                    lChild.ParamName = lName
                    lItem.ItemParam.Add(lChild)
                Next
                sItems(lEl.GetAttribute("type")) = lItem
                sKinds(lEl.GetAttribute("type")) = lEl.LocalName
            Next
        End Sub

        Public Shared Function getAllMItem(ByVal iType As String) As MItemEntry
            Dim lItem As MItemEntry = Nothing
            sItems.TryGetValue(iType, lItem)
            Return lItem
        End Function

        Public Shared Function getParameter(ByVal iName As String) As ParamEntry
            Dim lParam As ParamEntry = Nothing
            sParams.TryGetValue(iName, lParam)
            Return lParam
        End Function
    End Class

    ''' <summary>
    ''' The table that Canonize and DeCanonize read: each type and parameter name of the metadata
    ''' with its generic tag.
    ''' </summary>
    Public Class WADShortNames
        Public Shared ReadOnly Property def() As Dictionary(Of String, String)
            Get
                Return WADcMetadata.sKinds
            End Get
        End Property
    End Class

End Namespace
