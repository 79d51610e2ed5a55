' Wraps one Word bookmark marker (start or end) from an Open XML document, renders it as an HTML
' span, maps such a span back to its marker, and edits the sibling content between a start and its
' matching end. The span id is "bs_" or "be_" plus the bookmark id, which SetFromHTMLElement
' parses to look the marker up again. Lookups by id go through the shared environment's document,
' searching the main body first, then header parts, then footer parts, then AlternateContent
' blocks in the body. The text operations walk only the siblings that follow the start marker
' inside its own parent. Errors are logged and turned into an empty result or an error code
' instead of being thrown.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports mshtml

Public Class MyBookmark
    ''' <summary>
    ''' The wrapped marker, a BookmarkStart or a BookmarkEnd; GetInnerText, DeleteInnerText and
    ''' Delete cast it to BookmarkStart, so they expect a start marker.
    ''' </summary>
    Public bookmark As OpenXmlElement = Nothing
    ''' <summary>
    ''' Supplies the settings read by GetAsHTML and the WordprocessingDocument searched by every id
    ''' lookup.
    ''' </summary>
    Dim environment As DocumentEnvironment = Nothing

    ''' <summary>
    ''' ByRef only lets the caller's variables be reassigned; the constructor just stores both
    ''' references.
    ''' </summary>
    Public Sub New(ByRef parEnvironment As DocumentEnvironment, ByRef parBookmark As OpenXmlElement)
        bookmark = parBookmark
        environment = parEnvironment
    End Sub

    ''' <summary>
    ''' Leaves bookmark and environment Nothing; GetAsHTML then returns an empty string.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Builds a span whose only content is "[" for a start or "]" for an end. For example, a start
    ''' with Id 5 and Name Intro, with the attribute setting class="bm", gives &lt;span class="bm"
    ''' id="bs_5" name="Intro"&gt;[&lt;/span&gt;. The result is a String held in an Object, and it
    ''' is "" when the field is Nothing or an exception occurs.
    ''' </summary>
    Public Function GetAsHTML() As Object
        Dim htmlResult As Object = ""

        Log("* method MyBookmark.GetAsHTML() * begin ")
        If bookmark Is Nothing Then
            Log("object is nothing!")
            Return htmlResult
        End If
        Try
            Dim bmkTextStart As String = "<span "
            Dim bmkTextEnd As String = "</span>"

            Dim id As String = ""
            Dim name As String = ""
            Dim typeBrace As String = ""

            ' The configured attribute is inserted unencoded between "<span " and " id=".
            Dim attrib As String = environment.settings.BookmarkTagAdditionalAttribute

            ' A marker that is neither a start nor an end leaves id, name and brace empty, giving
            ' a span with empty attributes and no content.
            If TypeOf bookmark Is BookmarkStart Then
                Dim bmkStart As BookmarkStart = bookmark

                id = "bs_" & bmkStart.Id.ToString
                name = bmkStart.Name.ToString
                typeBrace = "["
            ElseIf TypeOf bookmark Is BookmarkEnd Then
                Dim bmkEnd As BookmarkEnd = bookmark

                id = "be_" & bmkEnd.Id.ToString
                ' An end marker carries no name, so the name is taken from the start with the same
                ' id anywhere in the document, or stays "" if none exists.
                name = GetBookmarkNameById(bmkEnd.Id.ToString)
                typeBrace = "]"
            End If

            ' Id and name are HTML-encoded so quotes or angle brackets in a bookmark name cannot
            ' break out of the attribute values.
            htmlResult = bmkTextStart & attrib & " id=""" & System.Net.WebUtility.HtmlEncode(id) & """ name=""" & System.Net.WebUtility.HtmlEncode(name) & """>" & typeBrace & bmkTextEnd
        Catch ex As Exception
            Log("method MyBookmark.GetAsHTML() exception:" & ex.Message)
        End Try

        Return htmlResult
    End Function 'GetAsHTML


    ' Получение текст внутри стартового и закрывающего тегов
    Public Function GetInnerText() As String
        ' Concatenates the text of Run and bare Text siblings after the start, stopping at the end
        ' with the same id. Other sibling kinds contribute nothing, and the result is "" if no
        ' matching end exists or an exception occurs.
        GetInnerText = ""

        Try
            Dim parent As OpenXmlElement = bookmark.Parent

            ' This checks that a matching end exists anywhere the lookup searches, not that it is
            ' a sibling. If the end sits in another paragraph, the loop reads to the end of the
            ' parent.
            If Not GetBookmarkEndById(CType(bookmark, BookmarkStart).Id.ToString) Is Nothing Then
                Log("MyBookmark.GetInnerText: BookmarkEnd - OK")

                ' ToList takes a snapshot of the following siblings before the loop starts.
                For Each el As OpenXmlElement In bookmark.ElementsAfter.ToList


                    ' Ids are compared by their string values.
                    If TypeOf el Is BookmarkEnd AndAlso CType(el, BookmarkEnd).Id.Value = CType(bookmark, BookmarkStart).Id.Value Then
                        Log("MyBookmark.GetInnerText: element=BookmarkEnd")
                        Exit For
                    ElseIf TypeOf el Is Wordprocessing.Run Then
                        Log("MyBookmark.GetInnerText: element=Run")

                        ' Each Run's text comes from the MyRun wrapper rather than from its Text
                        ' children directly.
                        GetInnerText &= New MyRun(CType(el, Wordprocessing.Run), False).GetAsText
                    ElseIf TypeOf el Is Wordprocessing.Text Then
                        Log("MyBookmark.GetInnerText: element=Text")
                        GetInnerText &= CType(el, Wordprocessing.Text).Text
                    End If
                Next
            Else
                Log("MyBookmark.GetInnerText: BookmarkEnd not found!")
            End If

        Catch ex As Exception
            Log("method MyBookmark.GetInnerText() exception:" & ex.Message)
        End Try

    End Function 'GetInnerText

    ' Удаление текста в блоке или просто удаление текста
    ' удаляет все дескрипторы, находящиеся между закрывающим и открывающим дескрипторами
    Public Function DeleteInnerText() As String
        ' Returns "" on success or the shared exception code if removal fails.
        DeleteInnerText = ""

        Try
            ' Removal stops at the BookmarkEnd with this id, and only siblings are removed; ends
            ' of other bookmarks stay. If no end follows, everything after the start in the parent
            ' is removed.
            For Each el As OpenXmlElement In bookmark.ElementsAfter.ToList()
                ' The sibling list was snapshotted by ToList, so removing elements does not
                ' disturb the enumeration.
                If Not TypeOf el Is BookmarkEnd Then
                    el.Remove()
                    Log("Remove: OK")
                ElseIf CType(el, BookmarkEnd).Id.Value = CType(bookmark, BookmarkStart).Id.Value Then
                    Exit For
                End If
            Next
        Catch ex As Exception
            DeleteInnerText = Errors.FunctionErrors.ERR_000_EXCEPTION
            Log("method MyBookmark.DeleteInnerText exception: " & ex.Message)
        End Try
    End Function

    ' Удаление текста в блоке и самого блока и закрывающего дескриптора
    Public Function Delete() As String
        ' Returns "" on success or the shared exception code if any step throws.
        Delete = ""

        Try
            ' The start is removed only when its own BookmarkEnd is reached among its siblings;
            ' ends of other bookmarks stay. Otherwise the content is removed but the start stays.
            For Each el As OpenXmlElement In bookmark.ElementsAfter.ToList()
                If Not TypeOf el Is BookmarkEnd Then
                    el.Remove()
                    Log("Remove: OK")
                ElseIf CType(el, BookmarkEnd).Id.Value = CType(bookmark, BookmarkStart).Id.Value Then
                    ' Both markers are detached from the tree, but the field still references the
                    ' removed start.
                    el.Remove()
                    bookmark.Remove()
                    Exit For
                End If
            Next
        Catch ex As Exception
            Delete = Errors.FunctionErrors.ERR_000_EXCEPTION
            Log("method MyBookmark.Delete exception: " & ex.Message)
        End Try
    End Function

    ' Вставка текста в блок
    Public Function InsertText(parText As String) As String
        ' Builds one new run and inserts it directly after the marker, ahead of any existing
        ' content. Formatting is copied from the nearest preceding Run sibling or, failing that,
        ' from the paragraph mark's run properties. Returns "" or the shared exception code.
        InsertText = ""

        Dim arrParargaphs As String()
        Dim newRun As MyRun
        Dim header As String
        Dim corners As String()
        Dim currRun As Wordprocessing.Run

        Try
            newRun = New MyRun

            ' Finds the nearest earlier Run among the siblings, not necessarily the adjacent
            ' element.
            currRun = bookmark.PreviousSibling(Of Wordprocessing.Run)()
            If Not IsNothing(currRun) Then
                Log("Copy from Run")
                'Попытка получить параметры текста перед вставкой
                newRun.GetStyleFromRunProperties(currRun.RunProperties)
            Else
                Log("Copy from bookmark parent")
                ' A parent that is not a Paragraph makes the cast throw, so the method ends in its
                ' Catch and returns the error code.
                If Not IsNothing(CType(bookmark.Parent, Wordprocessing.Paragraph)) Then
                    If Not IsNothing(CType(bookmark.Parent, Wordprocessing.Paragraph).ParagraphProperties) Then
                        newRun.GetStyleFromParagraphMarkRunProperties(CType(bookmark.Parent, Wordprocessing.Paragraph).ParagraphProperties.ParagraphMarkRunProperties)
                    Else
                        Log("ParagraphProperties is empty")
                    End If
                Else
                    Log("Parent paragraph object is empty")
                End If

            End If

            Log("Copy properties: OK")

            ' Проверяем наличие параграфов

            arrParargaphs = parText.Split(vbCr)
            ' Only vbCr separates lines, so "A" & vbCr & "B" gives two pieces and takes the
            ' multi-line branch, while text broken only by vbLf stays one piece.
            Log("arrParargaphs.Length:" & arrParargaphs.Length.ToString)

            ' Если есть несколько параграфов
            If arrParargaphs.Length > 1 Then

                ' Counts kept lines so that a Break precedes every kept line except the first. For
                ' example, "A", "" and "B" become Text A, Break, Text B, because blank lines add
                ' no Break.
                Dim counter As Integer = 0
                For Each header In arrParargaphs
                    ' Если заголовок не пустой
                    If header.Replace(vbLf, "").Length > 0 Then

                        ' Если это не первая строка заголовка
                        If counter > 0 Then
                            newRun.run.Append(New Wordprocessing.Break())
                        End If
                        counter += 1

                        ' Tabs become TabChar elements between Text pieces, so "x" & vbTab & "y"
                        ' gives Text x, Tab, Text y, and a trailing tab leaves a final empty Text.
                        corners = header.Split(vbTab)

                        ' Вставляем раземеченный текст
                        For i As Integer = 0 To UBound(corners)
                            newRun.run.Append(New Wordprocessing.Text(corners(i)))
                            ' Вставляем разметку
                            If Not i = UBound(corners) Then
                                newRun.run.Append(New Wordprocessing.TabChar())
                            End If
                        Next
                    Else
                        ' Пропускаем пустые строки
                    End If
                Next
            Else
                ' Single-line input uses the same tab handling, and an empty parText yields one
                ' empty Text element.
                corners = parText.Split(vbTab)

                ' Вставляем раземеченный текст
                For i As Integer = 0 To UBound(corners)
                    newRun.run.Append(New Wordprocessing.Text(corners(i)))
                    ' Вставляем разметку
                    If Not i = UBound(corners) Then
                        newRun.run.Append(New Wordprocessing.TabChar())
                    End If
                Next
            End If

            ' Inserting right after the marker places the text inside the bookmark when the marker
            ' is a start. Repeated calls put the newest text first.
            bookmark.InsertAfterSelf(Of Wordprocessing.Run)(newRun.run)

        Catch ex As Exception
            InsertText = Errors.FunctionErrors.ERR_000_EXCEPTION
            Log("method MyBookmark.InsertText exception: " & ex.Message)
        End Try
    End Function

    ' Проверка наличия текста в блоке
    Private Function IsBookmarkTextEmpty() As Boolean
        ' Only the adjacent sibling is inspected: a start followed by an end, or by nothing,
        ' counts as empty, and so does an end preceded by a start. The marker ids are not
        ' compared.
        IsBookmarkTextEmpty = True

        If Not bookmark Is Nothing Then
            If TypeOf bookmark Is BookmarkStart Then
                Dim outerText As OpenXmlElement = bookmark.NextSibling
                If Not outerText Is Nothing Then
                    If Not TypeOf outerText Is BookmarkEnd Then
                        IsBookmarkTextEmpty = False
                    End If
                End If
            Else
                Dim outerText As OpenXmlElement = bookmark.PreviousSibling
                If Not outerText Is Nothing Then
                    If Not TypeOf outerText Is BookmarkStart Then
                        IsBookmarkTextEmpty = False
                    End If
                End If
            End If
        End If
    End Function


    ' Получение метки по ID
    Private Function GetBookmarkById(parId As String, ByRef parBookmark As OpenXmlElement, Optional parIsStart As Boolean = True) As String

        ' Passes the first matching marker out through parBookmark and returns the start's Name.
        ' For end lookups the return value stays "", since only starts carry a name. Ids are
        ' compared as strings, and the first match in search order wins.
        GetBookmarkById = ""

        parBookmark = Nothing

        Try
            ' Проверяем основной документ
            If parIsStart Then
                ' If ids are duplicated, FirstOrDefault keeps the first occurrence in document
                ' order.
                parBookmark = environment.document.MainDocumentPart.RootElement.Descendants(Of BookmarkStart)().Where(Function(bmk) bmk.Id.ToString = parId).FirstOrDefault()
            Else
                parBookmark = environment.document.MainDocumentPart.RootElement.Descendants(Of BookmarkEnd)().Where(Function(bmk) bmk.Id.ToString = parId).FirstOrDefault()
            End If

            If Not parBookmark Is Nothing Then
                ' Нашли в основном документе
                If TypeOf parBookmark Is BookmarkStart Then
                    GetBookmarkById = CType(parBookmark, BookmarkStart).Name
                End If

            Else ' Переходим к колонтитулам

                ' Проверяем все заголовки
                For Each objPart As HeaderPart In environment.document.MainDocumentPart.HeaderParts
                    If parIsStart Then
                        parBookmark = objPart.RootElement.Descendants(Of BookmarkStart)().Where(Function(bmk) bmk.Id.ToString = parId).FirstOrDefault()
                    Else
                        parBookmark = objPart.RootElement.Descendants(Of BookmarkEnd)().Where(Function(bmk) bmk.Id.ToString = parId).FirstOrDefault()
                    End If

                    If Not parBookmark Is Nothing Then
                        ' Нашли в этом колонтитуле
                        If TypeOf parBookmark Is BookmarkStart Then
                            GetBookmarkById = CType(parBookmark, BookmarkStart).Name
                        End If
                        ' The search stops at the first header part containing a match, so later
                        ' header parts are not examined.
                        Exit For
                    End If
                Next

                ' Проверяем все футеры
                If parBookmark Is Nothing Then
                    For Each objPart As FooterPart In environment.document.MainDocumentPart.FooterParts
                        If parIsStart Then
                            parBookmark = objPart.RootElement.Descendants(Of BookmarkStart)().Where(Function(bmk) bmk.Id.ToString = parId).FirstOrDefault()
                        Else
                            parBookmark = objPart.RootElement.Descendants(Of BookmarkEnd)().Where(Function(bmk) bmk.Id.ToString = parId).FirstOrDefault()
                        End If

                        If Not parBookmark Is Nothing Then
                            ' Нашли в этом колонтитуле
                            If TypeOf parBookmark Is BookmarkStart Then
                                GetBookmarkById = CType(parBookmark, BookmarkStart).Name
                            End If
                            Exit For
                        End If
                    Next
                End If

                ' Проверяем строки таблиц
                If parBookmark Is Nothing Then
                    ' The Count check only skips the loop when the body has no AlternateContent
                    ' elements.
                    If environment.document.MainDocumentPart.RootElement.Descendants(Of AlternateContent)().Count > 0 Then
                        For Each altContent As AlternateContent In environment.document.MainDocumentPart.RootElement.Descendants(Of AlternateContent)
                            If parIsStart Then
                                parBookmark = altContent.Descendants(Of BookmarkStart)().Where(Function(bmk) bmk.Id.ToString = parId).FirstOrDefault()
                            Else
                                parBookmark = altContent.Descendants(Of BookmarkEnd)().Where(Function(bmk) bmk.Id.ToString = parId).FirstOrDefault()
                            End If

                            If Not parBookmark Is Nothing Then
                                ' Нашли в строке таблицы
                                If TypeOf parBookmark Is BookmarkStart Then
                                    GetBookmarkById = CType(parBookmark, BookmarkStart).Name
                                End If
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            Log("method MyBookmark.GetBookmarkById() exception:" & ex.Message)
        End Try
    End Function

    ' Получение названия дескриптора по ID
    Private Function GetBookmarkNameById(parId As String) As String
        GetBookmarkNameById = ""

        Dim bmkStart As BookmarkStart
        Try
            ' The default parIsStart searches start markers, so the name is "" when only an end
            ' with this id exists.
            GetBookmarkNameById = GetBookmarkById(parId, bmkStart)
            Log("method MyBookmark.GetBookmarkById(" & parId & "):" & GetBookmarkNameById)

        Catch ex As Exception
            Log("method MyBookmark.GetBookmarkNameById() exception:" & ex.Message)
        End Try

    End Function

    Private Function GetBookmarkStartById(parId As String) As BookmarkStart
        GetBookmarkStartById = Nothing

        Try
            ' Passing the function's own return variable ByRef lets GetBookmarkById write the
            ' found start into it, and VB converts the element back to BookmarkStart on return.
            GetBookmarkById(parId, GetBookmarkStartById)
        Catch ex As Exception
            Log("method MyBookmark.GetBookmarkStartById() exception:" & ex.Message)
        End Try

    End Function

    Private Function GetBookmarkEndById(parId As String) As BookmarkEnd
        GetBookmarkEndById = Nothing

        Try
            ' With parIsStart False only end markers are searched, so the element written back is
            ' a BookmarkEnd.
            GetBookmarkById(parId, GetBookmarkEndById, False)
        Catch ex As Exception
            Log("method MyBookmark.GetBookmarkEndById() exception:" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Maps a span id back to its marker, for example "bs_12" to the start with id 12 and "be_12"
    ''' to its end, then removes that marker from parParent. An id with neither prefix leaves the
    ''' field unchanged, and that value is what RemoveChild receives.
    ''' </summary>
    Public Sub SetFromHTMLElement(ByRef parElement As IHTMLElement, ByRef parParent As OpenXmlElement)
        Try
            If parElement.id.StartsWith("bs_") Then
                bookmark = GetBookmarkStartById(parElement.id.Replace("bs_", ""))
            End If
            If parElement.id.StartsWith("be_") Then
                bookmark = GetBookmarkEndById(parElement.id.Replace("be_", ""))
            End If
            parParent.RemoveChild(Of OpenXmlElement)(bookmark)
        Catch ex As Exception
            Log("method MyBookmark.SetFromHTMLElement() exception:" & ex.Message)
        End Try
    End Sub

End Class
