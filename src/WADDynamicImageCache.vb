' Keeps process-wide shared tables: bitmaps under string keys, and image generators under service
' prefixes. A caller takes a fresh key from GenerateKey, stores the bitmap with StoreImage, and
' reads it back with HasImage or RetrieveImage. Nothing in this class removes a stored bitmap.
Imports System.Xml
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports Microsoft.VisualBasic
Imports System.Collections

Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl  

Public Class WADDynamicImageCache

    Private shared sHashStore As Hashtable
    private shared sServices as new Hashtable()

    Shared Sub New()

        sHashStore = New Hashtable

    End Sub


    Public interface IGenerateDynamicImage

        Function generateDynamicImage(ByVal iKey As String, _
                ByVal iSize As Size, _
                ByVal iEL As XmlElement) As System.Drawing.Bitmap

    End Interface

    ''' <summary>
    ''' A duplicate prefix makes Hashtable.Add throw. The exception is logged, and the first service
    ''' registered stays.
    ''' </summary>
    Public Shared Sub RegisterService(ByVal iServicePrefix As String, _
                    ByVal iService As IGenerateDynamicImage)
        Try
            sServices.Add( iServicePrefix, iService )
        Catch lexc As exception
            Log.Debug.Exception("Duplicate Image SErvice" + iServicePrefix, lexc)
        End Try

    End Sub


    Friend Shared Function HasImage(ByVal iKey As String) As Boolean

        Return sHashStore.ContainsKey(iKey)

    End Function

    Friend Shared Function RetrieveImage(ByVal iKey As String) As Bitmap

        ' VB string equality treats Nothing as empty, so a Nothing key also returns Nothing before
        ' ContainsKey is reached.
        If iKey = String.Empty Then
            Return Nothing
        End If

        If sHashStore.ContainsKey(iKey) = False Then Return Nothing

        Return CType(sHashStore.Item(iKey), Bitmap)

    End Function


    Public Shared Function GenerateKey() As String

        Return BExGuid.GetGuid25

    End Function

    ''' <summary>
    ''' Hashtable.Add throws on an existing key and is not caught here, so each key must be new.
    ''' </summary>
    Public Shared Sub StoreImage(ByVal iKey As String, ByVal iBitmap As Bitmap)

        sHashStore.Add(iKey, iBitmap)

    End Sub


End Class
