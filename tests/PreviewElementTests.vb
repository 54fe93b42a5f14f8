Imports System.Drawing
Imports Xunit
Imports mshtml
Imports com.sap.bi.et.common
Imports com.sap.bi.et.wad.info
Imports com.sap.bi.et.wad.WADServices

''' <summary>
''' Preview pictures for placeholders of the browser engine, on its stand-in elements.
''' </summary>
Public Class PreviewElementTests

    ''' <summary>
    ''' Builds an image placeholder whose src names chart_prev.gif in the helper folder. A Nothing
    ''' iType leaves the type attribute unset, which EachTypeIsDrawnAndAMissingTypeAsItem relies on.
    ''' Width and height go into the element's own properties, not its style.
    ''' </summary>
    Private Shared Function Img(ByVal iType As String, ByVal iWidth As Integer, ByVal iHeight As Integer, Optional ByVal iText As String = "T") As HTMLImgElement
        Dim lImg As New HTMLImgElement With {.width = iWidth, .height = iHeight}
        If iType IsNot Nothing Then lImg.setAttribute("type", iType)
        lImg.setAttribute("src", Folder & "chart_prev.gif")
        lImg.setAttribute("text0", iText)
        Return lImg
    End Function

    Private Shared Function Div(ByVal iWidth As Integer, ByVal iHeight As Integer) As HTMLDivElement
        Dim lDiv As New HTMLDivElement
        lDiv.setAttribute("type", "ITEM")
        lDiv.style.width = iWidth
        lDiv.style.height = iHeight
        Return lDiv
    End Function

    ''' <summary>
    ''' Checks that MakeLayoutImage pointed src at a file URL inside the scratch MIME directory,
    ''' then loads that file. Callers dispose the bitmap so the file is not left open.
    ''' </summary>
    Private Shared Function PictureOf(ByVal iEl As IHTMLElement) As Bitmap
        Dim lSrc As String = CStr(iEl.getAttribute("src"))
        Assert.StartsWith("file://" & BExFileServices.GetScratchMimeDirFN(), lSrc)
        Return New Bitmap(BExFileServices.FullFNURLtoFullFN(lSrc))
    End Function

    <Fact>
    Public Sub AnItemImgGetsAPictureOfItsSizeAndRecordsTheSizes()
        Dim lImg As HTMLImgElement = Img("ITEM", 140, 70)
        lImg.style.width = "140px"
        Assert.True(WADPreviewImageGeneration.MakeLayoutImage(lImg))
        Using lBmp As Bitmap = PictureOf(lImg)
            Assert.Equal(New Size(140, 70), lBmp.Size)
        End Using
        ' The recorded attributes are read back as strings and joined with bars. Only the style
        ' width was set above, so iwidth holds "140px" while iheight, checked next, stays unset.
        Assert.Equal("140|70|140|70|140px", String.Join("|", {"owidth", "oheight", "width", "height", "iwidth"}.Select(Function(n) CStr(lImg.getAttribute(n)))))
        Assert.True(lImg.getAttribute("iheight") Is Nothing)
    End Sub

    <Fact>
    Public Sub ASecondCallAtTheSameSizeDrawsOnlyWhenForced()
        Dim lImg As HTMLImgElement = Img("ITEM", 141, 71)
        WADPreviewImageGeneration.MakeLayoutImage(lImg)
        ' Replacing src with a marker shows whether the next call touches the element. At an
        ' unchanged size the call returns False and leaves "none" in place. The forced second
        ' argument draws again and sets a real picture file.
        lImg.setAttribute("src", "none")
        Assert.False(WADPreviewImageGeneration.MakeLayoutImage(lImg))
        Assert.Equal("none", lImg.getAttribute("src"))
        Assert.True(WADPreviewImageGeneration.MakeLayoutImage(lImg, True))
        PictureOf(lImg).Dispose()
    End Sub

    <Fact>
    Public Sub FixWidthOfAHundredPercentTakesTheParentsWidthAndFixHeightTheHeight()
        Dim lParent As HTMLDivElement = Div(300, 50)
        lParent.style.width = "300px"
        Dim lImg As HTMLImgElement = Img("ITEM", 10, 10)
        lImg.Parent = lParent
        ' With fixwidth "100%" the width comes from the parent's 300px style width, and the test
        ' expects 298, two pixels less. A fixheight of "45" is taken as a plain pixel count.
        lImg.setAttribute("fixwidth", "100%")
        lImg.setAttribute("fixheight", "45")
        WADPreviewImageGeneration.MakeLayoutImage(lImg)
        Assert.Equal(298, lImg.width)
        Assert.Equal(45, lImg.height)
        Using lBmp As Bitmap = PictureOf(lImg)
            Assert.Equal(New Size(298, 45), lBmp.Size)
        End Using
        ' A numeric fixwidth overrides the element's width of 50. Once the picture has been drawn
        ' at 250, a repeat call sees no size change and returns False.
        Dim lNumber As HTMLImgElement = Img("ITEM", 50, 20)
        lNumber.setAttribute("fixwidth", "250")
        WADPreviewImageGeneration.MakeLayoutImage(lNumber)
        Using lBmp As Bitmap = PictureOf(lNumber)
            Assert.Equal(250, lBmp.Width)
        End Using
        Assert.False(WADPreviewImageGeneration.MakeLayoutImage(lNumber))
    End Sub

    <Fact>
    Public Sub ADivShowsThePictureAsItsBackground()
        Dim lDiv As HTMLDivElement = Div(90, 40)
        WADPreviewImageGeneration.MakeLayoutImage(lDiv)
        ' For a div, the picture goes into the background-image style as url(...) of the same src
        ' value that the element records.
        Assert.Equal("url(" & CStr(lDiv.getAttribute("src")) & ")", lDiv.style.backgroundImage)
        Using lBmp As Bitmap = PictureOf(lDiv)
            Assert.Equal(New Size(90, 40), lBmp.Size)
        End Using
    End Sub

    <Fact>
    Public Sub EachTypeIsDrawnAndAMissingTypeAsItem()
        ' A Nothing type leaves the attribute off. The light-green canvas of chart_prev.gif is
        ' expected at (30,30) for every type except TEXT, so a missing type is drawn the way an
        ' ITEM is.
        For Each lType As String In {"DATA_PROVIDER", "IFRAME", "TEXT", Nothing}
            Dim lImg As HTMLImgElement = Img(lType, 150, 60, lType)
            Assert.True(WADPreviewImageGeneration.MakeLayoutImage(lImg))
            Using lBmp As Bitmap = PictureOf(lImg)
                Assert.Equal(New Size(150, 60), lBmp.Size)
                Assert.Equal(lType <> "TEXT", Near(lBmp.GetPixel(30, 30), Color.LightGreen))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub InplaceOnSP8RedrawsTheEarlierPicture()
        ' isMinimumSP8 is shared state read by the drawing code, so it is reset in Finally to keep
        ' other tests on the default backend.
        Backend.isMinimumSP8 = True
        Try
            Dim lDiv As HTMLDivElement = Div(90, 40)
            WADPreviewImageGeneration.MakeLayoutImage(lDiv)
            Dim lFirst As String = CStr(lDiv.getAttribute("src"))
            ' The width changes from 90 to 120, so the in-place call (third argument True) must
            ' draw again. It is expected to reuse the first file name while the file now holds a
            ' 120 by 40 picture.
            lDiv.style.width = 120
            Assert.True(WADPreviewImageGeneration.MakeLayoutImage(lDiv, False, True))
            Assert.Equal(lFirst, lDiv.getAttribute("src"))
            Using lBmp As Bitmap = PictureOf(lDiv)
                Assert.Equal(New Size(120, 40), lBmp.Size)
            End Using
        Finally
            Backend.isMinimumSP8 = False
        End Try
    End Sub

    <Fact>
    Public Sub IsWithinTnTOnBothKinds()
        Dim lImg As HTMLImgElement = Img("ITEM", 1, 1)
        lImg.setAttribute("withinTNT", "X")
        Assert.True(WADPreviewImageGeneration.isWithinTnT(lImg))
        Assert.False(WADPreviewImageGeneration.isWithinTnT(Div(1, 1)))
    End Sub

End Class
