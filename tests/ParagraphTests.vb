Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Xunit

Public Class ParagraphTests
    Inherits TestBase

    ''' <summary>
    ''' Spliced into raw &lt;w:p&gt; strings so they parse. Strings without it, such as
    ''' "&lt;w:p&gt;not xml", are the ones meant to fail parsing.
    ''' </summary>
    Private Const W As String = "xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main"""

    ''' <summary>
    ''' Reads only direct child paragraphs of the body, so paragraphs inside table cells are left
    ''' out.
    ''' </summary>
    Private Shared Function Texts(doc As WordprocessingDocument) As List(Of String)
        Return doc.MainDocumentPart.Document.Body.Elements(Of Paragraph)().Select(Function(p) p.InnerText).ToList()
    End Function

    <Fact>
    Public Sub ListGivesIdsTextsAndXmlAndMakesEveryIdUnique()
        Dim target As String = Nothing
        Dim word As ProcessingWord = OpenWord(target)
        Dim body As Body = word.environment.document.MainDocumentPart.Document.Body
        ' The clone keeps the first paragraph's paraId. The body therefore holds the id 00000001
        ' twice before the list is built.
        body.InsertBefore(body.Elements(Of Paragraph)().First().CloneNode(True), body.GetFirstChild(Of SectionProperties)())

        Dim list As MyParagraphsList = word.GetParagraphsListObject()
        Dim ids As String = "", paragraphTexts As String = "", xmls As String = ""
        ' Fills the three ByRef strings joined by "|" and returns an empty string on success.
        Assert.Equal("", list.GetParagraphList(ids, paragraphTexts, xmls, "|"))
        ' The paragraph without an id receives 77770002 and the duplicate receives 0E010001. Both
        ' come after 0000000A, in document order.
        Assert.Equal("00000001|00000002|00000003|00000004|00000005|00000006|00000007|00000008|00000009|0000000A|77770002|0E010001", ids)
        Assert.Equal("Hello ACME|First|Second|Sub|Names: ||R1|cell text|Delete: Gone end||No id|Hello ACME", paragraphTexts)
        ' Twelve pieces only as long as no paragraph's XML contains "|".
        Assert.Equal(12, xmls.Split("|"c).Length)
        Assert.StartsWith("<w:p w14:paraId=""00000001""", xmls)
        Assert.Equal(12, list.Count())
        ' Positions count from zero, so 1 is the second paragraph and 12 lies past the end and
        ' gives Nothing.
        Assert.Equal("First", list.GetParagraphObjectByPosition(1).GetAsText())
        Assert.Null(list.GetParagraphObjectByPosition(12))
        Assert.Equal("No id", list.GetParagraphObject("77770002").GetAsText())
        ' An unknown id gives Nothing rather than throwing.
        Assert.Null(list.GetParagraphObject("FFFFFFFF"))

        Assert.Equal("Sub", New MyParagraph(word.environment, "00000004").GetAsText())
        ' With "map" the clone id 0E010001 is found, while 0E0A0001 leaves the paragraph field
        ' Nothing.
        Assert.Equal("Hello ACME", New MyParagraph(word.environment, "0E010001", "map").GetAsText())
        Assert.Null(New MyParagraph(word.environment, "0E0A0001", "map").paragraph)

        Using doc = SaveAndReopen(word, target)
            ' Descendants includes the table paragraphs, so all twelve ids must stay distinct
            ' after saving.
            Assert.Equal(12, doc.MainDocumentPart.Document.Body.Descendants(Of Paragraph)().Select(Function(p) p.ParagraphId.Value).Distinct().Count())
        End Using
    End Sub

    <Fact>
    Public Sub ReadsOneParagraphAsTextHtmlAndXml()
        Dim target As String = Nothing
        Dim paragraph As MyParagraph = OpenWord(target).GetParagraphsListObject().GetParagraphObject("00000005")
        Assert.Equal("Names: ", paragraph.GetAsText())
        ' The four bookmarks are empty, yet each still yields a start span and an end span.
        Assert.Equal("<div id=""00000005""  style=""position:relative;""><span style=""font-weight:bold;"">Names: </span>" &
                     "<span  id=""bs_1"" name=""Name"">[</span><span  id=""be_1"" name=""Name"">]</span>" &
                     "<span  id=""bs_2"" name=""Name_1"">[</span><span  id=""be_2"" name=""Name_1"">]</span>" &
                     "<span  id=""bs_3"" name=""Name_2"">[</span><span  id=""be_3"" name=""Name_2"">]</span>" &
                     "<span  id=""bs_4"" name=""Name_4"">[</span><span  id=""be_4"" name=""Name_4"">]</span></div>", paragraph.GetAsHTML())
        Assert.Contains("<w:b />", paragraph.GetAsXML())
        Assert.Contains("<w:bookmarkStart w:name=""Name_4"" w:id=""4"" />", paragraph.GetAsXML())
    End Sub

    <Fact>
    Public Sub InsertsNewParagraphsFromTextAndXml()
        Dim target As String = Nothing
        Dim word As ProcessingWord = OpenWord(target)
        Dim list As MyParagraphsList = word.GetParagraphsListObject()
        Dim paragraph As MyParagraph = list.GetParagraphObject("00000002")
        Dim newId As String = ""
        ' An empty newId asks for a generated id, which comes back through the ByRef argument.
        Assert.Equal("", paragraph.InsertAsTextBefore(newId, "Before", True))
        Assert.Equal("", list.GetParagraphObject("00000003").InsertAsTextAfter("", "Plain", False))
        Assert.StartsWith("7777", newId)
        Dim freeId As String = "12345678"
        ' A requested id that is not yet taken is kept as given.
        Assert.Equal("", paragraph.InsertAsTextAfter(freeId, "After", True))
        Assert.Equal("12345678", freeId)
        Assert.Equal("", paragraph.InsertAsXMLAfter("", "<w:p " & W & "><w:r><w:t>From</w:t><w:br/><w:t>XML</w:t></w:r></w:p>", True))
        ' Unparsable XML with the last argument True falls back to inserting the string as plain
        ' text. With False it fails instead, as in FailedXmlInsertLeavesTheDocumentAsItWas.
        Assert.Equal("", paragraph.InsertAsXMLBefore("", "<w:p>not xml", True, True))
        ' Whitespace alone is refused, so nothing is inserted.
        Assert.Equal(Errors.FunctionErrors.ERR_003_EMPTY_PARAMETERS, paragraph.InsertAsTextAfter("", "  ", True))

        Using doc = SaveAndReopen(word, target)
            Dim all As List(Of String) = Texts(doc)
            ' Each insert lands next to its anchor as it then stands. FromXML goes right after
            ' First and so comes before the After inserted earlier.
            Assert.Equal({"Hello ACME", "Before", "<w:p>not xml", "First", "FromXML", "After", "Second"}, all.Take(7))
            Dim fromXml As Paragraph = doc.MainDocumentPart.Document.Body.Elements(Of Paragraph)().ElementAt(4)
            Assert.Single(fromXml.Descendants(Of Break)())
            ' A copy keeps the paragraph's properties, numbering included unless it is no list item.
            Assert.NotNull(fromXml.ParagraphProperties.NumberingProperties)
            ' Index 7 follows Second, because Plain was inserted after paragraph 00000003 with
            ' False. It keeps paragraph properties but loses numbering.
            Dim plain As Paragraph = doc.MainDocumentPart.Document.Body.Elements(Of Paragraph)().ElementAt(7)
            Assert.Equal("Plain", plain.InnerText)
            Assert.Null(plain.ParagraphProperties.NumberingProperties)
        End Using
    End Sub

    <Fact>
    Public Sub FailedXmlInsertLeavesTheDocumentAsItWas()
        Dim target As String = Nothing
        Dim word As ProcessingWord = OpenWord(target)
        Dim paragraph As MyParagraph = word.GetParagraphsListObject().GetParagraphObject("00000002")
        ' The last argument False turns off the text fallback, so the parse error is returned.
        Assert.Equal(Errors.FunctionErrors.ERR_004_XML_PARSE_ERROR, paragraph.InsertAsXMLBefore("", "<w:p>broken", True, False))
        Using doc = SaveAndReopen(word, target)
            ' Eleven is the template's paragraph count, so the failed insert added nothing.
            Assert.Equal(11, doc.MainDocumentPart.Document.Body.Descendants(Of Paragraph)().Count())
        End Using
    End Sub

    <Fact>
    Public Sub ChangesContentFromTextAndXml()
        Dim target As String = Nothing
        Dim word As ProcessingWord = OpenWord(target)
        Dim list As MyParagraphsList = word.GetParagraphsListObject()
        Assert.Equal("", list.GetParagraphObject("00000002").ChangeAsText("Changed"))
        ' The refused change leaves 00000003 untouched for the next call.
        Assert.Equal(Errors.FunctionErrors.ERR_003_EMPTY_PARAMETERS, list.GetParagraphObject("00000003").ChangeAsText(" "))
        ' The replacement keeps the paraId 00000003 but takes its properties from the given XML,
        ' which has none.
        Assert.Equal("", list.GetParagraphObject("00000003").ChangeAsXML("<w:p " & W & "><w:r><w:t>Replaced</w:t></w:r></w:p>"))
        ' Unparsable XML replaces every run of the paragraph, two here, by the given text.
        Assert.Equal("", list.GetParagraphObject("00000001").ChangeAsXML("<w:p>raw"))
        ' With False there is no text fallback, so Sub keeps its content.
        Assert.Equal(Errors.FunctionErrors.ERR_004_XML_PARSE_ERROR, list.GetParagraphObject("00000004").ChangeAsXML("<w:p>raw", False))

        Using doc = SaveAndReopen(word, target)
            Assert.Equal({"<w:p>raw", "Changed", "Replaced", "Sub"}, Texts(doc).Take(4))
            Dim replaced As Paragraph = doc.MainDocumentPart.Document.Body.Elements(Of Paragraph)().ElementAt(2)
            Assert.Equal("00000003", replaced.ParagraphId.Value)
            Assert.Null(replaced.ParagraphProperties)
        End Using
    End Sub

    <Fact>
    Public Sub ChangesIdRemovesNumberingCleansAndDeletes()
        Dim target As String = Nothing
        Dim word As ProcessingWord = OpenWord(target)
        Dim list As MyParagraphsList = word.GetParagraphsListObject()
        ' ABCDEF01 is free here, so it is taken as given.
        Assert.Equal("", list.GetParagraphObject("00000009").ChangeId("ABCDEF01"))
        ' A taken controlled id gives a clone id; a taken other id a new one.
        Dim clone As MyParagraph = list.GetParagraphObject("0000000A")
        Assert.Equal("", clone.ChangeId("00000002"))
        Assert.Equal("0E010002", clone.GetId())
        Dim renamed As MyParagraph = list.GetParagraphObject("77770002")
        ' ABCDEF01 is now taken by another id, so the paragraph gets 77770003, the next number
        ' after its own 77770002.
        Assert.Equal("", renamed.ChangeId("ABCDEF01"))
        Assert.Equal("77770003", renamed.GetId())

        Assert.Equal("", list.GetParagraphObject("00000002").RemoveNumbering())
        Assert.Equal("", list.GetParagraphObject("00000003").Clean())
        Assert.Equal("", list.GetParagraphObject("00000004").Delete())
        ' 00000008 is the only paragraph of the second table cell.
        Assert.Equal("", list.GetParagraphObject("00000008").Delete())

        Using doc = SaveAndReopen(word, target)
            Dim body As Body = doc.MainDocumentPart.Document.Body
            Assert.Contains(body.Descendants(Of Paragraph)(), Function(p) p.ParagraphId IsNot Nothing AndAlso p.ParagraphId.Value = "ABCDEF01" AndAlso p.InnerText = "Delete: Gone end")
            ' Index 1 is still First, because the later deletions lie after it.
            Assert.Null(body.Elements(Of Paragraph)().ElementAt(1).ParagraphProperties.NumberingProperties)
            Assert.Equal("", body.Elements(Of Paragraph)().ElementAt(2).InnerText)
            Assert.DoesNotContain(body.Descendants(Of Paragraph)(), Function(p) p.InnerText = "Sub")
            ' A cell keeps a paragraph when its last one is deleted.
            Dim secondCell As TableCell = body.Descendants(Of TableCell)().ElementAt(1)
            Assert.Equal("", secondCell.Elements(Of Paragraph)().Single().InnerText)
        End Using

        ' Without the list, a paragraph without an id stands before the ones asked for.
        Dim again As ProcessingWord = OpenWord(Nothing)
        ' No paragraph list is built for this document, so the Lead paragraph has no id at all.
        again.environment.document.MainDocumentPart.Document.Body.PrependChild(New Paragraph(New Run(New Text("Lead"))))
        Dim direct As New MyParagraph(again.environment, "00000009")
        Assert.Equal("", direct.ChangeId("00000002"))
        Assert.Equal("0E010002", direct.GetId())
        ' An id not found gives an empty GetId rather than an error.
        Assert.Equal("", New MyParagraph(again.environment, "FFFFFFFF").GetId())
        ' Closed without saving, so nothing is written for this second copy.
        again.CloseDocument()
    End Sub

End Class
