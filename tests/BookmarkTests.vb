Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Xunit

Public Class BookmarkTests
    Inherits TestBase

    ''' <summary>
    ''' Reads a bookmark's text from the saved file itself, independent of MyBookmarksList.
    ''' </summary>
    Private Shared Function BookmarkText(doc As WordprocessingDocument, name As String) As String
        ' Single throws when the name is missing or occurs twice, so each call also checks that
        ' the bookmark exists exactly once.
        Dim start As BookmarkStart = doc.MainDocumentPart.Document.Body.Descendants(Of BookmarkStart)().Single(Function(b) b.Name.Value = name)
        ' Only siblings after the start are read, up to the first BookmarkEnd of any id, so text
        ' past the end of the start's parent is not included.
        Return String.Concat(start.ElementsAfter().TakeWhile(Function(e) Not TypeOf e Is BookmarkEnd).Select(Function(e) e.InnerText))
    End Function

    <Fact>
    Public Sub ReadsNamesAndTextsInStep()
        Dim target As String = Nothing
        ' target is passed before any path is assigned here, and later lines use it as the
        ' document to save and reopen.
        Dim list As MyBookmarksList = OpenWord(target).GetBookmarksListObject()
        Dim names As String = "", texts As String = ""
        ' Success is the empty string; names and texts are filled through ByRef and joined by the
        ' given separator.
        Assert.Equal("", list.GetAllBookmarks(names, texts, "|"))
        Assert.Equal("Client|Name|Name_1|Name_2|Name_4|Row|Del|Html|HeadMark", names)
        ' There is one text for each of the nine names, and an empty text still gets its
        ' separator, so "Client" gives ACME and the four Name bookmarks give the four empty slots.
        Assert.Equal("ACME|||||R1|Gone||HEAD", texts)
        Assert.Equal("ACME", list.GetBookmarkText("Client"))
        Assert.Equal("HEAD", list.GetBookmarkText("HeadMark"))
        Assert.Equal("", list.GetBookmarkText("Nope"))
        Assert.Equal(9, list.GetBookmarksCount())
        Assert.True(list.IsBookmarkExists("Row"))
        ' Lookup is case-sensitive.
        Assert.False(list.IsBookmarkExists("row"))
        ' Positions are zero-based: 2 is the third name, and a position past the end gives ""
        ' rather than an error.
        Assert.Equal("Name_1", list.GetBookmarkName(2))
        Assert.Equal("", list.GetBookmarkName(99))
    End Sub

    <Fact>
    Public Sub InsertTextFillsTheNameChainAndListsFilledNames()
        Dim target As String = Nothing
        Dim word As ProcessingWord = OpenWord(target)
        Dim list As MyBookmarksList = word.GetBookmarksListObject()
        ' One call on Name fills Name, Name_1 and Name_2; with Name_3 absent from the document,
        ' Name_4 is left empty.
        Assert.Equal("", list.InsertBookmarkText("Ann", "Name"))
        Assert.Equal(Errors.FunctionErrors.ERR_009_BOOKMARK_NOT_FOUND, list.InsertBookmarkText("x", "Nope"))
        ' The inserted list keeps document order, and a failed insert such as Nope is in neither
        ' list.
        Assert.Equal("Name,Name_1,Name_2", list.GetListInsertedBookmark())
        ' The not-inserted list is every other bookmark, in document order.
        Assert.Equal("Client,Name_4,Row,Del,Html,HeadMark", list.GetListNotInsertedBookmark())
        Using doc = SaveAndReopen(word, target)
            Assert.Equal("Ann", BookmarkText(doc, "Name"))
            Assert.Equal("Ann", BookmarkText(doc, "Name_2"))
            Assert.Equal("", BookmarkText(doc, "Name_4"))
            ' The run takes the formatting of the run before the bookmark.
            Dim inserted As Run = doc.MainDocumentPart.Document.Body.Descendants(Of BookmarkStart)().Single(Function(b) b.Name.Value = "Name").NextSibling(Of Run)()
            Assert.NotNull(inserted.RunProperties.Bold)
        End Using
    End Sub

    <Fact>
    Public Sub InsertTextSplitsLinesIntoBreaksAndTabs()
        Dim target As String = Nothing
        Dim word As ProcessingWord = OpenWord(target)
        ' Each vbCr should become a Break and the vbTab a TabChar in the same run, so the line
        ' breaks and the tab add no characters to InnerText.
        Assert.Equal("", word.GetBookmarksListObject().InsertBookmarkText("Line one" & vbCr & "x" & vbCr & "A" & vbTab & "B and C", "Html"))
        Using doc = SaveAndReopen(word, target)
            Dim run As Run = doc.MainDocumentPart.Document.Body.Descendants(Of BookmarkStart)().Single(Function(b) b.Name.Value = "Html").NextSibling(Of Run)()
            Assert.Equal("Line onexAB and C", run.InnerText)
            Assert.Equal(2, run.Elements(Of Break)().Count())
            Assert.Single(run.Elements(Of TabChar)())
        End Using
    End Sub

    <Fact>
    Public Sub InsertHtmlAddsAnAltChunkAfterTheBookmarksParagraph()
        Dim target As String = Nothing
        ' Each process starts Rnd's sequence afresh; Rnd(-1) does the same for each processing here.
        Rnd(-1)
        Dim word As ProcessingWord = OpenWord(target)
        Dim list As MyBookmarksList = word.GetBookmarksListObject()
        ' Success is "" for both a paragraph bookmark and one inside a table cell.
        Assert.Equal("", list.InsertBookmarkHtml("<p><b>Bold</b> news</p>", "Html"))
        Assert.Equal("", list.InsertBookmarkHtml("<p>In a cell</p>", "Row"))
        Assert.Equal("Html,Row", list.GetListInsertedBookmark())
        Using doc = SaveAndReopen(word, target)
            ' The saved package must pass the Office 2010 schema with the altChunks and their
            ' parts added.
            Assert.Empty(New DocumentFormat.OpenXml.Validation.OpenXmlValidator(DocumentFormat.OpenXml.FileFormatVersions.Office2010).Validate(doc))
            For Each expected In {New With {.Name = "Html", .Html = "<b>Bold</b> news"}, New With {.Name = "Row", .Html = "In a cell"}}
                Dim start As BookmarkStart = doc.MainDocumentPart.Document.Body.Descendants(Of BookmarkStart)().Single(Function(b) b.Name.Value = expected.Name)
                ' The chunk must follow the bookmark's own paragraph directly; for Row, that
                ' paragraph is inside the table cell.
                Dim chunk As AltChunk = Assert.IsType(Of AltChunk)(start.Parent.NextSibling())
                Dim part As AlternativeFormatImportPart = doc.MainDocumentPart.GetPartById(chunk.Id.Value)
                Using reader As New IO.StreamReader(part.GetStream())
                    Assert.Contains(expected.Html, reader.ReadToEnd())
                End Using
            Next
        End Using
        ' The filled copy is processed again.
        Rnd(-1)
        Dim again As New ProcessingWord()
        Dim second As String = NewPath("docx")
        Assert.Equal("", again.OpenDocument(target, second))
        Assert.Equal("", again.GetBookmarksListObject().InsertBookmarkHtml("<p>Again</p>", "Html"))
        Using doc = SaveAndReopen(again, second)
            ' Two parts from the first pass plus one new part make three, so reprocessing adds a
            ' part instead of replacing one.
            Assert.Equal(3, doc.MainDocumentPart.AlternativeFormatImportParts.Count())
        End Using
    End Sub

    <Fact>
    Public Sub DeleteTextKeepsTheBookmarkAndDeleteBookmarkRemovesIt()
        Dim target As String = Nothing
        Dim word As ProcessingWord = OpenWord(target)
        ' Greeting spans "Hello " and ends inside Client, before its text.
        Dim client As BookmarkStart = word.environment.document.MainDocumentPart.Document.Body.Descendants(Of BookmarkStart)().First()
        client.Parent.PrependChild(New BookmarkStart() With {.Id = "20", .Name = "Greeting"})
        client.InsertAfterSelf(New BookmarkEnd() With {.Id = "20"})
        Dim list As MyBookmarksList = word.GetBookmarksListObject()
        ' Clearing the text keeps the bookmark, which Del confirms after saving.
        Assert.Equal("", list.DeleteTextInBookmark("Client"))
        Assert.Equal("", list.GetBookmarkText("Client"))
        Assert.Equal("", list.DeleteTextInBookmark("Del"))
        Assert.Equal("", list.GetBookmarkText("Del"))
        Assert.Equal("", list.DeleteBookmark("Client"))
        Assert.Equal(Errors.FunctionErrors.ERR_009_BOOKMARK_NOT_FOUND, list.DeleteBookmark("Nope"))
        Assert.Equal(Errors.FunctionErrors.ERR_009_BOOKMARK_NOT_FOUND, list.DeleteTextInBookmark("Nope"))
        Using doc = SaveAndReopen(word, target)
            Dim body As Body = doc.MainDocumentPart.Document.Body
            ' Only "Gone" is removed, so the spaces on both sides of it stay, giving two spaces.
            Assert.Contains("Delete:  end", body.InnerText)
            Assert.Contains(body.Descendants(Of BookmarkStart)(), Function(b) b.Name.Value = "Del")
            Assert.DoesNotContain(body.Descendants(Of BookmarkStart)(), Function(b) b.Name.Value = "Client")
            Assert.DoesNotContain("ACME", body.InnerText)
            ' Greeting's end sat inside Client, so deleting Client's text and bookmark must leave
            ' it in place and first.
            Assert.Equal({"20", "1"}, body.Descendants(Of BookmarkEnd)().Take(2).Select(Function(e) e.Id.Value))
        End Using
    End Sub

    <Fact>
    Public Sub InsertRowMovesTheBookmarksIntoTheNewRow()
        Dim target As String = Nothing
        Dim word As ProcessingWord = OpenWord(target)
        Dim list As MyBookmarksList = word.GetBookmarksListObject()
        ' The original row ends up with no bookmark starts, and a later insert into Row writes
        ' into the added row.
        Assert.Equal("", list.InsertRow(1))
        Assert.Equal("", list.InsertBookmarkText("R2", "Row"))
        ' An unusable argument gives ERR_000_EXCEPTION, not the not-found code.
        Assert.Equal(Errors.FunctionErrors.ERR_000_EXCEPTION, list.InsertRow(5))
        Using doc = SaveAndReopen(word, target)
            Dim rows = doc.MainDocumentPart.Document.Body.Descendants(Of TableRow)().ToList()
            Assert.Equal(2, rows.Count)
            ' The first row keeps its texts, while the added row holds only what was inserted into
            ' its bookmark.
            Assert.Equal("R1cell text", rows(0).InnerText)
            Assert.Empty(rows(0).Descendants(Of BookmarkStart)())
            Assert.Equal("R2", rows(1).InnerText)
            ' The added row carries a single shading with the yellow fill.
            Assert.Equal("FFFF00", rows(1).Descendants(Of Shading)().Single().Fill.Value)
        End Using
    End Sub

End Class
