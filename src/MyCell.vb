' Wraps one cell of an Open XML worksheet and writes values, formulas, styles and hyperlinks into
' it. The cell is found by A1 reference or by workbook defined name, and its row and cell are
' created when missing. Shared helpers parse A1 references and shift row numbers in references and
' formula text; IncrementRowIndex uses them to move a cell and its formula down by a number of
' rows. The document, worksheet and cell given to or found by a constructor are kept in fields and
' reused by the instance methods. The copy methods build a second instance over the same worksheet
' to reach their source cell. Instance methods returning String give an empty string on success or
' a code from Errors.FunctionErrors, logging exceptions instead of throwing them.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet ' Contains cell and sheetdata and row
Imports DocumentFormat.OpenXml.Packaging ' contains SpreadsheetDocument
Imports System.Text.RegularExpressions

Public Class MyCell
    ''' <summary>
    ''' The package the worksheet belongs to; the named-cell lookup reads its workbook's defined
    ''' names, and the copy methods pass it on to the helper instance they create.
    ''' </summary>
    Private documentExcel As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument = Nothing
    ''' <summary>
    ''' Worksheet that owns the cell; new rows, cells and the hyperlinks block are inserted into it,
    ''' and it is saved after those inserts.
    ''' </summary>
    Private worksheet As DocumentFormat.OpenXml.Spreadsheet.Worksheet = Nothing
    ''' <summary>
    ''' Target of every Insert and Copy method. It stays Nothing when the reference constructor got
    ''' an empty reference or threw, and calls that then use it end in the catch branch with
    ''' ERR_000_EXCEPTION.
    ''' </summary>
    Public cell As DocumentFormat.OpenXml.Spreadsheet.Cell = Nothing
    ''' <summary>
    ''' Worksheet child elements in the order the schema requires. InsertHyperlink uses it to put a
    ''' new hyperlinks element after the nearest earlier element that exists. With only sheetData
    ''' and pageMargins present, the search walks back from dataValidations, first finds sheetData
    ''' and inserts there, so hyperlinks lands before pageMargins.
    ''' </summary>
    Private childElementNames As New List(Of String) From {"sheetPr", "dimension", "sheetViews", "sheetFormatPr", "cols", "sheetData", "sheetCalcPr", "sheetProtection", "protectedRanges", "scenarios", "autoFilter", "sortState", "dataConsolidate", "customSheetViews", "mergeCells", "phoneticPr", "conditionalFormatting", "dataValidations", "hyperlinks", "printOptions", "pageMargins", "pageSetup", "headerFooter", "rowBreaks", "colBreaks", "customProperties", "cellWatches", "ignoredErrors", "smartTags", "drawing", "drawingHF", "picture", "oleObjects", "controls", "webPublishItems", "tableParts", "extLst"}


    ''' <summary>
    ''' Wraps a cell already in hand; nothing is looked up, created or saved.
    ''' </summary>
    Public Sub New(ByRef parDocument As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument, ByRef parWorksheet As DocumentFormat.OpenXml.Spreadsheet.Worksheet, ByRef parCell As DocumentFormat.OpenXml.Spreadsheet.Cell)
        Try
            worksheet = parWorksheet
            documentExcel = parDocument
            cell = parCell
        Catch ex As Exception
            ProcessingExcel.Log("MyCell(parWorksheet, parCell).New exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the cell by A1 reference or defined name and creates its row and cell when they are
    ''' missing. After a run without an exception, cell is set whenever the final reference is not
    ''' empty.
    ''' </summary>
    Public Sub New(ByRef parDocument As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument, ByRef parWorksheet As DocumentFormat.OpenXml.Spreadsheet.Worksheet, ByVal parCellReference As String, ByVal parCellName As String)
        Try
            ProcessingExcel.Log("method MyCell.New, parCellReference:" & parCellReference)
            documentExcel = parDocument
            worksheet = parWorksheet

            ' A non-empty name wins over parCellReference; when the name is not defined, the
            ' passed reference is used unchanged.
            If parCellName <> "" Then
                'Update CellName->CellReference
                Dim definedNames As DocumentFormat.OpenXml.Spreadsheet.DefinedNames
                definedNames = documentExcel.WorkbookPart.Workbook.DefinedNames
                If IsNothing(definedNames) = False Then
                    ProcessingExcel.Log("definedNames is NOT NULL")
                    ' Names are compared ignoring case; when several match, the first in document
                    ' order is taken.
                    If definedNames.Elements(Of DocumentFormat.OpenXml.Spreadsheet.DefinedName)().Where(Function(dn) dn.Name.Value.ToLower() = parCellName.ToLower).Count > 0 Then
                        Dim tmpDefinedName As DocumentFormat.OpenXml.Spreadsheet.DefinedName = definedNames.Elements(Of DocumentFormat.OpenXml.Spreadsheet.DefinedName)().Where(Function(dn) dn.Name.Value.ToLower() = parCellName.ToLower()).First()
                        If IsNothing(tmpDefinedName) = False Then
                            ' A defined name's text such as Sheet1!$B$3 loses its sheet prefix and
                            ' then its dollar signs, giving B3. The sheet part is not checked, so
                            ' the cell is always looked up in the worksheet given to this
                            ' constructor.
                            parCellReference = MyCell.GetRangeName(tmpDefinedName.Text)
                            parCellReference = Replace(parCellReference, "$", "")
                        End If
                    End If

                End If
            End If

            If parCellReference <> "" Then
                ' For B3 this gives column B and row 3; a reference without digits makes
                ' GetRowIndex throw, which lands in the catch with cell left Nothing.
                Dim sColumnName As String = MyCell.GetColumnName(parCellReference)
                Dim iRowIndex As Integer = MyCell.GetRowIndex(parCellReference)
                ' The worksheet must already contain sheetData; rows are matched by their RowIndex
                ' attribute.
                Dim sheetData As DocumentFormat.OpenXml.Spreadsheet.SheetData = worksheet.GetFirstChild(Of DocumentFormat.OpenXml.Spreadsheet.SheetData)()
                Dim row As DocumentFormat.OpenXml.Spreadsheet.Row
                ' A missing row is created with the requested index and inserted before the first
                ' row with a higher index, or appended when there is none.
                If sheetData.Elements(Of DocumentFormat.OpenXml.Spreadsheet.Row).Where(Function(r) r.RowIndex.Value = iRowIndex).Count <> 0 Then
                    row = sheetData.Elements(Of DocumentFormat.OpenXml.Spreadsheet.Row).Where(Function(r) r.RowIndex.Value = iRowIndex).First
                Else
                    ProcessingExcel.Log("new row!")
                    row = New DocumentFormat.OpenXml.Spreadsheet.Row()
                    row.RowIndex = iRowIndex
                    sheetData.InsertBefore(row, sheetData.Elements(Of DocumentFormat.OpenXml.Spreadsheet.Row).FirstOrDefault(Function(r) r.RowIndex.Value > iRowIndex))
                End If

                ' An existing cell is matched by exact, case-sensitive comparison of its
                ' CellReference text.
                If row.Elements(Of DocumentFormat.OpenXml.Spreadsheet.Cell).Where(Function(c) c.CellReference.Value = sColumnName & iRowIndex).Count > 0 Then
                    cell = row.Elements(Of DocumentFormat.OpenXml.Spreadsheet.Cell).Where(Function(c) c.CellReference.Value = parCellReference).First
                Else
                    Dim tmpSibling As DocumentFormat.OpenXml.Spreadsheet.Cell = Nothing
                    ' For a row holding A1 and AA1, inserting B1 compares "  B" with "  A" (not
                    ' later) and with " AA" (later, since a space sorts before a letter), so B1
                    ' goes between them.
                    For Each tmpCell As DocumentFormat.OpenXml.Spreadsheet.Cell In row.Elements(Of DocumentFormat.OpenXml.Spreadsheet.Cell)
                        ' Picks the first cell whose column comes later (column names padded
                        ' to three letters, ignoring case), and the new cell goes before it.
                        ' With no such cell, tmpSibling stays Nothing and InsertBefore appends
                        ' at the end of the row.
                        If String.Compare(MyCell.GetColumnName(tmpCell.CellReference.Value).PadLeft(3), sColumnName.PadLeft(3), StringComparison.OrdinalIgnoreCase) > 0 Then
                            tmpSibling = tmpCell
                            Exit For
                        End If
                    Next

                    cell = New DocumentFormat.OpenXml.Spreadsheet.Cell()
                    cell.CellReference = parCellReference
                    row.InsertBefore(cell, tmpSibling)
                    ' Saving writes the changed worksheet back into its part so the inserted row
                    ' and cell reach the package.
                    worksheet.Save()

                End If

            End If

        Catch ex As Exception
            ProcessingExcel.Log("MyCell(parWorksheet, parCellReference).New exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Copies only the data type attribute of the source cell, not its value or style; a source
    ''' without a data type leaves this cell's data type as it is.
    ''' </summary>
    Public Function CopyFormat(ByVal parSourceCellName As String) As String
        Dim result As String = ""
        Try
            ' The source is resolved through the reference constructor, which adds an empty cell
            ' when none exists at that reference. So NOT_FOUND comes back only when the reference
            ' is empty or its lookup threw.
            Dim sourceCell As DocumentFormat.OpenXml.Spreadsheet.Cell = (New MyCell(documentExcel, worksheet, parSourceCellName, "")).cell
            If IsNothing(sourceCell) = False Then
                If IsNothing(sourceCell.DataType) = False Then
                    Me.cell.DataType = sourceCell.DataType
                End If
            Else
                ProcessingExcel.Log("method MyCell.CopyFormat error: source cell [" & parSourceCellName & "] not found in current worksheet!")
                result = Errors.FunctionErrors.ERR_001_NOT_FOUND
            End If

        Catch ex As Exception
            result = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingExcel.Log("method MyCell.CopyFormat exception: " + ex.Message)
        End Try
        Return result
    End Function

    Public Function CopyStyle(ByVal parSourceCellName As String) As String
        Dim result As String = ""
        Try
            ' As in CopyFormat, looking up the source may add an empty cell at that reference.
            Dim sourceCell As DocumentFormat.OpenXml.Spreadsheet.Cell = (New MyCell(documentExcel, worksheet, parSourceCellName, "")).cell
            If IsNothing(sourceCell) = False Then
                If IsNothing(sourceCell.StyleIndex) = False Then
                    ' StyleIndex points into the workbook stylesheet, so font, border and
                    ' number format come along with it. The number is copied, not the value
                    ' object, so restyling this cell later leaves the source alone.
                    Me.cell.StyleIndex = sourceCell.StyleIndex.Value
                End If
            Else
                ProcessingExcel.Log("method MyCell.CopyStyle error: source cell [" & parSourceCellName & "] not found in current worksheet!")
                result = Errors.FunctionErrors.ERR_001_NOT_FOUND
            End If

        Catch ex As Exception
            result = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingExcel.Log("method MyCell.CopyStyle exception: " + ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Copies the source formula text verbatim, replacing any formula this cell has. References are
    ''' not shifted to the new position, formula type and shared range are not carried, and
    ''' parTarget only reaches the log. A source without a formula leaves this cell untouched and
    ''' still returns an empty string.
    ''' </summary>
    Public Function CopyCellFormula(ByVal parSourceCellRef As String, ByVal parTarget As String) As String
        Dim result As String = ""
        Try
            Dim sourceCell As DocumentFormat.OpenXml.Spreadsheet.Cell = (New MyCell(documentExcel, worksheet, parSourceCellRef, "")).cell

            ProcessingExcel.Log("CopyCellFormula: " & parSourceCellRef & " -> " & parTarget)

            If sourceCell.CellFormula IsNot Nothing Then
                ProcessingExcel.Log("sourceCell.StyleIndex:" & sourceCell.CellFormula.Text)
                Me.cell.CellFormula = New DocumentFormat.OpenXml.Spreadsheet.CellFormula(sourceCell.CellFormula.Text)

            End If


        Catch ex As Exception
            result = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingExcel.Log("method MyCell.CopyCellFormula exception: " + ex.Message)
        End Try
        Return result
    End Function

    Public Function GetStyleObject() As MyCellStyle
        Dim result As MyCellStyle = Nothing
        Try
            ' MyCellStyle receives the same document, worksheet and cell; on failure the exception
            ' is logged and Nothing is returned.
            result = New MyCellStyle(documentExcel, worksheet, cell)
        Catch ex As Exception
            ProcessingExcel.Log("method MyCell.GetCellStyleObject exception: " + ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Moves this cell down by parIncrementCount rows and shifts references in its formula.
    ''' E.g. rows inserted at 5: C5 holding A5*B7+C3 with increment 2 becomes C7 holding A7*B9+C3;
    ''' C3 stays because only rows at or after the insert row parStartIndex move.
    ''' </summary>
    Public Function IncrementRowIndex(ByVal parStartIndex As Integer, ByVal parIncrementCount As Integer) As String
        'Increment cellRefence and cellFormula Values

        Dim result As String = ""
        Dim currentIndex As Integer
        Try
            currentIndex = 0
            If IsNothing(cell.CellReference) = False Then
                ProcessingExcel.Log("cell.CellReference:" & cell.CellReference.Value)
                ' The original row must be read before the reference is rewritten; a cell without
                ' a reference gets no formula change.
                currentIndex = MyCell.GetRowIndex(cell.CellReference)
                ' The cell's own reference moves by parIncrementCount whatever parStartIndex is;
                ' only references inside the formula are compared with the threshold.
                cell.CellReference.Value = MyCell.CellReferenceIncrementRow(cell.CellReference, parIncrementCount)
            End If
            ProcessingExcel.Log("currentIndex(row):" & currentIndex.ToString())
            ProcessingExcel.Log("cell.CellReference(new):" & cell.CellReference.Value)

            ' currentIndex stays 0 when the cell had no reference, which skips all formula
            ' rewriting.
            If IsNothing(cell.CellFormula) = False And currentIndex > 0 Then
                ProcessingExcel.Log("cell.CellFormula.Text:" & cell.CellFormula.Text)
                ' Without a formula type the range attribute is left alone and only the formula
                ' text is shifted.
                If IsNothing(cell.CellFormula.FormulaType) = False Then
                    ProcessingExcel.Log("cell.CellFormula.FormulaType:" & cell.CellFormula.FormulaType.Value.ToString())

                    ' For a shared formula the Reference attribute holds the range it is shared
                    ' over, e.g. C5:C9 with start 5 and increment 2 becomes C7:C11.
                    If cell.CellFormula.FormulaType.Value = CellFormulaValues.Shared Then
                        ProcessingExcel.Log("*CellFormulaValues.Shared")
                        If IsNothing(cell.CellFormula.Reference) = False Then
                            ProcessingExcel.Log("cell.CellFormula.Reference:" & cell.CellFormula.Reference.Value)
                            ' The shared-formula range uses parStartIndex as its threshold, like
                            ' the formula text below.
                            cell.CellFormula.Reference.Value = MyCell.CellFormulaIncrementRow(cell.CellFormula.Reference.Value, parStartIndex, parIncrementCount)
                            ProcessingExcel.Log("cell.CellFormula.Reference (new):" & cell.CellFormula.Reference.Value)
                        End If

                        ProcessingExcel.Log("cell.CellFormula.Reference:" & cell.CellFormula.SharedIndex.Value.ToString())
                    Else

                        ' An array formula's range holds its own cell, so it moves the same way.
                        If IsNothing(cell.CellFormula.Reference) = False Then
                            cell.CellFormula.Reference.Value = MyCell.CellFormulaIncrementRow(cell.CellFormula.Reference.Value, parStartIndex, parIncrementCount)
                        End If
                    End If
                End If

                ' References match in any case, so the formula keeps its own case and its text
                ' literals.
                cell.CellFormula.Text = MyCell.CellFormulaIncrementRow(cell.CellFormula.Text, parStartIndex, parIncrementCount)
            End If


        Catch ex As Exception
            ' When a later step throws, the cell may already carry its new reference.
            result = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingExcel.Log("method MyCell.IncrementRowIndex exception: " + ex.Message)
        End Try
        Return result
    End Function
    Public Function InsertDate(ByVal parValue As Date) As String
        Dim result As String = ""
        ProcessingExcel.Log("method MyCell.InsertDate: " & parValue.ToString())
        Try
            ' The cell is typed as String, the inline str type, so nothing is added to the shared
            ' string table.
            cell.CellValue = New DocumentFormat.OpenXml.Spreadsheet.CellValue(parValue)
            cell.DataType = New DocumentFormat.OpenXml.EnumValue(Of DocumentFormat.OpenXml.Spreadsheet.CellValues)(DocumentFormat.OpenXml.Spreadsheet.CellValues.String)
            ProcessingExcel.Log("cell value INSERT!")
        Catch ex As Exception
            result = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingExcel.Log("method MyCell.InsertDate exception: " + ex.Message)
        End Try
        Return result
    End Function
    Public Function InsertText(ByVal parValue As String) As String
        Dim result As String = ""
        ProcessingExcel.Log("method MyCell.InsertText: " & parValue.ToString())
        Try
            ' VB Trim removes only spaces, and it runs before the replacements. Tabs and carriage
            ' returns become spaces while line feeds stay: " a<tab>b " becomes "a b", but "a<tab>"
            ' becomes "a " with a trailing space.
            parValue = Replace(Replace(Trim(parValue), vbTab, " "), vbCr, " ")
            ' Text is stored directly in the cell rather than through the shared string table.
            cell.CellValue = New DocumentFormat.OpenXml.Spreadsheet.CellValue(parValue)
            cell.DataType = New DocumentFormat.OpenXml.EnumValue(Of DocumentFormat.OpenXml.Spreadsheet.CellValues)(DocumentFormat.OpenXml.Spreadsheet.CellValues.String)
            ProcessingExcel.Log("cell value INSERT!")
        Catch ex As Exception
            result = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingExcel.Log("method MyCell.InsertText exception: " + ex.Message)
        End Try
        Return result
    End Function
    Public Function InsertFormula(ByVal parValue As String) As String
        Dim result As String = ""
        ProcessingExcel.Log("method MyCell.InsertFormula: " & parValue.ToString())
        Try
            ' Replaces any existing formula with this text; the cached value and data type stay as
            ' they were.
            cell.CellFormula = New DocumentFormat.OpenXml.Spreadsheet.CellFormula(parValue)

            ProcessingExcel.Log("cell value INSERT!")
        Catch ex As Exception
            result = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingExcel.Log("method MyCell.InsertFormula exception: " + ex.Message)
        End Try
        Return result
    End Function
    Public Function InsertInteger(ByVal parValue As Integer) As String
        Dim result As String = ""
        ProcessingExcel.Log("method MyCell.InsertInteger: " & parValue.ToString())
        Try
            ' Integer.ToString adds no grouping or decimal separator, so the text stays a plain
            ' number for the Number type, e.g. 1500 gives "1500".
            cell.CellValue = New DocumentFormat.OpenXml.Spreadsheet.CellValue(parValue.ToString())
            cell.DataType = New DocumentFormat.OpenXml.EnumValue(Of DocumentFormat.OpenXml.Spreadsheet.CellValues)(DocumentFormat.OpenXml.Spreadsheet.CellValues.Number)

            ProcessingExcel.Log("cell value INSERT!")
        Catch ex As Exception
            result = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingExcel.Log("method MyCell.InsertInteger exception: " + ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' parCount, isSeparate and parSymbol only reach the log; the full double is written, and how
    ''' it displays depends on the cell's style.
    ''' </summary>
    Public Function InsertNumber(ByVal parValue As Double, Optional ByVal parCount As Integer = 2, Optional ByVal isSeparate As Boolean = False, Optional ByVal parSymbol As String = "") As String
        Dim result As String = ""
        ProcessingExcel.Log("method MyCell.InsertNumber: " & parValue.ToString() & ", parCount: " & parCount.ToString() & ", isSeparate: " & isSeparate.ToString() & ", parSymbol:" & parSymbol)
        Try
            ' Double.ToString follows the current culture, which may use a comma as decimal
            ' separator, while the XML needs a dot: 1234,5 becomes 1234.5.
            cell.CellValue = New DocumentFormat.OpenXml.Spreadsheet.CellValue(Replace(parValue.ToString(), ",", "."))
            cell.DataType = New DocumentFormat.OpenXml.EnumValue(Of DocumentFormat.OpenXml.Spreadsheet.CellValues)(DocumentFormat.OpenXml.Spreadsheet.CellValues.Number)
            ProcessingExcel.Log("cell value INSERT!")

        Catch ex As Exception
            result = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingExcel.Log("method MyCell.InsertNumber exception: " + ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Writes the visible text as InsertText does, then adds an external relationship for the URI.
    ''' A hyperlink entry then ties this cell's reference to that relationship id.
    ''' </summary>
    Public Function InsertHyperlink(ByVal parText As String, ByVal parURI As String) As String
        'Noting StyleSheet (font color and text-decoration = "underline")
        Dim result As String = ""
        ProcessingExcel.Log("method MyCell.InsertHyperlink, parText:" & parText & ", parURI:" & parURI)
        Try
            'https://www.codeproject.com/Articles/565799/OpenXML-SDK-How-to-work-with-hyperlinks
            parText = Replace(Replace(Trim(parText), vbTab, " "), vbCr, " ")
            cell.CellValue = New DocumentFormat.OpenXml.Spreadsheet.CellValue(parText)
            cell.DataType = New DocumentFormat.OpenXml.EnumValue(Of DocumentFormat.OpenXml.Spreadsheet.CellValues)(DocumentFormat.OpenXml.Spreadsheet.CellValues.String)
            ProcessingExcel.Log("InsertHyperlink, set text: ok")

            ' True marks the relationship external. A string that Uri cannot parse as an absolute
            ' URI throws here, after the text is already written, and the call returns
            ' ERR_000_EXCEPTION.
            Dim hyperlinkRel As HyperlinkRelationship = worksheet.WorksheetPart.AddHyperlinkRelationship(New Uri(parURI), True)
            ProcessingExcel.Log("hyperlinkRel.Id:" & hyperlinkRel.Id)

            ProcessingExcel.Log("workSheet.Descendants(Of Hyperlinks)().Count:" & worksheet.Descendants(Of Hyperlinks)().Count.ToString())
            Dim hyperlinks As Hyperlinks
            Dim iHyperlinkPos As Integer
            ' Reuses the first hyperlinks element found under the worksheet. Each call appends a
            ' new entry and a new relationship, so two calls for one cell leave two entries.
            If worksheet.Descendants(Of Hyperlinks)().Count > 0 Then
                hyperlinks = worksheet.Descendants(Of Hyperlinks)().First
                ProcessingExcel.Log("Hyperlinks:first")
            Else
                hyperlinks = New Hyperlinks()
                ProcessingExcel.Log("Hyperlinks:new")
                ' hyperlinks is at index 18 of the order list, so the search below starts at
                ' dataValidations and walks back toward sheetPr.
                iHyperlinkPos = childElementNames.IndexOf(hyperlinks.LocalName)
                ProcessingExcel.Log("iHyperlinkPos:" & iHyperlinkPos.ToString())

                For i As Integer = (iHyperlinkPos - 1) To 0 Step -1
                    ProcessingExcel.Log("i:" & i.ToString() & ", childElementNames.ElementAt(i):" & childElementNames.ElementAt(i))
                    ' Element names are matched ignoring case.
                    If worksheet.ChildElements.Where(Function(e) e.LocalName.Equals(childElementNames.ElementAt(i), StringComparison.CurrentCultureIgnoreCase)).Count > 0 Then
                        'Last element all equals current element
                        Dim sibling As DocumentFormat.OpenXml.OpenXmlElement = worksheet.ChildElements.Where(Function(e) e.LocalName.Equals(childElementNames.ElementAt(i), StringComparison.CurrentCultureIgnoreCase)).First
                        ProcessingExcel.Log("#insert")
                        worksheet.InsertAfter(Of Hyperlinks)(hyperlinks, sibling)
                        Exit For
                    Else
                        ProcessingExcel.Log("#skip (empty)")
                    End If
                Next

            End If


            Dim tmpHyperlink As New Hyperlink()
            tmpHyperlink.Reference = cell.CellReference
            tmpHyperlink.Id = hyperlinkRel.Id

            hyperlinks.Append(tmpHyperlink)
            ProcessingExcel.Log("Hyperlinks.Append(tmpHyperlink): ok")

            ' Saves so the new hyperlink entry reaches the worksheet part.
            worksheet.Save()

        Catch ex As Exception
            result = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingExcel.Log("method MyCell.InsertHyperlink exception: " + ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Takes everything before the last "!", so quoted names keep their quotes: 'My Sheet'!A1 gives
    ''' 'My Sheet'. No "!", or one only at the start, gives an empty string.
    ''' </summary>
    Public Shared Function GetSheetName(ByVal cellName As String) As String
        'SheetName!B123:C455 -> SheetName
        Dim result As String = ""
        If cellName.LastIndexOf("!") > 0 Then
            result = cellName.Substring(0, cellName.LastIndexOf("!"))
        End If
        Return result
    End Function

    ''' <summary>
    ''' Without "!", or with it only at the start, the input comes back unchanged.
    ''' </summary>
    Public Shared Function GetRangeName(ByVal cellName As String) As String
        'SheetName!B123:C455 -> B123:C455
        'B123 -> B123
        Dim result As String = cellName
        If cellName.LastIndexOf("!") > 0 Then
            result = cellName.Substring(cellName.LastIndexOf("!") + 1, cellName.Length - cellName.LastIndexOf("!") - 1)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Everything before the first colon is returned, so a sheet prefix stays: Sheet1!B1:C2 gives
    ''' Sheet1!B1. Without a colon, IndexOf gives -1 and Substring throws.
    ''' </summary>
    Public Shared Function GetRangeStartCellName(ByVal cellName As String) As String
        'SheetName!B123:C455 -> B123
        'B123:C455 -> B123

        Return cellName.Substring(0, cellName.IndexOf(":"))
    End Function

    ''' <summary>
    ''' Everything after the first colon is returned. Without a colon, IndexOf gives -1 and the
    ''' whole input comes back, so B5 gives B5.
    ''' </summary>
    Public Shared Function GetRangeEndCellName(ByVal cellName As String) As String
        'SheetName!B123:C455 -> C455
        'B123:C455 -> C455

        Return cellName.Substring(cellName.IndexOf(":") + 1, cellName.Length - cellName.IndexOf(":") - 1)
    End Function

    ''' <summary>
    ''' The Boolean comes back as its text, True or False, because of the declared String type; a
    ''' colon at position 0 does not count.
    ''' </summary>
    Public Shared Function IsRange(ByVal cellName As String) As String
        'B123:C455 -> True

        Return (cellName.IndexOf(":") > 0)
    End Function


    ''' <summary>
    ''' First run of letters, so $B$5 gives B, while a prefixed Sheet1!B5 gives Sheet; input without
    ''' letters gives an empty string.
    ''' </summary>
    Public Shared Function GetColumnName(ByVal parCellName As String) As String
        'B123 -> B
        Dim tmpRegex As New Regex("[A-Za-z]+")
        Dim tmpMatch As Match = tmpRegex.Match(parCellName)

        Return tmpMatch.Value
    End Function

    ''' <summary>
    ''' First run of digits, so A$10 gives 10 and Sheet2!B5 gives 2. Input without digits, or a run
    ''' too large for UInteger, makes UInteger.Parse throw.
    ''' </summary>
    Public Shared Function GetRowIndex(ByVal parCellName As String) As UInteger
        'B123 -> 123
        Dim tmpRegex As New Regex("\d+")
        Dim tmpMatch As Match = tmpRegex.Match(parCellName)


        Return UInteger.Parse(tmpMatch.Value)
    End Function

    ''' <summary>
    ''' Replaces every occurrence of the row digits and keeps letters and dollar signs: A$5 with +2
    ''' gives A$7. A negative increment moves up, so B5 with -2 gives B3. On failure the input is
    ''' returned unchanged after logging.
    ''' </summary>
    Public Shared Function CellReferenceIncrementRow(ByVal parCellName As String, ByVal parIncrementCount As Integer) As String
        'B123 -> B125
        Dim result As String = parCellName
        Dim iRowIndex As Integer

        Try
            iRowIndex = GetRowIndex(parCellName)
            result = Replace(result, iRowIndex.ToString(), (iRowIndex + parIncrementCount).ToString())


        Catch ex As Exception
            ProcessingExcel.Log("method MyCell.CellReferenceIncrementRow exception: " + ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' What may follow a cell reference in a formula: no further digit, no "(" or "!", and an even
    ''' number of quotes up to the end.
    ''' </summary>
    Private Const ReferenceEnd As String = "(?![\d(!])(?=(?:[^""]*""[^""]*"")*[^""]*$)"

    ''' <summary>
    ''' Each reference whose row is at or after parStartIndex gets parIncrementCount added; a start
    ''' of 0 moves every reference. On an exception the text built so far is returned.
    ''' </summary>
    Public Shared Function CellFormulaIncrementRow(ByVal parCellFormula As String, ByVal parStartIndex As Integer, ByVal parIncrementCount As Integer) As String
        'B123 -> B125
        Dim result As String = parCellFormula

        Try
            ' C450 -> C460. A reference is letters and digits in any case, not followed by a digit,
            ' "(" or "!" as function and sheet names are, and outside the quotes of a text literal.
            Dim cellNamesArray As String() = (From M As Match In Regex.Matches(parCellFormula, "(?<![A-Z])[A-Z]+[$]*\d+[$]*" & ReferenceEnd, RegexOptions.IgnoreCase) Select M.Groups(0).Value).ToArray()

            'C450 D450

            Dim sortArray As String(,) = New String(UBound(cellNamesArray), 1) {}

            ProcessingExcel.Log("cellNamesArray.Length:" & cellNamesArray.Length.ToString())
            ProcessingExcel.Log("parCellFormula:" & parCellFormula)

            Dim i As Integer
            Dim tmpRowIndex As UInteger
            For i = 0 To cellNamesArray.Length - 1

                tmpRowIndex = GetRowIndex(cellNamesArray(i))
                ProcessingExcel.Log("CellReference:" & cellNamesArray(i) & ", tmpRowIndex:" & tmpRowIndex.ToString())
                ' Rows equal to parStartIndex move too, so inserting at row 5 shifts A5 but not
                ' A4.
                If tmpRowIndex >= parStartIndex Then
                    ProcessingExcel.Log("* increment")
                    sortArray(i, 0) = tmpRowIndex
                    sortArray(i, 1) = cellNamesArray(i)
                Else
                    ProcessingExcel.Log("* skip")
                    ' Zero rows sort to the front, and the replacement loop skips them.
                    sortArray(i, 0) = 0
                End If
            Next

            'Sort():
            ProcessingExcel.Log("sort: begin")
            CoolSort(sortArray)
            ProcessingExcel.Log("sort: ok")


            'For asc, from down to up
            For i = UBound(sortArray) To 0 Step -1
                ProcessingExcel.Log("tmpI:" & i.ToString() & ", sortArray(tmpI, 0):" & sortArray(i, 0))
                ' Replacing from the highest row down keeps a moved reference from moving
                ' again: with A5, A7 and +2, A7→A9 goes first, then A5→A7. The other order
                ' would turn both into A9. Only whole references are replaced, so B5 leaves
                ' B50 and AB5 alone.
                If sortArray(i, 0) > 0 Then
                    ' Duplicates such as A5+A5 give two entries; the first replacement rewrites
                    ' both, and the second finds no A5 left.
                    Dim tmpNewReference As String = MyCell.CellReferenceIncrementRow(sortArray(i, 1), parIncrementCount)
                    ProcessingExcel.Log("replace:" & sortArray(i, 1) & "->" & tmpNewReference)
                    ' The evaluator returns the new reference literally, so a dollar sign in it,
                    ' as in A$7, is not read as a substitution group.
                    result = Regex.Replace(result, "(?<![A-Z])" & Regex.Escape(sortArray(i, 1)) & ReferenceEnd, Function(m) tmpNewReference, RegexOptions.IgnoreCase)
                End If
            Next

            ProcessingExcel.Log("FINAL CellFormula:" & parCellFormula & "->" & result)


        Catch ex As Exception
            ProcessingExcel.Log("method MyCell.CellFormulaIncrementRow exception: " + ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Bubble sort by the first column, compared as numbers, carrying the second along. Passes
    ''' repeat until one makes no swap.
    ''' </summary>
    Private Shared Sub CoolSort(ByRef SourceArr As Object)
        'Sorts a two-dimensional array by its first column

        Try
            ' Holds one row during a swap.
            Dim dummy(1) As Object
            Dim NeedSort As Boolean
            Dim i As Integer
            ' NeedSort starts False, so at least one pass runs; each pass sets it True and any
            ' swap resets it. Rows 7, 0, 5 become 0, 7, 5 and then 0, 5, 7 in the first pass, and
            ' the second pass makes no swap and ends the loop.
            Do Until NeedSort
                NeedSort = True
                ' SourceArr is typed Object, so this indexing is late bound; an empty or one-row
                ' array runs this loop zero times, ending the sort after one pass.
                For i = LBound(SourceArr, 1) To UBound(SourceArr, 1) - 1
                    ProcessingExcel.Log("i:" & SourceArr(i, 0).ToString() & ", i+1:" & SourceArr(i + 1, 0).ToString())
                    ' Values are compared after CInt, so "10" sorts after "9"; equal values are
                    ' not swapped and keep their order.
                    If CInt(SourceArr(i, 0)) > CInt(SourceArr(i + 1, 0)) Then
                        ProcessingExcel.Log("*change ")
                        dummy(0) = SourceArr(i, 0)
                        dummy(1) = SourceArr(i, 1)
                        SourceArr(i, 0) = SourceArr(i + 1, 0)
                        SourceArr(i, 1) = SourceArr(i + 1, 1)
                        SourceArr(i + 1, 0) = dummy(0)
                        SourceArr(i + 1, 1) = dummy(1)
                        NeedSort = False
                    Else
                        ProcessingExcel.Log("*skip ")
                    End If
                Next
            Loop
        Catch ex As Exception
            ProcessingExcel.Log("method MyCell.CoolSort exception: " + ex.Message)
        End Try
    End Sub

End Class
