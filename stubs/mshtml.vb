' Stand-in for the browser engine's interop interfaces (mshtml), which are not on this machine.
' Only the members that the services layer calls are declared.
Namespace mshtml

    Public Interface IHTMLElement
        Function getAttribute(ByVal strAttributeName As String, Optional ByVal lFlags As Integer = 0) As Object
        Sub setAttribute(ByVal strAttributeName As String, ByVal AttributeValue As Object, Optional ByVal lFlags As Integer = 1)
        ReadOnly Property style() As IHTMLStyle
        ReadOnly Property parentElement() As IHTMLElement
    End Interface

    Public Interface IHTMLElement2
        ReadOnly Property currentStyle() As IHTMLCurrentStyle
        ReadOnly Property clientWidth() As Integer
        ReadOnly Property clientHeight() As Integer
    End Interface

    Public Interface IHTMLImgElement
        Property width() As Integer
        Property height() As Integer
    End Interface

    Public Interface IHTMLDivElement
    End Interface

    Public Interface IHTMLStyle
        Property width() As Object
        Property height() As Object
        Property backgroundImage() As String
    End Interface

    Public Interface IHTMLCurrentStyle
        ReadOnly Property width() As Object
    End Interface

End Namespace
