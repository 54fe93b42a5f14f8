Imports System.Drawing
Imports System.IO
Imports System.Xml
Imports Xunit
Imports com.sap.bi.et.common
Imports com.sap.bi.et.wad.info
Imports com.sap.bi.et.wad.WADServices

''' <summary>
''' Preview pictures for the placeholders of an XML layout. The text area starts at x 19 (border
''' and text offset); the first text is drawn in dark blue.
''' </summary>
Public Class PreviewLayoutTests

    ''' <summary>
    ''' A 40 by 20 strip from x 19 along the top edge. A text counts as shown when any pixel in this
    ''' strip is near the wanted colour.
    ''' </summary>
    Private Shared ReadOnly cTextArea As New Rectangle(19, 0, 40, 20)

    ''' <summary>
    ''' Layout marks each img and typed div with SAPBWTEMP='REPL'. SetLayoutImages then rewrites the
    ''' document in place, and the same document is returned for the checks.
    ''' </summary>
    Private Shared Function Render(ByVal iBody As String) As XmlDocument
        Dim lDoc As XmlDocument = Layout(iBody)
        WADPreviewImageGeneration.SetLayoutImages(lDoc)
        Return lDoc
    End Function

    Private Shared Function TextShown(ByVal iEl As XmlElement, ByVal iArea As Rectangle, Optional ByVal iColour As String = "DarkBlue") As Boolean
        Using lBmp As Bitmap = Picture(iEl)
            Return HasColour(lBmp, iArea, Color.FromName(iColour))
        End Using
    End Function

    <Fact>
    Public Sub EachTypeOfPlaceholderGetsAPictureOfItsSize()
        ' One layout covers each kind of placeholder: an ITEM img, a DATA_PROVIDER div whose
        ' picture source is osrc and which still has an old background url, an IFRAME with an http
        ' src, TEXT, an img with no type, and IFRAME and ITEM imgs whose src is already a file
        ' URL.
        Dim lDoc As XmlDocument = Render(
            "<img id='item' type='ITEM' src='" & Folder & "chart_prev.gif' width='300' height='200' text0='Chart'/>" &
            "<div type='DATA_PROVIDER' id='dp' style='width:90px; background-image:url(old.gif)' osrc='" & Folder & "chart_prev.gif' width='90' height='50' text0='DP'/>" &
            "<img id='iframe' type='IFRAME' src='http://host/page' width='200' height='60' text0='x'/>" &
            "<img id='text' type='TEXT' width='200' height='100' text0='Text'/>" &
            "<img id='none' width='120' height='40' text0='None'/><img id='text2' type='TEXT' width='120' height='40' text0='None'/>" &
            "<img id='frame2' type='IFRAME' src='file://" & Folder & "chart_prev.gif' width='200' height='100'/>" &
            "<img id='item2' type='ITEM' src='file://" & Folder & "chart_prev.gif' width='200' height='100'/>")
        AssertPicture(Holder(lDoc, "item"), 300, 200)
        AssertPicture(Holder(lDoc, "dp"), 90, 50)
        AssertPicture(Holder(lDoc, "iframe"), 200, 60)
        ' A TEXT placeholder of height 100 is expected to get a picture only 20 high, while the
        ' other kinds keep their full height.
        AssertPicture(Holder(lDoc, "text"), 200, 20)
        AssertPicture(Holder(lDoc, "none"), 120, 40)
        Assert.StartsWith("width:90px; background-image:url(file://", Holder(lDoc, "dp").GetAttribute("style"))
        For Each lId As String In {"item", "dp", "text", "none"}
            Assert.True(TextShown(Holder(lDoc, lId), cTextArea), lId)
        Next
        ' "iframe src=" stands before text0, so the first text reaches far to the right
        Assert.True(TextShown(Holder(lDoc, "iframe"), New Rectangle(60, 0, 40, 20)))
        ' The untyped img and the TEXT img have the same size and text, yet they are expected to
        ' land in different files, so a missing type is not handled as TEXT.
        Assert.NotEqual(PictureFile(Holder(lDoc, "none")), PictureFile(Holder(lDoc, "text2")))
        Using lItem As Bitmap = Picture(Holder(lDoc, "item2"))
            Assert.True(Near(lItem.GetPixel(0, 60), Color.SteelBlue))
        End Using
    End Sub

    <Fact>
    Public Sub ConcurrentCallersEachGetPicturesOfTheirOwnSizes()
        ' Texts off: libgdiplus itself cannot draw text on several threads at once.
        Dim lDocs As List(Of XmlDocument) = Enumerable.Range(1, 8).Select(Function(i) Layout(
            String.Concat(Enumerable.Range(1, 6).Select(Function(j) "<img id='p" & j & "' type='ITEM' width='" & (100 + i) & "' height='" & (10 + j) & "' stylestring='t-'/>")))).ToList()
        ' Eight documents of six placeholders each are drawn in parallel. Every width and height
        ' pair is distinct, so a picture drawn or cached for another caller's size would fail the
        ' size checks below.
        Threading.Tasks.Parallel.ForEach(lDocs, Sub(d) WADPreviewImageGeneration.SetLayoutImages(d))
        For i As Integer = 1 To 8
            For j As Integer = 1 To 6
                AssertPicture(Holder(lDocs(i - 1), "p" & j), 100 + i, 10 + j)
            Next
        Next
    End Sub

    <Fact>
    Public Sub FixWidthAndFixHeightSetTheSize()
        ' 'n' takes its size from numeric fixwidth and fixheight over its width and height of 10.
        ' 'w', with 100% in both, is expected to take 333 by 44 from the enclosing div whose id is
        ' its own id plus _WRAPPER. 'x' has no such wrapper, so it gets a width of 800 and keeps
        ' its height.
        Dim lDoc As XmlDocument = Render(
            "<img id='n' type='ITEM' width='10' height='10' fixwidth='120' fixheight='30'/>" &
            "<div id='w_WRAPPER' width='333' height='44'><div><img id='w' type='ITEM' fixwidth='100%' fixheight='100%'/></div></div>" &
            "<img id='x' type='ITEM' height='10' fixwidth='100%'/>")
        AssertPicture(Holder(lDoc, "n"), 120, 30)
        AssertPicture(Holder(lDoc, "w"), 333, 44)
        AssertPicture(Holder(lDoc, "x"), 800, 10)
    End Sub

    <Fact>
    Public Sub WithinTNTBracketsTheFirstText()
        ' Both placeholders have an empty text0 and no size. The one marked withinTNT is expected
        ' to get a 200 by 22 picture with dark-blue text in the text area, and the unmarked one no
        ' text there.
        Dim lDoc As XmlDocument = Render("<img id='t' type='ITEM' text0='' withinTNT='X'/><img id='p' type='ITEM' text0=''/>")
        AssertPicture(Holder(lDoc, "t"), 200, 22)
        Assert.True(TextShown(Holder(lDoc, "t"), cTextArea))
        Assert.False(TextShown(Holder(lDoc, "p"), cTextArea))
    End Sub

    <Fact>
    Public Sub StyleStringKeysChangeThePicture()
        Dim lBody As String = ""
        ' Each stylestring key gets its own img of the same size, so each picture can be compared
        ' with the 'plain' one. The last entry joins four keys with bars.
        For Each lKey As String In {"plain", "o30", "g", "s", "i-", "b-", "t-", "y+", "h10-%|w20-300|x+|c-"}
            lBody &= "<img id='" & lKey & "' type='ITEM' src='" & Folder & "chart_prev.gif' width='200' height='100' text0='Text' stylestring='" & lKey & "'/>"
        Next
        Dim lDoc As XmlDocument = Render(lBody)
        Using lPlain As Bitmap = Picture(Holder(lDoc, "plain")), lO As Bitmap = Picture(Holder(lDoc, "o30")), lS As Bitmap = Picture(Holder(lDoc, "s")),
              lI As Bitmap = Picture(Holder(lDoc, "i-")), lB As Bitmap = Picture(Holder(lDoc, "b-")), lY As Bitmap = Picture(Holder(lDoc, "y+"))
            ' In the plain picture, the test expects the yellow of chart_bg.gif at the centre, the
            ' light green of chart_prev.gif near the top left and the red of chart_icon.gif in the
            ' bottom-right corner.
            Assert.True(Near(lPlain.GetPixel(100, 60), Color.Yellow))
            Assert.True(Near(lPlain.GetPixel(30, 30), Color.LightGreen))
            Assert.True(Near(lPlain.GetPixel(195, 95), Color.Red))
            ' With o30, whitesmoke near the top and dark blue at y 29 are expected, and the canvas
            ' still shows at (30,40).
            Assert.True(Near(lO.GetPixel(150, 10), Color.WhiteSmoke))
            Assert.True(Near(lO.GetPixel(150, 29), Color.DarkBlue))
            Assert.True(Near(lO.GetPixel(30, 40), Color.LightGreen))
            ' 's' removes the yellow at the centre, 'i-' leaves yellow where the red icon was, and
            ' 'b-' shows yellow where the canvas was.
            Assert.False(Near(lS.GetPixel(100, 60), Color.Yellow))
            Assert.True(Near(lI.GetPixel(195, 95), Color.Yellow))
            Assert.True(Near(lB.GetPixel(30, 30), Color.Yellow))
            ' Near the bottom edge, 'y+' turns the pixel bluer than red, while the plain picture
            ' stays yellow there.
            Assert.True(lY.GetPixel(100, 96).B > lY.GetPixel(100, 96).R)
            Assert.True(Near(lPlain.GetPixel(100, 96), Color.Yellow))
        End Using
        ' 'g' is expected to draw the text in dark gray instead of dark blue, and 't-' to draw no
        ' text at all. The combined key only has to keep the 200 by 100 size.
        Assert.True(TextShown(Holder(lDoc, "g"), cTextArea, "DarkGray"))
        Assert.False(TextShown(Holder(lDoc, "g"), cTextArea))
        Assert.False(TextShown(Holder(lDoc, "t-"), cTextArea))
        AssertPicture(Holder(lDoc, "h10-%|w20-300|x+|c-"), 200, 100)
    End Sub

    ''' <summary>
    ''' Stores a cyan bitmap in the dynamic image cache and returns its key.
    ''' </summary>
    Private Shared Function StoreCyanBackground() As String
        ' The cache receives the bitmap itself under a freshly generated key. Callers then write
        ' that key into dynbgimagekey.
        Dim lKey As String = WADDynamicImageCache.GenerateKey()
        Dim lBmp As New Bitmap(50, 50)
        Using lG As Graphics = Graphics.FromImage(lBmp)
            lG.Clear(Color.Cyan)
        End Using
        WADDynamicImageCache.StoreImage(lKey, lBmp)
        Return lKey
    End Function

    <Fact>
    Public Sub ADynamicBackgroundFromTheCacheIsDrawn()
        Dim lKey As String = StoreCyanBackground()
        Dim lDoc As XmlDocument = Render("<img id='d' type='ITEM' src='" & Folder & "chart_prev.gif' width='100' height='100' dynbgimagekey='" & lKey & "'/>")
        Using lPic As Bitmap = Picture(Holder(lDoc, "d"))
            Assert.True(Near(lPic.GetPixel(45, 45), Color.Cyan))
        End Using
        ' Registering the same service name a second time is expected not to throw.
        WADDynamicImageCache.RegisterService("dyn", Nothing)
        Assert.Null(Record.Exception(Sub() WADDynamicImageCache.RegisterService("dyn", Nothing)))
    End Sub

    <Fact>
    Public Sub SP8BackendCentresTheTextureAndTakesTheBackgroundBySetting()
        Dim lKey As String = StoreCyanBackground()
        ' The backend flag and the registry value are both shared beyond this test, so each is
        ' restored in Finally.
        Backend.isMinimumSP8 = True
        Try
            Dim lOn As XmlDocument = Render("<img id='on' type='ITEM' src='" & Folder & "sp8_bg.gif' width='200' height='100' text0='T' stylestring='i-'/>" &
                                            "<img id='text' type='TEXT' width='200' height='30' text0='T'/>" &
                                            "<img id='dyn' type='ITEM' src='" & Folder & "sp8_bg.gif' width='200' height='100' dynbgimagekey='" & lKey & "'/>")
            ' DEFAULT_BACKGROUND_IMAGES is written before the second layout only, so lOn is drawn
            ' with the value absent and lOff with it set to "0".
            SetDefaultBackgrounds("0")
            Dim lOff As XmlDocument = Render("<img id='off' type='ITEM' src='file://" & Folder & "sp8_bg.gif' width='200' height='100' text0='T'/>")
            Using lPicOn As Bitmap = Picture(Holder(lOn, "on")), lPicOff As Bitmap = Picture(Holder(lOff, "off"))
                ' Under SP8 the light-green picture sits at the centre and magenta is expected at
                ' the top left. The lower area stays free of yellow unless the setting is "0",
                ' where the yellow and the red icon appear.
                Assert.True(Near(lPicOn.GetPixel(100, 50), Color.LightGreen))
                Assert.True(Near(lPicOff.GetPixel(195, 95), Color.Red))
                Assert.True(Near(lPicOn.GetPixel(3, 4), Color.Magenta))
                Assert.False(Near(lPicOn.GetPixel(150, 80), Color.Yellow))
                Assert.True(Near(lPicOff.GetPixel(150, 80), Color.Yellow))
            End Using
            Using lPicDyn As Bitmap = Picture(Holder(lOn, "dyn"))
                Assert.True(Near(lPicDyn.GetPixel(150, 80), Color.Cyan))
            End Using
            ' Under SP8 a TEXT placeholder keeps its height of 30, unlike the cut to 20 expected
            ' on the default backend.
            AssertPicture(Holder(lOn, "text"), 200, 30)
            Assert.True(TextShown(Holder(lOn, "text"), cTextArea))
        Finally
            Backend.isMinimumSP8 = False
            SetDefaultBackgrounds(Nothing)
        End Try
    End Sub

    Private Shared Sub SetDefaultBackgrounds(ByVal iValue As String)
        ' The value lives under the WAD subkey of the application's registry root in the current
        ' user's hive. Nothing deletes it without failing when it is absent.
        Using lKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(BExRegistryServices.cRegistryRoot & "\WAD")
            If iValue Is Nothing Then
                lKey.DeleteValue("DEFAULT_BACKGROUND_IMAGES", False)
            Else
                lKey.SetValue("DEFAULT_BACKGROUND_IMAGES", iValue)
            End If
        End Using
    End Sub

    <Fact>
    Public Sub OversizedPlaceholdersGetNoPicture()
        ' On the default backend a width of 5001 is expected to leave src untouched, so no picture
        ' is made. Under SP8 a width of 20001 is skipped the same way, while 6000 is drawn.
        Dim lDoc As XmlDocument = Render("<img id='old' type='ITEM' src='keep' width='5001' height='10'/>")
        Assert.Equal("keep", Holder(lDoc, "old").GetAttribute("src"))
        Backend.isMinimumSP8 = True
        Try
            lDoc = Render("<img id='sp8' type='ITEM' src='keep_bg.gif' width='20001' height='10'/><img id='big' type='ITEM' src='keep_bg.gif' width='6000' height='10'/>")
            Assert.Equal("keep_bg.gif", Holder(lDoc, "sp8").GetAttribute("src"))
            AssertPicture(Holder(lDoc, "big"), 6000, 10)
        Finally
            Backend.isMinimumSP8 = False
        End Try
    End Sub

    <Fact>
    Public Sub SameSettingsGiveTheCachedFileAndVerboseTracingKeepsACopy()
        ' Verbose tracing, together with the trace folder passed to SetLayoutImages, makes each
        ' picture also be copied into that folder.
        Dim lTrace As String = BExFileServices.GetUniqueTraceDir("wadtest")
        BExTrace.TrcApp.Level = TraceLevel.Verbose
        Try
            Dim lDoc As XmlDocument = Layout("<img id='a' type='ITEM' width='77' height='33' text0='A' text1='x' text2='1'/><img id='b' type='ITEM' width='77' height='33' text0='A' text1='x' text2='1'/>" &
                                             "<img id='c' type='ITEM' width='77' height='33' text0='A' text1='x' text2='2'/>")
            WADPreviewImageGeneration.SetLayoutImages(lDoc, lTrace)
            ' 'a' and 'b' share every attribute and are expected to share one file. 'c' differs
            ' only in text2 and gets its own file.
            Assert.Equal(Holder(lDoc, "a").GetAttribute("src"), Holder(lDoc, "b").GetAttribute("src"))
            Assert.NotEqual(Holder(lDoc, "a").GetAttribute("src"), Holder(lDoc, "c").GetAttribute("src"))
            ' The copy in the trace folder carries the same file name as c's picture and is
            ' expected to hold PNG data.
            Using lCopy As Image = Image.FromFile(lTrace & Path.GetFileName(PictureFile(Holder(lDoc, "c"))))
                Assert.Equal(Imaging.ImageFormat.Png.Guid, lCopy.RawFormat.Guid)
            End Using
        Finally
            BExTrace.TrcApp.Level = TraceLevel.Off
        End Try
    End Sub

End Class
