' Turns one bi:message element into a message derived from Common.BExSB.BExSBMsg. Type codes
' become a state, attributes fill class, number, texts and node address, and bi:par children
' become parameter and address arrays indexed by their nr attribute. When a connection is active,
' the raw text is replaced with the result of BExTextPool.BWMessage. MsgDisplayText then inserts
' Params into that text each time it is read.
Option Explicit On 
Option Strict On

Imports System.Xml
Imports com.sap.bi.et.common.appl

Partial Public Class WADsMessages
    ''' <summary>
    ''' Message built from one bi:message element. The message class, number, type, text and
    ''' node address come from its attributes, and the parameters come from its bi:par
    ''' children.
    ''' </summary>
    Private Class MessagePreExecution
        Inherits Common.BExSB.BExSBMsg

        Public Params() As String
        Public NodeAdresses() As String
        Public Longtext As String
        Public ArgB As String
        Public NodeAdress As String
        Public Sub New(ByVal iNode As XmlElement)
            ' Starts as Info with empty text; the constructor body overwrites state and text.
            MyBase.New(Common.BExSB.BExSBMsg.EnumBEXSBState.BEXSBSTATEInfo, "")
            MsgClass = iNode.GetAttribute("msgclass")
            MsgNo = iNode.GetAttribute("msgno")
            ' Accepts both the full words and the one-letter codes; a missing or unknown type
            ' falls back to Info.
            Select Case iNode.GetAttribute("msgtype")
                Case "ERROR", "E"
                    fState = Common.BExSB.BExSBMsg.EnumBEXSBState.BEXSBSTATEError
                Case "ABEND", "A"
                    fState = Common.BExSB.BExSBMsg.EnumBEXSBState.BEXSBSTATEAbend
                Case "WARNING", "W"
                    fState = Common.BExSB.BExSBMsg.EnumBEXSBState.BEXSBSTATEWarning
                Case "SUCCESS", "S"
                    fState = Common.BExSB.BExSBMsg.EnumBEXSBState.BEXSBSTATESuccess
                Case Else
                    fState = Common.BExSB.BExSBMsg.EnumBEXSBState.BEXSBSTATEInfo
            End Select
            Longtext = iNode.GetAttribute("longtext")
            fRawMsgText = iNode.GetAttribute("text")
            NodeAdress = iNode.GetAttribute("nodeAddress")
            ''get parameters from XML Chld 
            Dim lChildList As XmlNodeList
            'ist bi:par
            Dim lParams As ArrayList = New ArrayList
            Dim lParamAddresses As ArrayList = New ArrayList
            Dim lChildNode As XmlElement
            Dim lNr As Integer
            Dim lHasLongText As Boolean
            lChildList = iNode.SelectNodes("./bi:par", WADConst.BINamespaceManager.xmlnsmgr)
            For Each lChildNode In lChildList
                Log.Debug.Assert(Not lChildNode.HasAttribute("value"), "No information provided", "")
                Log.Debug.Assert(lChildNode.HasAttribute("nr"), "No information provided", "")
                ' The lists are padded so that index nr exists. For nr 2 on an empty list, three
                ' Nothing entries are added and only slot 2 is set. Gaps stay Nothing, so nr "1"
                ' lands at index 1.
                lNr = Common.BExTextServices.ParseIntSafe(lChildNode.GetAttribute("nr"), -1)
                AssureArrayListSize(lParams, lNr)
                lParams(lNr) = lChildNode.GetAttribute("text")
                AssureArrayListSize(lParamAddresses, lNr)
                lParamAddresses(lNr) = lChildNode.GetAttribute("nodeAddress")
            Next
            ' Both arrays have the same length, set by the highest nr seen plus one.
            NodeAdresses = CType(lParamAddresses.ToArray(GetType(String)), String())
            Params = CType(lParams.ToArray(GetType(String)), String())
            If Communication.CommunicationFactory.Connected Then
                fRawMsgText = Communication.BExTextPool.BWMessage(MsgClass, MsgNo, fRawMsgText, lHasLongText, Params)
            End If
        End Sub

        ''' <summary>
        ''' Adds Nothing entries until Count exceeds iNr, so index iNr is valid. It does nothing
        ''' when the list is already large enough.
        ''' </summary>
        Private Shared Sub AssureArrayListSize(ByVal iArray As ArrayList, ByVal iNr As Integer)
            While iArray.Count <= iNr
                iArray.Add(Nothing)
            End While
        End Sub

        ''' <summary>
        ''' Computed on every read; fRawMsgText itself is never changed by the substitution.
        ''' </summary>
        Public Overrides ReadOnly Property MsgDisplayText() As String
            Get
                Return Communication.BExTextPool.ReplaceParametersAsInMessages(fRawMsgText, Params)
            End Get
        End Property
    End Class
End Class
