' Wraps one worksheet row to read and set its height, clear its cells, copy row and cell
' formatting from another row and shift its index. One constructor wraps a given Row. The other
' finds a row by index in SheetData or creates it at its sorted place. Instance methods act on
' currentRow and hand cell work to MyCell with the same document and worksheet. String results are
' empty on success or an error code, and exceptions are logged instead of thrown.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class MyRow

    Dim documentExcel As SpreadsheetDocument
    Dim currentWorksheet As Worksheet = Nothing
    Dim currentRow As Row = Nothing

    Dim errorDescription As String = ""

    ''' <summary>
    ''' Wraps the row as given, without checking that it belongs to parWorksheet.
    ''' </summary>
    Public Sub New(ByRef parDocument As SpreadsheetDocument, ByRef parWorksheet As Worksheet, ByVal parRow As Row)
        documentExcel = parDocument
        currentWorksheet = parWorksheet
        currentRow = parRow
    End Sub

    'Загрузить ряд на заданном индексу
    Public Sub New(ByRef parDocument As SpreadsheetDocument, ByRef parWorksheet As Worksheet, ByVal parRowIndex As Integer)
        documentExcel = parDocument
        currentWorksheet = parWorksheet

        Try
            ProcessingExcel.Log("MyRow.New, parRowIndex:" + parRowIndex.ToString())

            ' Without SheetData the lookup throws, so currentRow stays Nothing and later methods
            ' only log their failures.
            Dim rowsData As SheetData = currentWorksheet.GetFirstChild(Of SheetData)()
            ' A nonzero Count converts to True, so this tests whether the index exists; the first
            ' match is used.
            If rowsData.Elements(Of Row).Where(Function(r) r.RowIndex.Value = parRowIndex).Count() Then
                currentRow = rowsData.Elements(Of Row).Where(Function(r) r.RowIndex.Value = parRowIndex).First()
                ProcessingExcel.Log("row found")
            Else

                ' The new row carries only its index and no cells.
                currentRow = New Row() : currentRow.RowIndex = CUInt(parRowIndex)
                ' Rows stay ordered by index, so the new row goes before the lowest higher index,
                ' or else at the end. With rows 2, 5 and 9, index 6 goes before 9 and index 12 is
                ' appended.
                If rowsData.Elements(Of Row).Where(Function(r) r.RowIndex.Value > parRowIndex).Count() > 0 Then
                    Dim refRow As Row = rowsData.Elements(Of Row).Where(Function(r) r.RowIndex.Value > parRowIndex).OrderBy(Function(o) o.RowIndex.Value).First()
                    rowsData.InsertBefore(currentRow, refRow)
                    ProcessingExcel.Log("*insert before")
                Else
                    rowsData.AppendChild(currentRow)
                    ProcessingExcel.Log("*append")
                End If
                ProcessingExcel.Log("add new row")

            End If
        Catch ex As Exception
            errorDescription = "exception"
            ProcessingExcel.Log("MyRow.New exception: " + ex.Message)
        End Try

    End Sub

    'Получить высоту ряда
    Public Function GetHeight() As Double
        Dim result As Double = 0

        Try
            ' Returns 0 when the height cannot be read, such as when the row has no Height
            ' attribute.
            result = currentRow.Height
        Catch ex As Exception
            ProcessingExcel.Log("method MyRow.GetHeight exception: " + ex.Message)
        End Try

        Return result
    End Function

    'Задать высоту ряда
    Public Function SetHeight(ByVal parHeight As Double) As String
        Dim result As String = ""

        Try
            ' CustomHeight marks the height as set by hand, so spreadsheet applications keep it
            ' instead of sizing the row automatically.
            currentRow.CustomHeight = True
            currentRow.Height = parHeight

            ProcessingExcel.Log("method MyRow.SetHeight:ok")
        Catch ex As Exception
            result = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingExcel.Log("method MyRow.SetHeight exception: " + ex.Message)
        End Try

        Return result
    End Function

    'Очистить содержимое ряда (удалить все ячейки)
    Public Function Clear() As String
        Dim result As String = ""

        Try
            ' Only the cells go; the row keeps its index, height and style.
            currentRow.RemoveAllChildren(Of Cell)()
        Catch ex As Exception
            result = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingExcel.Log("method MyRow.Clear exception: " + ex.Message)
        End Try

        Return result
    End Function

    'Скопировать свойства ряда с индекса в свойствах текущего ряда
    Public Function CopyRowStyleAndFormat(ByVal parSourceRowIndex As Integer, ByVal parIsCopyStyle As Boolean, ByVal parIsCopyFormat As Boolean) As String
        Dim result As String = ""

        Try
            ProcessingExcel.Log("method MyRow.CopyRowStyleAndFormat, parSourceRowIndex:" + parSourceRowIndex.ToString() + ", parIsCopyStyle:" & parIsCopyStyle & ", parIsCopyFormat:" & parIsCopyFormat)

            'Получим объект ряда по индексу
            Dim sourceRow As Row
            ' If the source row is absent, the method returns ERR_001 before changing anything.
            sourceRow = MyRow.GetRowByIndex(currentWorksheet, parSourceRowIndex)

            If sourceRow Is Nothing Then
                result = Errors.FunctionErrors.ERR_001_NOT_FOUND
                ProcessingExcel.Log("method MyWorksheet.CopyRowStyleAndFormat error: " + result)
                Return result
            End If

            ' parIsCopyStyle covers the row's style index and height and each cell's style, while
            ' parIsCopyFormat affects cells only. Attributes the source lacks are left as they are
            ' on the target.
            If parIsCopyStyle Then
                If Not sourceRow.StyleIndex Is Nothing Then
                    currentRow.StyleIndex = sourceRow.StyleIndex
                    ProcessingExcel.Log("copy row StyleIndex")
                End If
                If Not sourceRow.Height Is Nothing Then
                    currentRow.Height = sourceRow.Height
                    currentRow.CustomHeight = True
                    ProcessingExcel.Log("copy row Height")
                End If
            End If

            ProcessingExcel.Log("loop for source row cells")
            'Скопируем стиль ячеек
            For Each referencedCell As Cell In sourceRow.Descendants(Of Cell)()

                ProcessingExcel.Log("try copy:" + referencedCell.CellReference.ToString() + "->" + MyCell.GetColumnName(referencedCell.CellReference) + currentRow.RowIndex.ToString())

                ' The source row number is swapped for this row's, so with source 5 and current
                ' row 12, B5 becomes B12. Cells for which MyCell yields no cell are skipped.
                Dim targetCell As New MyCell(documentExcel, currentWorksheet, referencedCell.CellReference.ToString().Replace(parSourceRowIndex.ToString(), currentRow.RowIndex.ToString()), "")

                If Not IsNothing(targetCell.cell) Then
                    ProcessingExcel.Log("cell: ok")

                    If parIsCopyStyle Then
                        ProcessingExcel.Log("*CopyStyle")
                        targetCell.CopyStyle(referencedCell.CellReference.ToString())
                    End If
                    If parIsCopyFormat Then
                        ProcessingExcel.Log("*CopyFormat")
                        targetCell.CopyFormat(referencedCell.CellReference.ToString())
                    End If
                End If

            Next
        Catch ex As Exception
            result = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingExcel.Log("method MyRow.CopyRowStyleAndFormat exception: " + ex.Message)
        End Try

        Return result
    End Function

    'Получить объект ряда по позиции
    Public Shared Function GetRowByIndex(ByRef parWorksheet As Worksheet, ByVal parRowIndex As Integer) As Row
        Dim result As Row = Nothing

        Try
            ' Returns Nothing when no row has the index, or, after logging, when SheetData is
            ' missing.
            Dim rowsData As SheetData = parWorksheet.GetFirstChild(Of SheetData)()
            If rowsData.Elements(Of Row).Where(Function(r) r.RowIndex.Value = parRowIndex).Count() Then
                result = rowsData.Elements(Of Row).Where(Function(r) r.RowIndex.Value = parRowIndex).First()
            End If

        Catch ex As Exception
            ProcessingExcel.Log("method MyRow.GetRowByIndex exception: " + ex.Message)
        End Try

        Return result
    End Function

    'Увеличить индекс строки
    Public Function IncrementRowIndex(ByVal parStartIndex As Integer, ByVal parIncrementCount As Integer) As Integer
        Try
            ' CUInt rejects a negative sum, such as row 3 with increment -5, so the call throws
            ' and is logged and the index stays unchanged. Only the attribute changes, and the Row
            ' element keeps its place in SheetData.
            currentRow.RowIndex = CUInt(currentRow.RowIndex.Value + parIncrementCount)

            'Увеличим индекс ячеек
            For Each referencedCell As Cell In currentRow.Elements(Of Cell)()
                Dim targetCell As New MyCell(documentExcel, currentWorksheet, referencedCell)
                targetCell.IncrementRowIndex(parStartIndex, parIncrementCount)
            Next

        Catch ex As Exception
            ProcessingExcel.Log("method MyRow.IncrementRowIndex exception: " + ex.Message)
        End Try

        ' Returns the new index, for example row 7 with increment 2 gives 9, or the current index
        ' if the shift failed; 0 when there is no row or it has no index.
        Dim result As Integer = If(currentRow?.RowIndex Is Nothing, 0, CInt(currentRow.RowIndex.Value))
        ProcessingExcel.Log("method MyRow.IncrementRowIndex result:" + result.ToString())

        Return result
    End Function

End Class
