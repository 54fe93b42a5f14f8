' Plain stand-in elements for the browser engine, which is not on this machine: an img kind and a
' div kind with attributes, a style and a parent. A div's client size is its style's size, and its
' current style is its style.
Namespace mshtml

    Public Class HTMLStyle
        Implements IHTMLStyle, IHTMLCurrentStyle

        Public Property width() As Object Implements IHTMLStyle.width
        Public Property height() As Object Implements IHTMLStyle.height
        Public Property backgroundImage() As String Implements IHTMLStyle.backgroundImage

        Private ReadOnly Property currentWidth() As Object Implements IHTMLCurrentStyle.width
            Get
                Return width
            End Get
        End Property
    End Class

    Public MustInherit Class HTMLElement
        Implements IHTMLElement, IHTMLElement2

        Private ReadOnly mAttributes As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mStyle As New HTMLStyle
        Public Parent As IHTMLElement

        ''' <summary>
        ''' lFlags is ignored and names always match without regard to case, whereas in the engine a
        ''' flag of 1 asks for a case-sensitive match.
        ''' </summary>
        Public Function getAttribute(ByVal strAttributeName As String, Optional ByVal lFlags As Integer = 0) As Object Implements IHTMLElement.getAttribute
            Dim lValue As Object = Nothing
            mAttributes.TryGetValue(strAttributeName, lValue)
            Return lValue
        End Function

        ''' <summary>
        ''' The flag is ignored here, so even with the default of 1, which the engine treats as
        ''' case-sensitive, a name differing only in case overwrites the existing attribute.
        ''' </summary>
        Public Sub setAttribute(ByVal strAttributeName As String, ByVal AttributeValue As Object, Optional ByVal lFlags As Integer = 1) Implements IHTMLElement.setAttribute
            mAttributes(strAttributeName) = AttributeValue
        End Sub

        Public ReadOnly Property style() As IHTMLStyle Implements IHTMLElement.style
            Get
                Return mStyle
            End Get
        End Property

        Public ReadOnly Property parentElement() As IHTMLElement Implements IHTMLElement.parentElement
            Get
                Return Parent
            End Get
        End Property

        Public ReadOnly Property currentStyle() As IHTMLCurrentStyle Implements IHTMLElement2.currentStyle
            Get
                Return mStyle
            End Get
        End Property

        Public ReadOnly Property clientWidth() As Integer Implements IHTMLElement2.clientWidth
            Get
                Return CInt(Val(mStyle.width))
            End Get
        End Property

        Public ReadOnly Property clientHeight() As Integer Implements IHTMLElement2.clientHeight
            Get
                Return CInt(Val(mStyle.height))
            End Get
        End Property
    End Class

    Public Class HTMLImgElement
        Inherits HTMLElement
        Implements IHTMLImgElement

        ' As in the engine, width and height reflect the attributes of the same names.
        Public Property width() As Integer Implements IHTMLImgElement.width
            Get
                Return CInt(Val(getAttribute("width")))
            End Get
            Set(ByVal value As Integer)
                setAttribute("width", value)
            End Set
        End Property

        Public Property height() As Integer Implements IHTMLImgElement.height
            Get
                Return CInt(Val(getAttribute("height")))
            End Get
            Set(ByVal value As Integer)
                setAttribute("height", value)
            End Set
        End Property
    End Class

    Public Class HTMLDivElement
        Inherits HTMLElement
        Implements IHTMLDivElement
    End Class

End Namespace
