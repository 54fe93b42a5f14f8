Imports System.IO
Imports System.Xml
Imports Xunit
Imports com.sap.bi.et.wad.WADServices
Imports com.sap.bi.et.wad.wadconst

''' <summary>
''' Text keys: bi:text elements as strings and back, canonic texts of parameters, and the
''' translation of template files.
''' </summary>
Public Class TextTests

    <Fact>
    Public Sub BiTextNodesBecomeStringsAndComeBack()
        ' The two bi:text elements sit at different depths, and the second holds a ']' in its
        ' text. The round trip below must still restore both exactly.
        Dim lDoc As XmlDocument = Doc("<root><p>a <bi:text key='K' program='P'>Hi</bi:text> b</p><bi:text msgclass='C' msgno='1'>x]y</bi:text><q>plain</q></root>")
        Dim lBefore As String = lDoc.OuterXml
        Assert.True(WADsBIText.hasBWText(lDoc.DocumentElement))
        ' biTextNodesToString returns the number of bi:text elements replaced, here two. Each
        ' becomes an inline "[bi:text;name=value;...;text]" string within its parent's text.
        Assert.Equal(2, WADsBIText.biTextNodesToString(lDoc.DocumentElement))
        Assert.Equal("a [bi:text;key=K;program=P;Hi] b", lDoc.DocumentElement.FirstChild.InnerText)
        Assert.False(WADsBIText.hasBWText(lDoc.DocumentElement))
        WADsBIText.textNodesToBiText(lDoc.DocumentElement)
        ' textNodesToBiText is expected to restore the document exactly, attribute order included,
        ' as compared by OuterXml.
        Assert.Equal(lBefore, lDoc.OuterXml)
    End Sub

    <Fact>
    Public Sub SetCanonicTextWritesTheMarkerABiTextOrTheValue()
        Dim lNodes As New WADBiTextNodes
        Dim lParam As XmlElement = Root("<bi:param name='CAPTION' value='old'><x/></bi:param>")
        ' The marker "%NV%" goes into value and drops the existing child elements. A canonic
        ' "program=A;key=B" string becomes a bi:text child with those attributes. Any other string
        ' is a direct value that again clears the children.
        Assert.True(lNodes.setCanonicText(lParam, "%NV%"))
        Assert.Equal("%NV%", lParam.GetAttribute("value"))
        Assert.False(lParam.HasChildNodes)
        Assert.True(lNodes.setCanonicText(lParam, "program=A;key=B"))
        Assert.Equal("A", Sel(lParam, "bi:text").GetAttribute("program"))
        Assert.True(WADBiTextNodes.hasBiText(lParam))
        Assert.True(lNodes.setCanonicText(lParam, "direct"))
        Assert.Equal("direct", lParam.GetAttribute("value"))
        Assert.False(lParam.HasChildNodes)
        ' Writing the same direct value again returns False, as nothing changes.
        Assert.False(lNodes.setCanonicText(lParam, "direct"))
    End Sub

    <Fact>
    Public Sub GetDisplayTextGivesTheValueOrInTechnicalModeTheCanonicText()
        Dim lText As XmlElement = Root("<bi:param name='CAPTION' value='v'><bi:text program='A' key='B'/></bi:param>")
        Dim lValue As XmlElement = Root("<bi:param name='CAPTION' value='v'/>")
        Assert.Equal("v", WADBiTextNodes.getDisplayText(lValue))
        ' A param whose text comes from a bi:text yields Nothing normally, and its canonic string
        ' only in technical-name mode. A plain value reads the same in both modes.
        Assert.Null(WADBiTextNodes.getDisplayText(lText))
        ' BoolTechNameMode is a shared setting, so it is turned off again in Finally.
        PubSettings.AppSettings.BoolTechNameMode = True
        Try
            Assert.Equal("program=A;key=B", WADBiTextNodes.getDisplayText(lText))
            Assert.Equal("v", WADBiTextNodes.getDisplayText(lValue))
        Finally
            PubSettings.AppSettings.BoolTechNameMode = False
        End Try
    End Sub

    <Fact>
    Public Sub CanonicStringsAndTextCapableParams()
        ' A string counts as canonic with either the program/key pair or the msgclass/msgno pair,
        ' and a bare key does not. Params such as CAPTION accept bi:text, while WIDTH and an
        ' unknown name do not.
        Assert.True(WADBiTextNodes.isCanonicString("program=A;key=B"))
        Assert.True(WADBiTextNodes.isCanonicString("msgclass=A;msgno=1"))
        Assert.False(WADBiTextNodes.isCanonicString("mykey"))
        Assert.True(WADBiTextNodes.isBiTextCapableNode(Root("<bi:param name='CAPTION'/>")))
        Assert.False(WADBiTextNodes.isBiTextCapableNode(Root("<bi:param name='WIDTH'/>")))
        Assert.False(WADBiTextNodes.isBiTextCapableNode(Root("<bi:param name='NO_SUCH'/>")))
    End Sub

    ''' <summary>
    ''' The template has six sections. r and n carry report keys, and n's key is absent from the
    ''' backend texts. m and l are message texts of short and long type. u is an unkeyed bi:text
    ''' holding markup. s mixes a message addressed by key with a report text, both inline and
    ''' nested in an i element.
    ''' </summary>
    Private Const cKeyed As String =
        "<root xmlns:bi='" & BINamespaceManager.WADNamespaceURI & "'>" &
        "<r><bi:text REPORTNAME='R' key='K'>old</bi:text></r>" &
        "<m><bi:text type='MESSAGE' MSGCLASS='CL' msgno='001'>old</bi:text></m>" &
        "<l><bi:text type='MESSAGELONG' MSGCLASS='CL' msgno='001'>old</bi:text></l>" &
        "<n><bi:text REPORTNAME='R' key='NOPE'>kept</bi:text></n>" &
        "<u><bi:text>plain <b>bold</b></bi:text></u>" &
        "<s><bi:text MSGCLASS='CL' key='001' type='MESSAGE'>a</bi:text> and <bi:text REPORTNAME='R' key='K'>b</bi:text><i><bi:text REPORTNAME='R' key='K'>c</bi:text></i></s></root>"

    <Fact>
    Public Sub TranslateDirectoryReplacesTheTextsOfEachFileIntoTheTarget()
        Dim lBase As String = Path.Combine(Path.GetTempPath(), "wadsrc" & Guid.NewGuid.ToString("N"))
        Dim lSrc As String = Path.Combine(lBase, "s1")
        Dim lTgt As String = Path.Combine(lBase, "t1")
        Directory.CreateDirectory(Path.Combine(lSrc, "sub"))
        File.WriteAllText(Path.Combine(lSrc, "a.xml"), cKeyed)
        File.WriteAllText(Path.Combine(lSrc, "sub", "b.xml"), cKeyed)
        File.WriteAllText(Path.Combine(lSrc, "sub", "c.xml"), "<root><bi:x xmlns:bi='" & BINamespaceManager.WADNamespaceURI & "'/></root>")
        Dim lTask As New WADR3TextMergeTask("")
        ' The backend texts give report R/K the text "report", and message CL/001 the short text
        ' "short" and the long text "long". The two file patterns overlap on a.xml.
        WithBackendTexts(New String() {"R" & vbTab & "K" & vbTab & "report", "CL" & vbTab & "001" & vbTab & "short" & vbTab & "long"},
            Sub() lTask.TranslateDirectory(lSrc, New String() {"*.xml", "a*"}, lTgt))
        For Each lFN As String In {Path.Combine(lTgt, "a.xml"), Path.Combine(lTgt, "sub", "b.xml")}
            Dim lOut As New XmlDocument
            lOut.Load(lFN)
            ' Expected per section: keyed texts are replaced from the backend, an unknown key
            ' keeps its old text, and an unkeyed bi:text is reduced to its plain text without its
            ' markup.
            Assert.Equal("report|short|long|kept|plain bold|short and report<i>report</i>", String.Join("|", From n As XmlNode In lOut.DocumentElement.ChildNodes Select n.InnerXml))
        Next
        ' c.xml holds no bi:text and is expected not to appear in the target, while the source
        ' files stay unchanged.
        Assert.False(File.Exists(Path.Combine(lTgt, "sub", "c.xml")))
        Assert.Equal(cKeyed, File.ReadAllText(Path.Combine(lSrc, "a.xml")))
        ' A second run of the same task writes only the files of its own folder.
        Directory.CreateDirectory(Path.Combine(lBase, "src2"))
        File.WriteAllText(Path.Combine(lBase, "src2", "x.xml"), cKeyed)
        lTask.TranslateDirectory(Path.Combine(lBase, "src2"), New String() {"*.xml"}, Path.Combine(lBase, "t2"))
        ' The sorted list of every file under the base folder shows that the second run added only
        ' t2/x.xml next to the first run's output.
        Assert.Equal("s1/a.xml|s1/sub/b.xml|s1/sub/c.xml|src2/x.xml|t1/a.xml|t1/sub/b.xml|t2/x.xml",
                     String.Join("|", From f In Directory.GetFiles(lBase, "*", SearchOption.AllDirectories) Order By f Select f.Substring(lBase.Length + 1)))
    End Sub

    <Fact>
    Public Sub TranslateFileReplacesTheTextsInPlace()
        Dim lFN As String = Path.GetTempFileName()
        File.WriteAllText(lFN, cKeyed)
        ' Outside WithBackendTexts, the file is expected to be rewritten in place with each
        ' bi:text element gone and its old text left behind.
        Call New WADR3TextMergeTask("").TranslateFile(lFN)
        Dim lOut As New XmlDocument
        lOut.Load(lFN)
        Assert.Equal("old", lOut.DocumentElement.FirstChild.InnerXml)
        Assert.Null(lOut.SelectSingleNode("//*[local-name()='text']"))
    End Sub

End Class
