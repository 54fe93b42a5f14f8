Imports System.Drawing
Imports System.IO
Imports System.Xml
Imports com.sap.bi.et.common
Imports Xunit

''' <summary>
''' Pictures and layouts for the preview tests.
''' </summary>
Friend Module PreviewHelpers
    Friend ReadOnly Folder As String = MakePictures()

    ''' <summary>
    ''' chart_prev.gif (green canvas), chart_bg.gif (yellow), chart_icon.gif (red, 8 px) and
    ''' chart_top.gif (magenta, 6 px) in a new folder, and the same as sp8_*.gif for the SP8
    ''' backend, which names texture and canvas the other way round.
    ''' </summary>
    Private Function MakePictures() As String
        Dim lDir As String = Path.Combine(Path.GetTempPath(), "wadpics" & Guid.NewGuid.ToString("N").Substring(0, 8)) & "/"
        Directory.CreateDirectory(lDir)
        For Each lPic As Object() In {New Object() {"prev", Color.LightGreen, 40}, New Object() {"bg", Color.Yellow, 16},
                                       New Object() {"icon", Color.Red, 8}, New Object() {"top", Color.Magenta, 6}}
            Using lBmp As New Bitmap(CInt(lPic(2)), CInt(lPic(2)))
                Using lG As Graphics = Graphics.FromImage(lBmp)
                    lG.Clear(CType(lPic(1), Color))
                End Using
                lBmp.Save(lDir & "chart_" & CStr(lPic(0)) & ".gif", Imaging.ImageFormat.Gif)
                lBmp.Save(lDir & "sp8_" & CStr(lPic(0)) & ".gif", Imaging.ImageFormat.Gif)
            End Using
        Next
        Return lDir
    End Function

    ''' <summary>
    ''' An XHTML layout around iBody; the placeholders in it get SAPBWTEMP='REPL'.
    ''' </summary>
    Friend Function Layout(ByVal iBody As String) As XmlDocument
        Dim lDoc As New XmlDocument
        lDoc.LoadXml("<html xmlns='http://www.w3.org/1999/xhtml'><body>" & iBody.Replace("<img ", "<img SAPBWTEMP='REPL' ").Replace("<div type", "<div SAPBWTEMP='REPL' type") & "</body></html>")
        Return lDoc
    End Function

    ''' <summary>
    ''' The placeholder with the given id.
    ''' </summary>
    Friend Function Holder(ByVal iDoc As XmlDocument, ByVal iId As String) As XmlElement
        Return CType(iDoc.SelectSingleNode("//*[@id='" & iId & "']"), XmlElement)
    End Function

    ''' <summary>
    ''' The file that a placeholder's src, or the url(...) of its style, names.
    ''' </summary>
    Friend Function PictureFile(ByVal iEl As XmlElement) As String
        Dim lSrc As String = iEl.GetAttribute("src")
        If iEl.LocalName = "div" Then
            lSrc = iEl.GetAttribute("style")
            lSrc = lSrc.Substring(lSrc.IndexOf("url(") + 4)
            lSrc = lSrc.Substring(0, lSrc.IndexOf(")"))
        End If
        Assert.StartsWith("file://" & BExFileServices.GetScratchMimeDirFN(), lSrc)
        Return BExFileServices.FullFNURLtoFullFN(lSrc)
    End Function

    Friend Function Picture(ByVal iEl As XmlElement) As Bitmap
        Return New Bitmap(PictureFile(iEl))
    End Function

    Friend Function HasColour(ByVal iBmp As Bitmap, ByVal iArea As Rectangle, ByVal iColour As Color) As Boolean
        For x As Integer = iArea.Left To Math.Min(iArea.Right, iBmp.Width) - 1
            For y As Integer = iArea.Top To Math.Min(iArea.Bottom, iBmp.Height) - 1
                If Near(iBmp.GetPixel(x, y), iColour) Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Close enough to count as the colour: GIF pictures and smoothed text are not exact.
    ''' </summary>
    Friend Function Near(ByVal iPixel As Color, ByVal iColour As Color) As Boolean
        Return Math.Abs(CInt(iPixel.R) - iColour.R) + Math.Abs(CInt(iPixel.G) - iColour.G) + Math.Abs(CInt(iPixel.B) - iColour.B) < 120
    End Function

    Friend Sub AssertPicture(ByVal iEl As XmlElement, ByVal iWidth As Integer, ByVal iHeight As Integer)
        Using lBmp As Bitmap = Picture(iEl)
            Assert.Equal(New Size(iWidth, iHeight), lBmp.Size)
        End Using
    End Sub
End Module
