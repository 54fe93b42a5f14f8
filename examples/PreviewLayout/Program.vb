Imports System.Xml
Imports com.sap.bi.et.wad.WADServices

''' <summary>
''' Replaces the placeholders of a layout with preview pictures:
''' PreviewLayout.exe layout.xhtml out.xhtml
''' </summary>
Module Program
    Function Main(ByVal iArgs() As String) As Integer
        ' Any argument count other than two, the layout and then the output, prints the usage and
        ' returns 2 before any file is opened.
        If iArgs.Length <> 2 Then
            Console.Error.WriteLine("usage: PreviewLayout.exe LAYOUT OUTPUT")
            Return 2
        End If
        Dim lDoc As New XmlDocument
        lDoc.Load(iArgs(0))
        WADPreviewImageGeneration.SetLayoutImages(lDoc)
        lDoc.Save(iArgs(1))
        ' Walks the document as it was saved: each element still marked SAPBWTEMP='REPL' prints
        ' its id, then its style for a div or its src otherwise.
        For Each lEl As XmlElement In lDoc.SelectNodes("//*[@SAPBWTEMP='REPL']")
            Console.WriteLine(lEl.GetAttribute("id") & ": " & If(lEl.LocalName = "div", lEl.GetAttribute("style"), lEl.GetAttribute("src")))
        Next
        Return 0
    End Function
End Module
