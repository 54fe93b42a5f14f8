Imports System.IO
Imports System.Text.RegularExpressions

Namespace Global.com.sap.bi.et.common

    ''' <summary>
    ''' File names and folders. Callers write paths with backslashes; they become the separator
    ''' of the running platform.
    ''' </summary>
    Public Class BExFileServices

        Public Shared Function ResolveFilename(ByVal iFN As String) As String
            Return iFN.Replace("\"c, Path.DirectorySeparatorChar)
        End Function

        Public Shared Function ResolveFilenameAsURL(ByVal iFN As String) As String
            Return New Uri(Path.GetFullPath(ResolveFilename(iFN))).AbsoluteUri
        End Function

        ''' <summary>
        ''' A file URL becomes a plain path; a plain path comes back unchanged.
        ''' </summary>
        Public Shared Function FullFNURLtoFullFN(ByVal iURL As String) As String
            If iURL.ToLower.StartsWith("file:") Then
                Return New Uri(iURL).LocalPath
            End If
            Return iURL
        End Function

        Public Shared Sub CreatePath(ByVal iDir As String)
            Directory.CreateDirectory(ResolveFilename(iDir))
        End Sub

        Public Shared Function ExtractPath(ByVal iFN As String) As String
            Return Path.GetDirectoryName(ResolveFilename(iFN)) & Path.DirectorySeparatorChar
        End Function

        ''' <summary>
        ''' The folder for generated images, created if missing; ends in a separator.
        ''' </summary>
        Public Shared Function GetScratchMimeDirFN() As String
            Dim lDir As String = Path.Combine(Path.GetTempPath(), "WADScratchMime") & Path.DirectorySeparatorChar
            Directory.CreateDirectory(lDir)
            Return lDir
        End Function

        Public Shared Function GetUniqueTraceDir(ByVal iName As String) As String
            Dim lDir As String = Path.Combine(Path.GetTempPath(), iName & "_" & BExGuid.GetGuid25) & Path.DirectorySeparatorChar
            Directory.CreateDirectory(lDir)
            Return lDir
        End Function

        ''' <summary>
        ''' The encoding of an XML declaration becomes UTF-8; text without one is unchanged.
        ''' </summary>
        Public Shared Function ForceUTF8EncodingDeclarationinXML(ByVal iText As String) As String
            Return Regex.Replace(iText, "^(\s*<\?xml[^>]*?encoding\s*=\s*[""'])[^""']*([""'])", "$1UTF-8$2")
        End Function

    End Class

End Namespace
