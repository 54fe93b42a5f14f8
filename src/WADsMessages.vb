' Builds XML message documents rooted at a bi:messages element and holds one shared
' current-messages document. AddMessages parses a source string, turns each m:message and h:msg
' element into an XMLMsg, and appends each XMLMsg's serialised bi:message node to the target,
' creating the target when needed. SetCurrentMessages replaces the shared document and raises
' CurrentMessagesChanged; AsIList and CurrentMessagesAsIList return messages as
' MessagePreExecution objects. XMLMsg normalises both input formats into type, class, number,
' text, node address and up to four parameters, and serialises itself once on demand.
Option Explicit On 
Option Strict On

Imports System.Xml
Imports com.sap.bi.et.common.appl

Public Partial Class WADsMessages

    ''' <summary>
    ''' ByRef lets a Nothing target be replaced by a new document that the caller sees. RetrieveText
    ''' runs before Node is read, but Node is cached, so the retrieved text is only serialised if
    ''' Node was not read earlier. ImportNode with deep copy is needed because the node belongs to
    ''' another document. The result is always 1.
    ''' </summary>
    Public Shared Function AddMessage(ByRef iTgtDoc As Common.BExXMLServices.BExXMLDoc, ByVal iMsg As XMLMsg) As Integer
        AssureTgtDocExists(iTgtDoc)
        iMsg.RetrieveText()
        Dim lNode As XmlElement = CType(iTgtDoc.ImportNode(iMsg.Node, True), XmlElement)
        iTgtDoc.DocumentElement.AppendChild(lNode)
        Return 1
    End Function
    ''' <summary>
    ''' Ensures a DocumentElement exists for AppendChild. A Nothing target gets a new document, an
    ''' empty one gets a bi:messages root with the standard namespace declarations, and a document
    ''' with content is left as it is.
    ''' </summary>
    Private Shared Sub AssureTgtDocExists(ByRef iTgtDoc As Common.BExXMLServices.BExXMLDoc)
        If iTgtDoc Is Nothing Then
            iTgtDoc = New Common.BExXMLServices.BExXMLDoc
        End If
        If iTgtDoc.OuterXml = "" Then
            iTgtDoc.LoadXml("<bi:messages " & WADConst.BINamespaceManager.standardnmsdeclaration & "/>")
        End If

    End Sub
    ''' <summary>
    ''' Returns the number of messages appended. The result is 0 for an empty source or one that
    ''' fails to load; load failures are logged. The target is ensured even then, so callers always
    ''' get a rooted document.
    ''' </summary>
    Public Shared Function AddMessages(ByRef iTgtDoc As Common.BExXMLServices.BExXMLDoc, ByVal iSrc As String, Optional ByVal iDefaultTagLocation As String = Nothing) As Integer
        AssureTgtDocExists(iTgtDoc)
        If iSrc = String.Empty Then
            Return 0
        End If
        Dim lDoc As New Common.BExXMLServices.BExXMLDoc
        Try
            WADsBIXDoc.LoadXMLForcingNamespaces(lDoc, iSrc, Nothing)
        Catch ex As Exception
            Log.Debug.Fail("Illegal Message Format " & iSrc & "Ex:" & ex.Message, "")
            Log.Debug.Exception("Illegal Message Format " & iSrc, ex)
            Return 0
        End Try
        Dim lNode As XmlElement
        Dim lMsg As XMLMsg
        Dim lMsgNodes As XmlNodeList
        Dim lNr As Integer = 0
        ' All m:message elements are handled before any h:msg, so the target groups them by format
        ' rather than by source order. iDefaultTagLocation only fills a missing node address in
        ' the message branch of CreateMsg.
        lMsgNodes = lDoc.SelectNodes("//m:message", WADConst.BINamespaceManager.xmlnsmgr)
        For Each lNode In lMsgNodes
            lMsg = XMLMsg.CreateMsg(lNode, iDefaultTagLocation)
            AddMessage(iTgtDoc, lMsg)
            lNr += 1
        Next
        lMsgNodes = lDoc.SelectNodes("//h:msg", WADConst.BINamespaceManager.xmlnsmgr)
        For Each lNode In lMsgNodes
            lMsg = XMLMsg.CreateMsg(lNode, iDefaultTagLocation)
            AddMessage(iTgtDoc, lMsg)
            lNr += 1
        Next
        Return lNr
    End Function


    Public Shared Function AsIList( _
       ByVal iMsgDoc As Common.BExXMLServices.BExXMLDoc _
       ) As IList
        Dim lChildList As XmlNodeList
        ' Searches the whole document at any depth, not just the children of the root.
        lChildList = iMsgDoc.SelectNodes("//bi:message", WADConst.BINamespaceManager.xmlnsmgr)
        Dim lArr As New ArrayList
        For Each lChildNode As XmlElement In lChildList
            lArr.Add(New MessagePreExecution(lChildNode))
        Next
        ' ToArray returns an Object array; arrays implement IList, so callers get a fixed-size
        ' list.
        Return CType(lArr.ToArray, IList)
    End Function

#Region "replace Messages Functionality"

    Public Delegate Sub CurrentMessagesChangedEventHandler()
    Public Shared Event CurrentMessagesChanged As CurrentMessagesChangedEventHandler
    ''' <summary>
    ''' Even an empty or malformed string yields a document with an empty root, so listeners then
    ''' see an empty list.
    ''' </summary>
    Public Shared Sub SetCurrentMessages(ByVal iStr As String)
        Dim lDoc As Common.BExXMLServices.BExXMLDoc = New Common.BExXMLServices.BExXMLDoc
        Call AddMessages(lDoc, iStr, Nothing)
        SetCurrentMessages(lDoc)
    End Sub
    ''' <summary>
    ''' Stores the reference without copying it. The event is raised after the assignment, so
    ''' handlers read the new document.
    ''' </summary>
    Public Shared Sub SetCurrentMessages(ByVal iTgtDoc As Common.BExXMLServices.BExXMLDoc)
        sCurrentMessages = iTgtDoc
        RaiseEvent CurrentMessagesChanged()
    End Sub
    Private Shared sCurrentMessages As Common.BExXMLServices.BExXMLDoc

    ''' <summary>
    ''' Reads only the direct children of the root. The result is empty if SetCurrentMessages was
    ''' never called.
    ''' </summary>
    Public Shared ReadOnly Property CurrentMessagesAsIList() As IList
        Get
            Dim lArr As New ArrayList
            If Not sCurrentMessages Is Nothing Then
                For Each lChildNode As XmlElement In sCurrentMessages.DocumentElement.ChildNodes
                    lArr.Add(New MessagePreExecution(lChildNode))
                Next
            End If
            Return CType(lArr.ToArray, IList)
        End Get
    End Property

#End Region

    Public Class XMLMsg

        Private msgtype As String
        Private msgclass As String
        Private msgno As String
        Private rawtext As String
        Private hasLongText As Boolean = False
        Private msgnodeAddress As String
        ''' <summary>
        ''' Six slots (0 to 5), but only indices 0 to 3 are filled or serialised.
        ''' </summary>
        Private Params(5) As String
        ''' <summary>
        ''' Filled only by the msg branch of CreateMsg.
        ''' </summary>
        Private ParamAdresses(5) As String
        Private mNode As XmlElement


        Private Sub New(ByVal iMsgType As String, ByVal iMsgClass As String, ByVal iMsgNo As String)
            MyBase.New()
            msgtype = iMsgType
            msgclass = iMsgClass
            msgno = iMsgNo
        End Sub
        Public Sub New(ByVal iMsgType As String, ByVal iMsgClass As String, ByVal iMsgNo As String, ByVal ParamArray Args() As String)
            MyBase.New()
            msgtype = iMsgType
            msgclass = iMsgClass
            msgno = iMsgNo
            ' Copies at most four arguments; extra ones are ignored, and with no arguments the
            ' loop body never runs.
            For i As Integer = 0 To Math.Min(3, Args.Length - 1)
                Params(i) = Args(i)
            Next

        End Sub
        Friend Sub RetrieveText()
            ' Looks up text only when both class and number are non-empty. The returned text
            ' replaces rawtext, and the long-text flag is stored.
            If msgclass <> String.Empty AndAlso msgno <> String.Empty Then
                Dim lHasLongTextFlag As Boolean = False
                rawtext = Communication.BExTextPool.BWMessageRaw(msgclass, msgno, rawtext, lHasLongTextFlag)
                hasLongText = lHasLongTextFlag
            End If
        End Sub
        Friend Shared Function CreateMsg( _
           ByVal iNode As XmlElement, _
           Optional ByVal iDefaultTagLocation As String = Nothing) As XMLMsg
            Dim msgclass As String
            Dim msgno As String
            Dim text As String
            Dim level As String
            Dim msgtype As String
            ' Two element forms are recognised: a message element in one specific namespace, and
            ' any element named msg. Any other element falls through and yields Nothing.
            If iNode.LocalName = "message" And iNode.NamespaceURI = "http://xml.sap.com/2005/01/bi/wad/metadata/internal1" Then
                msgtype = iNode.GetAttribute("msgtype")
                msgclass = iNode.GetAttribute("msgclass")
                msgno = iNode.GetAttribute("msgno")
                Dim lMsg As New XMLMsg(msgtype, msgclass, msgno)
                lMsg.rawtext = iNode.GetAttribute("text")
                lMsg.msgnodeAddress = iNode.GetAttribute("nodeAddress")
                If lMsg.msgnodeAddress = String.Empty Then
                    lMsg.msgnodeAddress = iDefaultTagLocation
                End If
                Dim lChildNode As XmlElement
                Dim lParCount As Integer = 0
                For Each lChildNode In iNode.ChildNodes
                    Log.Debug.Assert(lChildNode.LocalName = "par", "No information provided", "")
                    If lChildNode.LocalName = "par" Then
                        lParCount += 1
                        ' nr 1 to 4 map to indices 0 to 3. Any other nr is logged and placed by
                        ' position: if the third par has nr "7", it goes to Params(2).
                        Select Case lChildNode.GetAttribute("nr")
                            Case "1"
                                lMsg.Params(0) = lChildNode.GetAttribute("text")
                            Case "2"
                                lMsg.Params(1) = lChildNode.GetAttribute("text")
                            Case "3"
                                lMsg.Params(2) = lChildNode.GetAttribute("text")
                            Case "4"
                                lMsg.Params(3) = lChildNode.GetAttribute("text")
                            Case Else
                                Log.Debug.Fail("strange Parameter index " & iNode.OuterXml, "")
                                ' Keeps the index at 3 or below, so a fifth or later odd par is
                                ' dropped.
                                If lParCount < 5 Then
                                    lMsg.Params(lParCount - 1) = lChildNode.GetAttribute("text")
                                End If
                        End Select
                    End If
                Next
                Return lMsg
            ElseIf iNode.LocalName = "msg" Then
                msgclass = iNode.GetAttribute("msgclass")
                msgno = iNode.GetAttribute("msgno")
                text = iNode.GetAttribute("text")
                level = iNode.GetAttribute("level")
                ' SUCCESS has no case here, so it becomes I.
                Select Case level
                    Case "ERROR"
                        msgtype = "E"
                    Case "ABEND"
                        msgtype = "A"
                    Case "WARNING"
                        msgtype = "W"
                    Case Else
                        msgtype = "I"
                        '// default: Info
                End Select
                Dim lMsg As XMLMsg = New XMLMsg(msgtype, msgclass, msgno)
                lMsg.msgnodeAddress = iNode.GetAttribute("nodeAddress")
                lMsg.rawtext = text

                ' Selects par children without a namespace. The first four are kept in document
                ' order and their nr is ignored; later ones are counted but dropped.
                Dim argnodes As XmlNodeList = iNode.SelectNodes("./par")
                Dim param As XmlElement
                Dim lNr As Integer = 0
                For Each param In argnodes
                    If lNr < 4 Then
                        lMsg.Params(lNr) = param.GetAttribute("text")
                        lMsg.ParamAdresses(lNr) = param.GetAttribute("nodeAddress")
                    End If
                    lNr += 1
                Next
                ' Only this branch looks up text at creation; the message branch relies on
                ' AddMessage calling RetrieveText.
                lMsg.RetrieveText()
                Return lMsg
            End If
        End Function
        ''' <summary>
        ''' Goes through Node, so calling it also fixes the cached node.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Node.OuterXml
        End Function

        ''' <summary>
        ''' Creates a standalone bi:message document. Only non-empty parameters become par children,
        ''' numbered by slot: Params {"x", Nothing, "y", Nothing} gives par nr 1 and par nr 3.
        ''' </summary>
        Private Function ToNode() As XmlElement
            Dim ldoc As New Common.BExXMLServices.BExXMLDoc
            ldoc.LoadXml("<bi:message xmlns:bi=""http://xml.sap.com/2005/01/bi/wad/bisp"" />")
            ldoc.DocumentElement.SetAttribute("msgno", msgno)
            ldoc.DocumentElement.SetAttribute("msgclass", msgclass)
            ldoc.DocumentElement.SetAttribute("msgtype", msgtype)
            ldoc.DocumentElement.SetAttribute("text", rawtext)
            If Me.msgnodeAddress <> String.Empty Then
                ldoc.DocumentElement.SetAttribute("nodeAddress", Me.msgnodeAddress)
            End If
            For ix As Integer = 0 To 3
                If Not Params(ix) = String.Empty Then
                    Dim lparEl As XmlElement = ldoc.CreateElement("bi", "par", "http://xml.sap.com/2005/01/bi/wad/bisp")
                    lparEl.SetAttribute("nr", (ix + 1).ToString)
                    lparEl.SetAttribute("text", Params(ix))
                    If Me.ParamAdresses.Length > ix And Me.ParamAdresses(ix) <> String.Empty Then
                        lparEl.SetAttribute("nodeAddress", ParamAdresses(ix))
                    End If
                    ldoc.DocumentElement.AppendChild(lparEl)
                End If

            Next
            Return ldoc.DocumentElement
        End Function
        ''' <summary>
        ''' Built on first read and cached, so later field changes, such as RetrieveText, are not
        ''' reflected.
        ''' </summary>
        Public ReadOnly Property Node() As XmlElement
            Get
                If mNode Is Nothing Then
                    mNode = ToNode()
                End If
                Return mNode
            End Get
        End Property
    End Class

End Class
