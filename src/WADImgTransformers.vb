' Renders placeholder preview pictures as PNG files: a canvas from a base bitmap gets a background
' fill or image, a head strip with a separator line, a border, corner icons and up to six lines of
' text, and is saved into a target directory whose file name is returned. The shared constructor
' must run first because it loads the base canvas, builds the gradient strip and the namespace
' manager that the other members read. MakeImage either hands the whole job to MakeImageSP8, which
' writes a fresh file on each call, or draws itself and remembers each file name in a synchronized
' Hashtable keyed by directory plus BExImgSettings.HashKey. BExImgStyle holds the drawing options,
' filled from a pipe-separated style string by SetStyleString, and BExImgSettings pairs a style
' with a size and the texts. Both renderers take file numbers from one shared counter through
' Interlocked.
Option Explicit On

Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad.info
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Drawing.Drawing2D
Imports System.Drawing


Partial Public Class WADImgTransformers

#Region "Text attributes"
    ''' <summary>
    ''' Set once in the shared constructor from the registry setting WAD/ONLYBACKGROUND; when True,
    ''' MakeImage leaves out the head area and separator line.
    ''' </summary>
    Private Shared mOnlyBackgroundOfThePreview As Boolean = False

    ''' <summary>
    ''' Public and not ReadOnly, so other code can change these colours; sGradeVertical is built
    ''' from cColorTextHeadSeparatorLine in the shared constructor, so a later change does not reach
    ''' the gradient strip.
    ''' </summary>
    Public Shared cColorTextHeadArea As Drawing.Color = Color.WhiteSmoke
    Public Shared cColorTextHeadSeparatorLine As Drawing.Color = Color.DarkBlue

    Friend Shared cColorBackground As Drawing.Color = Color.FromArgb(224, 234, 243)
    ''' <summary>
    ''' The size argument 1 is in points, the Font default unit; this font is used only for the
    ''' "Sample" marker.
    ''' </summary>
    Friend Shared sSampleFont As New Drawing.Font(GlobalConst.Fonts.SystemFontFamily, 1)

    ''' <summary>
    ''' Also used in the text loops: when a font is taller than 20 pixels the line is moved by 18
    ''' minus the font height, so a 24-pixel font shifts it up by 6.
    ''' </summary>
    Public Const cTextXOffset As Integer = 18

    ''' <summary>
    ''' Item fonts are 8 point, text fonts 6 point except cTextFont3; all are shared ReadOnly
    ''' instances created once per process.
    ''' </summary>
    Friend Shared ReadOnly cItemFont0 As New Drawing.Font(GlobalConst.Fonts.StandardFontFamily, 8, FontStyle.Bold)
    Friend Shared ReadOnly cItemFont1 As New Drawing.Font(GlobalConst.Fonts.StandardFontFamily, 8, FontStyle.Bold)
    Friend Shared ReadOnly cItemFont2 As New Drawing.Font(GlobalConst.Fonts.StandardStrongFontFamily, 8, FontStyle.Regular)
    Friend Shared ReadOnly cItemFont3 As New Drawing.Font(GlobalConst.Fonts.EnhancedFontFamily, 8, FontStyle.Bold)

    Friend Shared ReadOnly cTextFont0 As New Drawing.Font(GlobalConst.Fonts.StandardFontFamily, 6, FontStyle.Regular)
    Friend Shared ReadOnly cTextFont1 As New Drawing.Font(GlobalConst.Fonts.StandardFontFamily, 6, FontStyle.Bold)
    Friend Shared ReadOnly cTextFont2 As New Drawing.Font(GlobalConst.Fonts.StandardFontFamily, 6, FontStyle.Regular)
    Friend Shared ReadOnly cTextFont3 As New Drawing.Font(GlobalConst.Fonts.EnhancedFontFamily, 8, FontStyle.Bold)

    ''' <summary>
    ''' SetStyleString writes cTextColor0 and cTextColor1 into FGColors(0) and FGColors(1), and
    ''' replaces them with the Ghost variants when the style string holds a "g" token.
    ''' </summary>
    Friend Shared ReadOnly Property cTextColor0() As Drawing.Color
        Get
            Return Drawing.Color.DarkBlue
        End Get
    End Property
    Friend Shared ReadOnly Property cTextColor0Ghost() As Drawing.Color
        Get
            Return Drawing.Color.DarkGray
        End Get
    End Property

    Friend Shared ReadOnly Property cTextColor1() As Drawing.Color
        Get
            Return Drawing.Color.SaddleBrown
        End Get
    End Property
    Friend Shared ReadOnly Property cTextColor1Ghost() As Drawing.Color
        Get
            Return Drawing.Color.DarkGray
        End Get
    End Property
    Friend Shared ReadOnly Property cTextColor2() As Drawing.Color
        Get
            Return Drawing.Color.SaddleBrown
        End Get
    End Property

#End Region

    Private lNodes As XmlNodeList

    ''' <summary>
    ''' Built in the shared constructor with the prefixes "ri" and "BI" so XPath strings passed to
    ''' ParseIntVal and ParseStringVal can use them.
    ''' </summary>
    Private Shared sNSMgrRI As XmlNamespaceManager
#Region "Creating Pictures"
    ''' <summary>
    ''' simg is the base canvas: every picture is a new Bitmap scaled from it to the requested size,
    ''' with its palette copied; if loading fails it stays Nothing and only a debug entry is
    ''' written. sSizeErrorImage is loaded only when Backend.isMinimumSP8 is True and is Nothing
    ''' otherwise.
    ''' </summary>
    Private Shared simg, sSizeErrorImage As Bitmap
    ''' <summary>
    ''' Running file number shared by MakeImage and MakeImageSP8; both raise it with
    ''' Interlocked.Increment so concurrent calls never get the same number.
    ''' </summary>
    Private Shared sCNT As Integer = 0
    ''' <summary>
    ''' LineLimit makes GDI+ lay out only whole lines in the rectangle, so a line that does not
    ''' fully fit is hidden; the renderers use it unless the NoTextClip effect is set.
    ''' </summary>
    Private Shared sStringFormatLA As New StringFormat(StringFormatFlags.LineLimit)

    Private Shared sFontStyle As New FontStyle

    ''' <summary>
    ''' Maps "directory;HashKey" to a generated file name. Hashtable.Synchronized makes each single
    ''' call thread-safe, but the lookup and the later Add in MakeImage are separate steps, so two
    ''' callers can render the same picture and the second Add must be guarded.
    ''' </summary>
    Private Shared sGenImages As Hashtable
    ''' <summary>
    ''' A 16x14 strip that MakeImage stretches over the bottom 14 rows of the canvas when the
    ''' InAccurateHeight effect is set.
    ''' </summary>
    Friend Shared sGradeVertical As Image

    ''' <summary>
    ''' Runs once before the first use of any shared member; the registry flag, cache, canvas and
    ''' gradient are all ready before MakeImage can read them.
    ''' </summary>
    Shared Sub New()
        mOnlyBackgroundOfThePreview = com.sap.bi.et.common.BExRegistryServices.GetRegAppSettingBool("WAD", "ONLYBACKGROUND", False)
        sGenImages = New Hashtable
        sGenImages = Hashtable.Synchronized(sGenImages)
        Try
            simg = New Bitmap(com.sap.bi.et.common.BExFileServices.ResolveFilename(WADDirectories.WADMDLANGMIME & "\STDIMG\canvas.bmp"))
        Catch ex As Exception
            Log.Debug.Exception("$Failed to Load file canvas.bmp", ex)
        End Try

        ' The size-error picture is only wanted when Backend.isMinimumSP8 is True; any load
        ' failure is logged and leaves the field Nothing.
        If Backend.isMinimumSP8 Then
            Try
                sSizeErrorImage = New Bitmap(WADDirectories.WADMDLANGMIME_FN & "STDIMG\size_error.gif")
            Catch ex As Exception
                Log.Debug.Exception("$NAY: Resource not found " & WADDirectories.WADMDLANGMIME_FN & "STDIMG\size_error.gif", ex)
                sSizeErrorImage = Nothing
            End Try
        Else
            sSizeErrorImage = Nothing
        End If

        ' The strip that marks an inaccurate height: the separator colour fading in downwards.
        sGradeVertical = New Bitmap(16, 14)
        ' The Using block disposes the Graphics and the brush, but the bitmap itself stays alive
        ' in the shared field.
        Using lG As Graphics = Graphics.FromImage(sGradeVertical), lBrush As New LinearGradientBrush(New Rectangle(0, 0, 16, 14), Color.FromArgb(0, cColorTextHeadSeparatorLine), cColorTextHeadSeparatorLine, LinearGradientMode.Vertical)
            lG.FillRectangle(lBrush, 0, 0, 16, 14)
        End Using

        ' The XmlDocument serves only to supply a NameTable for the namespace manager and is then
        ' dropped.
        Dim xDoc As New XmlDocument()
        sNSMgrRI = New XmlNamespaceManager(xDoc.NameTable)
        sNSMgrRI.AddNamespace("ri", "http://reportitem.example/bi/reportitem")
        sNSMgrRI.AddNamespace("BI", "http://bisp.example/2005/01/bi/wad/bisp")
    End Sub

    Private Shared Function ParseIntVal(ByVal iNode As XmlNode, ByVal iXPath As String, ByVal iNSMgr As XmlNamespaceManager, ByVal iDefault As Integer) As Integer
        Try
            ParseIntVal = Integer.Parse(iNode.SelectSingleNode(iXPath, iNSMgr).Value)
        Catch ex As Exception
            Return iDefault
        End Try
    End Function

    ''' <summary>
    ''' Only a missing node (or a Nothing iNode) reaches the Catch and returns iDefault; a found
    ''' element node has Value Nothing, so Nothing comes back instead of the default.
    ''' </summary>
    Private Shared Function ParseStringVal(ByVal iNode As XmlNode, ByVal iXPath As String, ByVal iNSMgr As XmlNamespaceManager, ByVal iDefault As String) As String
        Try
            ParseStringVal = iNode.SelectSingleNode(iXPath, iNSMgr).Value
        Catch ex As Exception
            Return iDefault
        End Try
    End Function

    ''' <summary>
    ''' A node that is not an XmlElement fails the cast and gives iDefault; a missing attribute
    ''' reads as an empty string, which Integer.Parse rejects, so it also gives iDefault.
    ''' </summary>
    Private Shared Function ParseAttrIntVal(ByVal iNode As XmlNode, ByVal iAttrName As String, ByVal iDefault As Integer) As Integer
        Try
            ParseAttrIntVal = Integer.Parse(CType(iNode, XmlElement).GetAttribute(iAttrName))
        Catch ex As Exception
            Return iDefault
        End Try
    End Function

    ''' <summary>
    ''' Unlike ParseAttrIntVal, a missing attribute returns an empty string, not iDefault; the
    ''' default comes back only when the cast to XmlElement fails.
    ''' </summary>
    Private Shared Function ParseAttrStringVal(ByVal iNode As XmlNode, ByVal iAttrName As String, ByVal iDefault As String) As String
        Try
            ParseAttrStringVal = CType(iNode, XmlElement).GetAttribute(iAttrName)
        Catch ex As Exception
            Return iDefault
        End Try
    End Function

    ''' <summary>
    ''' Returns the bare file name of a PNG written into iTargetDirFN, which is joined to the name
    ''' without a separator and so must end with one. When Backend.isMinimumSP8 is True the work
    ''' goes to MakeImageSP8, itracedir is ignored and any exception yields the URL of unknown.gif;
    ''' iInPlace only matters on that path.
    ''' </summary>
    Friend Shared Function MakeImage(ByVal iTargetDirFN As String, ByVal iImageFilePrefix As String, ByVal iImgSettings As BExImgSettings, ByVal itracedir As String, Optional ByVal iInPlace As Boolean = False) As String
        If Backend.isMinimumSP8 Then
            Try
                Return MakeImageSP8(iTargetDirFN, iImageFilePrefix, iImgSettings, iInPlace)
            Catch ex As Exception
                Log.Trace.Exception(ex, "Giving empty default image back")
                Return BExFileServices.ResolveFilenameAsURL(WADDirectories.WADMDLANGMIME & "unknown.gif")
            End Try
        End If

        Dim g As Graphics
        Dim p As Pen
        Dim tb As TextureBrush

        Dim b As Integer
        Dim lFilename As String
        Dim lImageKey As String
        Dim cx, cy, dx0, dy0 As Integer
        Dim lBorder As Integer
        Dim lFont As Font

        appl.Log.Push("$MakeImage " & iTargetDirFN & " " & itracedir)

        ' This writes into the caller's settings object, so the forced 200x22 size stays on it and
        ' also enters its HashKey below.
        If iImgSettings.withinTNT Then
            iImgSettings.Size.Width = 200
            iImgSettings.Size.Height = 22
        End If

        ' Oversized requests return Nothing before the cache lookup, so they are never cached.
        If iImgSettings.Size.Width > 5000 OrElse iImgSettings.Size.Height > 5000 Then
            Return Nothing
        End If

        ' The directory is part of the key, so identical settings rendered into another directory
        ' get a file of their own.
        lImageKey = iTargetDirFN & ";" + iImgSettings.HashKey


        ' A hit returns the earlier file name without drawing anything; the file is expected to
        ' still exist in that directory.
        If sGenImages.ContainsKey(lImageKey) Then
            Return CStr(sGenImages(lImageKey))
        End If

        ' Near/Near without LineLimit: used only with NoTextClip, where a partly fitting last line
        ' is still drawn.
        Dim lStringFormat As New StringFormat
        lStringFormat.Alignment = StringAlignment.Near
        lStringFormat.LineAlignment = StringAlignment.Near


        b = iImgSettings.fStyle.Borderwidth
        dx0 = iImgSettings.Size.Width
        dy0 = iImgSettings.Size.Height

        ' Each call draws on a canvas of its own, so callers at the same time do not share one.
        Dim lCanvas As Bitmap = New Bitmap(simg, New System.Drawing.Size(iImgSettings.Size.Width, iImgSettings.Size.Height))
        'Png has no palette so set dummy
        lCanvas.Palette = simg.Palette
        g = Graphics.FromImage(lCanvas)

        ' With StretchPreview (style token "s") nothing is filled, so the scaled canvas.bmp pixels
        ' stay visible; otherwise a Texture brush tiles over the canvas, or else the solid
        ' BackgroundColor is used.
        If Not iImgSettings.fStyle.StretchPreview Then
            If iImgSettings.fStyle.Texture IsNot Nothing Then
                g.FillRectangle(iImgSettings.fStyle.Texture, New Rectangle(0, 0, dx0, dy0))
            Else
                g.FillRectangle(GetSolidBrush(iImgSettings.fStyle.BackgroundColor), New Rectangle(0, 0, dx0, dy0))
            End If
        End If

        ' The picture is placed fPreviewImageYOffset pixels down; when stretched it still gets the
        ' full canvas size, so its lowest fPreviewImageYOffset rows fall outside the canvas.
        If iImgSettings.fStyle.BGImage IsNot Nothing OrElse iImgSettings.DynamicBGImage IsNot Nothing Then
            If iImgSettings.DynamicBGImage IsNot Nothing Then
                tb = iImgSettings.DynamicBGImage
            Else
                tb = iImgSettings.fStyle.BGImage
            End If
            If iImgSettings.fStyle.fStretchPreviewImage Then
                g.DrawImage(tb.Image, 0, iImgSettings.fStyle.fPreviewImageYOffset, dx0, dy0)
            Else
                g.DrawImage(tb.Image, 0, iImgSettings.fStyle.fPreviewImageYOffset)
            End If
        End If

        ' Set by the style token "y+". For a 200x100 canvas the strip fills the rectangle (0, 86,
        ' 200, 14).
        If (iImgSettings.fStyle.Special And BExImgStyle.EnumImageGenEffect.InAccurateHeight) > 0 Then
            If sGradeVertical IsNot Nothing Then
                g.DrawImage(sGradeVertical, New Rectangle(0, dy0 - 14, dx0, 14))
            End If
        End If

        ' With an offset of 18 the head colour fills rows 0 to 17 and the two-pixel separator
        ' covers rows 17 and 18, so the line sits on the head's lower edge.
        If Not mOnlyBackgroundOfThePreview AndAlso iImgSettings.fStyle.fPreviewImageYOffset > 0 Then
            g.FillRectangle(GetSolidBrush(cColorTextHeadArea), 0, 0, dx0, iImgSettings.fStyle.fPreviewImageYOffset)
            g.FillRectangle(GetSolidBrush(cColorTextHeadSeparatorLine), 0, iImgSettings.fStyle.fPreviewImageYOffset - 1, dx0, 2)
        End If

        ' A pen strokes centred on the path, so insetting the rectangle by b\2 and shrinking it by
        ' b keeps the stroke inside the canvas; for b = 3 the rectangle is (1, 1, dx0 - 3, dy0 -
        ' 3).
        If iImgSettings.fStyle.Borderwidth > 0 Then
            p = New Pen(iImgSettings.fStyle.BorderColor, iImgSettings.fStyle.Borderwidth)
            g.DrawRectangle(p, New Rectangle(b \ 2, b \ 2, dx0 - b, dy0 - b))
            p.Dispose()
        End If
        lBorder = iImgSettings.fStyle.Borderwidth

        ' The top-left icon is always drawn; bottom-right needs either dimension above
        ' CornerIconDisplayMinSize, the other two corners need both. With a 50x50 minimum, a
        ' 100x30 picture gets icons top-left and bottom-right only.
        If iImgSettings.fStyle.IconImage IsNot Nothing Then
            g.DrawImage(iImgSettings.fStyle.IconImage, New Point(lBorder, lBorder))
            cx = iImgSettings.fStyle.IconImage.Width
            cy = iImgSettings.fStyle.IconImage.Height

            If iImgSettings.Size.Width > iImgSettings.fStyle.CornerIconDisplayMinSize.Width OrElse iImgSettings.Size.Height > iImgSettings.fStyle.CornerIconDisplayMinSize.Height Then
                g.DrawImage(iImgSettings.fStyle.IconImage, New Point(dx0 - cx - lBorder, dy0 - cy - lBorder))
            End If

            If iImgSettings.Size.Width > iImgSettings.fStyle.CornerIconDisplayMinSize.Width AndAlso iImgSettings.Size.Height > iImgSettings.fStyle.CornerIconDisplayMinSize.Height Then
                g.DrawImage(iImgSettings.fStyle.IconImage, New Point(dx0 - cx - lBorder, lBorder))
                g.DrawImage(iImgSettings.fStyle.IconImage, New Point(lBorder, dy0 - cy - lBorder))
            End If
        End If

        ' The marker is drawn in orange from the top-left inside the border, before the texts, so
        ' texts may cover it.
        If (iImgSettings.fStyle.Special And BExImgStyle.EnumImageGenEffect.Sample) <> 0 Then
            g.DrawString("Sample", sSampleFont, Brushes.Orange, New RectangleF(b, b, dx0 - b, dy0 - b), lStringFormat)
        End If

        Dim lCurrentY As Single
        Dim lCurrentX As Single
        Dim col As Integer
        Dim s As String

        If Not iImgSettings.fStyle.TextsOff Then

            ' Narrow, tall pictures stack every text on its own line at the left. Otherwise the
            ' first text is a label at the left and the remaining texts form a column to its right
            ' starting on the same row.
            If dx0 < 120 AndAlso dy0 > 120 Then
                col = 0
                Dim lColor As Drawing.Color = Drawing.Color.Black
                lCurrentY = 0
                Dim lSize As SizeF
                ' fTexts has six slots, so unset slots arrive as Nothing and are drawn as a space
                ' that still moves lCurrentY down one line; in this branch a missing first text
                ' inside TNT still becomes "[ ]".
                For Each s In iImgSettings.fTexts
                    If s Is Nothing Then
                        appl.Log.Push("$ NAY Empty String ")
                        s = " "
                    End If
                    If col = 0 Then
                        If iImgSettings.withinTNT Then
                            s = "[" & s & "]"
                        End If
                    End If
                    ' When there are more texts than fonts or colours, the last one assigned keeps
                    ' being used: with two fonts, texts 2 to 5 all use FGFonts(1).
                    If col < iImgSettings.fStyle.FGFonts.Length Then
                        lFont = iImgSettings.fStyle.FGFonts(col)
                    End If
                    If col < iImgSettings.fStyle.FGColors.Length Then
                        lColor = iImgSettings.fStyle.FGColors(col)
                    End If
                    ' The measured size bounds the rectangle, capped by the canvas minus the
                    ' border, so with LineLimit a text taller than the remaining space is not
                    ' drawn at all.
                    lSize = g.MeasureString(s, lFont)
                    If (iImgSettings.fStyle.Special And BExImgStyle.EnumImageGenEffect.NoTextClip) <> 0 Then
                        g.DrawString(s, lFont, New SolidBrush(lColor), New RectangleF(b + iImgSettings.fStyle.TextXOffset, lCurrentY + b, Math.Min(lSize.Width, dx0 - b), Math.Min(lSize.Height, dy0 - b)), lStringFormat)
                    Else
                        g.DrawString(s, lFont, New SolidBrush(lColor), New RectangleF(b + iImgSettings.fStyle.TextXOffset, lCurrentY + b, Math.Min(lSize.Width, dx0 - b), Math.Min(lSize.Height, dy0 - b)), sStringFormatLA)
                    End If
                    lCurrentY = lCurrentY + lSize.Height
                    col = col + 1
                Next
            Else
                ' Same fonts, colours and clipping as the stacked branch; only the placement
                ' differs, and a missing first text stays a bare space here without brackets.
                col = 0
                Dim lColor As Drawing.Color = Drawing.Color.Black
                lCurrentY = 0
                lCurrentX = 0
                Dim lSize As SizeF
                Dim lIconOffset As Integer
                For Each s In iImgSettings.fTexts
                    If s Is Nothing Then
                        appl.Log.Push("$ NAY Empty String ")
                        s = " "
                    Else
                        If col = 0 Then
                            If iImgSettings.withinTNT Then
                                s = "[" & s & "]"
                            End If
                        End If
                    End If
                    If col < iImgSettings.fStyle.FGFonts.Length Then
                        lFont = iImgSettings.fStyle.FGFonts(col)
                    End If
                    If col < iImgSettings.fStyle.FGColors.Length Then
                        lColor = iImgSettings.fStyle.FGColors(col)
                    End If
                    lSize = g.MeasureString(s, lFont)
                    lIconOffset = 0
                    ' Large fonts are moved by cTextXOffset minus the font height, e.g. a 30-pixel
                    ' font is drawn 12 pixels higher.
                    If lFont.Height > 20 Then
                        lIconOffset = cTextXOffset - lFont.Height
                    End If
                    If (iImgSettings.fStyle.Special And BExImgStyle.EnumImageGenEffect.NoTextClip) <> 0 Then
                        g.DrawString(s, lFont, New SolidBrush(lColor), New RectangleF(b + iImgSettings.fStyle.TextXOffset + lCurrentX, lIconOffset + lCurrentY + b, Math.Min(lSize.Width, dx0 - b), Math.Min(lSize.Height, dy0 - b)), lStringFormat)
                    Else
                        g.DrawString(s, lFont, New SolidBrush(lColor), New RectangleF(b + iImgSettings.fStyle.TextXOffset + lCurrentX, lIconOffset + lCurrentY + b, Math.Min(lSize.Width, dx0 - b), Math.Min(lSize.Height, dy0 - b)), sStringFormatLA)
                    End If
                    ' After the first text only X advances, by its width plus 3: a label 40 pixels
                    ' wide puts the column 43 pixels further right. Later texts advance Y and keep
                    ' that X.
                    If col = 0 Then
                        lCurrentX = lCurrentX + lSize.Width + 3
                    Else
                        lCurrentY = lCurrentY + lSize.Height
                    End If
                    col = col + 1
                Next
            End If

        End If

        ' sCNT is shared and never reset, so file names are told apart only by this running count
        ' within the process; each call takes its own number.
        Dim lCNT As Integer = Threading.Interlocked.Increment(sCNT)
        ' With prefix "P_" and count 7 the name is "P_genbmp7.png".
        lFilename = iImageFilePrefix + "genbmp" + lCNT.ToString + ".png"

        ' A copy goes to the trace directory only with verbose tracing and a non-empty itracedir;
        ' CreatePath makes sure the folder exists there, while the target directory is not
        ' created.
        If BExTrace.TrcApp.TraceVerbose AndAlso itracedir <> String.Empty Then
            Log.Push("generating image " & lFilename)
            BExFileServices.CreatePath(BExFileServices.ExtractPath(itracedir & lFilename))
            lCanvas.Save(BExFileServices.ResolveFilename(itracedir & lFilename), Drawing.Imaging.ImageFormat.Png)
        End If

        lCanvas.Save(iTargetDirFN & lFilename, Drawing.Imaging.ImageFormat.Png)
        g.Dispose()
        lCanvas.Dispose()

        ' Another call may have stored the same key meanwhile; Hashtable.Add would throw on a
        ' duplicate key, so the first stored name is kept.
        If Not sGenImages.ContainsKey(lImageKey) Then
            sGenImages.Add(lImageKey, lFilename)
        End If
        Return lFilename
    End Function

#End Region


#Region "String to Color / Pen / Brush Helper"
    ''' <summary>
    ''' "&amp;h", "0x" (either case) and "#" prefixes mean a hex RGB value; any other text is taken
    ''' as a colour name.
    ''' </summary>
    Private Shared Function GetColor(ByVal iColorString As String) As Color
        If iColorString.ToLower.StartsWith("&h") Then
            Return ColorFromRGB(iColorString.Substring(2))
        ElseIf iColorString.ToLower.StartsWith("0x") Then
            Return ColorFromRGB(iColorString.Substring(2))
        ElseIf iColorString.StartsWith("#") Then
            Return ColorFromRGB(iColorString.Substring(1))
        Else
            Return Color.FromName(iColorString)
        End If
    End Function

    ''' <summary>
    ''' "FF" is put in front as the alpha byte, so six digits give an opaque colour: "1E90FF" parses
    ''' as FF1E90FF. Fewer digits shift it: "ABC" parses as 000FFABC, with alpha 0. More than six
    ''' digits overflow Integer and, like any bad text, give Black.
    ''' </summary>
    Private Shared Function ColorFromRGB(ByVal iStr As String) As Color
        Try
            ColorFromRGB = Color.FromArgb(Integer.Parse("FF" & iStr, Globalization.NumberStyles.HexNumber))
        Catch ex As Exception
            Log.Debug.Exception("$ illegal RGB format : " & iStr, ex)
            ColorFromRGB = Color.Black
        End Try
    End Function

    ''' <summary>
    ''' Each helper returns a new Pen or Brush, which belongs to the caller.
    ''' </summary>
    Private Shared Function GetSolidPen(ByVal iColorString As String) As System.Drawing.Pen
        Return New System.Drawing.Pen(GetColor(iColorString))
    End Function

    Private Shared Function GetSolidBrush(ByVal iColorString As String) As Brush
        Return New SolidBrush(GetColor(iColorString))
    End Function

    Private Shared Function GetSolidBrush(ByVal iColor As Color) As Brush
        Return New SolidBrush(iColor)
    End Function

    Partial Public Class BExImgStyle
        Private mKeyCnt As Integer

        ''' <summary>
        ''' mKey, mSRC and mStyleString together make StringKey, which enters BExImgSettings.HashKey
        ''' and so the MakeImage cache key.
        ''' </summary>
        Friend mKey As String
        Friend mSRC As String
        Private mStyleString As String

        ''' <summary>
        ''' mKeyCnt is an instance field, so generated keys count only calls on this style; the
        ''' first empty key becomes "1".
        ''' </summary>
        Private Sub SetKey(ByVal iKey As String)
            If iKey Is Nothing OrElse iKey = String.Empty Then
                mKeyCnt = mKeyCnt + 1
                mKey = mKeyCnt.ToString
            Else
                mKey = iKey
            End If
        End Sub

        Friend ReadOnly Property StringKey() As String
            Get
                ' For key "1", source "a.gif" and style "h10-20" this gives "1:a.gif:h10-20".
                Return mKey & ":" & mSRC & ":" & mStyleString
            End Get
        End Property

        Friend ReadOnly Property Key() As String
            Get
                Return mKey
            End Get
        End Property

        Const cDefaultPreviewImageYOffset As Integer = 18

        Public BackgroundColor As Drawing.Color
        Public Borderwidth As Integer
        Friend BorderColor As Drawing.Color
        Public FGFonts() As Drawing.Font
        Public FGColors() As Drawing.Color
        Public TextXOffset As Integer
        Public AutosizeFont As Boolean

        ''' <summary>
        ''' SetStyleString stores -2 in a dimension written as "%".
        ''' </summary>
        Public MinSize As Drawing.Size
        Public MaxSize As Drawing.Size

        ''' <summary>
        ''' Height of the head strip, set by the style token "o"; both renderers place the separator
        ''' line and the background image relative to it.
        ''' </summary>
        Friend fPreviewImageYOffset As Integer
        Friend fStretchPreviewImage As Boolean
        ''' <summary>
        ''' Thresholds that decide which extra corner icons are drawn; MakeImage and MakeImageSP8
        ''' apply them slightly differently.
        ''' </summary>
        Friend CornerIconDisplayMinSize As Drawing.Size

        Public BGImage As Drawing.TextureBrush
        Public IconImage As Drawing.Bitmap
        Public Texture As Drawing.TextureBrush
        Public TopIcon As Drawing.TextureBrush

        Friend StretchPreview As Boolean

        Public Enum EnumCanvasStyle As Integer
            SingleOriginal = 0
            Stretched = 1
            Centered = 2
            Tiled = 4
            ''' <summary>
            ''' Not a Flags enum, but values are bits, so CenteredTiled is 6.
            ''' </summary>
            CenteredTiled = 2 Or 4
        End Enum

        Public CanvasStyle As EnumCanvasStyle

        Friend TextsOff As Boolean

        ''' <summary>
        ''' Values are single bits combined with Or in SetStyleString and tested with And in the
        ''' renderers.
        ''' </summary>
        <Flags()> _
        Public Enum EnumImageGenEffect As Integer
            Sample = 1
            InAccurateWidth = 2
            InAccurateHeight = 4
            NoTextClip = 8
        End Enum

        Public Special As EnumImageGenEffect

        ''' <summary>
        ''' The font and colour arrays are cloned, so changing entries here leaves the source alone,
        ''' while fonts and brushes are shared. MinSize, MaxSize, fPreviewImageYOffset,
        ''' fStretchPreviewImage, CornerIconDisplayMinSize, IconImage, StretchPreview and mKeyCnt
        ''' are not copied. A source with FGFonts or FGColors Nothing makes Clone throw.
        ''' </summary>
        Public Sub CopyFrom(ByVal iCopyFrom As BExImgStyle)
            BackgroundColor = iCopyFrom.BackgroundColor
            mKey = iCopyFrom.mKey
            mSRC = iCopyFrom.mSRC
            mStyleString = iCopyFrom.mStyleString
            Borderwidth = iCopyFrom.Borderwidth
            BorderColor = iCopyFrom.BorderColor
            FGFonts = CType(iCopyFrom.FGFonts.Clone(), Drawing.Font())
            FGColors = CType(iCopyFrom.FGColors.Clone(), Drawing.Color())
            AutosizeFont = iCopyFrom.AutosizeFont
            BGImage = iCopyFrom.BGImage
            CanvasStyle = iCopyFrom.CanvasStyle
            Special = iCopyFrom.Special
            TextXOffset = iCopyFrom.TextXOffset
            Texture = iCopyFrom.Texture
            TextsOff = iCopyFrom.TextsOff
            TopIcon = iCopyFrom.TopIcon
        End Sub

        ''' <summary>
        ''' Tokens are split at "|" and chosen by their first letter in any case; empty tokens and
        ''' unknown letters are skipped. FGColors must have at least two entries. The colours are
        ''' reset first, so a "g" anywhere wins, but Special, StretchPreview and TextsOff are only
        ''' ever switched on, so repeated calls accumulate them.
        ''' </summary>
        Friend Sub SetStyleString(ByVal iStyleString As String)
            Dim keys() As String = iStyleString.Split(New Char() {"|"c})
            ' Letters, a minimum of digits or "%", a dash, then a maximum of digits or "%".
            ' "h10-200" gives MinSize.Height 10 and MaxSize.Height 200; "w%-" sets MinSize.Width
            ' to -2 and leaves the maximum; a token that does not match leaves both unchanged.
            Dim lRegex As Regex = New Regex("^([A-Za-z])+(\d*|%)-(\d*|%)$")
            Dim lMatch As Match
            mStyleString = iStyleString

            FGColors(0) = cTextColor0
            FGColors(1) = cTextColor1

            mStyleString = iStyleString
            Dim keyname As String

            For Each keyname In keys
                If keyname.Length > 0 Then
                    Select Case Char.ToLower(keyname.Chars(0))
                        Case "h"c
                            lMatch = lRegex.Match(keyname)
                            If lMatch.Groups(2).Value.Length > 0 Then
                                If lMatch.Groups(2).Value = "%" Then
                                    MinSize.Height = -2
                                Else
                                    MinSize.Height = Integer.Parse(lMatch.Groups(2).Value)
                                End If
                            End If
                            If lMatch.Groups(3).Value.Length > 0 Then
                                If lMatch.Groups(3).Value = "%" Then
                                    MaxSize.Height = -2
                                Else
                                    MaxSize.Height = Integer.Parse(lMatch.Groups(3).Value)
                                End If
                            End If
                        Case "w"c
                            lMatch = lRegex.Match(keyname)

                            If lMatch.Groups(2).Value.Length > 0 Then
                                If lMatch.Groups(2).Value = "%" Then
                                    MinSize.Width = -2
                                Else
                                    MinSize.Width = Integer.Parse(lMatch.Groups(2).Value)
                                End If
                            End If
                            If lMatch.Groups(3).Value.Length > 0 Then
                                If lMatch.Groups(3).Value = "%" Then
                                    MaxSize.Width = -2
                                Else
                                    MaxSize.Width = Integer.Parse(lMatch.Groups(3).Value)
                                End If
                            End If
                        Case "o"c
                            ' The rest of the token must be an integer: "o18" gives 18, while "o"
                            ' or "oX" makes Integer.Parse throw out of SetStyleString.
                            fPreviewImageYOffset = Integer.Parse(keyname.Substring(1))
                        Case "g"c
                            'gray out if disabled or whatever
                            FGColors(0) = cTextColor0Ghost
                            FGColors(1) = cTextColor1Ghost
                        Case "s"c
                            StretchPreview = True
                        Case "i"c
                            ' Only a dash as second character clears the image; a token of one
                            ' letter, such as "i", makes Chars(1) throw.
                            If keyname.Chars(1) = "-"c Then
                                IconImage = Nothing
                            End If
                        Case "b"c
                            If keyname.Chars(1) = "-"c Then
                                BGImage = Nothing
                            End If
                        Case "c"c
                            If keyname.Chars(1) = "-"c Then
                                TopIcon = Nothing
                            End If
                        Case "t"c
                            ' t- switches the texts off.
                            If keyname.Chars(1) = "-"c Then
                                TextsOff = True
                            End If
                        ' "x+" and "y+" add effect bits; other second characters do nothing.
                        Case "x"c
                            If keyname.Chars(1) = "+"c Then
                                Special = Special Or EnumImageGenEffect.InAccurateWidth
                            End If
                        Case "y"c
                            If keyname.Chars(1) = "+"c Then
                                Special = Special Or EnumImageGenEffect.InAccurateHeight
                            End If
                    End Select
                End If
            Next
        End Sub


    End Class

    Public Class BExImgSettings
        Friend fStyle As BExImgStyle
        ''' <summary>
        ''' Six slots, indexes 0 to 5; the renderers walk all of them, including unset ones.
        ''' </summary>
        Friend fTexts() As String = New String(5) {}
        Friend withinTNT As Boolean = False
        Friend Size As Drawing.Size
        Friend OriginalSize As Drawing.Size
        Friend DynamicBGImage As Drawing.TextureBrush

        ''' <summary>
        ''' The style passes through the BExImgStyle constructor with an empty string; withinTNT,
        ''' DynamicBGImage, mKeyBG and the texts start at their defaults in both constructors.
        ''' </summary>
        Friend Sub New(ByVal iStyle As BExImgStyle)
            fStyle = New BExImgStyle(iStyle, String.Empty)
        End Sub

        Friend Sub New(ByVal iCopyFromBExImgSettings As BExImgSettings)
            fStyle = New BExImgStyle(iCopyFromBExImgSettings.fStyle, String.Empty)
            Size = iCopyFromBExImgSettings.Size
            OriginalSize = iCopyFromBExImgSettings.OriginalSize
        End Sub

        ''' <summary>
        ''' Size.ToString gives "{Width=200, Height=22}" and a Flags enum prints as "Sample,
        ''' NoTextClip" or "0" when none is set, so a key looks like ";{Width=200,
        ''' Height=22};1:a.gif:h10-20:0;2Title;Sub;;;;;bg".
        ''' </summary>
        Friend ReadOnly Property HashKey() As String
            Get
                ' Every text enters the key, so settings that differ in any text get their own file.
                Return ";" & Size.ToString & ";" & fStyle.StringKey & ":" & fStyle.Special.ToString & ";" & fStyle.Borderwidth.ToString & String.Join(";", fTexts) & ";" & mKeyBG
            End Get
        End Property

        ''' <summary>
        ''' DynamicBGImage itself is not part of HashKey; only this string is, so distinct dynamic
        ''' backgrounds need distinct keys set through setKeyBG.
        ''' </summary>
        Private mKeyBG As String
        Friend Sub setKeyBG(ByVal iKey As String)
            mKeyBG = iKey
        End Sub
    End Class
#End Region

    ''' <summary>
    ''' Draws the newer layout without any cache: background image, head strip, top icon, centred
    ''' texture, texts, corner icons and finally the border over everything. With iInPlace,
    ''' iTargetDirFN is the complete file path to overwrite. Returns the part of the path from the
    ''' last occurrence of iImageFilePrefix on, e.g. "P_genbmp3.png"; if the prefix is not in the
    ''' path, Substring(-1) throws and MakeImage returns the unknown.gif URL.
    ''' </summary>
    Private Shared Function MakeImageSP8(ByVal iTargetDirFN As String, ByVal iImageFilePrefix As String, ByVal iImgSettings As BExImgSettings, ByVal iInPlace As Boolean) As String
        Dim width, height As Integer

        If iImgSettings.Size.Width > 20000 OrElse iImgSettings.Size.Height > 20000 Then
            Return Nothing
        End If

        Dim lCanvas As Bitmap = New Bitmap(simg, New System.Drawing.Size(iImgSettings.Size.Width, iImgSettings.Size.Height))
        lCanvas.Palette = simg.Palette
        Dim g As Graphics = Graphics.FromImage(lCanvas)
        Dim lStringFormat As New StringFormat
        lStringFormat.Alignment = StringAlignment.Near
        lStringFormat.LineAlignment = StringAlignment.Near


        Dim lCurrentY As Single
        Dim col As Integer
        Dim lFont As Font
        Dim s As String
        Dim lsize As SizeF
        Dim b As Integer
        Dim cx As Integer
        Dim p As Pen

        Dim lColor As Drawing.Color
        Dim lCurrentTextX As Single
        Dim lIconOffset As Integer
        Dim cy As Integer

        With iImgSettings

            b = .fStyle.Borderwidth
            width = .Size.Width
            height = .Size.Height

            ' A DynamicBGImage takes the place of the style's BGImage, as in MakeImage.
            Dim lBG As TextureBrush = If(.DynamicBGImage, .fStyle.BGImage)
            If lBG IsNot Nothing Then
                ' The picture is scaled to 100 pixels more than the canvas in each direction, so
                ' its right and bottom margins are cut off.
                g.DrawImage(lBG.Image, 0, 0, width + 100, height + 100)
            End If

            Dim ltextoffset As Integer = 0
            ' With the registry setting WAD/DEFAULT_BACKGROUND_IMAGES on (the default), the head
            ' strip and line are always drawn; otherwise only the line, and only when the canvas
            ' is taller than the offset. ltextoffset stays 0 when nothing was drawn.
            If com.sap.bi.et.common.BExRegistryServices.RegistryGetBool("WAD", "DEFAULT_BACKGROUND_IMAGES", True) Then
                g.FillRectangle(GetSolidBrush(cColorTextHeadArea), 0, 0, width, .fStyle.fPreviewImageYOffset)
                g.FillRectangle(GetSolidBrush(cColorTextHeadSeparatorLine), 0, .fStyle.fPreviewImageYOffset - 1, width, 2)
                ltextoffset = .fStyle.fPreviewImageYOffset
            Else
                If height > .fStyle.fPreviewImageYOffset Then
                    g.FillRectangle(GetSolidBrush(cColorTextHeadSeparatorLine), 0, .fStyle.fPreviewImageYOffset - 1, width, 2)
                    ltextoffset = .fStyle.fPreviewImageYOffset
                End If
            End If

            If iImgSettings.fStyle.TopIcon IsNot Nothing Then
                ' With an offset of 18 and a 16-pixel icon the canvas must be taller than 36; the
                ' icon goes 2 pixels under the text offset.
                If iImgSettings.Size.Height > iImgSettings.fStyle.fPreviewImageYOffset + 2 + iImgSettings.fStyle.TopIcon.Image.Height Then
                    g.DrawImage(iImgSettings.fStyle.TopIcon.Image, New Point(1, ltextoffset + 2))
                End If
            End If

            ' Without a Texture, as for TEXT and untyped placeholders, nothing is centred.
            If iImgSettings.fStyle.Texture IsNot Nothing Then
                Dim theight As Integer = iImgSettings.fStyle.Texture.Image.Height
                Dim twidth As Integer = iImgSettings.fStyle.Texture.Image.Width
                ' CType rounds halves to even, so 101/2 gives 50 and 103/2 gives 52; for width 200
                ' and a 32-wide texture the left edge is 100 - 16 = 84. The texture is drawn only
                ' below the head and with a positive left edge.
                Dim halHeight As Integer = CType(height / 2, Integer) - CType(theight / 2, Integer)
                Dim halWidth As Integer = CType(width / 2, Integer) - CType(twidth / 2, Integer)
                BExTrace.Write("Image Center| W:" & width & " H:" & height & " PW:" & halWidth & " PH:" & halHeight)

                If halHeight > ltextoffset AndAlso halWidth > 0 Then
                    g.DrawImage(iImgSettings.fStyle.Texture.Image, New Point(halWidth, halHeight))
                End If
            End If


            If Not .fStyle.TextsOff Then

                If width < 120 AndAlso height > 120 Then
                    col = 0
                    lColor = Color.Black
                    ' Texts start one pixel lower than in MakeImage and are not moved below the
                    ' head strip, so the first line sits in the head area.
                    lCurrentY = 1

                    For Each s In iImgSettings.fTexts
                        If s Is Nothing Then
                            appl.Log.Push("$ NAY Empty String ")
                            s = " "
                        End If
                        If col = 0 Then
                            If iImgSettings.withinTNT Then
                                s = "[" & s & "]"
                            End If
                        End If
                        If col < iImgSettings.fStyle.FGFonts.Length Then
                            lFont = iImgSettings.fStyle.FGFonts(col)
                        End If
                        If col < iImgSettings.fStyle.FGColors.Length Then
                            lColor = iImgSettings.fStyle.FGColors(col)
                        End If
                        lsize = g.MeasureString(s, lFont)
                        If (iImgSettings.fStyle.Special And BExImgStyle.EnumImageGenEffect.NoTextClip) <> 0 Then
                            g.DrawString(s, lFont, New SolidBrush(lColor), New RectangleF(b + iImgSettings.fStyle.TextXOffset, lCurrentY + b, Math.Min(lsize.Width, width - b), Math.Min(lsize.Height, height - b)), lStringFormat)
                        Else
                            g.DrawString(s, lFont, New SolidBrush(lColor), New RectangleF(b + iImgSettings.fStyle.TextXOffset, lCurrentY + b, Math.Min(lsize.Width, width - b), Math.Min(lsize.Height, height - b)), sStringFormatLA)
                        End If
                        lCurrentY = lCurrentY + lsize.Height
                        col = col + 1
                    Next
                Else
                    col = 0
                    lColor = Color.Black
                    lCurrentY = 1
                    lCurrentTextX = 0

                    For Each s In iImgSettings.fTexts
                        If s Is Nothing Then
                            appl.Log.Push("$ NAY Empty String ")
                            s = " "
                        Else
                            If col = 0 Then
                                If iImgSettings.withinTNT Then
                                    s = "[" & s & "]"
                                End If
                            End If
                        End If
                        If col < iImgSettings.fStyle.FGFonts.Length Then
                            lFont = iImgSettings.fStyle.FGFonts(col)
                        End If
                        If col < iImgSettings.fStyle.FGColors.Length Then
                            lColor = iImgSettings.fStyle.FGColors(col)
                        End If
                        lsize = g.MeasureString(s, lFont)
                        lIconOffset = 0
                        If lFont.Height > 20 Then
                            lIconOffset = cTextXOffset - lFont.Height
                        End If

                        If (iImgSettings.fStyle.Special And BExImgStyle.EnumImageGenEffect.NoTextClip) <> 0 Then
                            g.DrawString(s, lFont, New SolidBrush(lColor), New RectangleF(b + iImgSettings.fStyle.TextXOffset + lCurrentTextX, lIconOffset + lCurrentY + b, Math.Min(lsize.Width, width - b), Math.Min(lsize.Height, height - b)), lStringFormat)
                        Else
                            g.DrawString(s, lFont, New SolidBrush(lColor), New RectangleF(b + iImgSettings.fStyle.TextXOffset + lCurrentTextX, lIconOffset + lCurrentY + b, Math.Min(lsize.Width, width - b), Math.Min(lsize.Height, height - b)), sStringFormatLA)
                        End If
                        If col = 0 Then
                            lCurrentTextX = lCurrentTextX + lsize.Width + 3
                        Else
                            lCurrentY = lCurrentY + lsize.Height
                        End If
                        col = col + 1
                    Next
                End If

            End If

            b = .fStyle.Borderwidth


            ' Drawn after the texts, so icons cover them. Unlike MakeImage, the bottom-right icon
            ' here needs only the height above the threshold.
            If .fStyle.IconImage IsNot Nothing Then
                g.DrawImage(.fStyle.IconImage, New Point(b, b))

                cx = .fStyle.IconImage.Width
                cy = .fStyle.IconImage.Height

                If (.Size.Height > iImgSettings.fStyle.CornerIconDisplayMinSize.Height) Then
                    g.DrawImage(.fStyle.IconImage, New Point(width - cx - b, height - cy - b))
                End If

                If (.Size.Width > iImgSettings.fStyle.CornerIconDisplayMinSize.Width AndAlso .Size.Height > iImgSettings.fStyle.CornerIconDisplayMinSize.Height) Then
                    g.DrawImage(.fStyle.IconImage, New Point(b, height - cy - b))
                    g.DrawImage(.fStyle.IconImage, New Point(width - cx - b, b))
                End If
            End If


            If iImgSettings.fStyle.Borderwidth > 0 Then
                p = New System.Drawing.Pen(iImgSettings.fStyle.BorderColor, iImgSettings.fStyle.Borderwidth)
                g.DrawRectangle(p, New Rectangle(b \ 2, b \ 2, width - b, height - b))
                p.Dispose()
            End If


        End With

        ' The counter is taken even for in-place saves, so generated numbers can skip values.
        Dim lCNT As Integer = Threading.Interlocked.Increment(sCNT)
        Dim result As String
        If iInPlace Then
            result = iTargetDirFN
        Else
            result = iTargetDirFN & iImageFilePrefix & "genbmp" & lCNT.ToString & ".png"
        End If

        ' In place, this overwrites the file at iTargetDirFN; otherwise a new numbered file is
        ' written in that directory.
        lCanvas.Save(result, Drawing.Imaging.ImageFormat.Png)
        g.Dispose()
        lCanvas.Dispose()

        Return result.Substring(result.LastIndexOf(iImageFilePrefix))
    End Function

End Class
