' Locates one chart on a worksheet of an open spreadsheet package and edits it in place. It can
' move or resize the chart's cell anchor, and it can widen or shift the cell ranges that the
' chart's series formulas point to. A constructor resolves everything once: the worksheet's first
' drawing part, the chart part at a given position (or the one whose frame bears a given name),
' that chart's Chart element, and the two-cell anchor that places it. Every other method works on
' those cached fields, and IsObjectInit and GetErrorDescription report whether the lookup
' succeeded. Public methods return "" or an error string instead of throwing, and log their steps
' through ProcessingExcel.Log; no method here saves the package.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Drawing.Spreadsheet

Public Class MyChart

    Private documentExcel As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument = Nothing
    ''' <summary>
    ''' Worksheet the chart sits on; its WorksheetPart is where the drawing part is looked up.
    ''' </summary>
    Private worksheet As DocumentFormat.OpenXml.Spreadsheet.Worksheet = Nothing
    ''' <summary>
    ''' Root of the drawing part's tree. It stays Nothing when the sheet has no Drawing element, and
    ''' the anchor methods then change nothing and return "".
    ''' </summary>
    Private worksheetDrawing As DocumentFormat.OpenXml.Drawing.Spreadsheet.WorksheetDrawing = Nothing
    ''' <summary>
    ''' First Chart element of the resolved chart part. Nothing here means the lookup failed, which
    ''' is exactly what IsObjectInit reports.
    ''' </summary>
    Private chart As DocumentFormat.OpenXml.Drawing.Charts.Chart = Nothing
    ''' <summary>
    ''' The anchor whose graphic frame refers to this chart's part.
    ''' </summary>
    Private chartAnchor As DocumentFormat.OpenXml.Drawing.Spreadsheet.TwoCellAnchor = Nothing

    ''' <summary>
    ''' Starts empty and is set only by the constructors when a lookup step fails; each message
    ''' begins with a space.
    ''' </summary>
    Private errorDescription As String = ""

    ''' <summary>
    ''' Resolves the chart at parChartIndex, a zero-based position in the drawing part's ChartParts
    ''' enumeration. Each failing step logs and returns early, leaving chart Nothing. Exceptions
    ''' inside the lookup are logged and swallowed, so callers find out about failure through
    ''' IsObjectInit rather than an exception.
    ''' </summary>
    Public Sub New(ByRef parDocument As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument,
                   parWorkSheet As DocumentFormat.OpenXml.Spreadsheet.Worksheet,
                   parChartIndex As Integer)
        ProcessingExcel.Log("MyChart.New BEGIN")
        Try

            documentExcel = parDocument
            worksheet = parWorkSheet

            ' The Drawing element in the sheet XML is what links a worksheet to its drawing part;
            ' without it there is nothing to search.
            If worksheet.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Drawing).Count = 0 Then
                errorDescription = " Drawing object NOT FOUND!"
                ProcessingExcel.Log("MyChart.New: " & errorDescription)
                Exit Sub
            End If

            Dim worksheetDrawingPart As DocumentFormat.OpenXml.Packaging.DrawingsPart
            ' Only the first DrawingsPart of the worksheet part is searched.
            worksheetDrawingPart = worksheet.WorksheetPart.GetPartsOfType(Of DocumentFormat.OpenXml.Packaging.DrawingsPart).First
            worksheetDrawing = worksheetDrawingPart.WorksheetDrawing
            ProcessingExcel.Log("worksheetDrawing: ok")

            ' Guards the upper bound only: with two chart parts, index 2 stops here with "
            ' ChartParts object NOT FOUND!". A negative index, such as the -1 from
            ' GetChartIndexByName, passes this test; ElementAt then throws, the catch logs it, and
            ' errorDescription stays empty.
            If worksheetDrawingPart.ChartParts.Count <= parChartIndex Then
                errorDescription = " ChartParts object NOT FOUND!"
                ProcessingExcel.Log("MyChart.New: " & errorDescription)
                Exit Sub
            End If

            Dim chartPart As DocumentFormat.OpenXml.Packaging.ChartPart = worksheetDrawingPart.ChartParts.ElementAt(parChartIndex)
            ' The chart part's relationship id is what a graphic frame's ChartReference carries,
            ' so it is the key for finding the anchor.
            Dim chartPartId As String = worksheetDrawingPart.GetIdOfPart(chartPart)
            ' FirstOrDefault leaves chartAnchor Nothing when the chart is placed by some other
            ' anchor type. The chart itself is still found, so IsObjectInit can be True while the
            ' anchor methods report "TwoCellAnchor not found!".
            chartAnchor = worksheetDrawing.Elements(Of TwoCellAnchor).FirstOrDefault(Function(a) a.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.ChartReference).Any(Function(c) c.Id.Value = chartPartId))
            Dim charSpace As DocumentFormat.OpenXml.Drawing.Charts.ChartSpace = chartPart.ChartSpace
            ProcessingExcel.Log("charSpace: ok")

            If Not IsNothing(charSpace) Then
                ProcessingExcel.Log("charSpace object: ok")
                ' First throws if the chart space holds no Chart element; the catch then leaves
                ' chart Nothing.
                chart = charSpace.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.Chart).First
            Else
                ProcessingExcel.Log("charSpace object is nothing")
            End If

        Catch ex As Exception
            ProcessingExcel.Log("MyChart.New exception: " & ex.Message)
        End Try
    End Sub
    Public Sub New(ByRef parDocument As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument,
                   parWorkSheet As DocumentFormat.OpenXml.Spreadsheet.Worksheet,
                   parChartName As String)
        ' The chart is the one whose graphic frame bears the name; an unknown name gives -1.
        Me.New(parDocument, parWorkSheet, GetChartIndexByName(parWorkSheet, parChartName))
        ' The index constructor fills errorDescription for a missing drawing or an index past the
        ' end. Only when it stayed empty, as with the -1 that ElementAt rejects, is the
        ' name-specific message set here.
        If IsNothing(chart) And errorDescription = "" Then
            errorDescription = " Chart [" & parChartName & "] NOT FOUND!"
            ProcessingExcel.Log("MyChart.New: " & errorDescription)
        End If
    End Sub

    ''' <summary>
    ''' Maps a frame name to the position its chart part has in ChartParts, the same enumeration the
    ''' index constructor reads, so the result can be passed straight to it. Any failure, including
    ''' a sheet without a drawing part or a frame without a ChartReference, is logged and yields -1.
    ''' </summary>
    Private Shared Function GetChartIndexByName(parWorkSheet As DocumentFormat.OpenXml.Spreadsheet.Worksheet, parChartName As String) As Integer
        Dim result As Integer = -1
        Try
            Dim worksheetDrawingPart As DocumentFormat.OpenXml.Packaging.DrawingsPart = parWorkSheet.WorksheetPart.GetPartsOfType(Of DocumentFormat.OpenXml.Packaging.DrawingsPart).First
            ' The match is an exact string comparison on the frame's non-visual name, and the
            ' first matching frame wins.
            Dim tmpFrame As GraphicFrame = worksheetDrawingPart.WorksheetDrawing.Descendants(Of GraphicFrame).Where(Function(gf) gf.NonVisualGraphicFrameProperties.NonVisualDrawingProperties.Name = parChartName).FirstOrDefault
            If Not IsNothing(tmpFrame) Then
                Dim tmpChartPart = worksheetDrawingPart.GetPartById(tmpFrame.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.ChartReference).First.Id)
                ' IndexOf on the listed ChartParts gives -1 if the referenced part is not among
                ' them.
                result = worksheetDrawingPart.ChartParts.ToList().IndexOf(tmpChartPart)
            End If
        Catch ex As Exception
            ProcessingExcel.Log("MyChart.GetChartIndexByName exception: " & ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' True once the constructor has found a Chart element, whether or not an anchor was found.
    ''' </summary>
    Public Function IsObjectInit() As Boolean
        Return Not IsNothing(chart)
    End Function
    ''' <summary>
    ''' Returns the message set during construction, or "" when none was set; an exception during
    ''' the index lookup also leaves it empty.
    ''' </summary>
    Public Function GetErrorDescription()
        Return errorDescription
    End Function

    ''' <summary>
    ''' Adjusts the chart for rows inserted at parRowIndexStart (1-based). Anchor markers at or
    ''' below that row move down by parIncrementRowsCount, and every bar series has its category and
    ''' value formulas passed through IncrementRowIndexInFormula with the same start and count.
    ''' Returns "" or ERR_000_EXCEPTION, and a missing anchor is only logged and still gives "". Pie
    ''' and line series formulas are left unchanged.
    ''' </summary>
    Public Function IncrementRowIndex(parRowIndexStart As Integer, parIncrementRowsCount As Integer) As String
        Dim result As String = ""
        Try
            ProcessingExcel.Log("method MyChart.IncrementRowIndex:")

            If Not IsNothing(worksheetDrawing) Then
                If Not IsNothing(chartAnchor) Then

                    ' FromMarker and ToMarker are tested separately, so an anchor that spans
                    ' parRowIndexStart grows instead of moving. Marker rows count from 0 and
                    ' parRowIndexStart from 1: from row id 3 to row id 10, with start 5 and
                    ' increment 2, gives from 3 to 12.
                    If Integer.Parse(chartAnchor.FromMarker.RowId.Text) + 1 >= parRowIndexStart Then
                        chartAnchor.FromMarker.RowId.Text = (Integer.Parse(chartAnchor.FromMarker.RowId.Text) + parIncrementRowsCount).ToString
                        ProcessingExcel.Log("increment row in anchor (FromMarker)")
                    End If
                    If Integer.Parse(chartAnchor.ToMarker.RowId.Text) + 1 >= parRowIndexStart Then
                        chartAnchor.ToMarker.RowId.Text = (Integer.Parse(chartAnchor.ToMarker.RowId.Text) + parIncrementRowsCount).ToString
                        ProcessingExcel.Log("increment row in anchor (ToMarker)")
                    End If
                Else
                    ProcessingExcel.Log("TwoCellAnchor: not found!")
                End If
            End If

            ' If no chart was found, chart is Nothing here and this call throws, so the method
            ' returns ERR_000_EXCEPTION after any anchor change already made.
            For Each tmpSer As DocumentFormat.OpenXml.Drawing.Charts.BarChartSeries In chart.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.BarChartSeries)()
                ProcessingExcel.Log("tmpSer:")
                Dim tmpCat As DocumentFormat.OpenXml.Drawing.Charts.CategoryAxisData = tmpSer.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.CategoryAxisData).FirstOrDefault
                Dim tmpVal As DocumentFormat.OpenXml.Drawing.Charts.Values = tmpSer.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.Values).FirstOrDefault

                If Not IsNothing(tmpCat) And Not IsNothing(tmpVal) Then
                    ProcessingExcel.Log("tmpCat: ok")
                    ' Categories may be text or numbers: the string reference is tried first, and
                    ' the number reference only when the string reference is missing.
                    Dim tmpStrRef As DocumentFormat.OpenXml.Drawing.Charts.StringReference = tmpCat.StringReference
                    Dim tmpNumRef As DocumentFormat.OpenXml.Drawing.Charts.NumberReference = tmpVal.NumberReference

                    If Not IsNothing(tmpStrRef) Then
                        ' IncrementRowIndexInFormula logs and swallows its own exceptions, so an
                        ' unreadable formula stays unchanged and the loop goes on to the rest.
                        IncrementRowIndexInFormula(tmpStrRef.Formula, parRowIndexStart, parIncrementRowsCount)
                    Else
                        ProcessingExcel.Log("tmpStrRef is nothing, search tmpNumRef...")

                        Dim tmpNumRefCat As DocumentFormat.OpenXml.Drawing.Charts.NumberReference = tmpCat.NumberReference
                        If Not IsNothing(tmpNumRefCat) Then
                            IncrementRowIndexInFormula(tmpNumRefCat.Formula, parRowIndexStart, parIncrementRowsCount)
                        Else
                            ProcessingExcel.Log("tmpNumRef is nothing too")
                        End If
                    End If
                    If Not IsNothing(tmpNumRef) Then
                        IncrementRowIndexInFormula(tmpNumRef.Formula, parRowIndexStart, parIncrementRowsCount)
                    Else
                        ProcessingExcel.Log("tmpNumRef is nothing")
                    End If
                Else
                    ProcessingExcel.Log("tmpCat and tmpVal is nothing")
                End If
            Next
        Catch ex As Exception
            result = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingExcel.Log("method MyChart.IncrementRowIndex exception: " & ex.Message)
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Adds the same offset to both marker rows of the chart's anchor, so the chart moves and keeps
    ''' its height. Returns "" on success, "TwoCellAnchor not found!" when there is no anchor, or
    ''' ERR_000_EXCEPTION if anything throws.
    ''' </summary>
    Public Function MoveVerticallyByRows(parRowsOffsetCount As Integer) As String
        Dim result As String = ""
        Try
            ProcessingExcel.Log("method MyChart.MoveVerticallyByRows:")
            If Not IsNothing(worksheetDrawing) Then
                If Not IsNothing(chartAnchor) Then

                    'if we move backwards (negative delta) - check the first row in TwoCellAnchor, so the chart stops at row 0
                    If parRowsOffsetCount < 0 Then
                        ' Clamp example: FromMarker row 3 with offset -5 gives offset -3, so an
                        ' anchor on rows 3..10 moves to 0..7 and keeps its 7-row span. Positive
                        ' offsets are not limited.
                        Dim FromMarkerRowId As Integer = Integer.Parse(chartAnchor.FromMarker.RowId.Text)
                        If FromMarkerRowId < -parRowsOffsetCount Then
                            parRowsOffsetCount = -FromMarkerRowId
                        End If
                    End If
                    ProcessingExcel.Log("parRowsOffsetCount:" & parRowsOffsetCount.ToString)

                    ProcessingExcel.Log("FromMarker.RowId:" & chartAnchor.FromMarker.RowId.Text)
                    ' Both markers get the same final offset, which is why the clamp above is
                    ' applied before either one changes.
                    chartAnchor.FromMarker.RowId.Text = (Integer.Parse(chartAnchor.FromMarker.RowId.Text) + parRowsOffsetCount).ToString
                    ProcessingExcel.Log("FromMarker.RowId new:" & chartAnchor.FromMarker.RowId.Text)

                    ProcessingExcel.Log("ToMarker.RowId:" & chartAnchor.ToMarker.RowId.Text)
                    chartAnchor.ToMarker.RowId.Text = (Integer.Parse(chartAnchor.ToMarker.RowId.Text) + parRowsOffsetCount).ToString
                    ProcessingExcel.Log("ToMarker.RowId new:" & chartAnchor.ToMarker.RowId.Text)
                Else
                    ' Unlike IncrementRowIndex, a missing anchor comes back to the caller as an
                    ' error string.
                    result = "TwoCellAnchor not found!"
                    ProcessingExcel.Log("TwoCellAnchor: not found!")
                End If
            End If
        Catch ex As Exception
            result = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingExcel.Log("method MyChart.MoveVerticallyByRows exception: " & ex.Message)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Adds the same offset to both marker column ids of the chart's anchor, so the chart moves and
    ''' keeps its width. Return values match MoveVerticallyByRows.
    ''' </summary>
    Public Function MoveHorizontallyByCols(parColsOffsetCount As Integer) As String
        Dim result As String = ""
        Try
            ProcessingExcel.Log("method MyChart.MoveHorizontallyByCols:")
            If Not IsNothing(worksheetDrawing) Then
                If Not IsNothing(chartAnchor) Then

                    'if we move backwards (negative delta) - check the first column in TwoCellAnchor, so the chart stops at column 0
                    If parColsOffsetCount < 0 Then
                        ' Example: FromMarker column 2 with offset -4 gives offset -2, so columns
                        ' 2..6 become 0..4.
                        Dim FromMarkerColId As Integer = Integer.Parse(chartAnchor.FromMarker.ColumnId.Text)
                        If FromMarkerColId < -parColsOffsetCount Then
                            parColsOffsetCount = -FromMarkerColId
                        End If
                    End If
                    ProcessingExcel.Log("parColsOffsetCount:" & parColsOffsetCount.ToString)

                    ProcessingExcel.Log("FromMarker.ColumnId:" & chartAnchor.FromMarker.ColumnId.Text)
                    chartAnchor.FromMarker.ColumnId.Text = (Integer.Parse(chartAnchor.FromMarker.ColumnId.Text) + parColsOffsetCount).ToString
                    ProcessingExcel.Log("FromMarker.ColumnId new:" & chartAnchor.FromMarker.ColumnId.Text)

                    ProcessingExcel.Log("ToMarker.ColumnId:" & chartAnchor.ToMarker.ColumnId.Text)
                    chartAnchor.ToMarker.ColumnId.Text = (Integer.Parse(chartAnchor.ToMarker.ColumnId.Text) + parColsOffsetCount).ToString
                    ProcessingExcel.Log("ToMarker.ColumnId new:" & chartAnchor.ToMarker.ColumnId.Text)

                Else
                    result = "TwoCellAnchor not found!"
                    ProcessingExcel.Log("TwoCellAnchor: not found!")
                End If

            End If
        Catch ex As Exception
            result = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingExcel.Log("method MyChart.MoveHorizontallyByCols exception: " & ex.Message)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Widens or narrows the chart by moving only the ToMarker column id, while the FromMarker
    ''' column stays put. Return values match MoveVerticallyByRows; with no drawing
    ''' (worksheetDrawing Nothing) it returns "" and changes nothing.
    ''' </summary>
    Public Function ChangeHorizontalSize(parColsOffsetCount As Integer) As String
        Dim result As String = ""
        Try
            ProcessingExcel.Log("method MyChart.ChangeHorizontalSize:")
            If Not IsNothing(worksheetDrawing) Then
                If Not IsNothing(chartAnchor) Then

                    'if we shrink (negative delta) - check the first column in TwoCellAnchor, so the right edge stops at the left one
                    If parColsOffsetCount < 0 Then
                        ' Example: columns 2..5 with delta -7 give a width of 3, which is less
                        ' than 7, so delta becomes 2 - 5 = -3 and the right edge lands on column
                        ' 2. A delta that fits, such as -2, is used as is.
                        Dim FromMarkerColId As Integer = Integer.Parse(chartAnchor.FromMarker.ColumnId.Text)
                        Dim ToMarkerColId As Integer = Integer.Parse(chartAnchor.ToMarker.ColumnId.Text)
                        If ToMarkerColId - FromMarkerColId < -parColsOffsetCount Then
                            parColsOffsetCount = FromMarkerColId - ToMarkerColId
                        End If
                    End If
                    ProcessingExcel.Log("parColsOffsetCount:" & parColsOffsetCount.ToString)

                    ProcessingExcel.Log("ToMarker.ColumnId:" & chartAnchor.ToMarker.ColumnId.Text)
                    ' Only the column id changes; the marker's offset within its cell keeps its
                    ' old value.
                    chartAnchor.ToMarker.ColumnId.Text = (Integer.Parse(chartAnchor.ToMarker.ColumnId.Text) + parColsOffsetCount).ToString
                    ProcessingExcel.Log("ToMarker.ColumnId new:" & chartAnchor.ToMarker.ColumnId.Text)
                Else
                    result = "TwoCellAnchor not found!"
                    ProcessingExcel.Log("TwoCellAnchor: not found!")
                End If

            End If
        Catch ex As Exception
            result = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingExcel.Log("method MyChart.ChangeHorizontalSize exception: " & ex.Message)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Row counterpart of ChangeHorizontalSize: only the ToMarker row id moves, by the clamped
    ''' delta, and the top row stays.
    ''' </summary>
    Public Function ChangeVerticalSize(parRowsOffsetCount As Integer) As String
        Dim result As String = ""
        Try
            ProcessingExcel.Log("method MyChart.ChangeVerticalSize:")
            If Not IsNothing(worksheetDrawing) Then
                If Not IsNothing(chartAnchor) Then

                    'if we shrink (negative delta) - check the first row in TwoCellAnchor, so the bottom edge stops at the top one
                    If parRowsOffsetCount < 0 Then
                        ' Example: rows 4..6 with delta -5 give delta -2, so the bottom marker
                        ' ends on row 4, the same row as the top one.
                        Dim FromMarkerRowId As Integer = Integer.Parse(chartAnchor.FromMarker.RowId.Text)
                        Dim ToMarkerRowId As Integer = Integer.Parse(chartAnchor.ToMarker.RowId.Text)
                        If ToMarkerRowId - FromMarkerRowId < -parRowsOffsetCount Then
                            parRowsOffsetCount = FromMarkerRowId - ToMarkerRowId
                        End If
                    End If
                    ProcessingExcel.Log("parRowsOffsetCount:" & parRowsOffsetCount.ToString)

                    ProcessingExcel.Log("ToMarker.RowId:" & chartAnchor.ToMarker.RowId.Text)
                    chartAnchor.ToMarker.RowId.Text = (Integer.Parse(chartAnchor.ToMarker.RowId.Text) + parRowsOffsetCount).ToString
                    ProcessingExcel.Log("ToMarker.RowId new:" & chartAnchor.ToMarker.RowId.Text)
                Else
                    result = "TwoCellAnchor not found!"
                    ProcessingExcel.Log("TwoCellAnchor: not found!")
                End If

            End If
        Catch ex As Exception
            result = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingExcel.Log("method MyChart.ChangeVerticalSize exception: " & ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Grows the chart's data by parRowsCount rows. Bar and pie series get the end row of their
    ''' category and value ranges pushed down and their cache point counts raised by the same
    ''' amount. Line series are handled differently: parRowsCount copies of the last line series are
    ''' appended, each reading the next row. Returns "" or ERR_000_EXCEPTION.
    ''' </summary>
    Public Function AddRowsToChart(parRowsCount As Integer) As String
        Dim result As String = ""
        Try
            ProcessingExcel.Log("method MyChart.AddRowsToChart, parRowsCount:" & parRowsCount.ToString)

            ProcessingExcel.Log("BarChartSeries count:" & chart.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.BarChartSeries)().Count.ToString())
            For Each tmpSer As DocumentFormat.OpenXml.Drawing.Charts.BarChartSeries In chart.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.BarChartSeries)()
                ProcessingExcel.Log("tmpSer:")
                Dim tmpCat As DocumentFormat.OpenXml.Drawing.Charts.CategoryAxisData = tmpSer.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.CategoryAxisData).FirstOrDefault
                Dim tmpVal As DocumentFormat.OpenXml.Drawing.Charts.Values = tmpSer.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.Values).FirstOrDefault

                If Not IsNothing(tmpCat) And Not IsNothing(tmpVal) Then
                    ProcessingExcel.Log("tmpCat: ok")

                    Dim tmpStrRef As DocumentFormat.OpenXml.Drawing.Charts.StringReference = tmpCat.StringReference
                    Dim tmpNumRef As DocumentFormat.OpenXml.Drawing.Charts.NumberReference = tmpVal.NumberReference

                    If Not IsNothing(tmpStrRef) Then
                        ' AddRowIncrementToFormula rethrows, so a formula it can't parse ends the
                        ' whole method with ERR_000_EXCEPTION, leaving any series already edited
                        ' in their new state.
                        AddRowIncrementToFormula(tmpStrRef.Formula, parRowsCount)
                    Else
                        ProcessingExcel.Log("tmpStrRef is nothing, search tmpNumRef...")

                        Dim tmpNumRefCat As DocumentFormat.OpenXml.Drawing.Charts.NumberReference = tmpCat.NumberReference
                        If Not IsNothing(tmpNumRefCat) Then
                            AddRowIncrementToFormula(tmpNumRefCat.Formula, parRowsCount)
                        Else
                            ProcessingExcel.Log("tmpNumRef is nothing too")
                        End If
                    End If
                    If Not IsNothing(tmpNumRef) Then
                        AddRowIncrementToFormula(tmpNumRef.Formula, parRowsCount)
                    Else
                        ProcessingExcel.Log("tmpNumRef is nothing")
                    End If

                    ' Point counts are raised only when the category is a string reference and the
                    ' values are a number reference, and both have caches. A category held as a
                    ' number reference keeps its old counts.
                    If Not IsNothing(tmpStrRef) And Not IsNothing(tmpNumRef) Then
                        Dim tmpStrCache As DocumentFormat.OpenXml.Drawing.Charts.StringCache = tmpStrRef.StringCache
                        Dim tmpNumCache As DocumentFormat.OpenXml.Drawing.Charts.NumberingCache = tmpNumRef.NumberingCache
                        If Not IsNothing(tmpStrCache) And Not IsNothing(tmpNumCache) Then
                            ' These start counts are only logged. Only the PointCount values
                            ' change, for example 5 becomes 8 when parRowsCount is 3; no cached
                            ' point elements are added, so the cached points stay as they were.
                            Dim tmpStrStartId As Integer = CInt(tmpStrCache.PointCount.Val.Value)
                            ProcessingExcel.Log("strStartId:" & tmpStrStartId.ToString())
                            Dim tmpNumStartId As Integer = CInt(tmpNumCache.PointCount.Val.Value)
                            ProcessingExcel.Log("numStartId:" & tmpNumStartId.ToString())

                            tmpStrCache.PointCount.Val.Value += parRowsCount
                            ProcessingExcel.Log("strCache.PointCount.Val.Value:" & tmpStrCache.PointCount.Val.Value.ToString())

                            tmpNumCache.PointCount.Val.Value += parRowsCount
                            ProcessingExcel.Log("numCache.PointCount.Val.Value:" & tmpNumCache.PointCount.Val.Value.ToString())
                        End If
                    End If
                Else
                    ProcessingExcel.Log("tmpCat is nothing")
                End If
            Next

            ProcessingExcel.Log("PieChartSeries count:" & chart.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.PieChartSeries)().Count.ToString())
            ' Same steps as the bar series loop above, applied to pie series.
            For Each tmpSer As DocumentFormat.OpenXml.Drawing.Charts.PieChartSeries In chart.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.PieChartSeries)()
                ProcessingExcel.Log("tmpSer:")
                Dim tmpCat As DocumentFormat.OpenXml.Drawing.Charts.CategoryAxisData = tmpSer.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.CategoryAxisData).FirstOrDefault
                Dim tmpVal As DocumentFormat.OpenXml.Drawing.Charts.Values = tmpSer.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.Values).FirstOrDefault

                If Not IsNothing(tmpCat) And Not IsNothing(tmpVal) Then
                    ProcessingExcel.Log("tmpCat: ok")

                    Dim tmpStrRef As DocumentFormat.OpenXml.Drawing.Charts.StringReference = tmpCat.StringReference
                    Dim tmpNumRef As DocumentFormat.OpenXml.Drawing.Charts.NumberReference = tmpVal.NumberReference

                    If Not IsNothing(tmpStrRef) Then
                        AddRowIncrementToFormula(tmpStrRef.Formula, parRowsCount)
                    Else
                        ProcessingExcel.Log("tmpStrRef is nothing, search tmpNumRef...")

                        Dim tmpNumRefCat As DocumentFormat.OpenXml.Drawing.Charts.NumberReference = tmpCat.NumberReference
                        If Not IsNothing(tmpNumRefCat) Then
                            AddRowIncrementToFormula(tmpNumRefCat.Formula, parRowsCount)
                        Else
                            ProcessingExcel.Log("tmpNumRef is nothing too")
                        End If
                    End If
                    If Not IsNothing(tmpNumRef) Then
                        AddRowIncrementToFormula(tmpNumRef.Formula, parRowsCount)
                    Else
                        ProcessingExcel.Log("tmpNumRef is nothing")
                    End If

                    If Not IsNothing(tmpStrRef) And Not IsNothing(tmpNumRef) Then
                        Dim tmpStrCache As DocumentFormat.OpenXml.Drawing.Charts.StringCache = tmpStrRef.StringCache
                        Dim tmpNumCache As DocumentFormat.OpenXml.Drawing.Charts.NumberingCache = tmpNumRef.NumberingCache
                        If Not IsNothing(tmpStrCache) And Not IsNothing(tmpNumCache) Then
                            Dim tmpStrStartId As Integer = CInt(tmpStrCache.PointCount.Val.Value)
                            ProcessingExcel.Log("strStartId:" & tmpStrStartId.ToString())
                            Dim tmpNumStartId As Integer = CInt(tmpNumCache.PointCount.Val.Value)
                            ProcessingExcel.Log("numStartId:" & tmpNumStartId.ToString())

                            tmpStrCache.PointCount.Val.Value += parRowsCount
                            ProcessingExcel.Log("strCache.PointCount.Val.Value:" & tmpStrCache.PointCount.Val.Value.ToString())

                            tmpNumCache.PointCount.Val.Value += parRowsCount
                            ProcessingExcel.Log("numCache.PointCount.Val.Value:" & tmpNumCache.PointCount.Val.Value.ToString())
                        End If
                    End If
                Else
                    ProcessingExcel.Log("tmpCat is nothing")
                End If
            Next

            ProcessingExcel.Log("LineChartSeries count:" & chart.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.LineChartSeries)().Count.ToString())
            ' With parRowsCount zero or negative the loop below does not run, so no line series is
            ' added.
            If chart.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.LineChartSeries)().Count > 0 Then
                For i As Integer = 1 To parRowsCount
                    ' Last is queried again on each pass, so the copies chain. With a last series
                    ' of index 2 and parRowsCount 2, the first clone gets index 3 and the second,
                    ' copied from it, gets index 4.
                    Dim tmpSerLast As DocumentFormat.OpenXml.Drawing.Charts.LineChartSeries =
                        chart.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.LineChartSeries)().Last

                    ' CloneNode(True) is a deep copy, so the new series keeps the source's caches
                    ' and formatting; only the fields changed below differ.
                    Dim tmpSerNew As DocumentFormat.OpenXml.Drawing.Charts.LineChartSeries =
                        tmpSerLast.CloneNode(True)
                    ProcessingExcel.Log("clone last LineChartSeries: ok")

                    'increment Index, Order, SeriesText in series
                    tmpSerNew.Index.Val.Value += 1
                    tmpSerNew.Order.Val.Value += 1
                    If Not IsNothing(tmpSerNew.SeriesText.StringReference) Then
                        ' The series name reference moves down one row, and only when the name is
                        ' taken from a cell reference.
                        tmpSerNew.SeriesText.StringReference.Formula.Text = MyCell.CellReferenceIncrementRow(tmpSerNew.SeriesText.StringReference.Formula.Text, 1)
                    End If


                    Dim tmpCat As DocumentFormat.OpenXml.Drawing.Charts.CategoryAxisData = tmpSerNew.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.CategoryAxisData).FirstOrDefault
                    Dim tmpVal As DocumentFormat.OpenXml.Drawing.Charts.Values = tmpSerNew.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.Values).FirstOrDefault

                    If Not IsNothing(tmpCat) And Not IsNothing(tmpVal) Then
                        ProcessingExcel.Log("tmpCat: ok")
                        Dim tmpStrRef As DocumentFormat.OpenXml.Drawing.Charts.StringReference = tmpCat.StringReference
                        Dim tmpNumRef As DocumentFormat.OpenXml.Drawing.Charts.NumberReference = tmpVal.NumberReference

                        If Not IsNothing(tmpNumRef) Then
                            ' Only the value formula moves, via MyCell.CellFormulaIncrementRow
                            ' with start 0 and increment 1. The clone's category formula is left
                            ' as copied, so each added line reads the same category range as its
                            ' source.
                            tmpNumRef.Formula.Text = MyCell.CellFormulaIncrementRow(tmpNumRef.Formula.Text, 0, 1)
                        Else
                            ProcessingExcel.Log("tmpNumRef is nothing")
                        End If
                    Else
                        ProcessingExcel.Log("tmpCat is nothing")
                    End If

                    ' Inserting right after the current last series keeps the new series under the
                    ' same parent and makes it the last one for the next pass.
                    tmpSerLast.InsertAfterSelf(tmpSerNew)
                Next

            End If

        Catch ex As Exception
            result = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingExcel.Log("method MyChart.AddRowsToChart exception: " & ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Empties the string and number caches of every bar series by removing all their child
    ''' elements, the point count included. A category without a string reference, or values without
    ''' a number reference, makes the cache lookup throw; the catch logs it and the remaining series
    ''' are skipped.
    ''' </summary>
    Private Sub ClearChartCache()
        Try
            For Each tmpSer As DocumentFormat.OpenXml.Drawing.Charts.BarChartSeries In chart.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.BarChartSeries)()
                Dim tmpCat As DocumentFormat.OpenXml.Drawing.Charts.CategoryAxisData = tmpSer.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.CategoryAxisData).FirstOrDefault
                Dim tmpVal As DocumentFormat.OpenXml.Drawing.Charts.Values = tmpSer.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.Values).FirstOrDefault

                If Not IsNothing(tmpCat) And Not IsNothing(tmpVal) Then
                    Dim tmpStrRef As DocumentFormat.OpenXml.Drawing.Charts.StringReference = tmpCat.StringReference
                    Dim tmpNumRef As DocumentFormat.OpenXml.Drawing.Charts.NumberReference = tmpVal.NumberReference
                    Dim tmpStrCache As DocumentFormat.OpenXml.Drawing.Charts.StringCache = tmpStrRef.StringCache
                    Dim tmpNumCache As DocumentFormat.OpenXml.Drawing.Charts.NumberingCache = tmpNumRef.NumberingCache
                    If Not IsNothing(tmpStrCache) And Not IsNothing(tmpNumCache) Then
                        tmpStrCache.RemoveAllChildren()
                        tmpNumCache.RemoveAllChildren()
                        ProcessingExcel.Log("ClearChartCache: OK")
                    End If

                End If
            Next
        Catch ex As Exception
            ProcessingExcel.Log("method MyChart.ClearChartCache exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Extends the end row of a chart formula's range by parRowsCount, keeping the sheet name and
    ''' the start cell, and writes the result into parFormula.Text. Exceptions are logged and
    ''' rethrown to the caller.
    ''' </summary>
    Private Sub AddRowIncrementToFormula(ByRef parFormula As DocumentFormat.OpenXml.Drawing.Charts.Formula,
                                         parRowsCount As Integer)

        Try
            Dim sSheet As String = ""
            Dim sRange As String = ""
            Dim sRangeStart As String = ""
            Dim sRangeEnd As String = ""
            Dim sIncrementString As String = ""

            ' The sheet part is rejoined below with "!" exactly as MyCell.GetSheetName returns it.
            sSheet = MyCell.GetSheetName(parFormula.Text)
            sRange = MyCell.GetRangeName(parFormula.Text)
            ProcessingExcel.Log("sSheet:" & sSheet)
            ProcessingExcel.Log("sRange:" & sRange)

            ' These defaults cover a single-cell reference: its start and end are both that cell.
            sRangeStart = sRange
            sRangeEnd = sRange
            If MyCell.IsRange(sRange) Then
                sRangeStart = MyCell.GetRangeStartCellName(sRange)
                sRangeEnd = MyCell.GetRangeEndCellName(sRange)
            End If
            ProcessingExcel.Log("sRangeStart:" & sRangeStart)
            ProcessingExcel.Log("sRangeEnd:" & sRangeEnd)

            ' The digits of the end cell are its row number, and they are also the text that
            ' Replace searches for below.
            sIncrementString = GetSumbolsFromString(sRangeEnd)
            ProcessingExcel.Log("sIncrementString:" & sIncrementString)

            ProcessingExcel.Log("parFormula.Text (before):" & parFormula.Text)
            ' The end cell's row digits are replaced by their value plus parRowsCount, and the
            ' start cell is kept. With sRangeEnd "B10" and parRowsCount 3, the end becomes "B13".
            ' A single-cell reference comes out as a two-cell range, so "B10" gives "B10:B13". If
            ' the end cell has no digits, Integer.Parse throws, the catch logs it and passes it
            ' on to the caller, and parFormula.Text keeps its old value.
            parFormula.Text = sSheet & "!" & sRangeStart & ":" & Replace(sRangeEnd, sIncrementString, (Integer.Parse(sIncrementString) + parRowsCount).ToString(), 1)
            ProcessingExcel.Log("parFormula.Text (after):" & parFormula.Text)

        Catch ex As Exception
            ProcessingExcel.Log("method MyChart.AddRowIncrementToFormula exception: " & ex.Message)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Collects, in order, every character of parStr that IsNumeric accepts. For example, "B10"
    ''' gives "10" and "AB123" gives "123", while a string without digits gives "". The result is
    ''' used to pull the row number out of a cell name.
    ''' </summary>
    Private Function GetSumbolsFromString(parStr As String) As String
        Dim result As String = ""
        Dim i As Integer
        Try
            For i = 0 To parStr.Length - 1
                If IsNumeric(parStr.Substring(i, 1)) Then
                    result = result & parStr.Substring(i, 1)
                End If
            Next
        Catch ex As Exception
            ProcessingExcel.Log("method MyChart.GetSumbolsFromString exception: " & ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Rewrites a chart formula by passing its range part, with the start row and count, to
    ''' MyCell.CellFormulaIncrementRow and rejoining the result with the sheet name and "!". Unlike
    ''' AddRowIncrementToFormula, it logs and swallows exceptions, so a failure leaves the formula
    ''' unchanged and the caller is not told.
    ''' </summary>
    Private Sub IncrementRowIndexInFormula(ByRef parFormula As DocumentFormat.OpenXml.Drawing.Charts.Formula,
                                           parRowIndexStart As Integer,
                                           parIncrementCount As Integer)

        Try
            Dim sSheet As String = ""
            Dim sRange As String = ""

            sSheet = MyCell.GetSheetName(parFormula.Text)
            sRange = MyCell.GetRangeName(parFormula.Text)
            ProcessingExcel.Log("IncrementRowIndexInFormula, sSheet:" & sSheet & ", sRange:" & sRange)

            ProcessingExcel.Log("parFormula.Text (before):" & parFormula.Text)
            parFormula.Text = sSheet & "!" & MyCell.CellFormulaIncrementRow(sRange, parRowIndexStart, parIncrementCount)
            ProcessingExcel.Log("parFormula.Text (after):" & parFormula.Text)

        Catch ex As Exception
            ProcessingExcel.Log("method MyChart.IncrementRowIndexInFormula exception: " & ex.Message)
        End Try
    End Sub


End Class
