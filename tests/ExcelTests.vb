Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Xunit

''' <summary>
''' The tests drive ProcessingExcel and its sheet, cell, row, style and chart objects, then reopen
''' the saved workbook with the Open XML SDK to check the XML written. Most calls report success as
''' an empty string, and failure as an error code or message.
''' </summary>
Public Class ExcelTests
    Inherits TestBase

    Private Shared Function Sheet(doc As SpreadsheetDocument) As Worksheet
        ' Matches the part by the end of its URI instead of taking the first entry, so the test
        ' does not rely on the order of WorksheetParts.
        Return doc.WorkbookPart.WorksheetParts.First(Function(p) p.Uri.OriginalString.EndsWith("sheet1.xml")).Worksheet
    End Function

    Private Shared Function CellOf(doc As SpreadsheetDocument, reference As String) As Cell
        ' Single throws when the reference is absent or appears twice, so a missing or duplicated
        ' cell fails the test here.
        Return Sheet(doc).Descendants(Of Cell)().Single(Function(c) c.CellReference.Value = reference)
    End Function

    <Fact>
    Public Sub OpenSaveCloseWritesTheDownloadCopy()
        Dim target As String = Nothing
        Dim excel As ProcessingExcel = OpenExcel(target)
        excel.GetWorkSheetObjectByIndex(0, "").GetCellObjectByRef("C1").InsertText("Saved")
        Using doc = SaveAndReopen(excel, target)
            Assert.Equal("Saved", CellOf(doc, "C1").CellValue.Text)
            ' FullCalculationOnLoad is set on the saved workbook, so a spreadsheet program
            ' recomputes formulas such as the ones written below when it opens the file.
            Assert.True(doc.WorkbookPart.Workbook.CalculationProperties.FullCalculationOnLoad.Value)
        End Using
        ' A source path that does not exist returns ERR_007_FILE_NOT_FOUND instead of throwing.
        Assert.Equal(Errors.FunctionErrors.ERR_007_FILE_NOT_FOUND, New ProcessingExcel().OpenDocument(Path.Combine(folder, "none.xlsx"), NewPath("xlsx"), ""))
    End Sub

    <Fact>
    Public Sub StreamModeWritesTheWorkbookToTheResponse()
        Dim excel As New ProcessingExcel()
        Dim target As String = NewPath("xlsx")
        ' The fourth argument True selects the stream mode this test is named for. Opening still
        ' returns "" on success.
        Assert.Equal("", excel.OpenDocument(Fixture("template.xlsx"), target, "", True))
        excel.GetWorkSheetObjectByName("Data", "").GetCellObjectByRef("C1").InsertText("Streamed")
        Dim response As New FakeResponse()
        Assert.Equal("", excel.SaveDocumentToResponse(response))
        Assert.Equal("", excel.CloseDocument())
        ' The fake response's written bytes hold the whole package, so the SDK can open them from
        ' memory.
        Using doc = SpreadsheetDocument.Open(New MemoryStream(response.written), False)
            Assert.Equal("Streamed", CellOf(doc, "C1").CellValue.Text)
        End Using
        Using doc = SpreadsheetDocument.Open(target, False)
            ' The target path can still be opened, but it has no C1 cell, so in stream mode the
            ' edit reaches only the response.
            Assert.DoesNotContain(Sheet(doc).Descendants(Of Cell)(), Function(c) c.CellReference.Value = "C1")
        End Using
    End Sub

    <Fact>
    Public Sub WorksheetsByIndexAndName()
        Dim target As String = Nothing
        Dim excel As ProcessingExcel = OpenExcel(target)
        Dim err As String = ""
        ' Sheet indexes count from 0, so index 1 and the name "Other" both find a sheet, and err
        ' stays "" on success.
        Assert.NotNull(excel.GetWorkSheetObjectByIndex(1, err))
        Assert.NotNull(excel.GetWorkSheetObjectByName("Other", err))
        Assert.Equal("", err)
        ' Index 2 finds no sheet and writes "worksheet NOT FOUND!" into err, which the method
        ' therefore takes by reference.
        Assert.Null(excel.GetWorkSheetObjectByIndex(2, err))
        Assert.Equal("worksheet NOT FOUND!", err)
        ' err is reset here so the next check cannot pass on the message left by the previous
        ' call.
        err = ""
        Assert.Null(excel.GetWorkSheetObjectByName("Nope", err))
        Assert.Equal("worksheet NOT FOUND!", err)
        excel.CloseDocument()
    End Sub

    <Fact>
    Public Sub CellsTakeTextNumbersDatesFormulasAndHyperlinks()
        Dim target As String = Nothing
        Dim excel As ProcessingExcel = OpenExcel(target)
        Dim sheet1 As MyWorkSheet = excel.GetWorkSheetObjectByIndex(0, "")
        ' The name "total" resolves to B5, as the checks after saving show, and InsertInteger
        ' gives the cell the Number type.
        Assert.Equal("", sheet1.GetCellObjectByName("total").InsertInteger(61))
        ' Tab and CR become spaces and the ends are trimmed: "  a<tab>b<CR>c " is stored as "a b
        ' c" with the String type.
        Assert.Equal("", sheet1.GetCellObjectByRef("C2").InsertText("  a" & vbTab & "b" & vbCr & "c "))
        Assert.Equal("", sheet1.GetCellObjectByRef("C3").InsertNumber(1234.5))
        Assert.Equal("", sheet1.GetCellObjectByRef("C4").InsertDate(New Date(2020, 4, 2)))
        ' The formula is passed without a leading "=" and saved as written.
        Assert.Equal("", sheet1.GetCellObjectByRef("D2").InsertFormula("SUM(C2:C3)"))
        Assert.Equal("", sheet1.GetCellObjectByRef("C6").InsertHyperlink("Site", "http://example.org/"))
        ' Text that is not a URI makes InsertHyperlink return ERR_000_EXCEPTION instead of
        ' throwing.
        Assert.Equal(Errors.FunctionErrors.ERR_000_EXCEPTION, sheet1.GetCellObjectByRef("C7").InsertHyperlink("Bad", "not a uri"))

        Using doc = SaveAndReopen(excel, target)
            Assert.Equal("61", CellOf(doc, "B5").CellValue.Text)
            Assert.Equal(CellValues.Number, CellOf(doc, "B5").DataType.Value)
            Assert.Equal("a b c", CellOf(doc, "C2").CellValue.Text)
            Assert.Equal(CellValues.String, CellOf(doc, "C2").DataType.Value)
            Assert.Equal("1234.5", CellOf(doc, "C3").CellValue.Text)
            ' The date is only checked to produce a non-empty value; its stored form is not
            ' pinned.
            Assert.NotEqual("", CellOf(doc, "C4").CellValue.Text)
            Assert.Equal("SUM(C2:C3)", CellOf(doc, "D2").CellFormula.Text)
            Dim link As Hyperlink = Sheet(doc).Descendants(Of Hyperlink)().Single(Function(h) h.Reference.Value = "C6")
            ' The sheet's hyperlink carries only a relationship id; the URI is read from the
            ' matching hyperlink relationship of the worksheet part.
            Assert.Equal("http://example.org/", Sheet(doc).WorksheetPart.HyperlinkRelationships.Single(Function(r) r.Id = link.Id.Value).Uri.ToString())
            ' New cells go into their row in column order.
            Assert.Equal({"A2", "B2", "C2", "D2", "E2"}, Sheet(doc).Descendants(Of Row)().Single(Function(r) r.RowIndex.Value = 2UI).Elements(Of Cell)().Select(Function(c) c.CellReference.Value))
        End Using
    End Sub

    <Fact>
    Public Sub NewRowsAndCellsKeepTheirOrderAndNumbersTakeTheNumberType()
        Dim target As String = Nothing
        Dim excel As ProcessingExcel = OpenExcel(target)
        Dim sheet1 As MyWorkSheet = excel.GetWorkSheetObjectByIndex(0, "")
        ' A10, D7, AA2 and C2 are written out of order to check that rows and cells are still
        ' sorted when the workbook is saved.
        sheet1.GetCellObjectByRef("A10").InsertText("Footer")
        sheet1.GetCellObjectByRef("D7").InsertText("Late")
        sheet1.GetCellObjectByRef("AA2").InsertText("Far")
        sheet1.GetCellObjectByRef("C2").InsertText("Near")
        ' Copying row 2 into row 8 gives row 8 a cell in each column where row 2 has one, AA
        ' included.
        Assert.Equal("", sheet1.GetRowObject(8).CopyRowStyleAndFormat(2, True, True))
        Assert.Equal("", sheet1.GetCellObjectByRef("A3").InsertNumber(7.5))
        Dim sharedStringCell As MyCell = sheet1.GetCellObjectByRef("A4")
        ' Forcing the SharedString type first checks that InsertNumber replaces an existing data
        ' type with Number.
        sharedStringCell.cell.DataType = CellValues.SharedString
        Assert.Equal("", sharedStringCell.InsertNumber(7.5))
        Using doc = SaveAndReopen(excel, target)
            Dim rows = Sheet(doc).Descendants(Of Row)().ToList()
            ' Rows exist only for indexes that were written or copied, so 6 and 9 are absent and
            ' 10 comes last.
            Assert.Equal({1UI, 2UI, 3UI, 4UI, 5UI, 7UI, 8UI, 10UI}, rows.Select(Function(r) r.RowIndex.Value))
            ' "AA2" follows "E2" even though it sorts before "C2" as text, so cells are ordered by
            ' column number.
            Assert.Equal({"A2", "B2", "C2", "E2", "AA2"}, rows(1).Elements(Of Cell)().Select(Function(c) c.CellReference.Value))
            Assert.Equal({"A8", "B8", "C8", "E8", "AA8"}, rows(6).Elements(Of Cell)().Select(Function(c) c.CellReference.Value))
            For Each reference In {"A3", "A4"}
                Assert.Equal("7.5", CellOf(doc, reference).CellValue.Text)
                Assert.Equal(CellValues.Number, CellOf(doc, reference).DataType.Value)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub CopiesStyleFormatAndFormulaFromAnotherCell()
        Dim target As String = Nothing
        Dim excel As ProcessingExcel = OpenExcel(target)
        Dim sheet1 As MyWorkSheet = excel.GetWorkSheetObjectByIndex(0, "")
        Dim cell As MyCell = sheet1.GetCellObjectByRef("C5")
        ' CopyStyle gives C5 A1's StyleIndex 1, and CopyFormat gives it A5's String data type.
        Assert.Equal("", cell.CopyStyle("A1"))
        Assert.Equal("", cell.CopyFormat("A5"))
        ' B5's formula "SUM(B2:B4)" is copied to C5 unchanged, with no shift of its references.
        Assert.Equal("", cell.CopyCellFormula("B5", "C5"))
        Using doc = SaveAndReopen(excel, target)
            Dim copied As Cell = CellOf(doc, "C5")
            Assert.Equal(1UI, copied.StyleIndex.Value)
            Assert.Equal(CellValues.String, copied.DataType.Value)
            Assert.Equal("SUM(B2:B4)", copied.CellFormula.Text)
        End Using
    End Sub

    <Fact>
    Public Sub StyleChangesReachOnlyTheCell()
        Dim target As String = Nothing
        Dim excel As ProcessingExcel = OpenExcel(target)
        Dim sheet1 As MyWorkSheet = excel.GetWorkSheetObjectByIndex(0, "")
        ' A1 shares style 1 with B1, so every change below must reach A1 alone.
        Dim style As MyCellStyle = sheet1.GetCellObjectByRef("A1").GetStyleObject()
        Assert.Equal("", style.SetFontItalic())
        Assert.Equal("", style.SetFontUnderlined())
        ' The colour is given as six hex digits and saved with an "FF" prefix, so "FF0000" becomes
        ' "FFFF0000". The same holds for the fill and the border.
        Assert.Equal("", style.SetFontColor("FF0000"))
        Assert.Equal("", style.SetFontSize(14))
        Assert.Equal("", style.SetFontName("Arial"))
        Assert.Equal("", style.SetFill("FFFF00"))
        Assert.Equal("", style.SetHorizontalAlignment("center"))
        Assert.Equal("", style.SetVerticalAlignment("top"))
        Assert.Equal("", style.SetBorder("000000"))
        Assert.Equal("", sheet1.GetCellObjectByRef("A2").GetStyleObject().SetFontBold())
        Assert.Equal("", sheet1.GetCellObjectByRef("E2").GetStyleObject().SetFontBold())

        Using doc = SaveAndReopen(excel, target)
            Dim styles As Stylesheet = doc.WorkbookPart.WorkbookStylesPart.Stylesheet
            ' These lambdas follow StyleIndex into CellFormats and FontId into Fonts; each
            ' ElementAt throws if an index lies past the end of its list.
            Dim formatOf = Function(reference As String) CType(styles.CellFormats.ElementAt(CInt(CellOf(doc, reference).StyleIndex.Value)), CellFormat)
            Dim fontOf = Function(reference As String) CType(styles.Fonts.ElementAt(CInt(formatOf(reference).FontId.Value)), Font)

            ' B1 shared A1's bold style and keeps it unchanged.
            Assert.Equal(1UI, CellOf(doc, "B1").StyleIndex.Value)
            ' B1 still points at style 1 with a font that has no italic, so A1's changes went into
            ' a new format and font.
            Assert.Null(fontOf("B1").Italic)
            Dim font As Font = fontOf("A1")
            Assert.NotNull(font.Bold)
            Assert.NotNull(font.Italic)
            Assert.NotNull(font.Underline)
            Assert.Equal("FFFF0000", font.Color.Rgb.Value)
            Assert.Equal(14.0, font.FontSize.Val.Value)
            Assert.Equal("Arial", font.FontName.Val.Value)
            ' The fill colour is read from the single ForegroundColor inside the fill that A1's
            ' format points at.
            Assert.Equal("FFFFFF00", styles.Fills.ElementAt(CInt(formatOf("A1").FillId.Value)).Descendants(Of ForegroundColor)().Single().Rgb.Value)
            Assert.Equal(HorizontalAlignmentValues.Center, formatOf("A1").Alignment.Horizontal.Value)
            Assert.Equal(VerticalAlignmentValues.Top, formatOf("A1").Alignment.Vertical.Value)
            Assert.Equal("FF000000", styles.Borders.ElementAt(CInt(formatOf("A1").BorderId.Value)).Descendants(Of Color)().First().Rgb.Value)
            ' A cell without a style gets its own; the cells without one keep the first font.
            Assert.NotNull(fontOf("A2").Bold)
            ' Font 0 stays non-bold, so the bold for A2, which had no style, went into a new font
            ' rather than the first one.
            Assert.Null(styles.Fonts.Elements(Of Font)().First().Bold)
            ' A shared style with its own number format keeps it, and so does the copy.
            Assert.NotNull(fontOf("E2").Bold)
            ' E3 shared E2's format but stays non-bold, so only E2 moved to the changed copy.
            Assert.Null(fontOf("E3").Bold)
            Dim codeOf = Function(reference As String) styles.NumberingFormats.Elements(Of NumberingFormat)().Single(Function(f) f.NumberFormatId.Value = formatOf(reference).NumberFormatId.Value).FormatCode.Value
            Assert.Equal("0.0%", codeOf("E2"))
            Assert.Equal("0.0%", codeOf("E3"))
            ' The copy gets its own number format id, and that id has the same "0.0%" code.
            Assert.NotEqual(formatOf("E2").NumberFormatId.Value, formatOf("E3").NumberFormatId.Value)
        End Using
    End Sub

    ''' <summary>
    ''' A cell's format entry with its font, fill, border and number format code.
    ''' </summary>
    Private Shared Function LookOf(doc As SpreadsheetDocument, cell As Cell) As String
        Dim styles As Stylesheet = doc.WorkbookPart.WorkbookStylesPart.Stylesheet
        ' A cell without a StyleIndex uses format 0.
        Dim format As CellFormat = styles.CellFormats.ElementAt(If(cell.StyleIndex Is Nothing, 0, CInt(cell.StyleIndex.Value)))
        ' Built-in number format ids have no NumberingFormat entry, so their code comes out as "".
        Dim code As NumberingFormat = styles.Descendants(Of NumberingFormat)().FirstOrDefault(Function(f) f.NumberFormatId.Value = format.NumberFormatId.Value)
        ' Joins the XML of the format and of its font, fill and border, plus the code. Two cells
        ' compare equal only when all five parts match.
        Return String.Join("|", format.OuterXml, styles.Fonts.ElementAt(CInt(format.FontId.Value)).OuterXml, styles.Fills.ElementAt(CInt(format.FillId.Value)).OuterXml,
                           styles.Borders.ElementAt(CInt(format.BorderId.Value)).OuterXml, If(code Is Nothing, "", code.FormatCode.Value))
    End Function

    <Fact>
    Public Sub StylingOneCellLeavesEveryOtherCellAsItWas()
        Dim target As String = Nothing
        Dim excel As ProcessingExcel = OpenExcel(target)
        Dim sheet1 As MyWorkSheet = excel.GetWorkSheetObjectByIndex(0, "")
        ' E3 takes A1's style, so E2 stays alone on a format that shares font, fill and border 0
        ' with the default format, and A1 and B1 share another.
        Assert.Equal("", sheet1.GetCellObjectByRef("E3").CopyStyle("A1"))
        ' The italic is added on top of A1's bold, which E3 took over one line earlier.
        Assert.Equal("", sheet1.GetCellObjectByRef("E3").GetStyleObject().SetFontItalic())
        Dim alone As MyCellStyle = sheet1.GetCellObjectByRef("E2").GetStyleObject()
        Assert.Equal("", alone.SetFontBold())
        Assert.Equal("", alone.SetFill("FFFF00"))
        Assert.Equal("", alone.SetBorder("0000FF"))
        Dim sharedStyle As MyCellStyle = sheet1.GetCellObjectByRef("B1").GetStyleObject()
        ' B1 still shares A1's format here, so the number format and the underline must apply to
        ' B1 only.
        Assert.Equal("", sharedStyle.SetNumberFormat("0.000"))
        Assert.Equal("", sharedStyle.SetFontUnderlined())
        Dim unstyled As MyCellStyle = sheet1.GetCellObjectByRef("B2").GetStyleObject()
        ' B2 has no style yet, so it gets a new format that holds both the number format and the
        ' bold font.
        Assert.Equal("", unstyled.SetNumberFormat("0.00"))
        Assert.Equal("", unstyled.SetFontBold())

        Dim changed As String() = {"E3", "E2", "B1", "B2"}
        ' before opens the untouched fixture read-only, as the reference for every cell that was
        ' not changed.
        Using before = SpreadsheetDocument.Open(Fixture("template.xlsx"), False), doc = SaveAndReopen(excel, target)
            ' Each cell outside the four changed ones must look identical in the fixture and in
            ' the saved copy.
            For Each cell As Cell In Sheet(before).Descendants(Of Cell)().Where(Function(c) Not changed.Contains(c.CellReference.Value))
                Assert.Equal(LookOf(before, cell), LookOf(doc, CellOf(doc, cell.CellReference.Value)))
            Next
            Dim styles As Stylesheet = doc.WorkbookPart.WorkbookStylesPart.Stylesheet
            Dim fontOf = Function(reference As String) styles.Fonts.ElementAt(CInt(CType(styles.CellFormats.ElementAt(CInt(CellOf(doc, reference).StyleIndex.Value)), CellFormat).FontId.Value))
            ' E3 ends up with both the bold copied from A1 and the added italic.
            Assert.Equal({True, True}, {fontOf("E3").Descendants(Of Bold)().Any(), fontOf("E3").Descendants(Of Italic)().Any()})
            Assert.True(fontOf("E2").Descendants(Of Bold)().Any())
            Assert.Contains("FFFFFF00", LookOf(doc, CellOf(doc, "E2")))
            Assert.Contains("FF0000FF", LookOf(doc, CellOf(doc, "E2")))
            ' The number format code is the last part of LookOf, so EndsWith checks it alone.
            Assert.EndsWith("0.000", LookOf(doc, CellOf(doc, "B1")))
            Assert.True(fontOf("B1").Descendants(Of Underline)().Any())
            Assert.EndsWith("0.00", LookOf(doc, CellOf(doc, "B2")))
            Assert.True(fontOf("B2").Descendants(Of Bold)().Any())
            For Each border As Border In styles.Borders.Elements(Of Border)()
                ' Every border must list its sides in the order left, right, top, bottom,
                ' diagonal. The validator on the next line checks only the styles part.
                Assert.Equal({"left", "right", "top", "bottom", "diagonal"}, border.Elements().Select(Function(e) e.LocalName))
            Next
            Assert.Empty(New DocumentFormat.OpenXml.Validation.OpenXmlValidator().Validate(doc).Where(Function(e) TypeOf e.Part Is WorkbookStylesPart))
        End Using

        ' Without the optional count of the cell formats the shared format can't be copied, so the
        ' change fails instead of reaching every cell of the format.
        Dim uncounted As String = NewPath("xlsx")
        File.Copy(Fixture("template.xlsx"), uncounted)
        Using doc = SpreadsheetDocument.Open(uncounted, True)
            ' Setting Count to Nothing removes the attribute. The package was opened for editing,
            ' and disposing it saves the change by default.
            doc.WorkbookPart.WorkbookStylesPart.Stylesheet.CellFormats.Count = Nothing
        End Using
        Dim failing As New ProcessingExcel()
        Assert.Equal("", failing.OpenDocument(uncounted, target, ""))
        ' B1 shares its format with A1, and that format can no longer be copied, so SetFontItalic
        ' returns ERR_000_EXCEPTION.
        Assert.Equal(Errors.FunctionErrors.ERR_000_EXCEPTION, failing.GetWorkSheetObjectByIndex(0, "").GetCellObjectByRef("B1").GetStyleObject().SetFontItalic())
        Using doc = SaveAndReopen(failing, target)
            ' No font has italic, so the failed change left nothing behind in the stylesheet.
            Assert.False(doc.WorkbookPart.WorkbookStylesPart.Stylesheet.Fonts.Descendants(Of Italic)().Any())
        End Using
    End Sub

    <Fact>
    Public Sub NumberFormatIsAddedOnceAndReused()
        Dim target As String = Nothing
        Dim excel As ProcessingExcel = OpenExcel(target)
        Dim sheet1 As MyWorkSheet = excel.GetWorkSheetObjectByIndex(0, "")
        Assert.Equal("", sheet1.GetCellObjectByRef("B2").GetStyleObject().SetNumberFormat("0.00"))
        Assert.Equal("", sheet1.GetCellObjectByRef("B3").GetStyleObject().SetNumberFormat("0.000"))
        Assert.Equal("", sheet1.GetCellObjectByRef("B4").GetStyleObject().SetNumberFormat("0.00"))
        Using doc = SaveAndReopen(excel, target)
            Dim styles As Stylesheet = doc.WorkbookPart.WorkbookStylesPart.Stylesheet
            ' The new codes are appended after the fixture's "0.0%", and "0.00" appears only once
            ' though it was set twice.
            Assert.Equal({"0.0%", "0.00", "0.000"}, styles.NumberingFormats.Elements(Of NumberingFormat)().Select(Function(f) f.FormatCode.Value))
            Dim formatId = Function(reference As String) CType(styles.CellFormats.ElementAt(CInt(CellOf(doc, reference).StyleIndex.Value)), CellFormat).NumberFormatId.Value
            ' B4 reuses 165, the id given to "0.00" for B2, while "0.000" gets the next id, 166.
            Assert.Equal(165UI, formatId("B2"))
            Assert.Equal(166UI, formatId("B3"))
            Assert.Equal(165UI, formatId("B4"))
        End Using
    End Sub

    <Fact>
    Public Sub RowsReadAndSetHeightClearAndCopyStyle()
        Dim target As String = Nothing
        Dim excel As ProcessingExcel = OpenExcel(target)
        Dim sheet1 As MyWorkSheet = excel.GetWorkSheetObjectByIndex(0, "")
        Assert.Equal(20.0, sheet1.GetRowObject(2).GetHeight())
        ' SetHeight also sets CustomHeight, as checked on the saved row.
        Assert.Equal("", sheet1.GetRowObject(3).SetHeight(30))
        ' Clear removes the row's cells but keeps row 4 itself.
        Assert.Equal("", sheet1.GetRowObject(4).Clear())
        Assert.Equal("", sheet1.GetRowObject(7).CopyRowStyleAndFormat(1, True, True))
        ' Copying from row 40 returns ERR_001_NOT_FOUND, yet row 8 still appears in the saved
        ' sheet.
        Assert.Equal(Errors.FunctionErrors.ERR_001_NOT_FOUND, sheet1.GetRowObject(8).CopyRowStyleAndFormat(40, True, True))
        Using doc = SaveAndReopen(excel, target)
            Dim rows = Sheet(doc).Descendants(Of Row)().ToList()
            Assert.Equal({1UI, 2UI, 3UI, 4UI, 5UI, 7UI, 8UI}, rows.Select(Function(r) r.RowIndex.Value))
            Assert.Equal(30.0, rows(2).Height.Value)
            Assert.True(rows(2).CustomHeight.Value)
            Assert.Empty(rows(3).Elements(Of Cell)())
            ' Row 7 gets a cell for each of row 1's two cells, with A1's style 1 and String type.
            Assert.Equal({"A7", "B7"}, rows(5).Elements(Of Cell)().Select(Function(c) c.CellReference.Value))
            Assert.Equal(1UI, rows(5).Elements(Of Cell)().First().StyleIndex.Value)
            Assert.Equal(CellValues.String, rows(5).Elements(Of Cell)().First().DataType.Value)
        End Using

        ' A row without an index, which the format allows, leaves the row object without a row.
        Dim again As ProcessingExcel = OpenExcel(Nothing)
        Dim sheet1Again As MyWorkSheet = again.GetWorkSheetObjectByIndex(0, "")
        ' A row without an index is legal in the file format, so removing it here is allowed.
        CType(sheet1Again.GetCellObjectByRef("A1").cell.Parent, Row).RowIndex = Nothing
        ' IncrementRowIndex(3, 1) then returns 0 instead of throwing.
        Assert.Equal(0, sheet1Again.GetRowObject(3).IncrementRowIndex(3, 1))
        again.CloseDocument()
    End Sub

    <Fact>
    Public Sub InsertRowsShiftsRowsFormulasLinksChartCalcChainAndDimension()
        Dim target As String = Nothing
        Dim excel As ProcessingExcel = OpenExcel(target)
        Dim sheet1 As MyWorkSheet = excel.GetWorkSheetObjectByIndex(0, "")
        ' The lower-case b4 is a reference and must move. "Up by b4" is a text literal and must
        ' stay as it is.
        sheet1.GetCellObjectByRef("C5").InsertFormula("IF(B5>0,""Up by b4"",LOG10(b4))")
        Dim arrayCell As MyCell = sheet1.GetCellObjectByRef("D4")
        arrayCell.InsertFormula("SUM(B2:B4*B2:B4)")
        ' As an array formula, the cell's Reference D4 has to move together with the formula text.
        arrayCell.cell.CellFormula.FormulaType = CellFormulaValues.Array
        arrayCell.cell.CellFormula.Reference = "D4"
        ' Inserting 2 rows at row 3 moves every row from 3 down by 2, so B5 becomes B7 and the old
        ' row 3, "South", lands in row 5.
        Assert.Equal("", sheet1.InsertRows(3, 2))
        Using doc = SaveAndReopen(excel, target)
            Dim worksheet As Worksheet = Sheet(doc)
            ' References move in any case; text literals and function names stay as written.
            Assert.Equal("IF(B7>0,""Up by b4"",LOG10(b6))", CellOf(doc, "C7").CellFormula.Text)
            Assert.Equal({"SUM(B2:B6*B2:B6)", "D6"}, {CellOf(doc, "D6").CellFormula.Text, CellOf(doc, "D6").CellFormula.Reference.Value})
            Assert.Equal({1UI, 2UI, 3UI, 4UI, 5UI, 6UI, 7UI}, worksheet.Descendants(Of Row)().Select(Function(r) r.RowIndex.Value))
            Assert.Equal("South", CellOf(doc, "A5").CellValue.Text)
            Assert.Equal("SUM(B2:B6)", CellOf(doc, "B7").CellFormula.Text)
            ' The dimension's bottom row grows by the 2 inserted rows.
            Assert.Equal("A1:B7", worksheet.SheetDimension.Reference.Value)
            Assert.Equal("A6", worksheet.Descendants(Of Hyperlink)().Single().Reference.Value)
            ' The calculation chain follows the moved formula cell to B7.
            Assert.Equal("B7", doc.WorkbookPart.CalculationChainPart.CalculationChain.Elements(Of CalculationCell)().Single().CellReference.Value)
            Dim drawing = worksheet.WorksheetPart.DrawingsPart
            Dim anchor = drawing.WorksheetDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Spreadsheet.TwoCellAnchor)().Single()
            ' Drawing markers count rows from 0, so from-marker 1 is row 2. It lies above the
            ' insert point and stays, while the to-marker grows by 2 to 12.
            Assert.Equal("1", anchor.FromMarker.RowId.Text)
            Assert.Equal("12", anchor.ToMarker.RowId.Text)
            Dim formulas = drawing.ChartParts.Single().ChartSpace.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.Formula)().Select(Function(f) f.Text)
            ' The chart series ranges keep their start at row 2 and end 2 rows lower.
            Assert.Equal({"Data!$A$2:$A$6", "Data!$B$2:$B$6"}, formulas)
        End Using
    End Sub

    Private Shared Function AnchorRows(doc As SpreadsheetDocument) As String()
        ' Each anchor becomes "name from-to", using the zero-based row ids of its markers, in
        ' drawing order.
        Return Sheet(doc).WorksheetPart.DrawingsPart.WorksheetDrawing.Elements(Of DocumentFormat.OpenXml.Drawing.Spreadsheet.TwoCellAnchor)().Select(
            Function(a) a.Descendants(Of DocumentFormat.OpenXml.Drawing.Spreadsheet.NonVisualDrawingProperties)().Single().Name.Value & " " & a.FromMarker.RowId.Text & "-" & a.ToMarker.RowId.Text).ToArray()
    End Function

    <Fact>
    Public Sub InsertRowsMovesEveryChartWholeReferencesAndTheInheritedCalcChain()
        Dim target As String = Nothing
        Dim excel As ProcessingExcel = OpenExcel(target, "charts.xlsx")
        ' Inserts 2 rows at row 5 on a sheet that has two charts.
        Assert.Equal("", excel.GetWorkSheetObjectByIndex(0, "").InsertRows(5, 2))
        Using doc = SaveAndReopen(excel, target)
            ' Sales Chart's top is the insert row (row id 4), so it moves too.
            Assert.Equal({"Sales Chart 6-16", "Cost Chart 22-32"}, AnchorRows(doc))
            Dim series = Sheet(doc).WorksheetPart.DrawingsPart.ChartParts.Select(Function(p) String.Join(" ", p.ChartSpace.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.Formula)().Select(Function(f) f.Text)))
            ' Both ends of every series range move, because each lies at or below row 5.
            Assert.Equal({"Data!$A$7:$A$52 Data!$B$7:$B$52", "Data!$A$7:$A$52 Data!$C$7:$C$52"}, series)
            Assert.Equal("SUM(B7:B52)", CellOf(doc, "B53").CellFormula.Text)
            ' Each reference in a formula moves once: the left operand becomes B7 and the right
            ' one B52.
            Assert.Equal("B7+B52", CellOf(doc, "C53").CellFormula.Text)
            ' The chain keeps its order: C2 and A2 lie above row 5 and stay, while the formula
            ' cells below move.
            Assert.Equal({"C2", "B53", "C53", "A2", "A6"}, doc.WorkbookPart.CalculationChainPart.CalculationChain.Elements(Of CalculationCell)().Select(Function(c) c.CellReference.Value))
        End Using
    End Sub

    <Fact>
    Public Sub ChartsAreFoundByNameAndIndexAndStopAtTheFirstRowAndColumn()
        Dim target As String = Nothing
        Dim excel As ProcessingExcel = OpenExcel(target, "charts.xlsx")
        Dim sheet1 As MyWorkSheet = excel.GetWorkSheetObjectByIndex(0, "")
        Dim err As String = ""
        Dim cost As MyChart = sheet1.GetChartObjectByName("Cost Chart", err)
        ' Moving by 2 rows shifts both markers, keeping the chart's height.
        Assert.Equal("", cost.MoveVerticallyByRows(2))
        ' Shrinking by more than the chart spans stops the far edge at the near one.
        Assert.Equal("", cost.ChangeVerticalSize(-15))
        ' Shrinking by 8 columns also stops the right edge at the left one, which gives columns
        ' 4-4.
        Assert.Equal("", cost.ChangeHorizontalSize(-8))
        ' Index 2 is past the sheet's two charts, so the call returns Nothing and sets err.
        Assert.Null(sheet1.GetChartObjectByIndex(2, err))
        Assert.NotEqual("", err)
        Dim sales As MyChart = sheet1.GetChartObjectByIndex(0, err)
        ' Moving 5 rows and 5 columns up and left stops at row 0 and column 0 and keeps the
        ' chart's size: 0-10 rows and 0-6 columns.
        Assert.Equal("", sales.MoveVerticallyByRows(-5))
        Assert.Equal("", sales.MoveHorizontallyByCols(-5))
        Using doc = SaveAndReopen(excel, target)
            Assert.Equal({"Sales Chart 0-10", "Cost Chart 22-22"}, AnchorRows(doc))
            Dim anchors = Sheet(doc).WorksheetPart.DrawingsPart.WorksheetDrawing.Elements(Of DocumentFormat.OpenXml.Drawing.Spreadsheet.TwoCellAnchor)().ToList()
            Assert.Equal({"0", "6", "4", "4"}, anchors.SelectMany(Function(a) {a.FromMarker.ColumnId.Text, a.ToMarker.ColumnId.Text}))
        End Using
    End Sub

    <Fact>
    Public Sub FormulaReferencesMoveFromTheInsertRowWithoutMovingTwice()
        ' Rows from 2 move by 2: A9 becomes A11 and the old A11 becomes A13, while C1 stays. The
        ' A11 produced from A9 is not moved a second time.
        Assert.Equal("A11+A13*C1", MyCell.CellFormulaIncrementRow("A9+A11*C1", 2, 2))
        ' $B$2 lies above insert row 3 and stays, while B5 moves to B7.
        Assert.Equal("SUM($B$2:B7)", MyCell.CellFormulaIncrementRow("SUM($B$2:B5)", 3, 2))
    End Sub

    <Fact>
    Public Sub ChartsByIndexAndNameMoveResizeAndGrow()
        Dim target As String = Nothing
        Dim excel As ProcessingExcel = OpenExcel(target)
        Dim sheet1 As MyWorkSheet = excel.GetWorkSheetObjectByIndex(0, "")
        Dim err As String = ""
        Dim chart As MyChart = sheet1.GetChartObjectByName("Sales Chart", err)
        Assert.NotNull(chart)
        ' AddRowsToChart(2) extends every series by 2 rows, which is also why the point count
        ' below reads 5.
        Assert.Equal("", chart.AddRowsToChart(2))
        Assert.Equal("", chart.MoveVerticallyByRows(3))
        Assert.Equal("", sheet1.GetChartObjectByIndex(0, err).MoveHorizontallyByCols(1))
        Assert.Equal("", sheet1.GetChartObjectByIndex(0, err).ChangeHorizontalSize(2))
        ' The combined moves and resizes leave the anchor at columns 4 to 11 and rows 4 to 12.
        Assert.Equal("", sheet1.GetChartObjectByIndex(0, err).ChangeVerticalSize(-1))
        Assert.Null(sheet1.GetChartObjectByName("Nope", err))
        Assert.NotEqual("", err)
        err = ""
        Assert.Null(excel.GetWorkSheetObjectByIndex(1, "").GetChartObjectByIndex(0, err))
        ' A sheet with no drawing sets err to " Drawing object NOT FOUND!", including the leading
        ' space.
        Assert.Equal(" Drawing object NOT FOUND!", err)

        Using doc = SaveAndReopen(excel, target)
            Dim drawing = Sheet(doc).WorksheetPart.DrawingsPart
            Dim anchor = drawing.WorksheetDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Spreadsheet.TwoCellAnchor)().Single()
            Assert.Equal({"4", "4", "11", "12"}, {anchor.FromMarker.ColumnId.Text, anchor.FromMarker.RowId.Text, anchor.ToMarker.ColumnId.Text, anchor.ToMarker.RowId.Text})
            Dim chartSpace = drawing.ChartParts.Single().ChartSpace
            Assert.Equal({"Data!$A$2:$A$6", "Data!$B$2:$B$6"}, chartSpace.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.Formula)().Select(Function(f) f.Text))
            Assert.Equal({5UI, 5UI}, chartSpace.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.PointCount)().Select(Function(p) p.Val.Value))
        End Using
    End Sub

End Class
