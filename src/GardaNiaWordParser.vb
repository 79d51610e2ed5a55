' Converts Word tables and text formatting from the Open XML SDK object model into HTML and CSS
' strings, and turns text styles read from mshtml elements back into Open XML properties. MyTable
' walks a table's rows and cells and builds each cell's inline style from its cell properties and
' merged border styles. It hands paragraphs to MyParagraph and nested tables to a new MyTable,
' passing on the same environment and header flag. MyTextStyle holds nine CSS-like text values,
' where an empty string means unset, and emits them as CSS text or as new RunProperties or
' ParagraphProperties. Errors are logged through ProcessingWord.Log and become empty or partial
' results instead of being raised.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing


Public Class MyTable

    ''' <summary>
    ''' Never read here except to pass unchanged to every nested MyParagraph and MyTable built by
    ''' GetAsHTML.
    ''' </summary>
    Public environment As DocumentEnvironment
    Public table As Table = Nothing
    ''' <summary>
    ''' Passed on to nested paragraphs and tables so that the whole tree of a table shares one
    ''' header setting.
    ''' </summary>
    Dim isInHeader As Boolean = False


    Public Sub New(ByRef parEnvironment As DocumentEnvironment, ByRef parTable As Table, ByVal parIsInHeader As Boolean)
        environment = parEnvironment
        table = parTable
        isInHeader = parIsInHeader
    End Sub

    ''' <summary>
    ''' A Nothing container yields a default MyBorderStyle. Otherwise each child element is fed in
    ''' turn to SetFromOpenXMLElement. If an exception occurs, the style built so far is returned.
    ''' </summary>
    Public Function GetBordersStyle(ByRef parBordersElements As OpenXmlElement) As MyBorderStyle
        Dim style As New MyBorderStyle
        Try
            If parBordersElements IsNot Nothing Then
                For Each element As OpenXmlElement In parBordersElements.ChildElements
                    style.SetFromOpenXMLElement(element)
                Next
            End If
        Catch ex As Exception
            ProcessingWord.Log("method MyTable.GetBordersStyle() exception: " & ex.Message)
        End Try

        Return style
    End Function

    ''' <summary>
    ''' Produces a CSS declaration string such as "background-color:#D9D9D9;vertical-align:middle;".
    ''' Width elements and any other child types add nothing. A Nothing argument throws inside the
    ''' Try, so the result is "", but GetAsHTML only calls this when the cell has properties.
    ''' </summary>
    Public Function GetStyleFromCellProperties(ByRef parCellProperties As TableCellProperties) As String
        Dim result As String = ""
        Try
            For Each element In parCellProperties.ChildElements
                ProcessingWord.Log("GetStyleFromCellProperties, TypeName(element):" & TypeName(element))
                If TypeOf (element) Is TableCellWidth Then
                ElseIf TypeOf (element) Is Shading Then
                    ' A fill that is empty or "auto" in any letter case adds no background. Any
                    ' other fill is written with a leading "#".
                    If Not (CType(element, Shading).Fill.ToString = "" Or CType(element, Shading).Fill.ToString.ToLower() = "auto") Then
                        result &= "background-color:#" & CType(element, Shading).Fill.ToString & ";"
                        ProcessingWord.Log("set background-color:" & CType(element, Shading).Fill.ToString)
                    End If
                ElseIf TypeOf (element) Is TableCellVerticalAlignment Then
                    ' Word's "center" is CSS's "middle".
                    result &= "vertical-align:" & Replace(CType(element, TableCellVerticalAlignment).Val.ToString, "center", "middle") & ";"

                End If
            Next
        Catch ex As Exception
            ProcessingWord.Log("GetStyleFromCellProperties exception: " & ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' The table as a &lt;table&gt; with a &lt;tr&gt; per row and a &lt;td&gt; per cell. A cell's style is
    ''' its shading and alignment CSS and its borders, falling back to the table's borders.
    ''' </summary>
    Public Function GetAsHTML(Optional parProcessingNumbering As Boolean = False) As String
        ' Stays "" unless the whole table converts. An exception anywhere discards all HTML built
        ' so far rather than returning a partial table.
        Dim result As String = ""
        Try
            Dim tableBordersElement As OpenXmlElement = Nothing
            ' A table without TableProperties leaves the borders element as Nothing, so
            ' tableBorders is a default style and cells rely only on their own borders.
            If table.GetFirstChild(Of TableProperties)() IsNot Nothing Then
                tableBordersElement = table.GetFirstChild(Of TableProperties)().TableBorders
            End If
            Dim tableBorders As MyBorderStyle = GetBordersStyle(tableBordersElement)

            Dim html As String = "<table>"
            For Each row As TableRow In table.Elements(Of TableRow)()
                html &= "<tr>"
                For Each cell As TableCell In row.Elements(Of TableCell)()
                    Dim cellStyle As String = ""
                    Dim cellBordersElement As OpenXmlElement = Nothing
                    If cell.TableCellProperties IsNot Nothing Then
                        ' The shading and alignment CSS comes first and the border CSS is appended
                        ' after it, so both share one style attribute.
                        cellStyle = GetStyleFromCellProperties(cell.TableCellProperties)
                        cellBordersElement = cell.TableCellProperties.TableCellBorders
                    End If
                    Dim cellBorders As MyBorderStyle = GetBordersStyle(cellBordersElement)
                    ' Must run after the cell's own borders are read so that cell values win and
                    ' only the empty ones are taken from the table.
                    cellBorders.SetEmptyValuesFromParent(tableBorders)
                    cellStyle &= cellBorders.GetAsCSSText()

                    html &= "<td style=""" & cellStyle & """>"
                    ' Only paragraphs and tables inside the cell produce output. Other children,
                    ' such as the cell properties element, are skipped.
                    For Each element As OpenXmlElement In cell.ChildElements
                        If TypeOf element Is Paragraph Then
                            html &= New MyParagraph(environment, element, isInHeader).GetAsHTML(parProcessingNumbering)
                        ElseIf TypeOf element Is Table Then
                            ' Nested tables recurse with a fresh MyTable, so their borders fall
                            ' back to the nested table's own borders, not to the outer table's.
                            html &= New MyTable(environment, element, isInHeader).GetAsHTML(parProcessingNumbering)
                        End If
                    Next
                    html &= "</td>"
                Next
                html &= "</tr>"
            Next
            result = html & "</table>"
        Catch ex As Exception
            ProcessingWord.Log("method MyTable.GetAsHTML exception: " & ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns "" on success or ERR_000_EXCEPTION on failure. The new row is handed back through
    ''' parInsertedTableRow, and whatever that argument held before is replaced. A table with no
    ''' rows makes Last throw, so the error code is returned and nothing is appended.
    ''' </summary>
    Public Function InsertRow(ByRef parInsertedTableRow As TableRow) As String
        Dim result As String = ""
        Try
            Dim lastRow As TableRow = table.Elements(Of TableRow).Last
            parInsertedTableRow = New TableRow
            ProcessingWord.Log("New row: OK")
            ' Only the cells are copied, not the last row's TableRowProperties. Each clone keeps
            ' its cell and paragraph properties but loses its runs and drawings. Bookmark markers
            ' are not runs, so they stay in the clones.
            For Each source_cell As TableCell In lastRow.Elements(Of TableCell)
                Dim cloned_cell As TableCell = source_cell.CloneNode(True)
                ProcessingWord.Log("Clone cell: OK")
                RemoveAllFromCell(cloned_cell)
                ProcessingWord.Log("Clear cell: OK")
                parInsertedTableRow.AppendChild(cloned_cell)
                ProcessingWord.Log("Add cell to row: OK")
                ' Removing bookmarks from the source cell after cloning moves them into the new
                ' row instead of duplicating them. As a result, the bookmarks end up marking the
                ' newest last row. If an exception occurs partway, some source cells have already
                ' lost their bookmarks and the new row is not appended.
                RemoveBookmarkFromCell(source_cell)
                ProcessingWord.Log("Remove bookmark from source row: OK")
            Next
            table.AppendChild(parInsertedTableRow)
            ProcessingWord.Log("Append new rot to table: OK")
        Catch ex As Exception
            result = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingWord.Log("method MyTable.InsertRow exception: " & ex.Message)
        End Try
        Return result
    End Function

    Private Sub RemoveBookmarkFromCell(ByRef parCell As TableCell)
        ' ToList takes a snapshot first, because removing nodes while enumerating the live
        ' Descendants sequence would change the tree being walked.
        For Each bookmark_start As BookmarkStart In parCell.Descendants(Of BookmarkStart).ToList()
            bookmark_start.Remove()
        Next
        For Each bookmark_end As BookmarkEnd In parCell.Descendants(Of BookmarkEnd).ToList()
            bookmark_end.Remove()
        Next
    End Sub

    ''' <summary>
    ''' Clears content but keeps the paragraphs, so the cell still ends with a paragraph as Word
    ''' requires.
    ''' </summary>
    Private Sub RemoveAllFromCell(ByRef parCell As TableCell)
        For Each element As DocumentFormat.OpenXml.Wordprocessing.Drawing In parCell.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Drawing).ToList()
            element.Remove()
        Next
        ' Runs are removed after drawings. Any drawing still inside a run would go with it anyway,
        ' and the ToList snapshot keeps the removal loop stable.
        For Each element As DocumentFormat.OpenXml.Wordprocessing.Run In parCell.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Run).ToList()
            element.Remove()
        Next
    End Sub

End Class

''' <summary>
''' Each field holds a CSS value as text, and "" means unset. GetAsCSSText and GetAsOpenXmlElement
''' both skip unset values.
''' </summary>
Public Class MyTextStyle
    Private font_family As String = ""
    Private font_weight As String = ""
    Private font_style As String = ""
    Private font_size As String = ""
    Private font_color As String = ""
    Private text_decoration As String = ""
    Private text_align As String = ""
    Private padding_bottom As String = ""
    Private padding_top As String = ""



    Public Sub New()
        'default constructor
    End Sub

    Public Sub New(ByRef parPropertiesObject As OpenXmlElement)
        If parPropertiesObject IsNot Nothing Then
            GetFromObject(parPropertiesObject)
        End If
    End Sub

    ''' <summary>
    ''' Copies every value from parSource first, then lets parPropertiesObject override only the
    ''' properties it contains. This gives style inheritance. A Nothing object just logs in
    ''' GetFromObject and leaves the copy in place.
    ''' </summary>
    Public Sub New(ByRef parPropertiesObject As OpenXmlElement, parSource As MyTextStyle) 'copy constructor
        InitParent(parSource)
        GetFromObject(parPropertiesObject)
    End Sub

    Public Sub InitParent(parSource As MyTextStyle)
        font_family = parSource.font_family
        font_weight = parSource.font_weight
        font_style = parSource.font_style
        font_size = parSource.font_size
        font_color = parSource.font_color
        text_decoration = parSource.text_decoration
        text_align = parSource.text_align
        padding_bottom = parSource.padding_bottom
        padding_top = parSource.padding_top
    End Sub

    ''' <summary>
    ''' Sets only the fields whose elements are present and leaves the others as they were, which
    ''' the copy constructor relies on. An exception stops the loop, and fields already set are
    ''' kept.
    ''' </summary>
    Public Sub GetFromObject(parPropertiesObject As OpenXmlElement)
        If parPropertiesObject Is Nothing Then
            ProcessingWord.Log("method MyTextStyle.GetFromObject() error: parPropertiesObject is empty!")
            Exit Sub
        End If
        Try
            For Each element In parPropertiesObject.ChildElements
                If TypeOf (element) Is RunFonts Then
                    If Not (IsNothing((CType(element, RunFonts).Ascii))) Then
                        ' Only the ASCII font name is taken. The HighAnsi and ComplexScript names
                        ' are not read.
                        font_family = CType(element, RunFonts).Ascii.ToString
                    End If
                ElseIf TypeOf (element) Is Bold Then
                    ' A bold element set to false turns off the bold of a style.
                    font_weight = If(CType(element, Bold).Val Is Nothing OrElse CType(element, Bold).Val.Value, "bold", "normal")
                ElseIf TypeOf (element) Is Italic Then
                    font_style = "italic"
                ElseIf TypeOf (element) Is Color Then
                    If Not (IsNothing((CType(element, Color).Val))) Then
                        font_color = CType(element, Color).Val.ToString
                    End If
                ElseIf TypeOf (element) Is FontSize Then
                    If Not (IsNothing((CType(element, FontSize).Val))) Then
                        ' Open XML sizes are half-points. For example, "24" becomes 24 / 2 + 5 =
                        ' "17".
                        font_size = ConvertToHtmlFontSize(CType(element, FontSize).Val.ToString)
                    End If
                ElseIf TypeOf (element) Is FontSizeComplexScript Then
                ElseIf TypeOf (element) Is Underline Then
                    ' An underline set to None clears any inherited decoration. Every other
                    ' underline value, including double or dotted, becomes plain "underline".
                    text_decoration = If(CType(element, Underline).Val IsNot Nothing AndAlso CType(element, Underline).Val.Value = UnderlineValues.None, "", "underline")
                ElseIf TypeOf (element) Is Justification Then
                    If Not (IsNothing((CType(element, Justification).Val))) Then
                        ' Word's "both" is CSS's "justify".
                        text_align = Replace(CType(element, Justification).Val.ToString, "both", "justify")
                    End If
                ElseIf TypeOf (element) Is SpacingBetweenLines Then
                    If ((CType(element, SpacingBetweenLines).After) IsNot Nothing) Then
                        ' For example, an After of "240" becomes 240 / 24 = "10". Non-integer text
                        ' is stored unchanged.
                        padding_bottom = ScaleIntegerString(CType(element, SpacingBetweenLines).After.Value, 24)
                    End If
                    If ((CType(element, SpacingBetweenLines).Before) IsNot Nothing) Then
                        padding_top = ScaleIntegerString(CType(element, SpacingBetweenLines).Before.Value, 24)
                    End If
                End If
            Next
        Catch ex As Exception
            ProcessingWord.Log("MyTextStyle.GetFromObject exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites all nine fields whenever the element has a style, including values the HTML left
    ''' empty. A Nothing element throws inside the Try and is only logged.
    ''' </summary>
    Public Sub SetFromHTMLElement(ByRef parElement As mshtml.IHTMLElement)
        Try
            If parElement.style IsNot Nothing Then
                font_family = parElement.style.fontFamily
                font_weight = parElement.style.fontWeight
                font_style = parElement.style.fontStyle
                font_size = CType(parElement.style.fontSize, String)
                font_color = CType(parElement.style.color, String)
                text_decoration = parElement.style.textDecoration
                text_align = parElement.style.textAlign
                padding_bottom = CType(parElement.style.paddingBottom, String)
                padding_top = CType(parElement.style.paddingTop, String)
            End If
        Catch ex As Exception
            ProcessingWord.Log("MyTextStyle.GetFromHTMLElement exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Emits declarations in a fixed order. For example, weight "bold" and size "17" give
    ''' "font-weight:bold;font-size:17;". The color is passed through GetHtmlColor to add the "#".
    ''' </summary>
    Public Function GetAsCSSText() As String
        Dim result As String = ""
        If Not (font_family = "") Then
            result &= "font-family:" & font_family & ";"
        End If
        If Not (font_weight = "") Then
            result &= "font-weight:" & font_weight & ";"
        End If
        If Not (font_style = "") Then
            result &= "font-style:" & font_style & ";"
        End If
        If Not (font_color = "") Then
            result &= "color:" & GetHtmlColor(font_color) & ";"
        End If
        If Not (font_size = "") Then
            result &= "font-size:" & font_size & ";"
        End If
        If Not (text_decoration = "") Then
            result &= "text-decoration:" & text_decoration & ";"
        End If
        If Not (text_align = "") Then
            result &= "text-align:" & text_align & ";"
        End If
        If Not (padding_bottom = "") Then
            result &= "padding-bottom:" & padding_bottom & ";"
        End If
        If Not (padding_top = "") Then
            result &= "padding-top:" & padding_top & ";"
        End If
        Return result
    End Function

    ''' <summary>
    ''' "run" in any letter case builds RunProperties, and any other text builds
    ''' ParagraphProperties. On an exception, the elements appended so far are still returned.
    ''' </summary>
    Public Function GetAsOpenXmlElement(parType As String) As OpenXmlElement
        Dim textProperties As OpenXmlElement
        If parType.ToLower() = "run" Then
            textProperties = New RunProperties()
        Else 'paragraph
            textProperties = New ParagraphProperties()
        End If
        Try
            If Not (font_family = "") Then
                textProperties.Append(New OpenXmlElement() {New RunFonts() With {.Ascii = font_family, .HighAnsi = font_family, .ComplexScript = font_family}})
            End If
            ' Any weight other than empty or "normal" (in any letter case), for example "700",
            ' adds a Bold element.
            If Not (font_weight = "" Or font_weight.ToLower() = "normal") Then
                textProperties.Append(New OpenXmlElement() {New Bold()})
            End If
            If Not (font_style = "") Then
                textProperties.Append(New OpenXmlElement() {New Italic()})
            End If
            If Not (font_color = "") Then
                ' CSS "#FF0000" becomes the Open XML value "FF0000".
                textProperties.Append(New OpenXmlElement() {New Color() With {.Val = Replace(font_color, "#", "")}})
            End If
            If Not (font_size = "") Then
                ' For example, "17px" is stripped to "17" and becomes (17 - 5) * 2 = "24"
                ' half-points.
                textProperties.Append(New OpenXmlElement() {New FontSize() With {.Val = ConvertToOpenXMLFontSize(font_size)}})
            End If
            If Not (text_decoration = "") Then
                ' Every non-empty decoration maps to a single underline.
                textProperties.Append(New OpenXmlElement() {New Underline() With {.Val = UnderlineValues.Single}})
            End If
            If Not (text_align = "") Then
                ' Only left, right and center produce a Justification. Any other value, such as
                ' "justify", adds nothing.
                Select Case text_align.ToLower
                    Case "left"
                        textProperties.Append(New OpenXmlElement() {New Justification() With {.Val = JustificationValues.Left}})
                    Case "right"
                        textProperties.Append(New OpenXmlElement() {New Justification() With {.Val = JustificationValues.Right}})
                    Case "center"
                        textProperties.Append(New OpenXmlElement() {New Justification() With {.Val = JustificationValues.Center}})
                End Select
            End If

            ' Both paddings go into one spacing element.
            If Not (padding_bottom = "") Then
                textProperties.Append(New OpenXmlElement() {New SpacingBetweenLines() With {.After = MultiplicationIntegerString(padding_bottom, 24)}})
            End If
            If Not (padding_top = "") Then
                ' Reuses the spacing element that the bottom padding may have just created, so
                ' Before and After end up in one element. For example, "10px" becomes "240".
                If textProperties.GetFirstChild(Of SpacingBetweenLines)() Is Nothing Then textProperties.Append(New SpacingBetweenLines())
                textProperties.GetFirstChild(Of SpacingBetweenLines)().Before = MultiplicationIntegerString(padding_top, 24)
            End If

        Catch ex As Exception
            ProcessingWord.Log("MyTextStyle.GetFromObject exception: " & ex.Message)
        End Try
        Return textProperties
    End Function

    ''' <summary>
    ''' Integer-divides by parScale with rounding, where .NET rounds midpoints to even. For example,
    ''' "252" with scale 24 is 10.5 and gives "10". A scale of 0 returns the text unchanged to avoid
    ''' dividing by zero.
    ''' </summary>
    Function ScaleIntegerString(ByVal parValue As String, ByVal parScale As Integer) As String
        Dim result As String = parValue
        If parScale = 0 Then
            Return result
        End If
        Dim n As Integer
        If Int32.TryParse(result, n) Then
            n = CInt(System.Math.Round(n / parScale, 0))
            result = n
        End If
        Return result
    End Function

    ''' <summary>
    ''' This is the reverse of ScaleIntegerString. "10" or "10px" with scale 24 gives "240". Only
    ''' plain integer text, in pixels or without a unit, is converted; anything else passes
    ''' through unchanged.
    ''' </summary>
    Function MultiplicationIntegerString(ByVal parValue As String, ByVal parScale As Integer) As String
        Dim result As String = parValue
        If parScale = 0 Then
            Return result
        End If
        Dim n As Integer
        ' Lowercasing first makes "PX" count as a pixel suffix too.
        If Int32.TryParse(Replace(result.ToLower(), "px", ""), n) Then
            n = System.Math.Round(n * parScale, 0)
            result = n
        End If
        Return result
    End Function

    ''' <summary>
    ''' "auto" in any letter case gives "". Any other value gets a "#" prefix, so "1F3864" becomes
    ''' "#1F3864".
    ''' </summary>
    Public Shared Function GetHtmlColor(parColor As String) As String
        Dim result As String = ""
        If Not (parColor.ToLower() = "auto") Then
            result = "#" & parColor
        End If
        Return result
    End Function

    ''' <summary>
    ''' Non-integer text, such as "small", is returned unchanged.
    ''' </summary>
    Shared Function ConvertToHtmlFontSize(ByVal parFontSize As String) As String
        Dim result As String = parFontSize
        Dim size As Integer
        If Int32.TryParse(result, size) Then
            result = System.Math.Round(size / 2, 0) + 5
        End If
        Return result
    End Function

    Shared Function ConvertToOpenXMLFontSize(ByVal parFontSize As String) As String
        ' Everything but digits is stripped first, so "17px" becomes "17" before parsing. With no
        ' digits at all, the parse fails and "" is returned.
        Dim result As String = RemoveNotNumberSymbols(parFontSize)
        result = Replace(result.ToLower(), "px", "")
        Dim lenght As Integer
        If Int32.TryParse(result, lenght) Then
            result = System.Math.Round((lenght - 5) * 2, 0)
        End If
        Return result
    End Function

    Shared Function RemoveNotNumberSymbols(ByVal parSourceText As String) As String
        Dim result As String = ""
        For i As Integer = 0 To parSourceText.Length - 1
            If Char.IsNumber(parSourceText(i)) Then
                result &= parSourceText(i)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Uses 12700 EMU per point with integer division. For example, "38100" gives "3", and text
    ''' that is not an integer gives "".
    ''' </summary>
    Shared Function ConvertEMUtoPt(ByVal parValue As String) As String
        Dim result As String = ""
        Dim lenght_position As Integer
        If Int32.TryParse(parValue, lenght_position) Then
            result = lenght_position \ 12700
        End If
        Return result
    End Function

    ''' <summary>
    ''' Uses 360000 EMU per centimetre with integer division, so any remainder is dropped. For
    ''' example, 720000 gives 2.
    ''' </summary>
    Shared Function ConvertEMUtoCm(ByVal parValue As Integer) As Integer
        Dim result As Integer = 0
        Dim lenght_position As Integer
        If Int32.TryParse(parValue, lenght_position) Then
            result = lenght_position \ 360000
        End If
        Return result
    End Function


End Class
