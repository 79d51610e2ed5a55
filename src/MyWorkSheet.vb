' Wraps one worksheet of an open spreadsheet package, found by zero-based position or by sheet
' name, and hands out row, cell and chart wrappers bound to the same document and worksheet. A
' constructor that cannot find or load the sheet leaves the worksheet field Nothing and records a
' short error text. Callers therefore check IsObjectInit before use and read GetErrorDescription
' on failure. InsertRows rewrites the row references at or after the insert point in a fixed
' order: the sheet dimension, the row data, hyperlinks, chart anchors and then this sheet's
' calculation chain entries. It finishes by building MyRow objects for the inserted range.
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic.FileIO.FileSystem

Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class MyWorkSheet
    ''' <summary>
    ''' Package shared with ProcessingExcel and passed on to every MyRow, MyCell and MyChart this
    ''' class creates; it is held here but never closed here.
    ''' </summary>
    Private documentExcel As SpreadsheetDocument
    ''' <summary>
    ''' Stays Nothing when the sheet was not found or loading threw; IsObjectInit reports this, and
    ''' InsertRows then ends in its exception branch.
    ''' </summary>
    Private worksheet As Worksheet = Nothing
    ''' <summary>
    ''' Left unset on success; otherwise holds "worksheet NOT FOUND!" or "exception" for the caller
    ''' to read through GetErrorDescription.
    ''' </summary>
    Private errorDescription As String = ""
    ''' <summary>
    ''' The workbook's SheetId of this sheet as text; InsertRows compares it with calculation chain
    ''' entries so that only this sheet's entries move.
    ''' </summary>
    Private sheetId As String = ""

    ''' <summary>
    ''' Index is zero-based over the workbook's Sheet elements in document order: with three sheets,
    ''' 2 selects the third sheet and 3 gives "worksheet NOT FOUND!". The Sheet's relationship Id
    ''' resolves the WorksheetPart whose Worksheet is kept.
    ''' </summary>
    Public Sub New(ByRef parDocument As SpreadsheetDocument, parWorkSheetIndex As Integer)
        ''''''''''''''''''''''''''''''''''''''''''''''''''''
        'param. parWorkSheetIndex is relative 
        ''''''''''''''''''''''''''''''''''''''''''''''''''''
        documentExcel = parDocument

        Try
            ProcessingExcel.Log("MyWorkSheet.New, worksheetIndex:" & parWorkSheetIndex.ToString)

            Dim tmpSheets = documentExcel.WorkbookPart.Workbook.Descendants(Of Sheet)()
            If tmpSheets.Count = 0 Or tmpSheets.Count <= parWorkSheetIndex Then
                errorDescription = "worksheet NOT FOUND!"

                ProcessingExcel.Log("MyWorkSheet.New error: " & errorDescription)
                Return
            End If

            sheetId = tmpSheets.ElementAt(parWorkSheetIndex).SheetId

            ' DirectCast throws when the related part is not a WorksheetPart, for example a
            ' chartsheet's part, and that lands in the Catch with "exception".
            worksheet = DirectCast(documentExcel.WorkbookPart.GetPartById(tmpSheets.ElementAt(parWorkSheetIndex).Id), WorksheetPart).Worksheet

        Catch ex As Exception
            errorDescription = "exception"

            ProcessingExcel.Log("GetWorksheetByIndex exception: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The name must equal the Sheet's Name attribute; when several sheets match, the first in
    ''' document order is used.
    ''' </summary>
    Public Sub New(ByRef parDocument As SpreadsheetDocument, parWorkSheetName As String)
        ''''''''''''''''''''''''''''''''''''''''''''''''''''
        'param. parWorkSheetName is relative 
        ''''''''''''''''''''''''''''''''''''''''''''''''''''
        documentExcel = parDocument

        Try
            ProcessingExcel.Log("MyWorkSheet.New, worksheetName:" & parWorkSheetName)

            ' The query is lazy, so Count and each First below run it again over the sheets.
            Dim matchedWorksheets = From sh In documentExcel.WorkbookPart.Workbook.Descendants(Of Sheet)()
                                    Where sh.Name = parWorkSheetName
            If matchedWorksheets.Count = 0 Then
                errorDescription = "worksheet NOT FOUND!"

                ProcessingExcel.Log("MyWorkSheet.New error: " & errorDescription)
                Return
            End If

            sheetId = matchedWorksheets.First.SheetId

            worksheet = DirectCast(documentExcel.WorkbookPart.GetPartById(matchedWorksheets.First.Id), WorksheetPart).Worksheet

        Catch ex As Exception
            errorDescription = "exception"

            ProcessingExcel.Log("method MyWorkSheet.New exception: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' True only when a constructor reached the worksheet assignment without throwing.
    ''' </summary>
    Public Function IsObjectInit() As Boolean
        Return Not IsNothing(worksheet)
    End Function

    Public Function GetErrorDescription()
        Return errorDescription
    End Function

    Public Function GetRowObject(parRowIndex As Integer) As MyRow
        Return New MyRow(documentExcel, worksheet, parRowIndex)
    End Function


    ''' <summary>
    ''' Returns Nothing and copies MyChart's error text into parErrorDescription when the chart
    ''' cannot be initialised; on success parErrorDescription is left as the caller passed it.
    ''' </summary>
    Public Function GetChartObjectByIndex(parChartIndex As Integer, ByRef parErrorDescription As String) As MyChart
        ''''''''''''''''''''''''''''''''''''''''''''''''''''
        'param. parChartIndex is relative 
        ''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim tmpMyChart As New MyChart(documentExcel, worksheet, parChartIndex)

        If Not tmpMyChart.IsObjectInit() Then
            parErrorDescription = tmpMyChart.GetErrorDescription()
            tmpMyChart = Nothing
        End If
        Return tmpMyChart
    End Function

    ''' <summary>
    ''' Same contract as GetChartObjectByIndex, with the chart looked up by name.
    ''' </summary>
    Public Function GetChartObjectByName(parChartName As String, ByRef parErrorDescription As String) As MyChart
        Dim tmpMyChart As New MyChart(documentExcel, worksheet, parChartName)

        If Not tmpMyChart.IsObjectInit() Then
            parErrorDescription = tmpMyChart.GetErrorDescription()
            tmpMyChart = Nothing
        End If
        Return tmpMyChart
    End Function

    ''' <summary>
    ''' Returns an empty string on success, or ERR_000_EXCEPTION when any step throws, including
    ''' when the worksheet is Nothing. Steps finished before an exception stay applied, because
    ''' nothing is rolled back. Example: inserting 2 rows at 5 hands rows 5 and above to
    ''' IncrementRowIndex(5, 2), and a hyperlink on C7 goes through CellReferenceIncrementRow with
    ''' count 2.
    ''' </summary>
    Public Function InsertRows(parInsertedRowIndex As Integer, parInsertedRowCount As Integer) As String
        Dim tmpRetFunc As String = ""

        Try
            ProcessingExcel.Log("method MyWorksheet.InsertRow, parInsertedRowIndex:" & parInsertedRowIndex.ToString + ", parInsertedRowCount:" & parInsertedRowCount)

            ' The dimension range text goes through CellFormulaIncrementRow, which receives the
            ' insert index as well as the count, unlike the single-reference helper used for
            ' hyperlinks and chain entries.
            If Not IsNothing(worksheet.SheetDimension) Then 'update sheet dimension if exists
                If Not IsNothing(worksheet.SheetDimension.Reference) Then
                    worksheet.SheetDimension.Reference.Value =
                        MyCell.CellFormulaIncrementRow(worksheet.SheetDimension.Reference.Value, parInsertedRowIndex, parInsertedRowCount)
                End If
            End If

            Dim tmpSheetData = worksheet.GetFirstChild(Of SheetData)() 'update sheet data
            ' Only rows at or after the insert index are wrapped, so rows above keep their
            ' numbers; each wrapper is built from the existing Row element rather than from an
            ' index.
            For Each tmpRow As Row In tmpSheetData.Elements(Of Row)().Where(Function(r) r.RowIndex.Value >= parInsertedRowIndex)
                ProcessingExcel.Log("RowIndex.Value:" & tmpRow.RowIndex.Value.ToString)
                Call New MyRow(documentExcel, worksheet, tmpRow).IncrementRowIndex(parInsertedRowIndex, parInsertedRowCount)
            Next

            For Each tmpHyperlinks In worksheet.Descendants(Of Hyperlinks)() 'update hyperlinks
                For Each tmpHyperlink In tmpHyperlinks.Descendants(Of Hyperlink)()
                    ' The hyperlink is tested by the row of its Reference and then rewritten using
                    ' the count alone.
                    If MyCell.GetRowIndex(tmpHyperlink.Reference) >= parInsertedRowIndex Then
                        tmpHyperlink.Reference = MyCell.CellReferenceIncrementRow(tmpHyperlink.Reference, parInsertedRowCount)
                    End If
                Next
            Next

            ' One MyChart per chart part of the sheet's drawing, counted once before any chart is
            ' changed; a sheet without a drawing has none.
            Dim tmpChartCount As Integer = If(worksheet.WorksheetPart.DrawingsPart Is Nothing, 0, worksheet.WorksheetPart.DrawingsPart.ChartParts.Count())
            For index As Integer = 0 To tmpChartCount - 1 'update all anchors of worksheet
                Dim tmpChart As New MyChart(documentExcel, worksheet, index)
                tmpChart.IncrementRowIndex(parInsertedRowIndex, parInsertedRowCount)
            Next

            If Not IsNothing(documentExcel.WorkbookPart.CalculationChainPart) Then
                ProcessingExcel.Log("CalculationChainPart(1): ok")
                If Not IsNothing(documentExcel.WorkbookPart.CalculationChainPart.CalculationChain) Then
                    ProcessingExcel.Log("CalculationChainPart(2): ok")

                    ' Only entries of this sheet move; other sheets' chain entries keep their
                    ' references. An entry without SheetId belongs to the sheet of the entry
                    ' before it.
                    Dim tmpChainSheetId As String = ""
                    For Each tmpCC In documentExcel.WorkbookPart.CalculationChainPart.CalculationChain.Descendants(Of CalculationCell)()
                        If tmpCC.SheetId IsNot Nothing Then tmpChainSheetId = tmpCC.SheetId.Value.ToString()
                        ProcessingExcel.Log("tmpCC.CellReference:" & tmpCC.CellReference.Value)
                        ' Example: when this sheet's id is "2" and rows are inserted at 10, an
                        ' entry A10 following a SheetId 2 entry moves, while an entry A10 under
                        ' sheet 3 is skipped.
                        If tmpChainSheetId = sheetId AndAlso MyCell.GetRowIndex(tmpCC.CellReference.Value) >= parInsertedRowIndex Then
                            ProcessingExcel.Log("* increment")
                            tmpCC.CellReference = MyCell.CellReferenceIncrementRow(tmpCC.CellReference, parInsertedRowCount)
                        Else
                            ProcessingExcel.Log("* skip")
                        End If
                    Next

                End If
            End If

            ' Runs from the insert index through the insert index plus the count inclusive, one
            ' MyRow per index.
            For tmpRowIndex As Integer = parInsertedRowIndex To parInsertedRowIndex + parInsertedRowCount 'add/ create the new inserted rows
                Dim rowLoop As New MyRow(documentExcel, worksheet, tmpRowIndex)
            Next

        Catch ex As Exception
            tmpRetFunc = Errors.FunctionErrors.ERR_000_EXCEPTION

            ProcessingExcel.Log("method MyWorksheet.InsertRow exception: " + ex.Message)
        End Try

        Return tmpRetFunc
    End Function

    ''' <summary>
    ''' The reference and the name go in separate MyCell arguments; the unused one is passed as
    ''' empty text.
    ''' </summary>
    Public Function GetCellObjectByName(parName As String) As MyCell
        Return New MyCell(documentExcel, worksheet, "", parName)
    End Function

    Public Function GetCellObjectByRef(parRef As String) As MyCell
        Return New MyCell(documentExcel, worksheet, parRef, "")
    End Function
End Class
