Imports System.Xml
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.BExXMLServices

Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.wad
Imports com.sap.bi.et.wad.wadconst


Public Class WADBITEXT

    Enum EnumTXTType
        MESSAGELONG
        MESSAGESHORT
        REPORT
    End Enum

    ''' <summary>
    ''' True when the file loads as XML and holds a bi:text element, which DocumentTextReplace
    ''' would replace.
    ''' </summary>
    Public Shared Function ExtractBITEXT(ByVal iFullFN As String, Optional ByVal iPathPrefix As String = "") As Boolean
        Dim ldoc As BExXMLDoc = New BExXMLDoc
        Try
            ldoc.LoadFileFN(iFullFN)
        Catch lexc As Exception
            Log.Debug.Exception("Not an XML file: " & iFullFN, lexc)
            Return False
        End Try
        Return ldoc.SelectSingleNode("//bi:text", BINamespaceManager.xmlnsmgr) IsNot Nothing
    End Function

    ''' <summary>
    ''' True when the file was translated. On failure the error is logged and False returned, and
    ''' when the target name differs the source is copied unchanged over the target, so the target
    ''' file still exists afterwards.
    ''' </summary>
    Public Shared Function DocumentTextReplace(ByVal iOldFN As String, ByVal iNewFN As String, _
            Optional ByVal iPathPrefix As String = "") As Boolean

        Dim ldoc As BExXMLDoc = New BExXMLDoc

        Try

            ldoc.LoadFileFN(iOldFN)


            ReplaceTexts(ldoc.DocumentElement)

            ldoc.Save(iNewFN)
            Return True
        Catch lexc As Exception
            Log.Debug.Assert(False, "TRANSLATE FAILED! ", "")
            Log.Debug.Exception("Translating file " & iOldFN & " Failed : ", lexc)
            If iOldFN <> iNewFN Then
                'module was not changed, so create at least the file
                System.IO.File.Copy(iOldFN, iNewFN, True)
            End If
        End Try

    End Function


    ''' <summary>
    ''' Each call handles the node, then its first child, then its next sibling, so recursion depth
    ''' grows with the number of following siblings as well as with nesting.
    ''' </summary>
    Private Shared Sub ReplaceTexts(ByVal iXMLNode As XmlNode)

        If iXMLNode Is Nothing Then Exit Sub

        If iXMLNode.NodeType = XmlNodeType.Element Then
            'check for text
            If (iXMLNode.LocalName = "text" And iXMLNode.NamespaceURI = WADConst.cNameSpaceWADBISP) Then
                ' If either key is missing, the current inner text is kept but the element is
                ' still replaced below.
                Dim lCurrText As String = iXMLNode.InnerText
                Dim lKey1 As String = getTextKey1ReportNameMsgClass(CType(iXMLNode, XmlElement))
                If lKey1 <> String.Empty Then
                    Dim lkey2 As String = getTextKey2ReportKeyMsgNo(CType(iXMLNode, XmlElement))
                    If lkey2 <> String.Empty Then
                        ' TEXT Can be replaced
                        Select Case GetTXTType(CType(iXMLNode, XmlElement))
                            Case EnumTXTType.REPORT
                                lCurrText = BExTextPool.BWMessage(lKey1, lkey2, lCurrText)
                            Case EnumTXTType.MESSAGELONG
                                lCurrText = BExTextPool.BWMessageLongText(lKey1, lkey2, lCurrText, Nothing)
                            Case EnumTXTType.MESSAGESHORT
                                lCurrText = BExTextPool.BWMessage(lKey1, lkey2, lCurrText, False, Nothing)
                        End Select
                    End If
                End If
                ' Every matching text element becomes a plain text node, with or without a lookup,
                ' so any markup inside it is flattened to its text; the handling goes on after it.
                ReplaceTexts(BExXMLShared.replaceWithTextNode(CType(iXMLNode, XmlElement), lCurrText).NextSibling)
            Else
                ReplaceTexts( iXMLNode.FirstChild() )
                ReplaceTexts(iXMLNode.NextSibling)
            End If
        else
            ReplaceTexts(iXMLNode.FirstChild() )
            ReplaceTexts( iXMLNode.NextSibling )
        End If


    End Sub

    ''' <summary>
    ''' The type attribute takes precedence; else a message class, msgclass or MSGCLASS as
    ''' getTextKey1ReportNameMsgClass reads it, makes a short message.
    ''' </summary>
    Private Shared Function GetTXTType(ByVal iEL As XmlElement) As EnumTXTType
        If iEL.HasAttribute("type") AndAlso _
                iEL.GetAttribute("type") = "MESSAGELONG" Then
            Return EnumTXTType.MESSAGELONG
        End If
        If iEL.HasAttribute("type") AndAlso _
                iEL.GetAttribute("type") = "MESSAGE" Then
            Return EnumTXTType.MESSAGESHORT
        End If
        'OR aLSE use the MsgClass attribute !
        If iEL.HasAttribute("msgclass") OrElse iEL.HasAttribute("MSGCLASS") Then
            Return EnumTXTType.MESSAGESHORT
        End If
        Return EnumTXTType.REPORT
    End Function
    ''' <summary>
    ''' Returns the first non-empty value of ABAPREPORTNAME, REPORTNAME, MSGCLASS. An empty result
    ''' means no lookup is done.
    ''' </summary>
    Private Shared Function getTextKey1ReportNameMsgClass(ByVal iEL As XmlElement) As String
        '"function Module" (Proxy)
        If iEL.HasAttribute("ABAPREPORTNAME") AndAlso _
                iEL.GetAttribute("ABAPREPORTNAME") <> String.Empty Then
            Return iEL.GetAttribute("ABAPREPORTNAME")
        End If
        If iEL.HasAttribute("REPORTNAME") AndAlso _
                iEL.GetAttribute("REPORTNAME") <> String.Empty Then
            Return iEL.GetAttribute("REPORTNAME")
        End If
        If iEL.HasAttribute("MSGCLASS") AndAlso _
                iEL.GetAttribute("MSGCLASS") <> String.Empty Then
            Return iEL.GetAttribute("MSGCLASS")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Lowercase names are checked before uppercase. For example, key="" and KEY="5" returns "5".
    ''' </summary>
    Private Shared Function getTextKey2ReportKeyMsgNo(ByVal iEL As XmlElement) As String
        '"Message No.
        If iEL.HasAttribute("key") AndAlso _
                iEL.GetAttribute("key") <> String.Empty Then
            Return iEL.GetAttribute("key")
        End If
        If iEL.HasAttribute("msgid") AndAlso _
                iEL.GetAttribute("msgid") <> String.Empty Then
            Return iEL.GetAttribute("msgid")
        End If

        If iEL.HasAttribute("msgno") AndAlso _
                iEL.GetAttribute("msgno") <> String.Empty Then
            Return iEL.GetAttribute("msgno")
        End If

        If iEL.HasAttribute("KEY") AndAlso _
                iEL.GetAttribute("KEY") <> String.Empty Then
            Return iEL.GetAttribute("KEY")
        End If
        If iEL.HasAttribute("MSGID") AndAlso _
                iEL.GetAttribute("MSGID") <> String.Empty Then
            Return iEL.GetAttribute("MSGID")
        End If

        If iEL.HasAttribute("REPORTKEY") AndAlso _
                iEL.GetAttribute("REPORTKEY") <> String.Empty Then
            Return iEL.GetAttribute("REPORTKEY")
        End If


        Return String.Empty
    End Function



End Class
