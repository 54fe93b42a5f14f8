Imports com.sap.bi.et.wad.WADImgTransformers
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.common
Imports com.sap.bi.et.wad.info
Imports System.IO
Imports mshtml 'for IHTMLElement
Imports System.Xml


Public Class WADPreviewImageGeneration

    ''' <summary>
    ''' Default styles and settings built once in the shared constructor. The iframe style also
    ''' serves MakeImgElse, and sImgSettingsItem is the template that item and data-provider
    ''' settings are created from.
    ''' </summary>
    Private Shared sImgSettingsItem As BExImgSettings
    Private Shared sImgStyleIFrame As BExImgStyle
    Private Shared sImgStyleText As BExImgStyle

    Private Shared cDEFAULTBORDERCOLOR As Color
    ''' <summary>
    ''' sbmpUnknown is the fallback picture wherever a file cannot be loaded.
    ''' sDefaultBackgroundForAllItems is used by GetBackgroundSP8 when the registry flag for default
    ''' backgrounds is on.
    ''' </summary>
    Private Shared sbmpUnknown As System.Drawing.Bitmap
    Private Shared sDefaultBackgroundForAllItems As System.Drawing.Bitmap

    'Blank All Items except for Background
    Private Shared mOnlyBackgroundOfThePreview As Boolean

    ''' <summary>
    ''' Values of the element's type attribute that select which MakeImg* routine draws the preview.
    ''' </summary>
    Private Const cDIVIMGTYPE_IFRAME As String = "IFRAME"
    Private Const cDIVIMGTYPE_DATA_PROVIDER As String = "DATA_PROVIDER"
    Private Const cDIVIMGTYPE_TEXT As String = "TEXT"
    Private Const cDIVIMGTYPE_ITEM As String = "ITEM"

    ''' <summary>
    ''' These per-URL caches hold brushes and bitmaps for the life of the process. Nothing in this
    ''' class removes entries, and Nothing can be a stored value. They are synchronized and stored
    ''' into by key, so two callers that load the same URL at once both succeed.
    ''' </summary>
    Private Shared sBGImages As Hashtable
    ''' <summary>
    ''' sBGImages, sTextures and sTopIconImages hold TextureBrush values and sIconImages holds
    ''' Bitmap values. The SP8 getters key them by lowercased URL, the older getters by the URL
    ''' exactly as given.
    ''' </summary>
    Private Shared sTextures As Hashtable
    Private Shared sIconImages As Hashtable
    Private Shared sTopIconImages As Hashtable

    ''' <summary>
    ''' Finished styles, keyed by canvas source, texture source, style string and the template
    ''' style's Key joined with colons, so a style string is parsed once per combination.
    ''' </summary>
    Private Shared sStyles As Hashtable

    ''' <summary>
    ''' The caches, the pictures of the MIME folder (unknown.gif, as MakeImage's own fallback,
    ''' and canvas.bmp as the default background) and the default styles.
    ''' </summary>
    Shared Sub New()
        sBGImages = Hashtable.Synchronized(New Hashtable)
        sTextures = Hashtable.Synchronized(New Hashtable)
        sIconImages = Hashtable.Synchronized(New Hashtable)
        sTopIconImages = Hashtable.Synchronized(New Hashtable)
        sStyles = Hashtable.Synchronized(New Hashtable)
        ' Both pictures are opened during type initialization; if either file cannot be opened the
        ' shared constructor throws and the class cannot be used.
        sbmpUnknown = New Bitmap(BExFileServices.ResolveFilename(WADDirectories.WADMDLANGMIME & "unknown.gif"))
        sDefaultBackgroundForAllItems = New Bitmap(BExFileServices.ResolveFilename(WADDirectories.WADMDLANGMIME & "STDIMG\canvas.bmp"))
        sImgStyleIFrame = New BExImgStyle(cDIVIMGTYPE_IFRAME, False)
        sImgStyleText = New BExImgStyle(cDIVIMGTYPE_TEXT, True)
        sImgSettingsItem = New BExImgSettings(New BExImgStyle(cDIVIMGTYPE_ITEM, False))
    End Sub

    'Replaces Images with REPL tag with proper preview-image. 
    'iTraceDir: for TRACING-only, Trace Directory...
    Public Shared Sub SetLayoutImages(ByVal iXMLDoc As XmlDocument, Optional ByVal iTraceDir As String = Nothing)
        Dim ln As System.Xml.XmlElement
        'Set Logo Images first as they are standalone
        Dim nl As XmlNodeList = iXMLDoc.SelectNodes("//h:img[@SAPBWTEMP='REPL']", BINamespaceManager.xmlnsmgr)

        ' A trace folder is created only under verbose tracing and only when the caller gave none;
        ' otherwise iTraceDir goes down to MakeImage as passed, possibly Nothing.
        If BExTrace.TrcApp.TraceVerbose Then
            If iTraceDir Is Nothing Then
                iTraceDir = BExFileServices.GetUniqueTraceDir("SetLayoutImages")
            End If
        End If

        ' img placeholders are handled before div placeholders. Each call changes only attributes
        ' of the element it is given, never the document structure.
        For Each ln In nl
            Call MakeLayoutImage(ln, iTraceDir)
        Next

        nl = iXMLDoc.SelectNodes("//h:div[@SAPBWTEMP='REPL']", BINamespaceManager.xmlnsmgr)
        For Each ln In nl
            MakeLayoutImage(ln, iTraceDir)
        Next
    End Sub

    ''' <summary>
    ''' Regenerates the preview for a rendered element and returns True, or returns False without
    ''' touching it when its recorded size still matches. iForced skips that check. lInplace is
    ''' passed on only for ITEM elements. The size attributes written below are what the next call
    ''' compares against.
    ''' </summary>
    Public Shared Function MakeLayoutImage(ByVal cImgEl As mshtml.IHTMLElement, _
                                           Optional ByVal iForced As Boolean = False, _
                                           Optional ByVal lInplace As Boolean = False _
                                           ) As Boolean
        Dim lWidth As Integer = getWidth(cImgEl)
        Dim lHeight As Integer = getHeight(cImgEl)
        Dim lNewWidth As Integer = -1
        Dim lNewHeight As Integer = -1
        Dim lOheight, lOwidth As String
        Dim lstyleHeight As String
        Dim lstylewidth As String

        ' Inline style sizes are read before anything is resized and saved as iwidth/iheight
        ' further down; "-1" marks a style that could not be read.
        Try
            lstylewidth = cImgEl.style.width
        Catch ex As Exception
            lstylewidth = "-1"
        End Try

        Try
            lstyleHeight = cImgEl.style.height
        Catch ex As Exception
            lstyleHeight = "-1"
        End Try

        ' Skip check: owidth/oheight hold the size the last preview was made for. For example,
        ' owidth="200" and oheight="100" with a rendered size of 200x100 return False. Missing or
        ' non-numeric values make Integer.Parse throw, and the empty Catch lets generation go
        ' ahead.
        Try
            lOwidth = cImgEl.getAttribute("owidth")
            lOheight = cImgEl.getAttribute("oheight")
            If Not iForced Then
                If (Integer.Parse(lOheight) = lHeight) AndAlso (Integer.Parse(lOwidth) = lWidth) Then
                    ' Under verbose tracing the current src file is also opened and must itself
                    ' measure owidth x oheight to be skipped. Only a mismatch lets generation go
                    ' ahead, and any failure to open the file ends in False.
                    If BExTrace.TrcApp.TraceVerbose Then
                        Dim CurrentFN As String = cImgEl.getAttribute("src")
                        Try
                            If CurrentFN.ToLower.StartsWith("file:///") Then
                                CurrentFN = CurrentFN.Substring("file:///".Length)
                            ElseIf CurrentFN.ToLower.StartsWith("file://") Then
                                CurrentFN = CurrentFN.Substring("file://".Length)
                            End If
                            CurrentFN = CurrentFN.Replace("%20", " ")
                            Dim map As Bitmap = New Bitmap(CurrentFN)
                            If ((map.Width = Integer.Parse(lOwidth)) AndAlso (map.Height = Integer.Parse(lOheight))) Then
                                map.Dispose()
                                map = Nothing
                                Return False
                            End If
                            map.Dispose()
                            map = Nothing
                        Catch ex As Exception
                            Log.Debug.Exception(ex, Nothing)
                            Return False
                        End Try
                    Else
                        Return False
                    End If

                End If
            End If
        Catch ex As Exception

        End Try

        'get fixed width/height of the layout container
        lNewWidth = -1
        lNewHeight = -1

        ' getFixValue yields -1 for no or unreadable value, -2 for "100%", otherwise the number
        ' itself.
        lNewWidth = getFixValue("fixwidth", cImgEl)
        lNewHeight = getFixValue("fixheight", cImgEl)

        ' Only a positive fixed height is applied, to both style and element. "100%" (-2), zero or
        ' no value keep the rendered height.
        If lNewHeight <> -2 Then
            If lNewHeight > 0 Then
                lHeight = lNewHeight
                setHeight(cImgEl, lHeight)
            End If
        End If

        ' A "100%" width takes the parent's computed width minus 2, e.g. a parent width of "300px"
        ' gives 298. Only an integer, with or without "px", parses; any other value ends in the
        ' empty Catch and keeps the rendered width.
        If lNewWidth = -2 Then
            Dim lstringWidth As String
            Dim lParentWidth As Integer
            Try

                lstringWidth = CType(cImgEl.parentElement, IHTMLElement2).currentStyle.width
                lParentWidth = Integer.Parse(lstringWidth.ToLower.Replace("px", ""))
                lWidth = lParentWidth - 2
                setWidth(cImgEl, lWidth)

            Catch ex As Exception

            End Try


        ElseIf lNewWidth > 0 Then
            ' A positive fixed width replaces the rendered width; it reaches the element through
            ' the width attribute set below.
            lWidth = lNewWidth
        End If

        ' owidth/oheight record the size this preview is generated for and drive the skip check on
        ' the next call.
        cImgEl.setAttribute("owidth", lWidth.ToString, 1)
        cImgEl.setAttribute("oheight", lHeight.ToString, 1)

        cImgEl.setAttribute("width", lWidth.ToString, 1)
        cImgEl.setAttribute("height", lHeight.ToString, 1)

        ' iwidth/iheight keep the pre-resize style values that extractOriginalSize later turns
        ' into OriginalSize.
        cImgEl.setAttribute("iwidth", lstylewidth, 1)
        cImgEl.setAttribute("iheight", lstyleHeight, 1)


        ' A missing type defaults to ITEM here, and DATA_PROVIDER never draws in place. Case
        ' Nothing also matches an empty string under VB string comparison, so an empty type goes
        ' to MakeImgElse like any unknown type.
        Select Case GetAttrSafe(cImgEl, "type", cDIVIMGTYPE_ITEM)

            Case cDIVIMGTYPE_IFRAME
                MakeImgIFRAME(cImgEl, Nothing)
            Case cDIVIMGTYPE_TEXT
                MakeImgTEXT(cImgEl, Nothing)
            Case cDIVIMGTYPE_ITEM
                MakeImgITEMDP(cImgEl, Nothing, lInplace)
            Case cDIVIMGTYPE_DATA_PROVIDER
                MakeImgITEMDP(cImgEl, Nothing, False)
                Return True
            Case Nothing
                MakeImgElse(cImgEl, Nothing)
            Case Else
                MakeImgElse(cImgEl, Nothing)
        End Select

        Return True
    End Function

    ''' <summary>
    ''' XML counterpart without a skip check: it resolves fixwidth and fixheight to plain pixel
    ''' attributes, then dispatches on type. Here a missing type reads as an empty string and goes
    ''' to MakeImgElse, not to the ITEM routine.
    ''' </summary>
    Public Shared Sub MakeLayoutImage(ByVal ln As XmlElement, ByVal iTraceDir As String)
        'Set the width in px which can be used for resizing
        'lookup fix width info if available 
        Dim lNewWidth As Integer
        ' Width is 800 by default and stays 800 whenever parsing fails. For "100%" it comes from
        ' the width of an ancestor div whose id is this element's id plus "_WRAPPER", so id
        ' "ITEM_1" looks for "ITEM_1_WRAPPER". A wrapper with width="350" gives 350, and no
        ' wrapper or a "100%" wrapper gives 800. A wrapper without width gives "", a logged parse
        ' failure and 800.
        If ln.HasAttribute("fixwidth") Then
            lNewWidth = 800
            If (ln.GetAttribute("fixwidth") = "100%") Then
                Dim twid As String
                Dim parentId As String = ln.GetAttribute("id") + "_WRAPPER"
                Dim pnode As XmlElement = ln.SelectSingleNode("ancestor::h:div[@id='" + parentId + "']", BINamespaceManager.xmlnsmgr)
                If pnode Is Nothing Then
                    twid = "100%"
                Else
                    twid = pnode.GetAttribute("width")
                End If
                If twid = "100%" Then
                    'For preview it does not make sense to take 100% width
                    'Take some dummy number here
                    lNewWidth = 800
                Else
                    Try
                        lNewWidth = Integer.Parse(twid)
                    Catch ex As Exception
                        Log.Debug.Exception("should not happen " & twid, ex)
                    End Try
                End If
            Else
                Try
                    lNewWidth = Integer.Parse(ln.GetAttribute("fixwidth"))
                Catch ex As Exception
                    Log.Debug.Exception("should not happen " & ln.GetAttribute("fixwidth"), ex)
                End Try
            End If
            ln.SetAttribute("width", lNewWidth.ToString)

        End If


        'Set the height in px which can befall used for resizing
        'lookup fix height info if available 
        Dim lNewHeight As Integer
        ' Height follows the width rules: 800 by default or on parse failure, "100%" resolved
        ' through the _WRAPPER ancestor's height attribute, otherwise the fixed number.
        If ln.HasAttribute("fixheight") Then
            lNewHeight = 800
            If (ln.GetAttribute("fixheight") = "100%") Then
                Dim theig As String
                Dim parentId As String = ln.GetAttribute("id") + "_WRAPPER"
                Dim pnode As XmlElement = ln.SelectSingleNode("ancestor::h:div[@id='" + parentId + "']", BINamespaceManager.xmlnsmgr)
                Log.Debug.Assert(ln IsNot Nothing, "found parent", "")
                If pnode Is Nothing Then
                    theig = "100%"
                Else
                    theig = pnode.GetAttribute("height")
                End If
                If theig = "100%" Then
                    'For preview it does not make sense to take 100% height
                    'Take some dummy number here
                    lNewHeight = 800
                Else
                    Try
                        lNewHeight = Integer.Parse(theig)
                    Catch ex As Exception
                        Log.Debug.Exception("should not happen " & theig, ex)
                    End Try
                End If
            Else
                Try
                    lNewHeight = Integer.Parse(ln.GetAttribute("fixheight"))
                Catch ex As Exception
                    Log.Debug.Exception("should not happen " & ln.GetAttribute("fixheight"), ex)
                End Try
            End If
            ln.SetAttribute("height", lNewHeight.ToString)

        End If

        'pick the kind of image to make
        Select Case ln.GetAttribute("type")
            Case cDIVIMGTYPE_IFRAME
                MakeImgIFRAME(ln, iTraceDir)
            Case cDIVIMGTYPE_TEXT
                MakeImgTEXT(ln, iTraceDir)
            Case cDIVIMGTYPE_ITEM
                MakeImgITEMDP(ln, iTraceDir)
            Case cDIVIMGTYPE_DATA_PROVIDER
                MakeImgITEMDP(ln, iTraceDir)
            Case Nothing
                MakeImgElse(ln, iTraceDir)
            Case Else
                MakeImgElse(ln, iTraceDir)
        End Select

    End Sub

    ''' <summary>
    ''' Reads a fix attribute from an mshtml element. It returns -1 when the attribute is absent,
    ''' null or not an integer (the parse error is logged), and -2 for exactly "100%". Otherwise it
    ''' returns the parsed value, e.g. "250" gives 250 and "250px" gives -1.
    ''' </summary>
    Private Shared Function getFixValue(ByVal iPropName As String, ByVal iln As Object) As Integer
        Dim lFix As Integer = -1
        Dim lvalue As String
        Try
            Dim lelement As mshtml.IHTMLElement = CType(iln, mshtml.IHTMLElement)
            Dim v As Object = lelement.getAttribute(iPropName)
            If (IsNothing(v)) OrElse (v Is DBNull.Value) Then
                Return lFix
            Else
                lvalue = CType(v, String)
            End If

            If (lvalue = "100%") Then
                lFix = -2
            Else
                lFix = Integer.Parse(lvalue)
            End If

        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try
        Return lFix
    End Function

    ''' <summary>
    ''' True when the withinTNT attribute is present with any non-empty value; the value itself is
    ''' not examined.
    ''' </summary>
    Public Shared Function isWithinTnT(ByVal iel As mshtml.IHTMLElement) As Boolean
        Return Not (GetAttrSafe(iel, "withinTNT", "") = "")
    End Function

    Public Shared Function isWithinTnT(ByVal iel As Xml.XmlElement) As Boolean
        Return Not (GetAttrSafe(iel, "withinTNT", "") = "")
    End Function

    'Make sure there is no Null Reference when trying to retrieve attributes...
    Private Shared Function GetAttrSafe(ByVal iel As System.Xml.XmlElement, ByVal iAttrNAme As String, ByVal idefault As String) As String
        ' XmlElement.GetAttribute returns an empty string for a missing attribute, so HasAttribute
        ' is what lets the caller's default take effect.
        If iel.HasAttribute(iAttrNAme) Then
            Return iel.GetAttribute(iAttrNAme)
        Else
            Return idefault
        End If
    End Function

    Private Shared Function GetAttrSafe(ByVal iel As mshtml.IHTMLElement, ByVal iAttrName As String, ByVal iDefault As String) As String
        ' getAttribute may return Nothing, DBNull or a non-string. Nothing and DBNull give the
        ' default, other values are converted with CType, and any exception is logged and also
        ' gives the default.
        Try
            Dim t As Object = iel.getAttribute(iAttrName)
            If Not (t Is Nothing) AndAlso Not (t Is DBNull.Value) Then
                Return CType(t, String)
            Else
                Return iDefault
            End If
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
            Return iDefault
        End Try
    End Function


    'Needs to make preview for iframe, rss, xcelsius, sbi,...
    Private Shared Sub MakeImgIFRAME(ByVal ln As mshtml.IHTMLElement, ByVal iTracedir As String)
        'osrc contains the original src from the iview
        'src will include the babylon params
        Dim lLookPath As String = GetAttrSafe(ln, "osrc", GetAttrSafe(ln, "src", ""))
        Dim lTextureSrc As String = GetAttrSafe(ln, "texturesrc", "")
        Dim lStyleString As String = GetAttrSafe(ln, "stylestring", "")
        Dim lImgSettings As BExImgSettings

        ' Style, background and texture come from the source URL through GetSettings, with the
        ' iframe style as template.
        lImgSettings = GetSettings(lLookPath, lTextureSrc, lStyleString, sImgStyleIFrame)

        ' text0 is prefixed with "iframe src=" only when present; when empty, fTexts(0) keeps
        ' whatever the settings already hold.
        If GetAttrSafe(ln, "text0", "") <> String.Empty Then
            lImgSettings.fTexts(0) = "iframe src=" & GetAttrSafe(ln, "text0", "")
        End If
        lImgSettings.fTexts(1) = GetAttrSafe(ln, "text1", "")

        lImgSettings.fTexts(2) = GetAttrSafe(ln, "text2", "")
        lImgSettings.fTexts(3) = GetAttrSafe(ln, "text3", "")
        lImgSettings.fTexts(4) = GetAttrSafe(ln, "text4", "")
        lImgSettings.withinTNT = isWithinTnT(ln)

        ' Background colour, zero border width and border colour are set after GetSettings, so
        ' they override anything the style string set.
        lImgSettings.fStyle.BackgroundColor = cColorBackground
        lImgSettings.fStyle.Borderwidth = 0
        lImgSettings.fStyle.BorderColor = System.Drawing.Color.Tomato

        ' Size is the drawing size; OriginalSize carries the style size stored as iwidth/iheight,
        ' -1 where unknown.
        lImgSettings.Size = extractSize(ln)
        lImgSettings.OriginalSize = extractOriginalSize(ln)

        ' A non-empty name returned by MakeImage is appended to the scratch MIME folder path to
        ' form the new src; an empty name leaves src unchanged.
        Dim lfn As String = MakeImage(BExFileServices.GetScratchMimeDirFN(), "gen_prev", lImgSettings, iTracedir, False)

        If lfn <> String.Empty Then
            ln.setAttribute("src", "file://" & BExFileServices.GetScratchMimeDirFN & lfn, 1)
        End If
    End Sub

    ''' <summary>
    ''' Text placeholders start from the text style with background image and texture cleared, and
    ''' nothing is loaded from any source URL.
    ''' </summary>
    Private Shared Sub MakeImgTEXT(ByVal ln As mshtml.IHTMLElement, ByVal iTracedir As String)
        Dim lImgSettings As New BExImgSettings(sImgStyleText) 'default image
        lImgSettings.fStyle.BGImage = Nothing
        lImgSettings.fStyle.Texture = Nothing

        lImgSettings.fTexts(0) = GetAttrSafe(ln, "text0", "")
        lImgSettings.fTexts(1) = GetAttrSafe(ln, "text1", "")
        lImgSettings.fTexts(2) = GetAttrSafe(ln, "text2", "")
        lImgSettings.fTexts(3) = GetAttrSafe(ln, "text3", "")
        lImgSettings.fTexts(4) = GetAttrSafe(ln, "text4", "")
        lImgSettings.withinTNT = isWithinTnT(ln)

        lImgSettings.Size = extractSize(ln)
        lImgSettings.OriginalSize = extractOriginalSize(ln)

        ' A height of exactly 100, which is also extractSize's default for a missing or invalid
        ' height, shrinks to 20. So 160x100 becomes 160x20, while 160x101 stays.
        If lImgSettings.Size.Height = 100 Then
            lImgSettings.Size.Height = 20
        End If

        lImgSettings.fStyle.Special = lImgSettings.fStyle.Special And BExImgStyle.EnumImageGenEffect.NoTextClip

        Dim lfn As String = MakeImage(BExFileServices.GetScratchMimeDirFN(), "gen_prev", lImgSettings, iTracedir, False)

        If lfn <> String.Empty Then
            ln.setAttribute("src", "file://" & BExFileServices.GetScratchMimeDirFN & lfn, 1)
        End If

    End Sub

    ''' <summary>
    ''' Fallback for unknown types: the iframe style without background image or texture, no
    ''' GetSettings lookup, and no "iframe src=" prefix on text0.
    ''' </summary>
    Private Shared Sub MakeImgElse(ByVal ln As mshtml.IHTMLElement, ByVal iTracedir As String)
        Dim lImgSettings As New BExImgSettings(sImgStyleIFrame) 'default image
        lImgSettings.fStyle.BGImage = Nothing
        lImgSettings.fStyle.Texture = Nothing

        lImgSettings.fTexts(0) = GetAttrSafe(ln, "text0", "")
        lImgSettings.fTexts(1) = GetAttrSafe(ln, "text1", "")
        lImgSettings.fTexts(2) = GetAttrSafe(ln, "text2", "")
        lImgSettings.fTexts(3) = GetAttrSafe(ln, "text3", "")
        lImgSettings.fTexts(4) = GetAttrSafe(ln, "text4", "")
        lImgSettings.withinTNT = isWithinTnT(ln)

        lImgSettings.Size = extractSize(ln)
        lImgSettings.OriginalSize = extractOriginalSize(ln)

        Dim lfn As String = MakeImage(BExFileServices.GetScratchMimeDirFN(), "gen_prev", lImgSettings, iTracedir, False)

        If lfn <> String.Empty Then
            ln.setAttribute("src", "file://" & BExFileServices.GetScratchMimeDirFN & lfn, 1)
        End If

    End Sub


    ''' <summary>
    ''' Item and data-provider previews use full settings from GetSettings, including the dynamic
    ''' background stored under the dynbgimagekey attribute.
    ''' </summary>
    Private Shared Sub MakeImgITEMDP(ByVal ln As mshtml.IHTMLElement, ByVal iTracedir As String, Optional ByVal lInplace As Boolean = False)
        Dim lDynBgImageKey As String
        Dim lfn As String
        Dim lDynFolder As String
        Dim lImgSettings As BExImgSettings = sImgSettingsItem 'default image

        'osrc contains the original src from the iview
        'src will include the babylon params
        Dim lCanvasSrc As String = GetAttrSafe(ln, "osrc", GetAttrSafe(ln, "src", ""))
        Dim lTextureSrc As String = GetAttrSafe(ln, "texturesrc", "")
        Dim lStyleString As String = GetAttrSafe(ln, "stylestring", "")
        lDynBgImageKey = GetAttrSafe(ln, "dynbgimagekey", "")

        lImgSettings = GetSettings(lCanvasSrc, lTextureSrc, lStyleString, lDynBgImageKey, sImgSettingsItem)

        lImgSettings.fTexts(0) = GetAttrSafe(ln, "text0", "")
        lImgSettings.fTexts(1) = GetAttrSafe(ln, "text1", "")
        lImgSettings.fTexts(2) = GetAttrSafe(ln, "text2", "")
        lImgSettings.fTexts(3) = GetAttrSafe(ln, "text3", "")
        lImgSettings.fTexts(4) = GetAttrSafe(ln, "text4", "")
        lImgSettings.withinTNT = isWithinTnT(ln)

        lImgSettings.Size = extractSize(ln)
        lImgSettings.OriginalSize = extractOriginalSize(ln)

        lDynFolder = ""
        If lInplace Then
            lDynFolder = ln.style.backgroundImage
            lDynFolder = lDynFolder.Substring(lDynFolder.IndexOf("file://"))
            lDynFolder = lDynFolder.Substring("file://".Length)
            lDynFolder = lDynFolder.Substring(0, lDynFolder.IndexOf(")"))
        Else
            lDynFolder = BExFileServices.GetScratchMimeDirFN()
        End If

        lfn = MakeImage(lDynFolder, "gen_prev", lImgSettings, iTracedir, lInplace)

        ' src and, for div elements, the CSS background image both point at the new file in the
        ' scratch MIME folder.
        If lfn <> String.Empty Then
            ln.setAttribute("src", "file://" & BExFileServices.GetScratchMimeDirFN & lfn, 1)
            If TypeOf ln Is mshtml.IHTMLDivElement Then
                ln.style.backgroundImage = "url(file://" & BExFileServices.GetScratchMimeDirFN & lfn & ")"
            End If
        End If

    End Sub

    'Needs to make preview for iframe, rss, xcelsius, sbi,...
    Private Shared Sub MakeImgIFRAME(ByVal ln As Xml.XmlElement, ByVal iTracedir As String)
        'osrc contains the original src from the iview
        'src will include the babylon params
        Dim lLookPath As String = GetAttrSafe(ln, "osrc", GetAttrSafe(ln, "src", ""))
        Dim lTextureSrc As String = GetAttrSafe(ln, "texturesrc", "")
        Dim lStyleString As String = GetAttrSafe(ln, "stylestring", "")
        Dim lImgSettings As BExImgSettings

        lImgSettings = GetSettings(lLookPath, lTextureSrc, lStyleString, sImgStyleIFrame)

        ' GetAttribute gives "" for a missing attribute, so the prefix is added only for a
        ' non-empty text0, as in the mshtml version.
        If ln.GetAttribute("text0") <> String.Empty Then
            lImgSettings.fTexts(0) = "iframe src=" & ln.GetAttribute("text0")
        End If
        lImgSettings.fTexts(1) = GetAttrSafe(ln, "text1", "")
        lImgSettings.fTexts(2) = GetAttrSafe(ln, "text2", "")
        lImgSettings.fTexts(3) = GetAttrSafe(ln, "text3", "")
        lImgSettings.fTexts(4) = GetAttrSafe(ln, "text4", "")
        lImgSettings.withinTNT = isWithinTnT(ln)

        lImgSettings.fStyle.BackgroundColor = cColorBackground
        lImgSettings.fStyle.Borderwidth = 0
        lImgSettings.fStyle.BorderColor = System.Drawing.Color.Tomato

        lImgSettings.Size = extractSize(ln)
        lImgSettings.OriginalSize = extractOriginalSize(ln)

        Dim lfn As String = MakeImage(BExFileServices.GetScratchMimeDirFN(), "gen_prev", lImgSettings, iTracedir, False)

        If lfn <> String.Empty Then
            ln.SetAttribute("src", "file://" & BExFileServices.GetScratchMimeDirFN & lfn)
        End If
    End Sub

    Private Shared Sub MakeImgTEXT(ByVal ln As Xml.XmlElement, ByVal iTracedir As String)
        Dim lImgSettings As New BExImgSettings(sImgStyleText) 'default image
        lImgSettings.fStyle.BGImage = Nothing
        lImgSettings.fStyle.Texture = Nothing

        lImgSettings.fTexts(0) = GetAttrSafe(ln, "text0", "")
        lImgSettings.fTexts(1) = GetAttrSafe(ln, "text1", "")
        lImgSettings.fTexts(2) = GetAttrSafe(ln, "text2", "")
        lImgSettings.fTexts(3) = GetAttrSafe(ln, "text3", "")
        lImgSettings.fTexts(4) = GetAttrSafe(ln, "text4", "")
        lImgSettings.withinTNT = isWithinTnT(ln)

        lImgSettings.Size = extractSize(ln)
        lImgSettings.OriginalSize = extractOriginalSize(ln)

        ' Same 100-to-20 rule as the mshtml version; a missing height attribute gives 100 in
        ' extractSize and then 20 here.
        If lImgSettings.Size.Height = 100 Then
            lImgSettings.Size.Height = 20
        End If

        lImgSettings.fStyle.Special = lImgSettings.fStyle.Special And BExImgStyle.EnumImageGenEffect.NoTextClip

        Dim lfn As String = MakeImage(BExFileServices.GetScratchMimeDirFN(), "gen_prev", lImgSettings, iTracedir, False)

        If lfn <> String.Empty Then
            ln.SetAttribute("src", "file://" & BExFileServices.GetScratchMimeDirFN & lfn)
        End If

    End Sub

    Private Shared Sub MakeImgElse(ByVal ln As Xml.XmlElement, ByVal iTracedir As String)
        Dim lImgSettings As New BExImgSettings(sImgStyleIFrame) 'default image
        lImgSettings.fStyle.BGImage = Nothing
        lImgSettings.fStyle.Texture = Nothing

        lImgSettings.fTexts(0) = GetAttrSafe(ln, "text0", "")
        lImgSettings.fTexts(1) = GetAttrSafe(ln, "text1", "")
        lImgSettings.fTexts(2) = GetAttrSafe(ln, "text2", "")
        lImgSettings.fTexts(3) = GetAttrSafe(ln, "text3", "")
        lImgSettings.fTexts(4) = GetAttrSafe(ln, "text4", "")
        lImgSettings.withinTNT = isWithinTnT(ln)

        lImgSettings.Size = extractSize(ln)
        lImgSettings.OriginalSize = extractOriginalSize(ln)

        Dim lfn As String = MakeImage(BExFileServices.GetScratchMimeDirFN(), "gen_prev", lImgSettings, iTracedir, False)

        If lfn <> String.Empty Then
            ln.SetAttribute("src", "file://" & BExFileServices.GetScratchMimeDirFN & lfn)
        End If

    End Sub


    ''' <summary>
    ''' XML counterpart of MakeImgITEMDP; it always draws into the scratch MIME folder.
    ''' </summary>
    Private Shared Sub MakeImgITEMDP(ByVal ln As Xml.XmlElement, ByVal iTracedir As String)
        Dim lDynBgImageKey As String
        Dim lfn As String
        Dim lImgSettings As BExImgSettings

        'osrc contains the original src from the iview
        'src will include the babylon params
        Dim lCanvasSrc As String = GetAttrSafe(ln, "osrc", GetAttrSafe(ln, "src", ""))
        Dim lTextureSrc As String = GetAttrSafe(ln, "texturesrc", "")
        Dim lStyleString As String = GetAttrSafe(ln, "stylestring", "")
        lDynBgImageKey = GetAttrSafe(ln, "dynbgimagekey", "")

        lImgSettings = GetSettings(lCanvasSrc, lTextureSrc, lStyleString, lDynBgImageKey, sImgSettingsItem)

        lImgSettings.fTexts(0) = GetAttrSafe(ln, "text0", "")
        lImgSettings.fTexts(1) = GetAttrSafe(ln, "text1", "")
        lImgSettings.fTexts(2) = GetAttrSafe(ln, "text2", "")
        lImgSettings.fTexts(3) = GetAttrSafe(ln, "text3", "")
        lImgSettings.fTexts(4) = GetAttrSafe(ln, "text4", "")
        lImgSettings.withinTNT = isWithinTnT(ln)

        lImgSettings.Size = extractSize(ln)
        lImgSettings.OriginalSize = extractOriginalSize(ln)

        lfn = MakeImage(BExFileServices.GetScratchMimeDirFN(), "gen_prev", lImgSettings, iTracedir, False)

        If lfn <> String.Empty Then
            If (ln.LocalName = "img") Then
                ln.SetAttribute("src", "file://" & BExFileServices.GetScratchMimeDirFN & lfn)
            Else
                Dim lstyle As String = ln.GetAttribute("style")
                Dim icStart = lstyle.IndexOf("url(")
                If icStart > 0 Then
                    Dim icEnd = lstyle.IndexOf(")", icStart)
                    If icEnd > 0 Then
                        lstyle = lstyle.Substring(0, icStart + "url(".Length) & "file://" & BExFileServices.GetScratchMimeDirFN & lfn & lstyle.Substring(icEnd)
                        ln.SetAttribute("style", lstyle)
                    End If
                End If
            End If
        End If

    End Sub




    'Level One: nothing can be done! Nothing is null at this point, make sure to initialize all settings properly!
    Private Shared Function GetSettings(ByVal iCanvasSrc As String, ByVal iTextureSrc As String, ByVal iStyleString As String, ByVal iDynBGImageKey As String, ByVal iDefaultSettings As BExImgSettings) As BExImgSettings
        'New instance
        Dim lSettingsItem As New BExImgSettings(iDefaultSettings)
        ' A new BExImgSettings is made from the given default settings and then filled by
        ' GetSettingsForinstance.
        Return GetSettingsForinstance(iCanvasSrc, iTextureSrc, iStyleString, iDynBGImageKey, lSettingsItem)
    End Function

    'This is the one with less info, used from iframe, rss, xcelsius, sbi,...
    Private Shared Function GetSettings(ByVal iCanvasSrc As String, ByVal iTextureSrc As String, ByVal iStyleString As String, ByVal iDefaultStyle As BExImgStyle) As BExImgSettings
        'New instance
        Dim lSettingsItem As New BExImgSettings(iDefaultStyle)
        ' The style-only overload passes an empty dynamic-background key.
        Return GetSettingsForinstance(iCanvasSrc, iTextureSrc, iStyleString, "", lSettingsItem)
    End Function 'GetSettings

    'Does the persing using iTextureSrc and iCanvasSrc
    Private Shared Function GetSettingsForinstance(ByVal iCanvasSrc As String, ByVal iTextureSrc As String, ByVal iStyleString As String, ByVal iDynBGImageKey As String, ByVal iSettingsInstance As BExImgSettings) As BExImgSettings
        ' When Backend.isMinimumSP8 is true, GetSettingsForInstanceSP8 does the work. The branch
        ' below loads assets from the canvas and texture sources as given and turns any exception
        ' into a logged Nothing result.
        If Backend.isMinimumSP8 Then
            Return GetSettingsForInstanceSP8(iCanvasSrc, iTextureSrc, iStyleString, iDynBGImageKey, iSettingsInstance)
        Else
            Try
                Dim lDynBGImage As System.Drawing.Bitmap
                Dim lSettings As BExImgSettings = iSettingsInstance
                ' Identical canvas source, texture source, style string and template style Key
                ' always map to the same cached style.
                Dim lkeyForStyle As String = iCanvasSrc & ":" & iTextureSrc & ":" & iStyleString & ":" & iSettingsInstance.fStyle.Key
                Dim lStyle As BExImgStyle
                If sStyles.ContainsKey(lkeyForStyle) Then
                    lStyle = CType(sStyles(lkeyForStyle), BExImgStyle)
                Else
                    ' On a miss the instance's own style is filled with background, icon and a
                    ' texture, the texture taken from texturesrc or, when that is empty, from the
                    ' canvas source. Then the style string is applied and the result cached.
                    lStyle = lSettings.fStyle
                    lStyle.BGImage = GetBGImage(iCanvasSrc)
                    lStyle.IconImage = GetIconImage(iCanvasSrc)
                    If (iTextureSrc = String.Empty) Then
                        lStyle.Texture = GetTexture(iCanvasSrc) 'should be the same checks as below...?!
                    Else
                        lStyle.Texture = GetTexture(iTextureSrc)
                    End If
                    lStyle.SetStyleString(iStyleString) 'set the font, light, shadow,...
                    Try
                        ' Add throws if another caller stored the key first; the exception is
                        ' ignored so this style is still used.
                        sStyles.Add(lkeyForStyle, lStyle)
                    Catch ex As System.Exception
                        'swallow to ensure style will be returned
                    End Try
                End If

                'Dynamic BG Image may change even if style stays the same (value changes...)
                lDynBGImage = WADDynamicImageCache.RetrieveImage(iDynBGImageKey)
                If lDynBGImage IsNot Nothing Then
                    lSettings.DynamicBGImage = New TextureBrush(lDynBGImage, WrapMode.Tile)
                Else
                    lSettings.DynamicBGImage = Nothing
                End If
                lSettings.setKeyBG(iDynBGImageKey & ":" & lkeyForStyle)
                ' After a cache hit the settings receive the cached style object, the same object
                ' every other caller with that key receives.
                lSettings.fStyle = lStyle
                Return lSettings
            Catch ex As System.Exception
                Log.Trace.Exception(ex, "2")
                Return Nothing
            End Try
        End If
    End Function

    'Read File from disk and create TextureBrush
    Private Shared Function GetBGImage(ByVal iFullFnURL As String) As TextureBrush
        ' Cached brushes, including the unknown-image fallback, are returned without reading the
        ' disk again.
        If sBGImages.ContainsKey(iFullFnURL) Then
            Return DirectCast(sBGImages(iFullFnURL), System.Drawing.TextureBrush)
        End If
        Dim lb As TextureBrush
        Try
            Dim fn As String = BExFileServices.FullFNURLtoFullFN(iFullFnURL)
            ' The bitmap is disposed as soon as the brush is built. A load failure tiles the
            ' unknown.gif bitmap instead, and that fallback is cached too, so a missing file is
            ' not retried.
            Using lBmp As New System.Drawing.Bitmap(BExFileServices.FullFNURLtoFullFN(fn))
                lb = New TextureBrush(lBmp, WrapMode.Tile)
            End Using
        Catch ex As Exception
            Log.Debug.Exception("$ Resource not found :" & iFullFnURL, ex)
            lb = New TextureBrush(sbmpUnknown, WrapMode.Tile)
        End Try
        sBGImages(iFullFnURL) = lb
        Return lb
    End Function

    'Read File from disk and create TextureBrush
    Private Shared Function GetTexture(ByVal iFullFnURL As String) As TextureBrush
        If sTextures.ContainsKey(iFullFnURL) Then
            Return DirectCast(sTextures(iFullFnURL), System.Drawing.TextureBrush)
        End If
        Dim lb As TextureBrush = Nothing

        Try
            Dim fn As String = BExFileServices.FullFNURLtoFullFN(iFullFnURL)
            fn = fn.ToLower()
            ' A texture exists only beside a *_prev.gif source: "_prev.gif" in the lowercased path
            ' becomes "_bg.gif", so "chart_prev.gif" looks for "chart_bg.gif". Any other name, or
            ' a missing file, caches Nothing for this URL.
            If (fn.IndexOf("_prev.gif") > -1) Then
                fn = fn.Replace("_prev.gif", "_bg.gif")
                If (System.IO.File.Exists(fn)) Then
                    Using lBmp As New Bitmap(fn)
                        lb = New TextureBrush(lBmp, WrapMode.Tile)
                    End Using
                End If
            End If
        Catch ex As Exception
            Log.Debug.Exception("$ Error constructing texture:" & iFullFnURL, ex)
            lb = Nothing
        End Try
        sTextures(iFullFnURL) = lb
        Return lb
    End Function

    'Read File from disk and create TextureBrush
    Private Shared Function GetIconImage(ByVal iFullFnURL As String) As Bitmap
        If sIconImages.ContainsKey(iFullFnURL) Then
            Return DirectCast(sIconImages(iFullFnURL), Bitmap)
        End If
        Dim lImage As System.Drawing.Bitmap = Nothing
        Try
            Dim fn As String = BExFileServices.FullFNURLtoFullFN(iFullFnURL)
            fn = fn.ToLower()
            ' Same naming rule with "_icon.gif", so "chart_prev.gif" looks for "chart_icon.gif".
            ' The bitmap is not disposed, because it is cached and returned itself.
            If (fn.IndexOf("_prev.gif") > -1) Then
                fn = fn.Replace("_prev.gif", "_icon.gif")
                If (System.IO.File.Exists(fn)) Then
                    lImage = New Bitmap(fn)
                End If
            End If
        Catch ex As Exception
            Log.Debug.Exception("$ Error constructing texture:" & iFullFnURL, ex)
            lImage = Nothing
        End Try
        sIconImages(iFullFnURL) = lImage
        Return lImage
    End Function

    ''' <summary>
    ''' Reads iwidth/iheight from an XmlElement; empty or non-integer values give -1. Unlike the
    ''' mshtml overload no "px" suffix is removed, so "250px" gives -1.
    ''' </summary>
    Private Shared Function extractOriginalSize(ByVal iNode As System.Xml.XmlElement) As System.Drawing.Size
        Dim w As Integer
        Dim h As Integer

        If iNode.GetAttribute("iwidth") = String.Empty Then
            w = -1
        Else
            Try
                w = Integer.Parse(iNode.GetAttribute("iwidth"))
            Catch ex As Exception
                w = -1
            End Try
        End If

        If iNode.GetAttribute("iheight") = String.Empty Then
            h = -1
        Else
            Try
                h = Integer.Parse(iNode.GetAttribute("iheight"))
            Catch ex As Exception
                h = -1
            End Try
        End If

        Return New System.Drawing.Size(w, h)
    End Function

    ''' <summary>
    ''' Size from the width/height attributes: 160 and 100 when empty, unparsable or negative, and 0
    ''' is raised to 1. For example, width="0" with height="-5" gives 1x100.
    ''' </summary>
    Private Shared Function extractSize(ByVal iNode As System.Xml.XmlElement) As System.Drawing.Size
        Dim w As Integer
        Dim h As Integer

        If iNode.GetAttribute("width") = String.Empty Then
            w = 160
        Else
            Try
                w = Integer.Parse(iNode.GetAttribute("width"))
            Catch ex As Exception
                w = 160
            End Try
        End If

        If iNode.GetAttribute("height") = String.Empty Then
            h = 100
        Else
            Try
                h = Integer.Parse(iNode.GetAttribute("height"))
            Catch ex As Exception
                h = 100
            End Try
        End If

        If w < 0 Then
            w = 160
        End If

        If h < 0 Then
            h = 100
        End If

        If w = 0 Then
            w = 1
        End If

        If h = 0 Then
            h = 1
        End If

        Return New System.Drawing.Size(w, h)

    End Function 'extractSize

    ''' <summary>
    ''' Strips a trailing "px" before parsing, so "250px" gives 250; a missing attribute or other
    ''' text such as "50%" gives -1.
    ''' </summary>
    Private Shared Function extractOriginalSize(ByVal iElNode As mshtml.IHTMLElement) As System.Drawing.Size
        Dim w As Integer
        Dim h As Integer

        Try
            Dim str As String = GetAttrSafe(iElNode, "iwidth", "-1").ToLower
            If (str.EndsWith("px")) Then
                str = str.Substring(0, str.Length - 2)
            End If
            w = Integer.Parse(str)
        Catch ex As Exception
            w = -1
        End Try

        Try
            Dim str As String = GetAttrSafe(iElNode, "iheight", "-1").ToLower
            If (str.EndsWith("px")) Then
                str = str.Substring(0, str.Length - 2)
            End If
            h = Integer.Parse(str)
        Catch ex As Exception
            h = -1
        End Try


        Return New System.Drawing.Size(w, h)
    End Function

    'Note: GetAttrSafe gives NullRefException in IE7... don't know why. So we are using style.height width instead...
    Private Shared Function extractSize(ByVal iElNode As mshtml.IHTMLElement) As System.Drawing.Size

        ' Uses the rendered size from getWidth/getHeight with the XML overload's defaults: a
        ' negative value becomes 160 or 100, and zero becomes 1.
        Dim width As Integer = getWidth(iElNode)
        Dim height As Integer = getHeight(iElNode)

        If width < 0 Then
            width = 160
        End If
        If height < 0 Then
            height = 100
        End If
        If width = 0 Then
            width = 1
        End If
        If height = 0 Then
            height = 1
        End If
        Return New System.Drawing.Size(width, height)

    End Function 'extractSize

    ''' <summary>
    ''' img elements report their width property; every other element reports clientWidth through
    ''' IHTMLElement2, which the cast requires it to support.
    ''' </summary>
    Private Shared Function getWidth(ByVal iEL As IHTMLElement) As Integer
        If TypeOf iEL Is mshtml.IHTMLImgElement Then
            Return CType(iEL, mshtml.IHTMLImgElement).width
        Else
            Return CType(iEL, mshtml.IHTMLElement2).clientWidth
        End If
    End Function

    ''' <summary>
    ''' Writes the inline style width and, for img elements, the width property as well.
    ''' </summary>
    Private Shared Sub setWidth(ByVal iEL As IHTMLElement, ByVal value As Integer)
        iEL.style.width = value
        If TypeOf iEL Is mshtml.IHTMLImgElement Then
            CType(iEL, mshtml.IHTMLImgElement).width = value
        Else
            iEL.style.width = value
        End If
    End Sub

    ''' <summary>
    ''' Same split as getWidth: img height property, otherwise clientHeight through IHTMLElement2.
    ''' </summary>
    Private Shared Function getHeight(ByVal iEL As IHTMLElement) As Integer
        If TypeOf iEL Is mshtml.IHTMLImgElement Then
            Return CType(iEL, mshtml.IHTMLImgElement).height
        Else
            Return CType(iEL, mshtml.IHTMLElement2).clientHeight
        End If
    End Function

    Private Shared Sub setHeight(ByVal iEL As IHTMLElement, ByVal value As Integer)
        iEL.style.height = value
        If TypeOf iEL Is mshtml.IHTMLImgElement Then
            CType(iEL, mshtml.IHTMLImgElement).height = value
        Else
            iEL.style.height = value
        End If
    End Sub



#Region "SP8 - con't re-parse style-sheet every time"

    ''' <summary>
    ''' Same cache and dynamic-background steps as the older branch, but all four assets, a top icon
    ''' included, derive from the canvas source alone; iTextureSrc only takes part in the cache key.
    ''' There is no Catch here, so exceptions raised outside the helpers' own handlers reach the
    ''' caller.
    ''' </summary>
    Private Shared Function GetSettingsForInstanceSP8(ByVal iCanvasSrc As String, ByVal iTextureSrc As String, ByVal iStyleString As String, ByVal iDynBGImageKey As String, ByVal iSettingsInstance As BExImgSettings) As BExImgSettings
        Dim lSettings As BExImgSettings = iSettingsInstance
        Dim lkeyForStyle As String = iCanvasSrc & ":" & iTextureSrc & ":" & iStyleString & ":" & iSettingsInstance.fStyle.Key
        Dim lStyle As BExImgStyle
        If sStyles.ContainsKey(lkeyForStyle) Then
            lStyle = CType(sStyles(lkeyForStyle), BExImgStyle)
        Else
            lStyle = lSettings.fStyle
            lStyle.BGImage = GetBackgroundSP8(iCanvasSrc)
            lStyle.IconImage = GetIconSP8(iCanvasSrc)
            lStyle.Texture = GetTextureSP8(iCanvasSrc)
            lStyle.TopIcon = GetTopIconSP8(iCanvasSrc)
            lStyle.SetStyleString(iStyleString) 'set the font, light, shadow,...
            Try
                sStyles.Add(lkeyForStyle, lStyle)
            Catch ex As System.Exception
                'swallow to ensure style will be returned
            End Try
        End If

        'Dynamic BG Image may change even if style stays the same (value changes...)
        If WADDynamicImageCache.RetrieveImage(iDynBGImageKey) IsNot Nothing Then
            lSettings.DynamicBGImage = New TextureBrush(WADDynamicImageCache.RetrieveImage(iDynBGImageKey), WrapMode.Tile)
        Else
            lSettings.DynamicBGImage = Nothing
        End If
        lSettings.setKeyBG(iDynBGImageKey & ":" & lkeyForStyle)
        lSettings.fStyle = lStyle
        Return lSettings
    End Function

    Private Shared Function GetBackgroundSP8(ByVal iFullFnURL As String) As TextureBrush
        ' Lowercasing makes URLs that differ only in case share one cache entry. A source other
        ' than iframe_preview.gif is expected to name a *_bg.gif; that is only asserted.
        iFullFnURL = iFullFnURL.ToLower()
        If Not iFullFnURL.EndsWith("iframe_preview.gif") Then
            Log.Trace.Assert(iFullFnURL.IndexOf("_bg.gif") > -1, "iFullURL <> _bg.gif?: " & iFullFnURL)
        End If
        If sBGImages.ContainsKey(iFullFnURL) Then
            Dim lb As TextureBrush = DirectCast(sBGImages(iFullFnURL), TextureBrush)
            ' A stored Nothing is reported and answered with an unknown.gif brush, which is not
            ' written back to the cache.
            If lb Is Nothing Then
                Log.Trace.Fail("Image exists and is Nothing?!", "")
                lb = New TextureBrush(sbmpUnknown, WrapMode.Tile)
            End If
            Return lb
        Else
            Dim lb As TextureBrush
            ' With the registry value WAD/DEFAULT_BACKGROUND_IMAGES, on unless set otherwise,
            ' every item gets the canvas.bmp background and the source file is never read.
            ' Otherwise the file is loaded, and a missing file or load error falls back to
            ' unknown.gif.
            If BExRegistryServices.RegistryGetBool("WAD", "DEFAULT_BACKGROUND_IMAGES", True) Then
                lb = New TextureBrush(sDefaultBackgroundForAllItems, WrapMode.Tile)
            Else
                Try
                    Dim fn As String = BExFileServices.FullFNURLtoFullFN(iFullFnURL)
                    If File.Exists(fn) Then
                        Using lBmp As New System.Drawing.Bitmap(BExFileServices.FullFNURLtoFullFN(fn))
                            lb = New TextureBrush(lBmp, WrapMode.Tile)
                        End Using
                    Else
                        Log.Debug.Fail("not exist", "")
                        lb = New TextureBrush(sbmpUnknown, WrapMode.Tile)
                    End If
                Catch ex As Exception
                    Log.Trace.Exception(ex, "$ Resource not found :" & iFullFnURL)
                    lb = New TextureBrush(sbmpUnknown, WrapMode.Tile)
                End Try
            End If

            sBGImages(iFullFnURL) = lb
            Return lb
        End If
    End Function

    'Read File from disk and create TextureBrush
    Private Shared Function GetTextureSP8(ByVal iFullFnURL As String) As TextureBrush
        ' The texture is the *_prev.gif sibling of the *_bg.gif source, so "list_bg.gif" becomes
        ' "list_prev.gif", while an iframe_preview.gif source is used as is. A missing file or
        ' load error caches an unknown.gif brush.
        iFullFnURL = iFullFnURL.ToLower()
        If Not iFullFnURL.EndsWith("iframe_preview.gif") Then
            Log.Trace.Assert(iFullFnURL.IndexOf("_bg.gif") > -1, "iFullURL <> _bg.gif?: " & iFullFnURL)
            iFullFnURL = iFullFnURL.Replace("_bg.gif", "_prev.gif")
        End If
        If sTextures.ContainsKey(iFullFnURL) Then
            Dim lb As TextureBrush = DirectCast(sTextures(iFullFnURL), TextureBrush)
            If lb Is Nothing Then
                Log.Trace.Fail("Image exists and is Nothing?!", "")
                lb = New TextureBrush(sbmpUnknown, WrapMode.Tile)
            End If
            Return lb
        Else
            Dim lb As TextureBrush = Nothing
            Try
                Dim fn As String = BExFileServices.FullFNURLtoFullFN(iFullFnURL)
                fn = fn.ToLower()
                If File.Exists(fn) Then
                    Using lBmp As New Bitmap(fn)
                        lb = New TextureBrush(lBmp, WrapMode.Tile)
                    End Using
                Else
                    Log.Debug.Fail("not exist", "")
                    lb = New TextureBrush(sbmpUnknown, WrapMode.Tile)
                End If
            Catch ex As Exception
                Log.Trace.Exception(ex, "$ Error constructing texture:" & iFullFnURL)
                lb = New TextureBrush(sbmpUnknown, WrapMode.Tile)
            End Try

            sTextures(iFullFnURL) = lb
            Return lb
        End If
    End Function

    'Read File from disk and create TextureBrush
    Private Shared Function GetIconSP8(ByVal iFullFnURL As String) As Bitmap
        ' The icon path swaps "_bg.gif" for "_icon.gif". Failures return and cache the shared
        ' sbmpUnknown bitmap itself, so every failing URL maps to that one instance.
        iFullFnURL = iFullFnURL.ToLower()
        If Not iFullFnURL.EndsWith("iframe_preview.gif") Then
            Log.Trace.Assert((iFullFnURL.IndexOf("_bg.gif") > -1), "iFullURL <> _bg.gif?: " & iFullFnURL)
            iFullFnURL = iFullFnURL.Replace("_bg.gif", "_icon.gif")
        End If
        If sIconImages.ContainsKey(iFullFnURL) Then
            Dim lb As Bitmap = DirectCast(sIconImages(iFullFnURL), Bitmap)
            If lb Is Nothing Then
                Log.Trace.Fail("Image exists and is Nothing?!", "")
                lb = sbmpUnknown
            End If
            Return lb
        Else
            Dim lb As Bitmap = Nothing
            Try
                Dim fn As String = BExFileServices.FullFNURLtoFullFN(iFullFnURL)
                fn = fn.ToLower()
                If File.Exists(fn) Then
                    lb = New Bitmap(fn)
                Else
                    Log.Debug.Fail("not exist", "")
                    lb = sbmpUnknown
                End If
            Catch ex As Exception
                Log.Trace.Exception(ex, "$ Error constructing texture:" & iFullFnURL)
                lb = sbmpUnknown
            End Try

            sIconImages(iFullFnURL) = lb
            Return lb
        End If
    End Function

    ''' <summary>
    ''' The top icon path swaps "_bg.gif" for "_top.gif". A missing file yields the unknown.gif
    ''' brush only for container_item sources. Any other source caches Nothing, and a cached Nothing
    ''' is returned as is, unlike the other SP8 getters.
    ''' </summary>
    Private Shared Function GetTopIconSP8(ByVal iFullFnURL As String) As TextureBrush
        iFullFnURL = iFullFnURL.ToLower()
        If Not iFullFnURL.EndsWith("iframe_preview.gif") Then
            Log.Trace.Assert((iFullFnURL.IndexOf("_bg.gif") > -1), "iFullURL <> _bg.gif?: " & iFullFnURL)
            iFullFnURL = iFullFnURL.Replace("_bg.gif", "_top.gif")
        End If
        If sTopIconImages.ContainsKey(iFullFnURL) Then
            Dim lb As TextureBrush = DirectCast(sTopIconImages(iFullFnURL), TextureBrush)
            'ignore
            Return lb
        Else


            Dim lb As TextureBrush = Nothing
            Try
                Dim fn As String = BExFileServices.FullFNURLtoFullFN(iFullFnURL)
                fn = fn.ToLower()
                If File.Exists(fn) Then
                    Using lBmp As New Bitmap(fn)
                        lb = New TextureBrush(lBmp)
                    End Using
                Else
                    If iFullFnURL.IndexOf("container_item") > -1 Then
                        Log.Trace.Fail("Container item w/o top icon?: " & iFullFnURL, "")
                        lb = New TextureBrush(sbmpUnknown, WrapMode.Tile)
                    End If
                End If
            Catch ex As Exception
                Log.Trace.Exception(ex, "$ Error constructing texture:" & iFullFnURL)
                lb = New TextureBrush(sbmpUnknown, WrapMode.Tile)
            End Try
            sTopIconImages(iFullFnURL) = lb
            Return lb
        End If
    End Function

#End Region


End Class
