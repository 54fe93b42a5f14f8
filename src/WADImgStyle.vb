Imports System.Drawing

Partial Public Class WADImgTransformers

    Partial Public Class BExImgStyle

        ''' <summary>
        ''' A copy of iCopyFrom (see CopyFrom), under the key iKey when one is given.
        ''' </summary>
        Friend Sub New(ByVal iCopyFrom As BExImgStyle, ByVal iKey As String)
            CopyFrom(iCopyFrom)
            If iKey <> String.Empty Then SetKey(iKey)
        End Sub

        ''' <summary>
        ''' A default style: the item fonts, or the smaller text fonts when iText is set, the text
        ''' colours, a thin border and a header of cDefaultPreviewImageYOffset pixels.
        ''' </summary>
        Friend Sub New(ByVal iKey As String, ByVal iText As Boolean)
            SetKey(iKey)
            mSRC = String.Empty
            mStyleString = String.Empty
            BackgroundColor = cColorBackground
            Borderwidth = 1
            BorderColor = Color.SteelBlue
            If iText Then
                FGFonts = New Font() {cTextFont0, cTextFont1, cTextFont2, cTextFont3}
            Else
                FGFonts = New Font() {cItemFont0, cItemFont1, cItemFont2, cItemFont3}
            End If
            FGColors = New Color() {cTextColor0, cTextColor1, cTextColor2}
            TextXOffset = cTextXOffset
            MinSize = New Size(-1, -1)
            MaxSize = New Size(-1, -1)
            fPreviewImageYOffset = cDefaultPreviewImageYOffset
            CornerIconDisplayMinSize = New Size(100, 60)
            CanvasStyle = EnumCanvasStyle.Tiled
        End Sub

    End Class

End Class
