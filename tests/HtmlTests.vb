Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Xunit

''' <summary>
''' Each test opens a fresh copy of a fixture through OpenWord. OpenWord fills the ByRef target with
''' the copy's path. The test then checks the HTML, XML or saved package that the library produces
''' from that copy.
''' </summary>
Public Class HtmlTests
    Inherits TestBase

    <Fact>
    Public Sub DocumentAsHtmlRendersHeaderNumberingTableAndLink()
        ' Nothing here only gives OpenWord a variable to write the new copy's path into.
        Dim target As String = Nothing
        Dim word As ProcessingWord = OpenWord(target)
        ' A text box in the header, wrapped in AlternateContent as Word writes it, holds a picture
        ' of the header's own part.
        Dim main As MainDocumentPart = word.environment.document.MainDocumentPart
        ' Single() fails unless the template has exactly one header part.
        Dim header As HeaderPart = main.HeaderParts.Single()
        ' The relationship id given here must equal the r:embed value in the XML below, or the
        ' blip would name no part.
        Dim picture As ImagePart = header.AddImagePart(ImagePartType.Png, "rIdHeaderPicture")
        ' Copies the bytes of the body's only image into the header's new image part. The header
        ' picture then holds real image data of the same type.
        Using source = main.ImageParts.Single().GetStream()
            picture.FeedData(source)
        End Using
        ' Every prefix used in the string is declared on the root element. The Paragraph
        ' constructor parses the string on its own, outside the document's namespace context.
        header.Header.Append(New Paragraph("<w:p xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main"" xmlns:mc=""http://schemas.openxmlformats.org/markup-compatibility/2006"" " &
            "xmlns:wp=""http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing"" xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" " &
            "xmlns:wps=""http://schemas.microsoft.com/office/word/2010/wordprocessingShape"" xmlns:pic=""http://schemas.openxmlformats.org/drawingml/2006/picture"" " &
            "xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships""><w:r><mc:AlternateContent><mc:Choice Requires=""wps""><w:drawing><wp:anchor><a:graphic>" &
            "<a:graphicData uri=""http://schemas.microsoft.com/office/word/2010/wordprocessingShape""><wps:wsp><wps:txbx><w:txbxContent><w:p><w:r><w:drawing><wp:inline><a:graphic>" &
            "<a:graphicData uri=""http://schemas.openxmlformats.org/drawingml/2006/picture""><pic:pic><pic:blipFill><a:blip r:embed=""rIdHeaderPicture""/></pic:blipFill></pic:pic>" &
            "</a:graphicData></a:graphic></wp:inline></w:drawing></w:r></w:p></w:txbxContent></wps:txbx></wps:wsp></a:graphicData></a:graphic></wp:anchor></w:drawing></mc:Choice>" &
            "</mc:AlternateContent></w:r></w:p>"))
        ' The rendering is taken only after the header was changed, so the appended paragraph is
        ' part of the output.
        Dim html As String = word.GetDocumentAsHTML()
        ' The image must come out inline as a data URI inside a positioned span. Only the start of
        ' the base64 text is compared, because the rest depends on the image bytes.
        Assert.Contains("<span style=""position:relative;""><img style=""position:relative;"" src=""data:image/png;base64,iVBORw0KGgo", html)
        ' StartsWith fixes the order: the header paragraph comes before any body paragraph. A
        ' bookmark start becomes a span with a bs_ id and the bookmark's name.
        Assert.StartsWith("<div id=""0A000001""  style=""position:relative;""><span >Header </span><span  id=""bs_10"" name=""HeadMark"">[</span>", html)
        ' A list item's span id is its counter with the dots turned into underscores, so "1."
        ' gives numbering_1_.
        Assert.Contains("<span id=""numbering_1_"">1.</span> <span >First</span>", html)
        Assert.Contains("<span id=""numbering_2_"">2.</span> <span >Second</span>", html)
        ' A deeper level joins the counters of every level down to it, so "2.1." gives
        ' numbering_2_1_. The div repeats the counter in num_counter.
        Assert.Contains("<div id=""00000004"" num_counter = ""2.1."" style=""position:relative;""><span id=""numbering_2_1_"">2.1.</span> <span >Sub</span></div>", html)
        ' The paragraph's alignment goes into the div style ahead of position:relative. The
        ' hyperlink becomes an anchor around its text.
        Assert.Contains("<div id=""00000006""  style=""text-align:center;position:relative;""><a href=""http://example.com/"" >link</a></div>", html)
        ' Shading and vertical alignment come before the four border declarations. The left border
        ' shows black where the others show a hex colour, which is the auto colour case in
        ' BorderElementsBecomeCssValues.
        Assert.Contains("<table><tr><td style=""background-color:#FFFF00;vertical-align:middle;border-top: 0.5pt solid #000000; border-bottom: 0.5pt solid #000000; border-left: 0.5pt solid black; border-right: 0.5pt solid #000000;"">", html)
        ' The second cell's top border differs from the first cell's, while its bottom border
        ' stays single and 0.5pt.
        Assert.Contains("<td style=""border-top: 1.5pt double #FF0000; border-bottom: 0.5pt solid #000000;", html)
        Assert.Contains("<span >cell text</span></div></td></tr></table>", html)
        ' The closing marker of bookmark Html is followed directly by the body's own image, also
        ' as a data URI.
        Assert.Contains("<span  id=""be_7"" name=""Html"">]</span><img style=""position:relative;"" src=""data:image/png;base64,iVBORw0KGgo", html)
    End Sub

    ''' <summary>
    ''' Each paragraph's texts, breaks and bookmark bounds in document order.
    ''' </summary>
    Private Shared Function Contents(body As Body) As String()
        ' Flattens each direct child paragraph of the body into one string. Text is kept, a break
        ' becomes "|", a bookmark start becomes "[name:" and an end becomes "]". For example,
        ' "Dear ", bookmark Client around Contoso, then "," gives "Dear [Client:Contoso],".
        ' Paragraphs inside tables are not direct children and are skipped.
        Return body.Elements(Of Paragraph)().Select(Function(p) String.Concat(p.Descendants().Select(Function(e)
                If TypeOf e Is Text Then Return CType(e, Text).Text
                If TypeOf e Is Break Then Return "|"
                If TypeOf e Is BookmarkStart Then Return "[" & CType(e, BookmarkStart).Name.Value & ":"
                If TypeOf e Is BookmarkEnd Then Return "]"
                ' Any other element, such as run properties, adds nothing to the string.
                Return ""
            End Function))).ToArray()
    End Function

    ''' <summary>
    ''' Reads the whole part into memory so that the pictures before and after saving can be
    ''' compared byte for byte.
    ''' </summary>
    Private Shared Function ReadAll(part As ImagePart) As Byte()
        Using stream = part.GetStream(IO.FileMode.Open, IO.FileAccess.Read), copy As New IO.MemoryStream()
            stream.CopyTo(copy)
            Return copy.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub RenderingRunsWithPropertiesKeepsTextBookmarksAndPictures()
        Dim target As String = Nothing
        Dim word As ProcessingWord = OpenWord(target, "letter.docx")
        Dim list As MyBookmarksList = word.GetBookmarksListObject()
        list.InsertBookmarkText("Contoso", "Client")
        ' The CRLF in this value is expected to come out below as <br> and a line feed inside a
        ' single span.
        list.InsertBookmarkText("12 Main Street" & vbCrLf & "Springfield", "Addr")
        ' Taken after the bookmark inserts but before rendering, so the later comparison covers
        ' only the rendering step.
        Dim before As String() = Contents(word.environment.document.MainDocumentPart.Document.Body)
        Dim picture As Byte() = ReadAll(word.environment.document.MainDocumentPart.ImageParts.Single())
        Dim html As String = word.GetDocumentAsHTML()
        ' Every span made from a run repeats its font as inline style. The bookmark marker spans
        ' carry no style.
        Assert.Contains("Dear </span><span  id=""bs_0"" name=""Client"">[</span><span style=""font-family:Arial;"">Contoso</span><span  id=""be_0"" name=""Client"">]</span><span style=""font-family:Arial;"">,</span>", html)
        Assert.Contains(">[</span><span style=""font-family:Arial;"">12 Main Street<br>" & vbLf & "Springfield</span><span  id=""be_1""", html)
        ' A run that holds only a break renders as a span of its own containing <br>.
        Assert.Contains(">Line one</span><span style=""font-family:Arial;""><br></span><span style=""font-family:Arial;"">Line two, three</span></div>", html)
        ' Regex.Match takes the first data URI in the output, so the byte checks apply to the
        ' first image rendered.
        Dim png As Byte() = Convert.FromBase64String(System.Text.RegularExpressions.Regex.Match(html, "base64,([^""]*)").Groups(1).Value)
        ' The first four and last eight decoded bytes are compared with fixed values, which shows
        ' the data came through whole at both ends. CInt is needed because the array literals are
        ' Integer.
        Assert.Equal({&H89, &H50, &H4E, &H47}, png.Take(4).Select(Function(b) CInt(b)))
        Assert.Equal({&H49, &H45, &H4E, &H44, &HAE, &H42, &H60, &H82}, png.Skip(png.Length - 8).Select(Function(b) CInt(b)))
        ' SaveAndReopen closes word before reopening. The Using block disposes only the reopened
        ' read-only package.
        Using doc = SaveAndReopen(word, target)
            Assert.Equal(before, Contents(doc.MainDocumentPart.Document.Body))
            Assert.Equal(picture, ReadAll(doc.MainDocumentPart.ImageParts.Single()))
        End Using
    End Sub

    <Fact>
    Public Sub MergingRunsKeepsTextAndBreaksInOrder()
        Dim target As String = Nothing
        Dim word As ProcessingWord = OpenWord(target, "breaks.docx")
        ' One string per body paragraph, with "|" where a break stands. Each is both what Contents
        ' reads after saving and what the HTML or XML leaves once tags are stripped.
        Dim expected As String() = {"Hello World|Next", "World|Next", "Dear Sir|Body", "To: |Street 1", "Alpha Beta|Gamma"}
        ' Each <br> is turned into "|" before every tag and line feed is removed. For example,
        ' "<span>Dear Sir<br>" & vbLf & "Body</span>" becomes "Dear Sir|Body".
        Dim inOrder As Func(Of String, String) = Function(html) System.Text.RegularExpressions.Regex.Replace(html.Replace("<br>", "|"), "<[^>]*>|\n", "")
        Dim third As MyParagraph = word.GetParagraphsListObject().GetParagraphObject("20000003")
        Assert.Equal(expected(2), inOrder(third.GetAsHTML()))
        ' Self-closing breaks in the XML are rewritten as <br> so the same stripping applies. The
        ' text of the w:t elements survives because it lies between tags.
        Assert.Equal(expected(2), inOrder(third.GetAsXML().Replace("<w:br />", "<br>")))
        ' With div boundaries and line feeds stripped, the whole document is the five strings
        ' joined with no separator.
        Assert.Equal(String.Concat(expected), inOrder(word.GetDocumentAsHTML()))
        Using doc = SaveAndReopen(word, target)
            Assert.Equal(expected, Contents(doc.MainDocumentPart.Document.Body))
        End Using
    End Sub

    <Fact>
    Public Sub DocumentWithoutHeaderStillRendersItsBody()
        Dim target As String = Nothing
        Dim word As ProcessingWord = OpenWord(target)
        Dim main As MainDocumentPart = word.environment.document.MainDocumentPart
        ' Removes the template's only header part, leaving the rendering with no header to draw
        ' from.
        main.DeletePart(main.HeaderParts.First())
        Dim html As String = word.GetDocumentAsHTML()
        ' Contains is case-sensitive, so only the exact text HEAD is ruled out.
        Assert.DoesNotContain("HEAD", html)
        Assert.StartsWith("<div id=""00000001""", html)
        ' The body's last paragraph closes the output and nothing follows it.
        Assert.EndsWith("<span >No id</span></div>", html)
    End Sub

    <Fact>
    Public Sub NumberingCountsOnAndRestartsDeeperLevels()
        Dim target As String = Nothing
        Dim word As ProcessingWord = OpenWord(target)
        ' The multi-level type is optional.
        word.environment.document.MainDocumentPart.NumberingDefinitionsPart.Numbering.Descendants(Of MultiLevelType)().Single().Remove()
        ' Each GetNumberingPreffix call returns the counters of all levels down to the one asked
        ' for.
        Dim numbering As New MyNumbering(word.environment.document, 1)
        ' The sequence runs: level 0 gives "1.", then level 1 gives "1.1." and "1.2.".
        Assert.Equal("1.", numbering.GetNumberingPreffix(0))
        Assert.Equal("1.1.", numbering.GetNumberingPreffix(1))
        Assert.Equal("1.2.", numbering.GetNumberingPreffix(1))
        ' With False the call returns "2.", yet the next default call still gives "2.", so the
        ' step is not kept. The level-1 counter then restarts, giving "2.1.".
        Assert.Equal("2.", numbering.GetNumberingPreffix(0, False))
        Assert.Equal("2.", numbering.GetNumberingPreffix(0))
        Assert.Equal("2.1.", numbering.GetNumberingPreffix(1))
        ' A level of 5 here, and a numbering built for id 9, both give an empty prefix.
        Assert.Equal("", numbering.GetNumberingPreffix(5))
        Assert.Equal("", New MyNumbering(word.environment.document, 9).GetNumberingPreffix(0))

        ' Letter formats map 2 to the second letter of the alphabet. Past 26, as with 27, the
        ' result is "*".
        Assert.Equal("b", numbering.GetLevelConterInCurrentFormat("lowerLetter", 2))
        Assert.Equal("B", numbering.GetLevelConterInCurrentFormat("upperLetter", 2))
        Assert.Equal("*", numbering.GetLevelConterInCurrentFormat("lowerLetter", 27))
        ' A bullet comes out as an HTML entity and "none" as an empty string.
        Assert.Equal("&bull;", numbering.GetLevelConterInCurrentFormat("bullet", 2))
        Assert.Equal("", numbering.GetLevelConterInCurrentFormat("none", 2))
        ' upperRoman gives plain digits, so 4 stays "4".
        Assert.Equal("4", numbering.GetLevelConterInCurrentFormat("upperRoman", 4))
    End Sub

    <Fact>
    Public Sub NumberingComesFromTheStyleUnlessTheParagraphHasItsOwn()
        Dim target As String = Nothing
        Dim word As ProcessingWord = OpenWord(target)
        Dim style As Style = word.environment.document.MainDocumentPart.StyleDefinitionsPart.Styles.Elements(Of Style)().Single(Function(s) s.StyleId.Value = "Centered")
        ' The numbering is put on the Centered style only, not on any paragraph. Paragraph
        ' 00000006 is the centred one in the HTML test.
        style.StyleParagraphProperties.Append(New NumberingProperties(New NumberingLevelReference() With {.Val = 1}, New NumberingId() With {.Val = 1}))

        Dim styled As New MyParagraph(word.environment, "00000006")
        ' The paragraph has no numbering of its own, so IsNumbering must find the style's
        ' numbering.
        Assert.True(styled.IsNumbering())
        ' Level reference 1 taken from the style gives "1.1." on this first call for the
        ' paragraph.
        Assert.StartsWith("<div id=""00000006"" num_counter = ""1.1.""", styled.GetAsHTML(True))
        ' Paragraph 00000001 has numbering neither of its own nor from a style.
        Assert.False(New MyParagraph(word.environment, "00000001").IsNumbering())
    End Sub

    <Theory>
    <InlineData("single", 4, "000000", "0.5pt solid #000000")>
    <InlineData("double", 12, "auto", "1.5pt double black")>
    <InlineData("dotted", 8, Nothing, "1pt dotted")>
    <InlineData("dashed", Nothing, "FF0000", "dashed #FF0000")>
    <InlineData("nil", 4, "000000", "none")>
    Public Sub BorderElementsBecomeCssValues(val As String, size As Object, color As String, expected As String)
        ' Setting InnerText lets each row pass a border name as a string, "nil" included.
        Dim border As New TopBorder() With {.Val = New DocumentFormat.OpenXml.EnumValue(Of BorderValues)() With {.InnerText = val}}
        ' Size is an Object so a row can pass Nothing and leave it unset. Border size is in
        ' eighths of a point: 4 gives 0.5pt, 8 gives 1pt and 12 gives 1.5pt.
        If size IsNot Nothing Then border.Size = CUInt(size)
        ' A missing colour is simply left out, "auto" becomes black, and "nil" gives none whatever
        ' the size and colour.
        If color IsNot Nothing Then border.Color = color
        Dim style As New MyBorderStyle()
        style.SetFromOpenXMLElement(border)
        ' An inside border applied afterwards adds nothing to the CSS, since only border-top is
        ' expected.
        style.SetFromOpenXMLElement(New InsideHorizontalBorder() With {.Val = BorderValues.Single})
        Assert.Equal("border-top: " & expected & ";", style.GetAsCSSText())
    End Sub

    <Fact>
    Public Sub ChangeAsHtmlReplacesTheRunsFromTheHtml()
        Dim target As String = Nothing
        Dim word As ProcessingWord = OpenWord(target)
        Dim paragraph As MyParagraph = word.GetParagraphsListObject().GetParagraphObject("00000001")
        ' An empty return means success. The trailing <br> is expected to become a run of its own.
        Assert.Equal("", paragraph.ChangeAsHTML("<div><span style=""font-weight:bold;padding-top:5px;padding-bottom:10px"">New</span><span> text</span><br></div>"))
        Using doc = SaveAndReopen(word, target)
            Dim runs As List(Of Run) = doc.MainDocumentPart.Document.Body.Elements(Of Paragraph)().First().Elements(Of Run)().ToList()
            ' The three runs come from the two spans and the break, the last holding no text.
            Assert.Equal({"New", " text", ""}, runs.Select(Function(r) r.InnerText))
            Assert.NotNull(runs(0).RunProperties.Bold)
            ' Both paddings, given in pixels, go into one spacing element.
            Dim spacing = System.Text.RegularExpressions.Regex.Matches(runs(0).RunProperties.OuterXml, "<w:spacing [^>]*>")
            Assert.Equal(1, spacing.Count)
            ' Each pixel counts as 24 here: 5px gives 120 and 10px gives 240.
            Assert.Contains("w:before=""120""", spacing(0).Value)
            Assert.Contains("w:after=""240""", spacing(0).Value)
            ' Bold set on the first span does not carry over to the second.
            Assert.Null(runs(1).RunProperties.Bold)
            Assert.Single(runs(2).Elements(Of Break)())
        End Using
    End Sub

    <Fact>
    Public Sub ChangeAsHtmlOfItsOwnHtmlKeepsTheBookmark()
        Dim target As String = Nothing
        Dim word As ProcessingWord = OpenWord(target)
        Dim paragraph As MyParagraph = word.GetParagraphsListObject().GetParagraphObject("00000001")
        ' GetAsHTML emits bookmark marker spans. Feeding that HTML back in must rebuild the
        ' bookmark rather than the "[" and "]" characters, since the text stays Hello ACME.
        Assert.Equal("", paragraph.ChangeAsHTML(paragraph.GetAsHTML()))
        Assert.Equal("Hello ACME", paragraph.GetAsText())
        Using doc = SaveAndReopen(word, target)
            Dim first As Paragraph = doc.MainDocumentPart.Document.Body.Elements(Of Paragraph)().First()
            Assert.Equal("Client", first.Elements(Of BookmarkStart)().Single().Name.Value)
            Assert.Single(first.Elements(Of BookmarkEnd)())
        End Using
    End Sub

    <Fact>
    Public Sub ChangeAsHtmlRejectsSourceWithoutDivOrEmpty()
        Dim target As String = Nothing
        Dim word As ProcessingWord = OpenWord(target)
        Dim paragraph As MyParagraph = word.GetParagraphsListObject().GetParagraphObject("00000002")
        ' A source with no div is refused with the parse error, and whitespace alone with the
        ' empty-parameters error.
        Assert.Equal(Errors.FunctionErrors.ERR_005_HTML_PARSE_ERROR, paragraph.ChangeAsHTML("<span>no div</span>"))
        Assert.Equal(Errors.FunctionErrors.ERR_003_EMPTY_PARAMETERS, paragraph.ChangeAsHTML(" "))
        ' After both refusals the paragraph still holds its old text.
        Assert.Equal("First", paragraph.GetAsText())
    End Sub

End Class
