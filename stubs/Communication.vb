' Stand-in for the connection to the backend server, which is not here. The backend's text
' service is replaced by a tab-separated file (class, number, short text, long text) that the
' environment variable WAD_BW_TEXTS names; the backend counts as connected while that file can be read.
Imports System.IO

Namespace com.sap.bi.et.Communication

    Public Class CommunicationFactory
        Public Shared ReadOnly Property Connected() As Boolean
            Get
                Dim lFN As String = Environment.GetEnvironmentVariable("WAD_BW_TEXTS")
                Return Not String.IsNullOrEmpty(lFN) AndAlso File.Exists(lFN)
            End Get
        End Property
    End Class

    Public Class BExTextPool

        ''' <summary>
        ''' Columns of the line for (class, number), or Nothing when the file has none.
        ''' </summary>
        Private Shared Function Lookup(ByVal iClass As String, ByVal iNo As String) As String()
            If Not CommunicationFactory.Connected Then Return Nothing
            For Each lLine As String In File.ReadAllLines(Environment.GetEnvironmentVariable("WAD_BW_TEXTS"))
                Dim lCols() As String = lLine.Split(ControlChars.Tab)
                If lCols.Length >= 3 AndAlso lCols(0) = iClass AndAlso lCols(1) = iNo Then
                    Return lCols
                End If
            Next
            Return Nothing
        End Function

        Public Shared Function BWMessageRaw(ByVal iClass As String, ByVal iNo As String, ByVal iDefault As String, ByRef eHasLongText As Boolean) As String
            Dim lCols() As String = Lookup(iClass, iNo)
            If lCols Is Nothing Then Return iDefault
            eHasLongText = lCols.Length > 3 AndAlso lCols(3) <> String.Empty
            Return lCols(2)
        End Function

        Public Shared Function BWMessage(ByVal iClass As String, ByVal iNo As String, ByVal iDefault As String, Optional ByRef eHasLongText As Boolean = False, Optional ByVal iParams() As String = Nothing) As String
            Return ReplaceParametersAsInMessages(BWMessageRaw(iClass, iNo, iDefault, eHasLongText), iParams)
        End Function

        Public Shared Function BWMessageLongText(ByVal iClass As String, ByVal iNo As String, ByVal iDefault As String, ByVal iParams() As String) As String
            Dim lCols() As String = Lookup(iClass, iNo)
            If lCols Is Nothing OrElse lCols.Length < 4 OrElse lCols(3) = String.Empty Then Return iDefault
            Return ReplaceParametersAsInMessages(lCols(3), iParams)
        End Function

        ''' <summary>
        ''' &amp;1 to &amp;4 take the parameter of that index; a missing parameter leaves its marker.
        ''' </summary>
        Public Shared Function ReplaceParametersAsInMessages(ByVal iText As String, ByVal iParams() As String) As String
            If iText Is Nothing OrElse iParams Is Nothing Then Return iText
            For n As Integer = 4 To 1 Step -1
                If n < iParams.Length AndAlso iParams(n) IsNot Nothing Then
                    iText = iText.Replace("&" & n.ToString, iParams(n))
                End If
            Next
            Return iText
        End Function
    End Class

End Namespace
