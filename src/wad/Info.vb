Imports System.IO

Namespace Global.com.sap.bi.et.wad.info

    Public Class WADDirectories
        ''' <summary>
        ''' The folder of the library (not of a shadow copy), where its data files lie.
        ''' </summary>
        Friend Shared ReadOnly Property InstallDir() As String
            Get
                Return Path.GetDirectoryName(New Uri(GetType(WADDirectories).Assembly.CodeBase).LocalPath)
            End Get
        End Property

        ''' <summary>
        ''' The MIME folder shipped with the library, ending in a separator.
        ''' </summary>
        Public Shared ReadOnly Property WADMDLANGMIME() As String
            Get
                Return Path.Combine(InstallDir, "MIME") & Path.DirectorySeparatorChar
            End Get
        End Property

        Public Shared ReadOnly Property WADMDLANGMIME_FN() As String
            Get
                Return WADMDLANGMIME
            End Get
        End Property
    End Class

    Public Class Backend
        ''' <summary>
        ''' Whether the connected backend is of release SP8 or later; set by the program that connects.
        ''' </summary>
        Public Shared isMinimumSP8 As Boolean = False
    End Class

End Namespace
