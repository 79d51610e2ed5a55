' Edits the formatting of one spreadsheet cell through the workbook stylesheet of an Open XML
' document. The constructor stores the document, worksheet and cell and looks up the stylesheet.
' Each public setter first makes sure the cell points at a CellFormat it may change alone, then
' edits that format or the font, fill, border or numbering format it references. SetNumberFormat
' gets its format from CreateNewCellStyle, which clones the cell's format and records this in
' isNewStyleObject; the font, fill, alignment and border setters use CheckCellStyle, which copies
' only what other cells or formats also use. Copies are appended at the end of their lists and
' their index is taken from the list's Count attribute, so Count must match the number of
' children.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

''' <summary>
''' Each instance works on the single cell passed to the constructor, so a new instance is needed
''' for each cell; isNewStyleObject and the cached stylesheet belong to that instance.
''' </summary>
Public Class MyCellStyle

    Private documentExcel As SpreadsheetDocument = Nothing
    ''' <summary>
    ''' Used only to count cells for the log in CheckCellStyle; the sharing test itself walks every
    ''' worksheet part of the workbook.
    ''' </summary>
    Private worksheet As Worksheet = Nothing
    ''' <summary>
    ''' Cached from the workbook's styles part in the constructor; every other method reads and
    ''' changes this element tree directly, so all edits go into the document's in-memory styles
    ''' part.
    ''' </summary>
    Private stylesheet As Stylesheet = Nothing
    ''' <summary>
    ''' The one cell this instance edits; its StyleIndex is changed whenever it is given a new or
    ''' cloned format.
    ''' </summary>
    Private cell As Cell = Nothing
    ''' <summary>
    ''' Set by CreateNewCellStyle once it has cloned the cell's format, so later SetNumberFormat
    ''' calls on this instance edit that clone instead of cloning again. CheckCellStyle neither
    ''' reads nor sets it.
    ''' </summary>
    Private isNewStyleObject As Boolean = False
    Private errorDescription As String = ""

    Public Sub New(ByRef parDocument As SpreadsheetDocument, ByVal parWorkSheet As DocumentFormat.OpenXml.Spreadsheet.Worksheet, ByVal parCell As Cell)
        Log("MyCellStyle.New BEGIN")
        Try
            Me.documentExcel = parDocument
            Me.worksheet = parWorkSheet
            Me.cell = parCell

            ' Throws if the workbook part or its styles part is missing; the catch below only logs
            ' it, so stylesheet stays Nothing and later setters fail on it and return their error
            ' code.
            Me.stylesheet = Me.documentExcel.WorkbookPart.WorkbookStylesPart.Stylesheet

            ' A cell without a style index uses format 0; the methods below handle that case
            ' separately instead of reading an index.
            If Not IsNothing(parCell.StyleIndex) Then
                Log("parCell.StyleIndex:" + parCell.StyleIndex.Value.ToString)
            End If
        Catch ex As Exception
            Log("MyCellStyle.New exception: " + ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' метод проверят ячейку на наличиесоответствующего СтилДескриптора.
    ''' Если не существует конкретно такого стиля - то создается новый.
    ''' </summary>
    Private Sub CheckCellStyle()
        ' Exceptions here are logged and passed on, so the callers report the failure instead of
        ' editing a format other cells may share.
        Try
            ' Leaves the cell on a CellFormat no other cell uses, and with a font, fill and border
            ' no other format uses, so the setters can change them in place. A shared style index
            ' is deep-cloned, a single-use one is kept with its shared parts copied, and a missing
            ' style index gets a brand-new format.
            Log("method MyCellStyle.CheckCellStyle")

            Dim cellStyle As CellFormat

            If Not IsNothing(Me.cell.StyleIndex) Then
                Log("parCell.StyleIndex:" + Me.cell.StyleIndex.Value.ToString)

                ' ElementAt counts the children of CellFormats, which are all CellFormat elements,
                ' so position n is style index n; an index past the end throws and the exception
                ' is passed on.
                cellStyle = Me.stylesheet.CellFormats.ElementAt(Me.cell.StyleIndex.Value)

                Log("get CellFormats: ok")

                Dim sheetData As SheetData = Me.worksheet.GetFirstChild(Of SheetData)()
                ' Logging only: these counts cover just this worksheet, while the decision below
                ' counts cells across the whole workbook.
                Log("sheetData.Descendants(Of Cell).Count:" + sheetData.Descendants(Of Cell)().Count().ToString)
                Log("sheetData.Elements(Of Cell).Where(Function(c) c.StyleIndex.Value = cell.StyleIndex.Value).Count():" + sheetData.Descendants(Of Cell)().Where(Function(c) Not IsNothing(c.StyleIndex) AndAlso c.StyleIndex.Value = Me.cell.StyleIndex.Value).Count().ToString)

                ' A style index used by more than one cell is shared, so it is cloned before
                ' editing. If only this cell uses it, the format is edited in place. The cells of
                ' every worksheet of the workbook are counted.
                If Me.documentExcel.WorkbookPart.WorksheetParts.SelectMany(Function(p) p.Worksheet.Descendants(Of Cell)()).Where(Function(c) Not IsNothing(c.StyleIndex) AndAlso c.StyleIndex.Value = Me.cell.StyleIndex.Value).Count() > 1 Then
                    Log("StyleIndex many")

                    ' The clone will be appended at position Count, so the index is set first:
                    ' with Count 5 and style index 2 used by three cells, this cell moves to index
                    ' 5 and Count becomes 6.
                    Me.cell.StyleIndex.Value = Me.stylesheet.CellFormats.Count.Value

                    Log("set StyleIndex:" + Me.cell.StyleIndex.ToString)

                    ' CloneNode(True) also copies children such as Alignment, so the clone starts
                    ' out identical to the shared format.
                    Me.stylesheet.CellFormats.Append(cellStyle.CloneNode(True))
                    Me.stylesheet.CellFormats.Count.Value += CUInt(1)

                    Log("append CellFormats clone: ok")

                    ' Read again by index so the edits that follow go to the clone, while the
                    ' shared original keeps its ids.
                    cellStyle = Me.stylesheet.CellFormats.ElementAt(Me.cell.StyleIndex.Value)

                    If Not IsNothing(cellStyle.NumberFormatId) Then
                        ' Ids 0 to 163 are built-in number formats with no NumberingFormat
                        ' element, so only custom ids from 164 up are looked up and copied. First
                        ' throws if no entry has that id, and the exception is passed on.
                        If cellStyle.NumberFormatId.Value > 163 Then
                            ' CreateNewNumberFormat returns an Integer that is stored in the
                            ' UInt32Value attribute; if it caught an exception it returns 0, the
                            ' built-in General format.
                            cellStyle.NumberFormatId = Me.CreateNewNumberFormat(Me.stylesheet.NumberingFormats.Elements(Of NumberingFormat)().First(Function(nf) nf.NumberFormatId.Value = cellStyle.NumberFormatId.Value))
                        End If
                    End If

                    If Not IsNothing(cellStyle.FontId) Then
                        ' The referenced font is copied to the end of Fonts and the clone points
                        ' at the copy: FontId 1 with a Fonts Count of 3 becomes 3, and Count
                        ' becomes 4.
                        cellStyle.FontId.Value = Me.CreateNewFont(Me.stylesheet.Fonts.ElementAt(cellStyle.FontId.Value))
                    Else
                        ' A format without a font id gets 0, the first entry of the list, so the
                        ' setters below find an id to read.
                        cellStyle.FontId = 0 '***set default 0 font Id*** 
                    End If

                    If Not IsNothing(cellStyle.FillId) Then
                        cellStyle.FillId.Value = Me.CreateNewFill(Me.stylesheet.Fills.ElementAt(cellStyle.FillId.Value))
                    Else
                        cellStyle.FillId = 0 '***set default 0 fill id*** 
                    End If

                    If Not IsNothing(cellStyle.BorderId) Then
                        cellStyle.BorderId.Value = Me.CreateNewBorder(Me.stylesheet.Borders.ElementAt(cellStyle.BorderId.Value))
                    Else
                        cellStyle.BorderId = 0 '***set default 0 BorderId***
                    End If

                    Log("deep clone CellFormat: ok")
                Else
                    Log("StyleIndex single")
                    ' Font, fill and border that another format also uses are copied, as above,
                    ' so the edits below reach only this cell.
                    Dim otherFormats = Me.stylesheet.Descendants(Of CellFormat)().Where(Function(cf) cf IsNot cellStyle)
                    ' Descendants(Of CellFormat) also reaches the entries under CellStyleFormats,
                    ' which use the same element type, so a font used only by a cell style record
                    ' counts as shared. IsNot compares references and leaves out only this cell's
                    ' own format.
                    If Not IsNothing(cellStyle.FontId) AndAlso otherFormats.Any(Function(cf) Not IsNothing(cf.FontId) AndAlso cf.FontId.Value = cellStyle.FontId.Value) Then
                        cellStyle.FontId.Value = Me.CreateNewFont(Me.stylesheet.Fonts.ElementAt(cellStyle.FontId.Value))
                    End If
                    ' Fill and border ids are tested the same way. A format with no id here is
                    ' left without one, and each setter creates the missing entry itself.
                    If Not IsNothing(cellStyle.FillId) AndAlso otherFormats.Any(Function(cf) Not IsNothing(cf.FillId) AndAlso cf.FillId.Value = cellStyle.FillId.Value) Then
                        cellStyle.FillId.Value = Me.CreateNewFill(Me.stylesheet.Fills.ElementAt(cellStyle.FillId.Value))
                    End If
                    If Not IsNothing(cellStyle.BorderId) AndAlso otherFormats.Any(Function(cf) Not IsNothing(cf.BorderId) AndAlso cf.BorderId.Value = cellStyle.BorderId.Value) Then
                        cellStyle.BorderId.Value = Me.CreateNewBorder(Me.stylesheet.Borders.ElementAt(cellStyle.BorderId.Value))
                    End If
                End If
            Else
                ' The new format takes copies of the first fill, font and border, which the cells
                ' without a style use, so changing them leaves those cells as they are.
                ' NumberFormatId 0 is the built-in General format, and FormatId 0 is the first
                ' cell style record.
                cellStyle = New CellFormat()
                cellStyle.NumberFormatId = 0
                ' ElementAt(0) runs before CreateNewFill is called, so a missing or empty Fills
                ' list throws outside that method's own handler and the exception is passed on.
                cellStyle.FillId = CUInt(Me.CreateNewFill(Me.stylesheet.Fills.ElementAt(0)))
                cellStyle.FontId = CUInt(Me.CreateNewFont(Me.stylesheet.Fonts.ElementAt(0)))
                cellStyle.FormatId = 0
                cellStyle.BorderId = CUInt(Me.CreateNewBorder(Me.stylesheet.Borders.ElementAt(0)))

                Log("create new CellFormat: ok")
                ' If stylesheet.CellFormats is empty, create cellformats node and append 0-element
                If IsNothing(Me.stylesheet.CellFormats) Then
                    Log("stylesheet.CellFormats is empty")

                    ' An empty list starts with Count 0 so the index arithmetic below begins at 0.
                    Me.stylesheet.CellFormats = New CellFormats()
                    Me.stylesheet.CellFormats.Count = 0

                    Log("stylesheet.CellFormats create new")
                End If

                'append new cell format
                Me.stylesheet.CellFormats.Append(cellStyle)

                ' Count is read after the append but before the increment, so it names the
                ' appended format: with 4 formats the cell gets index 4 and Count becomes 5.
                Me.cell.StyleIndex = Me.stylesheet.CellFormats.Count.Value

                Log("set cell.StyleIndex: ok")

                Me.stylesheet.CellFormats.Count.Value += CUInt(1)

                Log("Append(curCellFormat): ok")
            End If
        Catch ex As Exception
            Log("MyCellStyle.CreateNewCellStyle exception: " + ex.Message)
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' функция создает новый стиль ячейки и присвоивает его параметру Ячейки StyleIndex
    ''' </summary>
    Private Sub CreateNewCellStyle()
        ' Used by SetNumberFormat. Unlike CheckCellStyle, it clones a styled cell's format without
        ' checking whether other cells share it, and it also copies the custom number format,
        ' font, fill and border of that format.
        Try
            Log("method CreateNewCellStyle")

            Dim curCellFormat As CellFormat
            Dim newCellStyle As CellFormat

            If Not IsNothing(Me.cell.StyleIndex) Then
                Log("parCell.StyleIndex:" + Me.cell.StyleIndex.Value.ToString)

                curCellFormat = Me.stylesheet.CellFormats.ElementAt(Me.cell.StyleIndex.Value)

                Log("cellStyle:" + (Not IsNothing(curCellFormat)).ToString)

                ' The clone will sit at position Count, so the cell takes that index before the
                ' append, as in CheckCellStyle.
                Me.cell.StyleIndex = Me.stylesheet.CellFormats.Count.Value

                Log("")

                Me.stylesheet.CellFormats.Append(curCellFormat.CloneNode(True))
                Me.stylesheet.CellFormats.Count.Value += CUInt(1)
                ' The copies below go to the clone, so the original keeps its entries.
                curCellFormat = Me.stylesheet.CellFormats.ElementAt(Me.cell.StyleIndex.Value)

                If Not IsNothing(curCellFormat.NumberFormatId) Then
                    If curCellFormat.NumberFormatId.Value > 163 Then

                        curCellFormat.NumberFormatId = Me.CreateNewNumberFormat(Me.stylesheet.NumberingFormats.Elements(Of NumberingFormat)().First(Function(nf) nf.NumberFormatId.Value = curCellFormat.NumberFormatId.Value))
                    End If
                End If

                If Not IsNothing(curCellFormat.FontId) Then
                    curCellFormat.FontId = Me.CreateNewFont(Me.stylesheet.Fonts.ElementAt(curCellFormat.FontId.Value))
                Else
                    curCellFormat.FontId = 0 '***set default 0 font Id*** 
                End If

                If Not IsNothing(curCellFormat.FillId) Then
                    curCellFormat.FillId = Me.CreateNewFill(Me.stylesheet.Fills.ElementAt(curCellFormat.FillId.Value))
                Else
                    curCellFormat.FillId = 0 '***set default 0 fill id*** 
                End If

                If Not IsNothing(curCellFormat.BorderId) Then
                    curCellFormat.BorderId = Me.CreateNewBorder(Me.stylesheet.Borders.ElementAt(curCellFormat.BorderId.Value))
                Else
                    curCellFormat.BorderId = 0 '***set default 0 BorderId*** 
                End If

                ' Only this branch sets the flag. A cell that had no style gets a fresh format in
                ' the other branch; on the next SetNumberFormat call that format is cloned once
                ' more and the flag is set then.
                Me.isNewStyleObject = True
            Else
                ' Every id is 0 here and nothing is copied. SetNumberFormat changes only
                ' NumberFormatId and ApplyNumberFormat on the CellFormat itself, so this format
                ' can share font, fill and border 0 with unstyled cells.
                newCellStyle = New CellFormat()
                newCellStyle.NumberFormatId = 0
                newCellStyle.FillId = 0
                newCellStyle.FontId = 0
                newCellStyle.FormatId = 0
                newCellStyle.BorderId = 0

                Log("newCellStyle: ok")
                ' если stylesheet.CellFormats пусты, создать пустотный элемент cellformats стилей,
                ' иначе ошибка при добавлении нового cellformat в последствии
                If IsNothing(Me.stylesheet.CellFormats) Then
                    Log("stylesheet.CellFormats is empty")

                    Me.stylesheet.CellFormats = New CellFormats()
                    Me.stylesheet.CellFormats.Count = 0

                    Log("stylesheet.CellFormats create new")


                End If

                Me.stylesheet.CellFormats.Append(newCellStyle)

                Me.cell.StyleIndex = Me.stylesheet.CellFormats.Count.Value

                Me.stylesheet.CellFormats.Count.Value += CUInt(1)

                Log("Append(newCellStyle): ok")
                Log("set cell.StyleIndex: ok")
            End If
        Catch ex As Exception
            Log("MyCellStyle.CreateNewCellStyle exception: " + ex.Message)
            ' SetNumberFormat then reports the failure instead of editing a shared format.
            Throw
        End Try
    End Sub


    ''' <param name="parCurrentNumberFormat">Числовой формат, в случае присутствия такового - функция его клонирует?</param>
    ''' <returns>функция возвращает идентификатор нового числового формата</returns>
    Public Function CreateNewNumberFormat(ByRef parCurrentNumberFormat As NumberingFormat) As Integer
        ' Returns the id of the appended copy, the next free one, and raises Count by one.
        ' Returns 0 if an exception was caught.
        Dim newNumberFormatIndex As Integer = 0
        Try
            Log("create new number format")
            ' newNumberFormatIndex is an Integer set to 0 just above, so IsNothing is False and
            ' the clone branch runs. parCurrentNumberFormat must therefore not be Nothing, or the
            ' exception is logged and 0 is returned.
            If IsNothing(newNumberFormatIndex) Then
                Log("new")
                Me.stylesheet.NumberingFormats.Append(New NumberingFormat())
            Else
                Log("clone")
                Me.stylesheet.NumberingFormats.Append(parCurrentNumberFormat.CloneNode(True))
            End If
            ' The clone still carries the original's id, so the maximum is taken over all entries
            ' including it: with ids 164 and 165 the new id is 166, which is then written onto the
            ' clone as the last child.
            newNumberFormatIndex = Me.stylesheet.NumberingFormats.Elements(Of NumberingFormat)().Max(Function(nf) nf.NumberFormatId.Value) + 1
            Me.stylesheet.NumberingFormats.Elements(Of NumberingFormat)().Last().NumberFormatId = CUInt(newNumberFormatIndex)
            ' Raising Count keeps it equal to the number of NumberingFormat entries.
            Me.stylesheet.NumberingFormats.Count.Value += CUInt(1)

            Log("CreateNewNumberFormat:" + newNumberFormatIndex.ToString)
        Catch ex As Exception
            Log("MyCellStyle.CreateNewNumberFormat exception: " + ex.Message)
        End Try

        Return newNumberFormatIndex
    End Function


    ''' <summary>
    ''' Appends a deep copy of parCurrentFont, or an empty Font when it is Nothing, and returns its
    ''' index. The index is the Fonts Count before the increment, for example 3 for a list of three
    ''' fonts. If Fonts is missing, the exception is logged and 0 is returned, which points the
    ''' caller at the first font.
    ''' </summary>
    Private Function CreateNewFont(ByRef parCurrentFont As Font) As Integer
        Dim newFontIndex As Integer = 0
        Try
            Log("method MyCellStyle.CreateNewFont")

            If IsNothing(parCurrentFont) Then
                Log("create new font")

                Me.stylesheet.Fonts.Append(New Font())
            Else
                Log("clone current font")

                Me.stylesheet.Fonts.Append(parCurrentFont.CloneNode(True))
            End If

            newFontIndex = Me.stylesheet.Fonts.Count.Value
            Me.stylesheet.Fonts.Count.Value += CUInt(1)

            Log("CreateNewFont:" + newFontIndex.ToString)
        Catch ex As Exception
            Log("MyCellStyle.CreateNewFont exception: " + ex.Message)
        End Try

        Return newFontIndex
    End Function


    ''' <summary>
    ''' Works like CreateNewFont on the Fills list: appends a copy or an empty Fill, returns the old
    ''' Count as its index and raises Count, or returns 0 if an exception was caught.
    ''' </summary>
    Private Function CreateNewFill(ByRef parCurrentFill As Fill) As Integer
        Dim newFillIndex As Integer = 0
        Try
            Log("create new Fill")
            If IsNothing(parCurrentFill) Then
                Log("new")

                Me.stylesheet.Fills.Append(New Fill())
            Else
                Log("clone")

                Me.stylesheet.Fills.Append(parCurrentFill.CloneNode(True))
            End If

            newFillIndex = Me.stylesheet.Fills.Count.Value
            Me.stylesheet.Fills.Count.Value += CUInt(1)

            Log("CreateNewFill:" + newFillIndex.ToString)
        Catch ex As Exception
            Log("MyCellStyle.CreateNewFill exception: " + ex.Message)
        End Try

        Return newFillIndex
    End Function


    ''' <summary>
    ''' Works like CreateNewFont on the Borders list: appends a copy or an empty Border, returns the
    ''' old Count as its index and raises Count, or returns 0 if an exception was caught.
    ''' </summary>
    Private Function CreateNewBorder(ByRef parCurrentBorder As Border) As Integer
        Dim newBorderIndex As Integer = 0
        Try
            Log("create new CreateNewBorder")
            If IsNothing(parCurrentBorder) Then
                Log("new")

                Me.stylesheet.Borders.Append(New Border())
            Else
                Log("clone")

                Me.stylesheet.Borders.Append(parCurrentBorder.CloneNode(True))
            End If

            newBorderIndex = Me.stylesheet.Borders.Count.Value
            Me.stylesheet.Borders.Count.Value += CUInt(1)

            Log("CreateNewBorder:" + newBorderIndex.ToString)
        Catch ex As Exception
            Log("MyCellStyle.CreateNewBorder exception: " + ex.Message)
        End Try

        Return newBorderIndex
    End Function


    ''' <summary>
    ''' Points the cell's format at a numbering format with the given format code, either reusing an
    ''' entry with the same code or adding one. Once isNewStyleObject is set, later calls on this
    ''' instance skip cloning and edit the same format. Returns an empty string, or the error code
    ''' if an exception was caught.
    ''' </summary>
    Public Function SetNumberFormat(parFormatCode As String) As String
        Dim errDescr As String = ""
        Try
            Log("method MyCellStyle.SetNumberFormat, parFormatCode:" + parFormatCode)
            If Me.isNewStyleObject = False Then
                Me.CreateNewCellStyle()

                Log("CreateNewCellStyle: ok")
            End If

            Log("cell.StyleIndex:" + Me.cell.StyleIndex.ToString)

            Dim cellStyle As CellFormat = Me.stylesheet.CellFormats.ElementAt(Me.cell.StyleIndex.Value)

            Log("cellStyle:ok")

            ' A stylesheet without numFmts gets an empty list with Count 0, so the Count test
            ' below takes the branch that adds the first entry.
            If IsNothing(Me.stylesheet.NumberingFormats) Then
                Log("IsNothing(stylesheet.NumberingFormats)")

                Me.stylesheet.NumberingFormats = New NumberingFormats()
                Me.stylesheet.NumberingFormats.Count = 0

                Log("ok-4")
            End If

            Dim currentNumberFormat As NumberingFormat

            ' This tests the Count attribute rather than counting the child elements.
            If Me.stylesheet.NumberingFormats.Count.Value > 0 Then
                Log("stylesheet.NumberingFormats.Count.Value > 0")

                ' An entry whose FormatCode equals parFormatCode is reused, so repeated calls with
                ' the same code do not add duplicates.
                If Me.stylesheet.NumberingFormats.Elements(Of NumberingFormat)().Where(Function(nf) nf.FormatCode = parFormatCode).Count() > 0 Then
                    Log("finded")
                    currentNumberFormat = Me.stylesheet.NumberingFormats.Elements(Of NumberingFormat)().Where(Function(nf) nf.FormatCode = parFormatCode).First()

                    Log("ok-3")
                Else
                    Log("new")
                    currentNumberFormat = New NumberingFormat()

                    ' The id is one more than the id of the last entry in the list, for example
                    ' 171 after 170.
                    currentNumberFormat.NumberFormatId = Me.stylesheet.NumberingFormats.Elements(Of NumberingFormat)().Last().NumberFormatId.Value + 1 '***set new num Format Id***

                    currentNumberFormat.FormatCode = parFormatCode

                    Me.stylesheet.NumberingFormats.AppendChild(currentNumberFormat)
                    Me.stylesheet.NumberingFormats.Count.Value += CUInt(1)

                    Log("ok-2")
                End If
            Else
                Log("stylesheet.NumberingFormats.Count.Value = 0")
                currentNumberFormat = New NumberingFormat()
                ' 164 is the first id available to custom formats, because 0 to 163 are reserved
                ' for built-in ones.
                currentNumberFormat.NumberFormatId = CUInt(164)  ' ***set new num Format Id***

                currentNumberFormat.FormatCode = parFormatCode

                Me.stylesheet.NumberingFormats.AppendChild(currentNumberFormat)
                Me.stylesheet.NumberingFormats.Count.Value += CUInt(1)

                Log("ok-1")
            End If

            ' The cell's format gets the id of the found or new entry, and ApplyNumberFormat marks
            ' that number format as applied for this CellFormat.
            cellStyle.NumberFormatId = currentNumberFormat.NumberFormatId
            cellStyle.ApplyNumberFormat = True
        Catch ex As Exception
            ' Every failure ends here, including one passed on from CreateNewCellStyle, so callers
            ' get the error code instead of an exception.
            errDescr = Errors.FunctionErrors.ERR_000_EXCEPTION
            Log("method MyCellStyle.SetNumberFormat exception: " + ex.Message)
        End Try

        Return errDescr
    End Function


    ''' <summary>
    ''' Makes the cell's font bold after CheckCellStyle has given the cell a format and font it may
    ''' change alone. The font, fill, alignment and border setters all follow these steps: isolate
    ''' the format, read it by style index, create a missing part, then edit it in place.
    ''' </summary>
    Public Function SetFontBold() As String
        Dim errDescr As String = ""
        Try
            Log("method MyCellStyle.SetFontBold")

            Me.CheckCellStyle()

            Log("cell.StyleIndex:" + Me.cell.StyleIndex.ToString)

            Dim cellStyle As CellFormat = Me.stylesheet.CellFormats.ElementAt(Me.cell.StyleIndex.Value)

            Log("cellStyle:ok")

            If IsNothing(cellStyle.FontId) Then ' если коллекция тегов Fonts пуста, то при вызовах метода CreateNewFont не будет происходить добавления нового тега + вызываться исключение
                Log("cellStyle.FontId is nothing")

                ' CreateNewFont(Nothing) appends an empty Font and returns its index, so the
                ' lookup below finds it.
                cellStyle.FontId = Me.CreateNewFont(Nothing)
            End If

            ' FontId is a position in the Fonts list; an id past its end makes ElementAt throw,
            ' and the method returns the error code.
            Dim font As Font = Me.stylesheet.Fonts.ElementAt(cellStyle.FontId.Value)

            Log("font:" + (Not System.Object.ReferenceEquals(font, Nothing)).ToString)

            ' Bold is added only when missing, so repeated calls leave a single element. The
            ' font's property setters put each element where the schema orders it.
            If font.Descendants(Of Bold).Count = 0 Then ' element append
                Log("bold add: ok")
                font.Bold = New Bold()
            Else
                Log("bold already")
            End If
        Catch ex As Exception
            errDescr = Errors.FunctionErrors.ERR_000_EXCEPTION
            Log("method MyCellStyle.SetFontBold exception: " + ex.Message)
        End Try

        Return errDescr
    End Function


    ''' <summary>
    ''' Same steps as SetFontBold, adding an Italic element when the font has none, so repeated
    ''' calls leave one element.
    ''' </summary>
    Public Function SetFontItalic() As String
        Dim errDescr As String = ""
        Try
            Log("method MyCellStyle.Italic")

            Me.CheckCellStyle()

            Log("cell.StyleIndex:" + Me.cell.StyleIndex.ToString)

            Dim cellStyle As CellFormat = Me.stylesheet.CellFormats.ElementAt(Me.cell.StyleIndex.Value)

            Log("cellStyle:ok")

            If IsNothing(cellStyle.FontId) Then ' если коллекция тегов Fonts пуста, то при вызовах метода CreateNewFont не будет происходить добавления нового тега + вызываться исключение
                Log("cellStyle.FontId is nothing")

                cellStyle.FontId = Me.CreateNewFont(Nothing)
            End If

            Dim font As Font = Me.stylesheet.Fonts.ElementAt(cellStyle.FontId.Value)

            Log("font:" + (Not System.Object.ReferenceEquals(font, Nothing)).ToString)

            If font.Descendants(Of Italic).Count = 0 Then
                Log("Italic add: ok")
                font.Italic = New Italic()
            Else
                Log("Italic already")
            End If
        Catch ex As Exception
            errDescr = Errors.FunctionErrors.ERR_000_EXCEPTION
            Log("method MyCellStyle.SetFontItalic exception: " + ex.Message)
        End Try

        Return errDescr
    End Function


    ''' <summary>
    ''' Same steps as SetFontBold. The Underline added has no Val attribute, which spreadsheet
    ''' readers take as a single underline.
    ''' </summary>
    Public Function SetFontUnderlined() As String
        Dim errDescr As String = ""
        Try
            Log("method MyCellStyle.SetFontUnderlined")

            Me.CheckCellStyle()

            Log("cell.StyleIndex:" + Me.cell.StyleIndex.ToString)

            Dim cellStyle As CellFormat = Me.stylesheet.CellFormats.ElementAt(Me.cell.StyleIndex.Value)

            Log("cellStyle:ok")

            If IsNothing(cellStyle.FontId) Then
                Log("cellStyle.FontId is nothing")

                cellStyle.FontId = Me.CreateNewFont(Nothing)
            Else
                Log("cellStyle.FontId:" + cellStyle.FontId.Value.ToString)
            End If

            Dim font As Font = Me.stylesheet.Fonts.ElementAt(cellStyle.FontId.Value)

            Log("font:" + (Not IsNothing(font)).ToString)

            If font.Descendants(Of Underline).Count = 0 Then
                Log("Underline add: ok")
                font.Underline = New Underline()
            Else
                Log("Underline already")
            End If
        Catch ex As Exception
            errDescr = Errors.FunctionErrors.ERR_000_EXCEPTION
            Log("method MyCellStyle.SetFontUnderlined exception: " + ex.Message)
        End Try

        Return errDescr
    End Function


    ''' <summary>
    ''' Точный код цвета в формате RGB состоит из двухбуквенного модификатора 
    ''' (определяющего прозрачность) и шестибуквенного цвета. (Итого – 8 символов.)
    '''   0-я и 1-я буквы Модификатор прозрачности
    '''           «00» – 100% прозрачность (невидимый цвет)
    '''           «FF» – 0% прозрачность (т. е. абсолютно непрозрачный цвет)
    ''' 
    '''   2-я и 3-я буквы Красный
    '''           может принимать значения «00»-«FF»
    ''' 
    '''   4-я и 5-я буквы Зеленый
    '''           может принимать значения «00»-«FF»
    ''' 
    '''   6-я и 7-я буквы Синий
    '''           может принимать значения «00»-«FF»
    ''' </summary>
    ''' <param name="parColor"></param>
    Public Function SetFontColor(parColor As String) As String
        ' Sets the font color from six hex digits RRGGBB. The FF alpha is prefixed here, so
        ' "FF0000" is written as "FFFF0000", opaque red.
        Dim errDescr As String = ""
        Try
            Log("method MyCellStyle.SetFontColor")
            Me.CheckCellStyle()

            Log("cell.StyleIndex:" + Me.cell.StyleIndex.ToString)
            Dim cellStyle As CellFormat = Me.stylesheet.CellFormats.ElementAt(Me.cell.StyleIndex.Value)

            Log("cellStyle:ok")
            If IsNothing(cellStyle.FontId) Then ' если коллекция тегов Fonts пуста, то при вызовах метода CreateNewFont не будет происходить создания нового тега + вызываться исключение
                Log("cellStyle.FontId is nothing")
                cellStyle.FontId = Me.CreateNewFont(Nothing)
            End If

            Dim font As Font = Me.stylesheet.Fonts.ElementAt(cellStyle.FontId.Value)

            Log("font:" + (Not System.Object.ReferenceEquals(font, Nothing)).ToString)

            ' A Color is created only when the font has none. An existing one is reused and only
            ' its Rgb attribute changes; any other attributes it has stay as they are.
            If font.Descendants(Of Color).Count = 0 Then ' element append - color
                Log("add color: ok")
                font.Color = New Color()
            End If

            font.Descendants(Of Color)().First.Rgb = "FF" + parColor
            Log("set color: ok")
        Catch ex As Exception
            errDescr = Errors.FunctionErrors.ERR_000_EXCEPTION
            Log("method MyCellStyle.SetFontColor exception: " + ex.Message)
        End Try

        Return errDescr
    End Function


    ''' <summary>
    ''' Same steps as SetFontBold, writing parSize into the font's FontSize element. The Integer is
    ''' converted to the Double that FontSize.Val holds, so 12 becomes a 12 point size.
    ''' </summary>
    Public Function SetFontSize(parSize As Integer) As String
        Dim errDescr As String = ""
        Try
            Log("method MyCellStyle.SetFontSize")
            Me.CheckCellStyle()

            Log("cell.StyleIndex:" + Me.cell.StyleIndex.ToString)

            Dim cellStyle As CellFormat = Me.stylesheet.CellFormats.ElementAt(Me.cell.StyleIndex.Value)

            Log("cellStyle:ok")

            If IsNothing(cellStyle.FontId) Then ' если коллекция тегов Fonts пуста, то при вызовах метода CreateNewFont не будет происходить создания нового тега + вызываться исключение
                Log("cellStyle.FontId is nothing")

                cellStyle.FontId = Me.CreateNewFont(Nothing)
            End If

            Dim font As Font = Me.stylesheet.Fonts.ElementAt(cellStyle.FontId.Value)

            Log("font:" + (Not System.Object.ReferenceEquals(font, Nothing)).ToString)

            If font.Descendants(Of FontSize).Count = 0 Then ' element append - FontSize
                Log("add FontSize: ok")
                font.FontSize = New FontSize()
            End If

            font.Descendants(Of FontSize)().First.Val = parSize
            Log("set FontSize: ok")
        Catch ex As Exception
            errDescr = Errors.FunctionErrors.ERR_000_EXCEPTION
            Log("method MyCellStyle.SetFontSize exception: " + ex.Message)
        End Try

        Return errDescr
    End Function


    ''' <summary>
    ''' Same steps as SetFontBold, writing parName into the FontName element of the cell's font and
    ''' creating that element when missing.
    ''' </summary>
    Public Function SetFontName(parName As String) As String
        Dim errDescr As String = ""
        Try
            Log("method MyCellStyle.SetFontName")

            Me.CheckCellStyle()

            Log("cell.StyleIndex:" + Me.cell.StyleIndex.ToString)

            Dim cellStyle As CellFormat = Me.stylesheet.CellFormats.ElementAt(Me.cell.StyleIndex.Value)

            Log("cellStyle:ok")

            '***если коллекция тегов Fonts пуста, то при вызовах метода CreateNewFont не будет происходить добавления нового тега + вызываться исключение***
            If IsNothing(cellStyle.FontId) Then
                Log("cellStyle.FontId is nothing")

                cellStyle.FontId = Me.CreateNewFont(Nothing)
            End If

            Dim font As Font = Me.stylesheet.Fonts.ElementAt(cellStyle.FontId.Value)

            Log("font:" + (Not IsNothing(font)).ToString)

            If font.Descendants(Of FontName).Count = 0 Then ' element append - Font Name
                Log("add FontSize: ok")
                font.FontName = New FontName()
            End If

            font.Descendants(Of FontName)().First.Val = parName
            Log("set FontName: ok")
        Catch ex As Exception
            errDescr = Errors.FunctionErrors.ERR_000_EXCEPTION
            Log("method MyCellStyle.SetFontName exception: " + ex.Message)
        End Try

        Return errDescr
    End Function


    ''' <param name="parColor"></param>
    Public Function SetFill(parColor As String) As String
        ' Gives the cell a solid fill in color parColor, six hex digits with the FF alpha prefixed
        ' as in SetFontColor. A solid pattern shows its ForegroundColor, so that is the color set,
        ' and any BackgroundColor is left alone.
        Dim errDescr As String = ""
        Try
            Log("method MyCellStyle.SetFill")
            Me.CheckCellStyle()

            Log("cell.StyleIndex:" + Me.cell.StyleIndex.ToString)

            Dim cellStyle As CellFormat = Me.stylesheet.CellFormats.ElementAt(Me.cell.StyleIndex.Value)

            Log("cellStyle:ok")

            If IsNothing(cellStyle.FillId) Then ' если коллекция тегов Fonts пуста, то при вызовах метода CreateNewFont не будет происходить создания нового тега + вызываться исключение
                Log("cellStyle.FillId is nothing")

                ' CreateNewFill(Nothing) appends an empty Fill, which gets its PatternFill in the
                ' steps below.
                cellStyle.FillId = Me.CreateNewFill(Nothing)
            End If

            Dim fill As Fill = Me.stylesheet.Fills.ElementAt(cellStyle.FillId.Value)

            Log("fill: ok")

            ' A PatternFill is appended only when the fill has none; otherwise the first one found
            ' is reused.
            If fill.Descendants(Of PatternFill).Count = 0 Then ' element append - PatternFill
                Log("add PatternFill: ok")
                fill.Append(New PatternFill())
            End If

            Dim tmpPattern As PatternFill = fill.Descendants(Of PatternFill)().First

            Log("tmpPattern: ok")

            ' The pattern type is set even on a reused PatternFill, so a fill that had another
            ' pattern becomes solid.
            tmpPattern.PatternType = PatternValues.Solid

            If tmpPattern.Descendants(Of ForegroundColor).Count = 0 Then ' element append - ForegroundColor
                Log("add ForegroundColor: ok")
                tmpPattern.Append(New ForegroundColor())
            End If

            tmpPattern.Descendants(Of ForegroundColor)().First.Rgb = "FF" + parColor
        Catch ex As Exception
            errDescr = Errors.FunctionErrors.ERR_000_EXCEPTION
            Log("method MyCellStyle.SetFill exception: " + ex.Message)
        End Try

        Return errDescr
    End Function


    ''' <summary>
    ''' Sets horizontal alignment from a name matched in any case, since UCase turns "center" into
    ''' "CENTER". Any other value only adds an empty Alignment when missing and still returns an
    ''' empty string.
    ''' </summary>
    Public Function SetHorizontalAlignment(parValue As String) As String
        Dim errDescr As String = ""
        Try
            Log("method MyCellStyle.SetHorizontalAlignment")

            Me.CheckCellStyle()

            Log("cell.StyleIndex:" + Me.cell.StyleIndex.ToString)

            Dim cellStyle As CellFormat = Me.stylesheet.CellFormats.ElementAt(Me.cell.StyleIndex.Value)

            Log("cellStyle:ok")

            ' The Alignment is appended only when missing, so repeated calls and the vertical
            ' setter all edit the same element.
            If cellStyle.Descendants(Of Alignment).Count = 0 Then ' element append - Alignment
                Log("add Alignment: ok")
                cellStyle.Append(New Alignment())
            End If

            Select Case UCase(parValue)
                Case "CENTER"
                    cellStyle.Descendants(Of Alignment).First.Horizontal = HorizontalAlignmentValues.Center
                Case "LEFT"
                    cellStyle.Descendants(Of Alignment).First.Horizontal = HorizontalAlignmentValues.Left
                Case "RIGHT"
                    cellStyle.Descendants(Of Alignment).First.Horizontal = HorizontalAlignmentValues.Right
                Case "JUSTIFY" '***выравнивание по ширине всей ячейки*** 
                    cellStyle.Descendants(Of Alignment).First.Horizontal = HorizontalAlignmentValues.Justify
            End Select

            Log("set HorizontalAlignmentValues: ok")
        Catch ex As Exception
            errDescr = Errors.FunctionErrors.ERR_000_EXCEPTION
            Log("method MyCellStyle.SetHorizontalAlignment exception: " + ex.Message)
        End Try

        Return errDescr
    End Function


    ''' <summary>
    ''' Same as SetHorizontalAlignment for the vertical axis, accepting CENTER, BOTTOM, TOP and
    ''' JUSTIFY in any case. It edits the same Alignment element, so horizontal and vertical
    ''' settings add up.
    ''' </summary>
    Public Function SetVerticalAlignment(parValue As String) As String
        Dim errDescr As String = ""
        Try
            Log("method MyCellStyle.SetHorizontalAlignment")

            Me.CheckCellStyle()

            Log("cell.StyleIndex:" + Me.cell.StyleIndex.ToString)

            Dim cellStyle As CellFormat = Me.stylesheet.CellFormats.ElementAt(Me.cell.StyleIndex.Value)

            Log("cellStyle:ok")

            If cellStyle.Descendants(Of Alignment).Count = 0 Then ' element append - Alignment
                Log("add Alignment: ok")
                cellStyle.Append(New Alignment())
            End If

            Select Case UCase(parValue)
                Case "CENTER"
                    cellStyle.Descendants(Of Alignment).First.Vertical = VerticalAlignmentValues.Center
                Case "BOTTOM"
                    cellStyle.Descendants(Of Alignment).First.Vertical = VerticalAlignmentValues.Bottom
                Case "TOP"
                    cellStyle.Descendants(Of Alignment).First.Vertical = VerticalAlignmentValues.Top
                Case "JUSTIFY"
                    cellStyle.Descendants(Of Alignment).First.Vertical = VerticalAlignmentValues.Justify
            End Select

            Log("set SetVerticalAlignment: ok")
        Catch ex As Exception
            errDescr = Errors.FunctionErrors.ERR_000_EXCEPTION
            Log("method MyCellStyle.SetVerticalAlignment exception: " + ex.Message)
        End Try

        Return errDescr
    End Function


    ''' <param name="parColor"></param>
    Public Function SetBorder(parColor As String) As String
        ' Gives the cell thin borders on all four sides in color parColor, using a border entry
        ' CheckCellStyle has made the cell's own.
        Dim errDescr As String = ""
        Try
            Log("method MyCellStyle.SetBorder")

            Me.CheckCellStyle()

            Log("cell.StyleIndex:" + Me.cell.StyleIndex.ToString)

            Dim cellStyle As CellFormat = Me.stylesheet.CellFormats.ElementAt(Me.cell.StyleIndex.Value)

            Log("cellStyle:ok")

            If IsNothing(cellStyle.BorderId) Then
                Log("cellStyle.BorderId is nothing")

                ' An empty Border is appended and its index stored, and GenerateBorder fills in
                ' its sides.
                cellStyle.BorderId = Me.CreateNewBorder(Nothing)
            End If

            Dim tmpBorder As Border = Me.stylesheet.Borders.ElementAt(cellStyle.BorderId.Value)

            Log("border: ok")

            ' GenerateBorder catches its own exceptions, so a failure inside it is only logged,
            ' and this method still returns an empty string.
            Me.GenerateBorder(tmpBorder, parColor)

            Log("generate border: ok")
        Catch ex As Exception
            errDescr = Errors.FunctionErrors.ERR_000_EXCEPTION
            Log("method MyCellStyle.SetBorder exception: " + ex.Message)
        End Try

        Return errDescr
    End Function


    ''' <param name="parBorder"></param>
    ''' <param name="parColor"></param>
    Private Sub GenerateBorder(ByRef parBorder As Border, parColor As String)
        ' Builds four thin sides, each with a Color of FF plus parColor, and an empty diagonal.
        ' Each side gets its own Color instance, because one element cannot have two parents.
        Try
            Dim leftBorder As New LeftBorder()
            leftBorder.Style = BorderStyleValues.Thin
            Dim leftColor As New Color()
            leftColor.Rgb = "FF" + parColor
            leftBorder.Append(leftColor)

            Dim rightBorder As New RightBorder()
            rightBorder.Style = BorderStyleValues.Thin
            Dim rightColor As New Color()
            rightColor.Rgb = "FF" + parColor
            rightBorder.Append(rightColor)

            Dim topBorder As New TopBorder()
            topBorder.Style = BorderStyleValues.Thin
            Dim topColor As New Color()
            topColor.Rgb = "FF" + parColor
            topBorder.Append(topColor)

            Dim bottomBorder As New BottomBorder()
            bottomBorder.Style = BorderStyleValues.Thin
            Dim bottomColor As New Color()
            bottomColor.Rgb = "FF" + parColor
            bottomBorder.Append(bottomColor)

            ' An empty DiagonalBorder has no style, so any diagonal line the border had is removed
            ' when it replaces the old one.
            Dim diagonalBorder As New DiagonalBorder()


            ' The sides replace those the border already has; the setters keep the order the
            ' spreadsheet schema requires: left, right, top, bottom, diagonal.
            parBorder.LeftBorder = leftBorder
            parBorder.RightBorder = rightBorder
            parBorder.TopBorder = topBorder
            parBorder.BottomBorder = bottomBorder
            parBorder.DiagonalBorder = diagonalBorder
        Catch ex As Exception
            Log("method MyCellStyle.GenerateBorder exception: " + ex.Message)
        End Try
    End Sub
End Class
