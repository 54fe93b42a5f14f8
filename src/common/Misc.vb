Imports System.Drawing
Imports Microsoft.Win32

Namespace Global.com.sap.bi.et.common

    ''' <summary>
    ''' Settings of the designer, read from the registry key cRegistryRoot\section.
    ''' </summary>
    Public Class BExRegistryServices
        ''' <summary>
        ''' Opened under HKEY_CURRENT_USER, with the section as a subkey.
        ''' </summary>
        Public Const cRegistryRoot As String = "Software\WADServices"

        Public Shared Function RegistryGetBool(ByVal iSection As String, ByVal iName As String, ByVal iDefault As Boolean) As Boolean
            ' OpenSubKey opens read-only and gives Nothing for a missing key; Using closes the key
            ' on every return path.
            Using lKey As RegistryKey = Registry.CurrentUser.OpenSubKey(cRegistryRoot & "\" & iSection)
                If lKey Is Nothing Then Return iDefault
                Dim lValue As Object = lKey.GetValue(iName)
                If lValue Is Nothing Then Return iDefault
                ' The value's text is trimmed and upper-cased, e.g. a DWORD 1 gives "1" and " yes
                ' " gives "YES", both True.
                Select Case lValue.ToString.Trim.ToUpper
                    Case "1", "TRUE", "X", "YES"
                        Return True
                    ' An empty value reads as False, not as the default.
                    Case "0", "FALSE", "", "NO"
                        Return False
                End Select
            End Using
            ' Any other text, e.g. "2", falls through to iDefault.
            Return iDefault
        End Function

        Public Shared Function GetRegAppSettingBool(ByVal iSection As String, ByVal iName As String, ByVal iDefault As Boolean) As Boolean
            Return RegistryGetBool(iSection, iName, iDefault)
        End Function
    End Class

    Public Class BExGuid
        ''' <summary>
        ''' A new unique key of 25 characters.
        ''' </summary>
        Public Shared Function GetGuid25() As String
            ' The "N" format gives 32 hex digits without hyphens; the first 25 are kept and
            ' upper-cased, so the key holds only 0-9 and A-F.
            Return Guid.NewGuid.ToString("N").Substring(0, 25).ToUpper
        End Function
    End Class

    Public Class BExTextServices
        Public Shared Function ParseIntSafe(ByVal iText As String, ByVal iDefault As Integer) As Integer
            Dim lResult As Integer
            ' TryParse accepts surrounding spaces and a sign; Nothing, empty text or an overflow
            ' such as "3000000000" gives iDefault.
            If Integer.TryParse(iText, lResult) Then Return lResult
            Return iDefault
        End Function
    End Class

    Public Class GlobalConst
        ''' <summary>
        ''' Font families that exist on the machine.
        ''' </summary>
        Public Class Fonts
            ''' <summary>
            ''' The generic families exist on every machine; System and Standard give the same
            ''' family.
            ''' </summary>
            Public Shared ReadOnly Property SystemFontFamily() As FontFamily
                Get
                    Return FontFamily.GenericSansSerif
                End Get
            End Property
            Public Shared ReadOnly Property StandardFontFamily() As FontFamily
                Get
                    Return FontFamily.GenericSansSerif
                End Get
            End Property
            Public Shared ReadOnly Property StandardStrongFontFamily() As FontFamily
                Get
                    Return FontFamily.GenericSerif
                End Get
            End Property
            Public Shared ReadOnly Property EnhancedFontFamily() As FontFamily
                Get
                    Return FontFamily.GenericMonospace
                End Get
            End Property
        End Class
    End Class

End Namespace

Namespace Global.com.sap.bi.et.common.BExSB

    ''' <summary>
    ''' A status-bar message.
    ''' </summary>
    Public Class BExSBMsg
        Public Enum EnumBEXSBState
            BEXSBSTATEInfo
            BEXSBSTATEError
            BEXSBSTATEAbend
            BEXSBSTATEWarning
            BEXSBSTATESuccess
        End Enum

        Public MsgClass As String
        Public MsgNo As String
        ''' <summary>
        ''' Public and writable, so derived messages set the state after the base constructor.
        ''' </summary>
        Public fState As EnumBEXSBState
        ''' <summary>
        ''' Kept with its placeholders; derived classes change only what MsgDisplayText returns.
        ''' </summary>
        Protected fRawMsgText As String

        Public Sub New(ByVal iState As EnumBEXSBState, ByVal iText As String)
            fState = iState
            fRawMsgText = iText
        End Sub

        Public Overridable ReadOnly Property MsgDisplayText() As String
            Get
                ' The base returns the text as stored, with no parameter substitution.
                Return fRawMsgText
            End Get
        End Property
    End Class

End Namespace
