Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Xunit

''' <summary>
''' These tests cover opening and saving the document, stream mode, protection, the header barcode,
''' JSON, and the shared log file.
''' </summary>
Public Class WordTests
    Inherits TestBase

    <Fact>
    Public Sub OpenSaveCloseWritesTheDownloadCopy()
        Dim target As String = Nothing
        Dim word As ProcessingWord = OpenWord(target)
        ' Html is a bookmark in the template, as the HTML test's marker spans show.
        word.GetBookmarksListObject().InsertBookmarkText("Saved", "Html")
        Using doc = SaveAndReopen(word, target)
            Assert.Contains("Saved", doc.MainDocumentPart.Document.Body.InnerText)
        End Using
    End Sub

    <Fact>
    Public Sub OpenMissingTemplateGives007()
        Dim word As New ProcessingWord()
        ' A missing template returns the file-not-found code instead of throwing.
        Assert.Equal(Errors.FunctionErrors.ERR_007_FILE_NOT_FOUND, word.OpenDocument(Path.Combine(folder, "none.docx"), NewPath("docx")))
    End Sub

    <Fact>
    Public Sub StreamModeWritesTheDocumentToTheResponse()
        Dim word As New ProcessingWord()
        Dim target As String = NewPath("docx")
        ' The third argument True selects stream mode for this open.
        Assert.Equal("", word.OpenDocument(Fixture("template.docx"), target, True))
        word.GetBookmarksListObject().InsertBookmarkText("Streamed", "Html")
        word.GetBookmarksListObject().InsertBookmarkText("InHeader", "HeadMark")
        word.AddDocumentProtection()
        word.AddBarCode("Doc 42", "*42*", "BarFont", 12)
        Dim response As New FakeResponse()
        ' SaveDocumentToResponse hands the package bytes to the object's BinaryWrite, which
        ' FakeResponse keeps in written.
        Assert.Equal("", word.SaveDocumentToResponse(response))
        Assert.Equal("", word.CloseDocument())

        Using doc = WordprocessingDocument.Open(New MemoryStream(response.written), False)
            Assert.Contains("Streamed", doc.MainDocumentPart.Document.Body.InnerText)
            ' The caption and barcode text come before the header's own "Header " and the inserted
            ' InHeader.
            Assert.StartsWith("Doc 42*42*Header InHeader", doc.MainDocumentPart.HeaderParts.Single().Header.InnerText)
            Assert.Single(doc.MainDocumentPart.DocumentSettingsPart.Settings.Elements(Of DocumentProtection)())
        End Using
        Using doc = WordprocessingDocument.Open(target, False)
            ' The copy on disk must lack Streamed, so stream mode sends the changes only to the
            ' response.
            Assert.DoesNotContain("Streamed", doc.MainDocumentPart.Document.Body.InnerText)
        End Using
    End Sub

    <Fact>
    Public Sub AddDocumentProtectionMakesTheDocumentReadOnly()
        Dim target As String = Nothing
        Dim word As ProcessingWord = OpenWord(target)
        Assert.Equal("", word.AddDocumentProtection())
        ' A second call must still leave a single protection element, which Single below checks.
        Assert.Equal("", word.AddDocumentProtection())
        Using doc = SaveAndReopen(word, target)
            Dim protection = doc.MainDocumentPart.DocumentSettingsPart.Settings.Elements(Of DocumentProtection)().Single()
            Assert.Equal(DocumentProtectionValues.ReadOnly, protection.Edit.Value)
            Assert.True(protection.Enforcement.Value)
        End Using
    End Sub

    <Fact>
    Public Sub AddBarCodePutsCaptionAndBarcodeAtTheTopOfTheHeaderAndEmbedsTheFont()
        Directory.CreateDirectory(Path.Combine(folder, "Fonts"))
        ' Only the file's presence matters for embedding, so four bytes stand in for the font.
        File.WriteAllBytes(Path.Combine(folder, "Fonts", "BarFont.ttf"), New Byte() {1, 2, 3, 4})
        Dim windir As String = Environment.GetEnvironmentVariable("WINDIR")
        ' WINDIR is process-wide. The assembly turns off parallel test runs, and Finally puts the
        ' old value back.
        Environment.SetEnvironmentVariable("WINDIR", folder)
        Try
            Dim target As String = Nothing
            Dim word As ProcessingWord = OpenWord(target)
            Assert.Equal("", word.AddBarCode("Doc 42", "*42*", "BarFont", 12))
            Using doc = SaveAndReopen(word, target)
                Dim first As Paragraph = doc.MainDocumentPart.HeaderParts.First().Header.Elements(Of Paragraph)().First()
                Assert.Equal("Doc 42*42*", first.InnerText)
                ' Size 12 points is written in half-points, so the run's size is 24.
                Assert.Equal("24", first.Elements(Of Run)().Last().RunProperties.FontSize.Val.Value)
                Dim font As Font = doc.MainDocumentPart.FontTablePart.Fonts.Elements(Of Font)().Single(Function(f) f.Name.Value = "BarFont")
                Dim fontPart As FontPart = doc.MainDocumentPart.FontTablePart.GetPartById(font.EmbedRegularFont.Id)
                Assert.NotNull(fontPart)
            End Using
        Finally
            Environment.SetEnvironmentVariable("WINDIR", windir)
        End Try
    End Sub

    <Fact>
    Public Sub AddBarCodeWithoutTheFontFileEmbedsNothing()
        Dim windir As String = Environment.GetEnvironmentVariable("WINDIR")
        ' The scratch folder has no Fonts subfolder, so no font file can be found.
        Environment.SetEnvironmentVariable("WINDIR", folder)
        Try
            Dim target As String = Nothing
            Dim word As ProcessingWord = OpenWord(target)
            ' The font table lists Arial without embedding it.
            Assert.Equal("", word.AddBarCode("Listed", "*1*", "Arial", 12))
            ' Each call puts its caption at the top, so Doc 42 ends up ahead of the earlier
            ' Listed.
            Assert.Equal("", word.AddBarCode("Doc 42", "*42*", "BarFont", 12))
            Using doc = SaveAndReopen(word, target)
                Assert.DoesNotContain(doc.MainDocumentPart.FontTablePart.Fonts.Elements(Of Font)(), Function(f) f.Name.Value = "BarFont")
                Assert.StartsWith("Doc 42", doc.MainDocumentPart.HeaderParts.First().Header.InnerText)
            End Using
        Finally
            Environment.SetEnvironmentVariable("WINDIR", windir)
        End Try
    End Sub

    <Fact>
    Public Sub JsonRoundTrip()
        Dim word As New ProcessingWord()
        Dim source As IDictionary(Of String, IDictionary(Of String, String)) = New Dictionary(Of String, IDictionary(Of String, String)) From {
            {"client", New Dictionary(Of String, String) From {{"name", "ACME"}, {"city", "Zürich"}}}}
        Dim json As String = word.SerializeJson(source)
        Assert.Contains("ACME", json)
        Dim back = word.DeserializeJson(json)
        ' A non-ASCII value must survive serialising and reading back.
        Assert.Equal("Zürich", back("client")("city"))
    End Sub

    <Fact>
    Public Sub LogWritesToTheFileOnlyInDebugMode()
        Dim word As New ProcessingWord()
        Dim excel As New ProcessingExcel()
        Dim wordLog As String = NewPath("log")
        Dim excelLog As String = NewPath("log")
        Try
            word.SetLogFilePath(wordLog)
            excel.SetLogFilePath(excelLog)
            ' Setting the path writes a first line at once, before any error is logged.
            Assert.Contains("DorneRen v.", File.ReadAllText(wordLog))
            Assert.Contains("(excel)", File.ReadAllText(excelLog))

            word.SetDebugMode(False)
            excel.SetDebugMode(False)
            Dim wordLength As Long = New FileInfo(wordLog).Length
            Dim excelLength As Long = New FileInfo(excelLog).Length
            word.OpenDocument(Path.Combine(folder, "none.docx"), NewPath("docx"))
            excel.OpenDocument(Path.Combine(folder, "none.xlsx"), NewPath("xlsx"), "")
            ' With debug mode off, a failed open adds nothing to either log.
            Assert.Equal(wordLength, New FileInfo(wordLog).Length)
            Assert.Equal(excelLength, New FileInfo(excelLog).Length)

            word.SetDebugMode(True)
            word.OpenDocument(Path.Combine(folder, "none.docx"), NewPath("docx"))
            Assert.Contains("007 File not found", File.ReadAllText(wordLog))
        Finally
            word.SetDebugMode(True)
            excel.SetDebugMode(True)
            ' logFilePath is Shared, so it is cleared here. Otherwise later tests would log into a
            ' file whose folder Dispose deletes.
            ProcessingWord.logFilePath = Nothing
            ProcessingExcel.logFilePath = Nothing
        End Try
    End Sub

End Class
