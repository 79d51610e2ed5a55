' Reads a Word package, collects every named bookmark from the main document, header and footer
' parts, and lets callers read, clear, delete or fill those bookmarks by name. Lookups go through
' a name-to-BookmarkStart dictionary built once by the constructor; text, HTML and picture inserts
' then work on the element found there. Each successful insert records the name, so callers can
' later ask which bookmarks were filled and which were not. Results are returned as strings: an
' empty string is treated as success, and failures return an error code from
' Errors.FunctionErrors. Exceptions are logged and turned into such codes rather than thrown.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports system.IO
Imports System.Text

''' <summary>
''' Holds one BookmarkStart per distinct name in bookmarks, the same names in discovery order in
''' bookmarksNames, and the names filled so far in bookmarksInsertedNames; the environment passed in
''' supplies the open document that all parts are read from.
''' </summary>
Public Class MyBookmarksList

    'parent object
    Private environment As DocumentEnvironment

    'all bookmarks in the document
    Private bookmarks As IDictionary(Of String, BookmarkStart)

    'names of all bookmarks
    Private bookmarksNames As List(Of String)

    'names of bookmarks with inserted data
    Private bookmarksInsertedNames As List(Of String)

#Region "*   constructor   *"

    ''' <summary>
    ''' Builds the lookup in a fixed order: main document, then every header part, then every footer
    ''' part. When a name occurs more than once, the first BookmarkStart found is kept and later
    ''' ones are only logged, so a main-document bookmark hides a header one with the same name.
    ''' </summary>
    Public Sub New(ByRef parEnvironment As DocumentEnvironment)

        Me.environment = parEnvironment

        ProcessingWord.Log("* method MyBookmarkList.New")

        Try

            Me.bookmarks = New Dictionary(Of String, BookmarkStart)
            Me.bookmarksNames = New List(Of String)
            Me.bookmarksInsertedNames = New List(Of String)

            ProcessingWord.LOG("search bookmark in MainDocumentPart...")
            ProcessingWord.LOG("environment.document.MainDocumentPart.RootElement.Descendants(Of BookmarkStart)().Count:" + environment.document.MainDocumentPart.RootElement.Descendants(Of BookmarkStart)().Count.ToString())

            'get all bookmarks in the MainDocumentPart
            If environment.document.MainDocumentPart.RootElement.Descendants(Of BookmarkStart)().Count > 0 Then
                For Each Bookmark As BookmarkStart In environment.document.MainDocumentPart.RootElement.Descendants(Of BookmarkStart)()
                    ' The dictionary check keeps bookmarks and bookmarksNames aligned: a name
                    ' enters both or neither.
                    If Not bookmarks.ContainsKey(Bookmark.Name.ToString) Then
                        bookmarks.Add(Bookmark.Name.ToString(), Bookmark)
                        bookmarksNames.Add(Bookmark.Name.ToString())
                    End If
                    ProcessingWord.Log("bookmark name: [" + Bookmark.Name.ToString + "]")
                Next
            End If

            'get all bookmarks in the HeaderParts
            ProcessingWord.Log("search bookmark in HeaderParts...")
            ' Header and footer loops repeat the main-document logic, so their bookmarks share the
            ' same name space and are reachable through the same public methods.
            For Each CurHeader As HeaderPart In environment.document.MainDocumentPart.HeaderParts
                If CurHeader.RootElement.Descendants(Of BookmarkStart)().Count > 0 Then
                    For Each Bookmark As BookmarkStart In CurHeader.RootElement.Descendants(Of BookmarkStart)()
                        If Not bookmarks.ContainsKey(Bookmark.Name.ToString) Then
                            bookmarks.Add(Bookmark.Name.ToString(), Bookmark)
                            bookmarksNames.Add(Bookmark.Name.ToString())
                        End If
                        ProcessingWord.Log("bookmark name: [" + Bookmark.Name.ToString + "]")
                    Next
                End If
            Next

            'get all bookmarks in the FooterParts
            ProcessingWord.Log("search bookmark in FooterParts...")
            For Each CurFooter As FooterPart In environment.document.MainDocumentPart.FooterParts
                If CurFooter.RootElement.Descendants(Of BookmarkStart)().Count > 0 Then
                    For Each Bookmark As BookmarkStart In CurFooter.RootElement.Descendants(Of BookmarkStart)()
                        If Not bookmarks.ContainsKey(Bookmark.Name.ToString) Then
                            bookmarks.Add(Bookmark.Name.ToString(), Bookmark)
                            bookmarksNames.Add(Bookmark.Name.ToString())
                        End If
                        ProcessingWord.Log("bookmark name: [" + Bookmark.Name.ToString + "]")
                    Next
                End If
            Next

            ' Bookmarks inside embedded objects are not searched, so they are never found by name.
            ProcessingWord.Log("search bookmark in embeded objects... skip")

            ProcessingWord.Log("MyBookmarkList.New: OK")

        Catch ex As Exception
            ' An exception here leaves the collections holding whatever had been gathered before
            ' it, and callers see only that partial set.
            ProcessingWord.Log("MyBookmarkList.New exception: " + ex.Message)
        End Try

    End Sub

#End Region

#Region "*   public  *"

    ''' <summary>
    ''' Fills parBookmarksIDs and parBookmarksTexts with matching lists joined by parSep, so the
    ''' n-th text belongs to the n-th name. Example: names A, _GoBack, B with sep "|" give IDs "A|B"
    ''' and texts "textA|textB". Returns an empty string on success.
    ''' </summary>
    Public Function GetAllBookmarks(ByRef parBookmarksIDs As String, ByRef parBookmarksTexts As String, ByVal parSep As String) As String
        Dim sResult As String = ""

        ProcessingWord.Log("* method MyBookmarkList.GetAllBookmarks")
        Try

            ' When no bookmarks were found, the error code is returned and both ByRef strings keep
            ' the values the caller passed in, because they are only cleared after this check.
            If bookmarks.Count = 0 Then
                sResult = Errors.FunctionErrors.ERR_008_BOOKMARKS_NOT_FOUND
                ProcessingWord.Log("MyBookmarkList.GetAllBookmarks: " + sResult)
                Exit Try
            End If

            parBookmarksIDs = ""
            parBookmarksTexts = ""

            For Each CurName As String In bookmarksNames
                ' The _GoBack name is left out here but is still counted by GetBookmarksCount and
                ' listed by GetListNotInsertedBookmark.
                If CurName <> "_GoBack" Then
                    If parBookmarksIDs <> "" Then
                        parBookmarksIDs = parBookmarksIDs + parSep
                        parBookmarksTexts = parBookmarksTexts + parSep
                    End If

                    parBookmarksIDs = parBookmarksIDs + CurName

                    ' Each text is read from the document at call time through MyBookmark, so it
                    ' reflects any inserts made earlier.
                    parBookmarksTexts = parBookmarksTexts + New MyBookmark(environment, GetBookmarkStartByName(CurName)).GetInnerText()
                End If
            Next

        Catch ex As Exception
            sResult = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingWord.Log("method MyBookmarksList.GetAllBookmarks exception: " + ex.Message)

        End Try

        Return sResult

    End Function

    Public Function GetBookmarkText(ByVal parName As String) As String
        Dim sResult As String = ""

        ProcessingWord.Log("* method MyBookmarkList.GetBookmarkText")
        Try
            ' An unknown name and an exception both return an empty string, the same as a bookmark
            ' whose text is empty.
            If IsBookmarkExists(parName) = True Then
                sResult = New MyBookmark(environment, GetBookmarkStartByName(parName)).GetInnerText()
            End If

        Catch ex As Exception
            ProcessingWord.Log("method MyBookmarksList.GetBookmarkText exception: " + ex.Message)

        End Try

        Return sResult

    End Function


    Public Function DeleteTextInBookmark(ByVal parName As String) As String
        Dim sResult As String = ""

        Try

            Dim currentMyBook As BookmarkStart = Nothing
            currentMyBook = GetBookmarkStartByName(parName)

            If currentMyBook Is Nothing Then
                sResult = Errors.FunctionErrors.ERR_009_BOOKMARK_NOT_FOUND

                Exit Try
            End If

            ' Only the document content is changed; the name stays in all three lists, so later
            ' lookups still find this BookmarkStart.
            sResult = New MyBookmark(environment, currentMyBook).DeleteInnerText()

        Catch ex As Exception
            sResult = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingWord.Log("method MyBookmarksList.DeleteTextInBookmark exception: " + ex.Message)

        End Try

        Return sResult

    End Function

    Public Function DeleteBookmark(ByVal parName As String) As String
        Dim sResult As String = ""

        Try

            Dim currentMyBook As BookmarkStart = Nothing
            currentMyBook = GetBookmarkStartByName(parName)

            If currentMyBook Is Nothing Then
                sResult = Errors.FunctionErrors.ERR_009_BOOKMARK_NOT_FOUND
                Exit Try
            End If

            ' The entry is not removed from bookmarks or bookmarksNames, so IsBookmarkExists keeps
            ' returning True for this name afterwards.
            sResult = New MyBookmark(environment, currentMyBook).Delete()

        Catch ex As Exception
            sResult = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingWord.Log("method MyBookmarksList.DeleteBookmark exception: " + ex.Message)

        End Try

        Return sResult

    End Function

    '-------------------------------------------------------------------------------------------
    'GetListInsertedBookmark
    'Return list bookmarks names, separator is coma
    'sample: "EcrMode,UnitedContract.Reglament"
    '-------------------------------------------------------------------------------------------
    Public Function GetListInsertedBookmark() As String
        ' Names appear in the order they were first filled, each at most once, because
        ' AddBookmarkToInsertList skips duplicates.
        Dim sResult As String = ""


        Try

            For Each CurName As String In bookmarksInsertedNames
                If sResult <> "" Then
                    sResult = sResult + ","
                End If
                sResult = sResult + CurName

            Next

        Catch ex As Exception
            ProcessingWord.Log("method MyBookmarksList.GetListInsertedBookmark exception: " + ex.Message)
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Lists every known name not yet filled, comma-joined; _GoBack is included when present.
    ''' </summary>
    Public Function GetListNotInsertedBookmark() As String
        Dim sResult As String = ""

        Try

            ' Iterates the dictionary keys, which hold the same names as bookmarksNames.
            For Each CurName As String In bookmarks.Keys
                If Not bookmarksInsertedNames.Contains(CurName) Then
                    If sResult <> "" Then
                        sResult = sResult + ","
                    End If
                    sResult = sResult + CurName

                End If

            Next

        Catch ex As Exception
            ProcessingWord.Log("method MyBookmarksList.GetListInsertedBookmark exception: " + ex.Message)
        End Try

        Return sResult
    End Function

    Public Function GetBookmarksCount() As Integer
        Dim nCount As Integer = 0

        ProcessingWord.Log("* method MyBookmarkList.GetBookmarksCount")

        Try
            ' Counts distinct names over all parts, not BookmarkStart elements, so duplicates
            ' across parts count once.
            nCount = bookmarksNames.Count

        Catch ex As Exception
            ProcessingWord.Log("method MyBookmarksList.GetBookmarksCount exception: " + ex.Message)
        End Try

        Return nCount

    End Function

    Public Function IsBookmarkExists(ByVal parBookmarkName As String) As Boolean
        Dim bResult As Boolean = False

        Try

            ' Dictionary lookup is case-sensitive; a Nothing name makes ContainsKey throw, which
            ' is logged and yields False.
            If bookmarks.ContainsKey(parBookmarkName) Then
                bResult = True
            End If

        Catch ex As Exception
            ProcessingWord.Log("method MyBookmarksList.IsBookmarkExists exception: " + ex.Message)
        End Try

        Return bResult
    End Function

    Public Function GetBookmarkName(ByVal iPosInList As Integer) As String
        Dim sResult As String = ""

        Try
            ' The index is zero-based into discovery order; an out-of-range index is logged and
            ' gives an empty string.
            sResult = bookmarksNames(iPosInList)

        Catch ex As Exception
            ProcessingWord.Log("method MyBookmarksList.GetBookmarkName exception: " + ex.Message)
        End Try

        Return sResult

    End Function

    '-------------------------------------------------------
    'InsertBookmarkText
    'is insert text into bookmark
    '-------------------------------------------------------
    Public Function InsertBookmarkText(ByVal parValue As String, ByVal parName As String) As String
        ' Fills the named bookmark and then every numbered copy of it with the same text.
        ProcessingWord.Log("* method MyBookMarkList.InsertBookmarkText: parValue=" + parValue + ", parName=" + parName)

        Dim sResult As String = ""
        Dim currentMyBook As BookmarkStart

        ' This check sits outside the Try, and its GoTo skips the final result log.
        If IsBookmarkExists(parName) = False Then
            sResult = Errors.FunctionErrors.ERR_009_BOOKMARK_NOT_FOUND
            ProcessingWord.Log("InsertBookmarkText: ERR_009_BOOKMARK_NOT_FOUND")
            GoTo EXITTRY
        End If

        Try

            currentMyBook = GetBookmarkStartByName(parName)

            If currentMyBook Is Nothing Then
                sResult = Errors.FunctionErrors.ERR_009_BOOKMARK_NOT_FOUND
                ProcessingWord.Log("InsertBookmarkText: ERR_009_BOOKMARK_NOT_FOUND")
                GoTo EXITTRY
            End If

            'insert text into bookmark
            sResult = New MyBookmark(environment, currentMyBook).InsertText(parValue)

            ' Only a successful fill of the main bookmark is recorded as inserted.
            If sResult = "" Then
                AddBookmarkToInsertList(parName)
            End If

            'find next  bookmarks, started with same name and "_1", "_2"...
            'sample:
            '  MyBook
            'MyBook_1
            'MyBook_2
            'MyBook_3
            Dim iCount = 1
            ' Copies are probed as parName_1, parName_2 and so on until the first missing number.
            ' Example: with MyBook_1 and MyBook_3 present but no MyBook_2, only MyBook_1 is
            ' filled.
            Dim sCurName As String = parName + "_" + iCount.ToString()
            ' Each copy overwrites sResult, so the value returned is the result of the last
            ' bookmark filled.
            While IsBookmarkExists(sCurName) = True
                currentMyBook = GetBookmarkStartByName(sCurName)

                If Not currentMyBook Is Nothing Then
                    'insert text into bookmark
                    sResult = New MyBookmark(environment, currentMyBook).InsertText(parValue)
                    ' Copies are recorded as inserted whatever their InsertText result was.
                    AddBookmarkToInsertList(sCurName)
                End If

                ' The counter advances even when the lookup returned Nothing, so the loop always
                ' moves on to the next number.
                iCount = iCount + 1
                sCurName = parName + "_" + iCount.ToString()

            End While

        Catch ex As Exception
            sResult = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingWord.Log("method MyBookmarksList.InsertBookmarkText exception: " + ex.Message)

        End Try

        ProcessingWord.Log("MyBookMarkList.InsertBookmarkText result:" + sResult)
EXITTRY:
        Return sResult

    End Function

    '9.07.2018
    '-------------------------------------------------------
    'InsertBookmarkHtml
    '-------------------------------------------------------
    Public Function InsertBookmarkHtml(ByVal parValue As String, ByVal parName As String) As String
        ' Imports HTML as an alternative-format part and places an AltChunk that refers to it
        ' after the bookmark's paragraph. The bookmark's existing text is left in place.
        Dim sResult As String = ""

        If IsBookmarkExists(parName) = False Then
            sResult = Errors.FunctionErrors.ERR_009_BOOKMARK_NOT_FOUND
            GoTo EXIT_TRY
        End If

        Try

            Dim altChunk As AltChunk
            Dim currentMyBook As BookmarkStart

            'https://msdn.microsoft.com/en-us/library/office/hh298336.aspx
            'this string use UTF8 ENCODING
            'something problem with right aligment without the BOM
            'so need to add GetPreamble to beginning of stream
            Dim stream As System.IO.MemoryStream = New System.IO.MemoryStream(New UTF8Encoding(True).GetPreamble().Concat(Encoding.UTF8.GetBytes(parValue)).ToArray())

            ' The same id names both the import part and the AltChunk that refers to it. The
            ' two must match for the HTML to be found, and no other part may hold it.
            Dim sNewAltChunkID As String = "id_" + Guid.NewGuid().ToString("N")

            'create AlternativeFormatImportPart
            Dim part As AlternativeFormatImportPart = environment.document.MainDocumentPart.AddAlternativeFormatImportPart(AlternativeFormatImportPartType.Html, sNewAltChunkID)
            ' The BOM-prefixed UTF-8 bytes become the content of the new import part. The id is
            ' "id_" followed by 32 hex digits without hyphens, so each call creates a new,
            ' distinct part.
            part.FeedData(stream)

            'create new AltChunk
            altChunk = New AltChunk()
            ' The chunk carries the same id the part was registered under, which is how it points
            ' to that part.
            altChunk.Id = sNewAltChunkID

            'insert AltChunk after MyBookmark
            currentMyBook = GetBookmarkStartByName(parName)

            ' The import part is already added before this lookup, whether or not a bookmark is
            ' found.
            If Not currentMyBook Is Nothing Then

                ' The chunk is block-level content, so it goes straight after the paragraph
                ' that holds the BookmarkStart.
                currentMyBook.Ancestors(Of Paragraph)().First().InsertAfterSelf(altChunk)

                ' The name is recorded only after the AltChunk is placed. A BookmarkStart with no
                ' Paragraph ancestor makes First throw, and the method returns ERR_000.
                AddBookmarkToInsertList(parName)
            End If

        Catch ex As Exception
            sResult = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingWord.Log("MyBookmarksList.InsertBookmarkHtml exception: " + ex.Message)
        End Try

EXIT_TRY:
        Return sResult

    End Function


    ''' <summary>
    ''' Inserts the image file as an inline picture right after the named BookmarkStart. The picture
    ''' is sized from its pixels and DPI and narrowed to fit the page width or the enclosing table
    ''' cell.
    ''' </summary>
    Public Function InsertUserSignatureToDoc(ByVal parSignaturePath As String, ByVal parName As String) As String
        Dim sResult As String = ""

        If IsBookmarkExists(parName) = False Then
            sResult = Errors.FunctionErrors.ERR_009_BOOKMARK_NOT_FOUND
            GoTo EXIT_FUNC
        End If

        Try
            Dim bookmarkMy As BookmarkStart
            Dim sCurRelationshipID As String
            Dim sFileExtention As String
            Dim curImagePartType As DocumentFormat.OpenXml.Packaging.ImagePartType
            Dim imagePart As ImagePart
            Dim bm As System.Windows.Media.Imaging.BitmapImage
            Dim bInHeader As Boolean = False

            ' The existence check above means this lookup returns a BookmarkStart.
            bookmarkMy = GetBookmarkStartByName(parName)
            ' A bookmark in a header takes the picture into that header's part.
            bInHeader = bookmarkMy.Ancestors(Of Header)().Any()

            ' OnLoad makes EndInit read the whole image, so the bitmap stays usable after the
            ' Using block closes the file.
            Using fs = File.OpenRead(parSignaturePath)
                bm = New System.Windows.Media.Imaging.BitmapImage()
                bm.BeginInit()
                bm.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
                bm.StreamSource = fs
                bm.EndInit()
            End Using

            Dim iPixelWidth = bm.PixelWidth
            Dim iPixelHeight = bm.PixelHeight
            Dim iDpiX = bm.DpiX
            Dim iDpiY = bm.DpiY

            'original A4 is 16.51cm*27.93cm, image, from MS Word 4.33cm*1.08cm

            Dim imageWidthCentimeters As Double = 16.51
            ' Size in EMUs is pixels divided by DPI times 914400 EMUs per inch. Example: 300 px at
            ' 96 dpi is 3.125 in, which is 2857500 EMUs.
            Dim widthEmus As Double = iPixelWidth / iDpiX * 914400
            Dim heightEmus As Double = iPixelHeight / iDpiY * 914400

            ' 16.51 cm at 360000 EMUs per cm caps the width at 5943600 EMUs.
            Dim maxWidthEmus As Double = imageWidthCentimeters * 360000

            'if bookmark in table cell - set image width not more than cell width
            Dim iCurrentCellWidth = GetParentCellWidth(bookmarkMy)
            ' A positive cell width replaces the page cap, even when the cell is wider than the
            ' page.
            If iCurrentCellWidth > 0 Then
                maxWidthEmus = iCurrentCellWidth
            End If

            ' Scaling keeps the aspect ratio. Example: 1200x300 px at 96 dpi is 11430000x2857500
            ' EMUs; k is 0.25, so the picture becomes 5943600x1485900.
            If widthEmus > maxWidthEmus Then
                Dim k As Double = heightEmus / widthEmus
                widthEmus = maxWidthEmus
                heightEmus = widthEmus * k
            End If

            ProcessingWord.Log("widthEmus:" + widthEmus.ToString)
            ProcessingWord.Log("heightEmus:" + heightEmus.ToString)

            sFileExtention = ""

            ' A path shorter than three characters returns an empty result with nothing inserted.
            If parSignaturePath.Length < 3 Then
                ProcessingWord.Log("Incorrect signature picture path: " + parSignaturePath)
                GoTo EXIT_FUNC
            End If

            ' The part type comes from the last three characters of the path, compared
            ' case-insensitively: gif, jpg or jpeg, png and bmp are mapped.
            sFileExtention = Right(parSignaturePath, 3)

            ' Any other ending leaves curImagePartType at its enum default.
            Select Case sFileExtention.ToLower()
                Case "gif"
                    curImagePartType = DocumentFormat.OpenXml.Packaging.ImagePartType.Gif
                ' Matching "peg" catches the tail of ".jpeg".
                Case "jpg", "peg"
                    curImagePartType = DocumentFormat.OpenXml.Packaging.ImagePartType.Jpeg
                Case "bmp"
                    curImagePartType = DocumentFormat.OpenXml.Packaging.ImagePartType.Bmp
                Case "png"
                    curImagePartType = DocumentFormat.OpenXml.Packaging.ImagePartType.Png
            End Select

            ProcessingWord.Log("#### InsertUserSignatureToDoc : " + parSignaturePath)
            ProcessingWord.Log("curImagePartType:" + curImagePartType.ToString)

            If bInHeader Then
                ProcessingWord.Log("Bookmark in HEADER part!")
                ' A picture under a header gets its image part and relationship in that header's
                ' part; otherwise both go in the main document part.
                imagePart = GetHeaderPartByBookmarkName(parName).AddImagePart(curImagePartType)
            Else
                ProcessingWord.Log("Bookmark in main document part!")
                imagePart = environment.document.MainDocumentPart.AddImagePart(curImagePartType)
            End If

            ProcessingWord.Log("imagePart: ok")

            ' The file is read a second time, here as the raw bytes stored in the package.
            Dim fsImage As FileStream = New FileStream(parSignaturePath, FileMode.Open, FileAccess.Read)
            imagePart.FeedData(fsImage)
            fsImage.Close()

            If bInHeader Then
                ' The relationship id must come from the same part that owns the image part, or
                ' the Blip below would not resolve.
                sCurRelationshipID = GetHeaderPartByBookmarkName(parName).GetIdOfPart(imagePart)
            Else
                sCurRelationshipID = environment.document.MainDocumentPart.GetIdOfPart(imagePart)
            End If

            ProcessingWord.Log("sPartID:" + sCurRelationshipID)

            ' The inner picture id and name are fixed; the unique id Word needs goes on
            ' DocProperties below.
            Dim nvPicProp As New DocumentFormat.OpenXml.Drawing.Pictures.NonVisualPictureProperties(
        New DocumentFormat.OpenXml.Drawing.Pictures.NonVisualDrawingProperties() With {
                .Id = 0UI,
                .Name = "PictureName"
            },
        New DocumentFormat.OpenXml.Drawing.Pictures.NonVisualPictureDrawingProperties()
    )

            ' Embed ties the Blip to the image part through the relationship id, and Stretch with
            ' FillRectangle fills the whole frame with the image.
            Dim blipFill As New DocumentFormat.OpenXml.Drawing.Pictures.BlipFill(
        New DocumentFormat.OpenXml.Drawing.Blip(
                New DocumentFormat.OpenXml.Drawing.BlipExtensionList(
                    New DocumentFormat.OpenXml.Drawing.BlipExtension() With {
                        .Uri = "{28A0092B-C50C-407E-A947-70E740481C1C}"
                    })
                ) With {
                .Embed = sCurRelationshipID,
                .CompressionState = DocumentFormat.OpenXml.Drawing.BlipCompressionValues.Print
            },
        New DocumentFormat.OpenXml.Drawing.Stretch(
                New DocumentFormat.OpenXml.Drawing.FillRectangle()
            )
    )

            ' Extents repeat the final EMU size, and the Double values are converted to whole
            ' numbers on assignment.
            Dim spPr As New DocumentFormat.OpenXml.Drawing.Pictures.ShapeProperties(
        New DocumentFormat.OpenXml.Drawing.Transform2D(
                New DocumentFormat.OpenXml.Drawing.Offset() With {
                    .X = 0,
                    .Y = 0
                },
                New DocumentFormat.OpenXml.Drawing.Extents() With {
                    .Cx = widthEmus,
                    .Cy = heightEmus
                }
            ),
        New DocumentFormat.OpenXml.Drawing.PresetGeometry(
                New DocumentFormat.OpenXml.Drawing.AdjustValueList()
            ) With {.Preset = DocumentFormat.OpenXml.Drawing.ShapeTypeValues.Rectangle}
    )

            Dim picture As New DocumentFormat.OpenXml.Drawing.Pictures.Picture(nvPicProp, blipFill, spPr)

            ' The DocProperties id is one above the largest id already in the root element that
            ' holds the bookmark. Example: existing ids 1 and 4 give 5; none gives 1.
            Dim inlinePicture = New Inline(New DocumentFormat.OpenXml.OpenXmlElement() {
        New Extent() With {.Cx = widthEmus, .Cy = heightEmus},
        New EffectExtent() With {.LeftEdge = 0L, .TopEdge = 0L, .RightEdge = 0L, .BottomEdge = 0L},
        New DocProperties() With {.Id = bookmarkMy.Ancestors().Last().Descendants(Of DocProperties)().Select(Function(d) d.Id.Value).DefaultIfEmpty(0UI).Max() + 1UI, .Name = "SignaturePicture"},
        New NonVisualGraphicFrameDrawingProperties(
                    New DocumentFormat.OpenXml.Drawing.GraphicFrameLocks() With {.NoChangeAspect = True}),
        New DocumentFormat.OpenXml.Drawing.Graphic(
                New DocumentFormat.OpenXml.Drawing.GraphicData(
                        picture
                    ) With {.Uri = "http://schemas.openxmlformats.org/drawingml/2006/picture"})
                    }) With {.DistanceFromTop = 0UI, .DistanceFromBottom = 0UI, .DistanceFromLeft = 0UI, .DistanceFromRight = 0UI}

            ' The Drawing wraps the Inline, and the Run added below wraps the Drawing.
            Dim drw As DocumentFormat.OpenXml.Wordprocessing.Drawing = New DocumentFormat.OpenXml.Wordprocessing.Drawing(New DocumentFormat.OpenXml.OpenXmlElement() {inlinePicture})

            If Not bookmarkMy Is Nothing Then
                ' The run goes directly after the BookmarkStart, ahead of any text already in the
                ' bookmark, which stays.
                bookmarkMy.InsertAfterSelf(New Run(New DocumentFormat.OpenXml.OpenXmlElement() {drw}))
                ProcessingWord.Log("IMAGE INSERT!")
                AddBookmarkToInsertList(parName)
            End If

        Catch ex As Exception
            sResult = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingWord.Log("MyBookmarksList.InsertUserSignatureToDoc exception: " + ex.Message)
        End Try

EXIT_FUNC:
        Return sResult

    End Function

    ''' <summary>
    ''' Adds a row to a table in the main document part, chosen by a one-based position, then
    ''' repoints bookmark entries at the copies found in the new row.
    ''' </summary>
    Public Function InsertRow(ByVal parTablePosition As Integer) As String
        Dim sResult As String = ""
        Dim currentTable As Table
        Dim newTableRow As TableRow

        Try

            ProcessingWord.Log("InsertRow, parTablePosition:" + parTablePosition.ToString)

            ' Positions 0 and 1 both select the first table. Negative or too-large positions make
            ' ElementAt throw, which returns ERR_000.
            If parTablePosition > 0 Then
                parTablePosition = parTablePosition - 1
            End If

            ' Only tables in the main document part are counted, in document order, including
            ' nested tables.
            currentTable = environment.document.MainDocumentPart.RootElement.Descendants(Of Table).ElementAt(parTablePosition)

            ProcessingWord.Log("Table find: OK")

            ' newTableRow is examined only after this call; if it is still Nothing, the bookmark
            ' lookup is left unchanged.
            sResult = New MyTable(environment, currentTable, False).InsertRow(newTableRow)

            ' Names in the new row that are already known now point to the new row's
            ' BookmarkStart, so later inserts fill the new row. New names are not added, and
            ' bookmarksNames is unchanged.
            If Not newTableRow Is Nothing Then
                'search for bookmarks in new table row and update bookmarks list
                For Each CurBS As BookmarkStart In newTableRow.Descendants(Of BookmarkStart)()
                    If Not CurBS Is Nothing Then
                        If bookmarks.ContainsKey(CurBS.Name.ToString) Then
                            bookmarks.Remove(CurBS.Name.ToString)
                            bookmarks.Add(CurBS.Name.ToString, CurBS)
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            sResult = Errors.FunctionErrors.ERR_000_EXCEPTION
            ProcessingWord.Log("method MyBookmarksList.InsertRow exception: " + ex.Message)

        End Try

        Return sResult

    End Function

#End Region

#Region "*   private  *"

    '----------------------------------------------------------------------
    'GetParentCellWidth
    'function return width parent table cell for replace bookmark if exists
    'cell width in twiths(twip) - 1/1440 of an inch = 1/567 of an centimeter
    'if cel width  in papper is 1 centimeter we will find 567 in cell properties
    'need to calculate width in EMUS, 1 centimeter = 360000 EMUS
    'EMUS - English Metric Units of Measurement, 1 emus = 1/914400 of an inch
    'twip_size = 1/1440 inch
    'EMUS_size = 1/914400 inch
    'Cell width conversation from twip to EMUS, for example 567 twips
    '1 centimeter = 567 twips = 360000 emus
    '914400 * 567 / 1440 = 360091
    '----------------------------------------------------------------------
    Private Function GetParentCellWidth(ByRef parBS As BookmarkStart) As Integer
        ' Returns a width in EMUs for the innermost TableCell above the bookmark, or 0 when there
        ' is none.
        Dim iResult As Integer = 0
        Dim ownerParent As OpenXmlElement
        Dim pr As TableCellProperties

        Try
            ownerParent = parBS.Parent
            'index searching
            While (Not IsNothing(ownerParent))
                ' The walk stops at the first TableCell found, so in nested tables the innermost
                ' cell's width is used.
                If (TypeOf (ownerParent) Is TableCell) Then
                    pr = CType(ownerParent, TableCell).TableCellProperties
                    ' Missing cell properties or width throw, and the exception is logged with 0
                    ' returned. A non-numeric width leaves 0. Either way the caller falls back to
                    ' the page width.
                    Int32.TryParse(pr.TableCellWidth.Width, iResult)
                    ' The twip value is multiplied by 610. Example: 2000 twips gives 1220000 EMUs.
                    iResult = iResult * 610
                    Exit While
                End If

                ownerParent = ownerParent.Parent
            End While

        Catch ex As Exception
            ProcessingWord.Log("method MyBookmarksList.GetParentCellWidth exception: " + ex.Message)

        End Try

        Return iResult

    End Function

    Private Sub AddBookmarkToInsertList(ByVal parName As String)
        Try

            ' Keeps the list free of duplicates while keeping first-insert order.
            If Not bookmarksInsertedNames.Contains(parName) Then
                bookmarksInsertedNames.Add(parName)
            End If

        Catch ex As Exception
            ProcessingWord.Log("method MyBookmarksList.AddBookmarkToInsertList exception: " + ex.Message)

        End Try
    End Sub

    '-------------------------------------------------------
    'GetBookmarkStartByName
    'need to get BookmarkStart object by input name parameter
    '-------------------------------------------------------
    Private Function GetBookmarkStartByName(ByVal parName As String) As BookmarkStart
        ' Returns the BookmarkStart chosen by the constructor, or one later swapped in by
        ' InsertRow; unknown names give Nothing.
        Dim bsResult As BookmarkStart = Nothing

        Try

            If bookmarks.ContainsKey(parName) Then
                bsResult = bookmarks.Item(parName)
            End If

        Catch ex As Exception
            ProcessingWord.Log("method MyBookmarksList.GetBookmarkStartByName exception: " + ex.Message)

        End Try

        Return bsResult

    End Function

    '-------------------------------------------------------
    'GetHeaderPartByBookmarkName
    'need only in case if bookmark in Header
    '-------------------------------------------------------
    Private Function GetHeaderPartByBookmarkName(ByVal parName As String) As DocumentFormat.OpenXml.Packaging.HeaderPart
        ' Returns the header part whose content holds a bookmark with this name, or Nothing when
        ' none does.
        Dim headerResult As HeaderPart = Nothing

        Try

            ProcessingWord.Log("search bookmark in HeaderParts...")

            ' The loops run through every header without stopping, so when several headers hold
            ' the name, the last one matched is returned.
            For Each CurHeader As HeaderPart In environment.document.MainDocumentPart.HeaderParts
                For Each Bookmark As BookmarkStart In CurHeader.RootElement.Descendants(Of BookmarkStart)()
                    ' A Nothing result makes the caller's AddImagePart throw, which
                    ' InsertUserSignatureToDoc reports as ERR_000.
                    If Bookmark.Name.ToString = parName Then
                        headerResult = CurHeader
                    End If
                Next
            Next

        Catch ex As Exception
            ProcessingWord.Log("method MyBookmarksList.GetHeaderPartByBookmarkName exception: " + ex.Message)

        End Try

        Return headerResult

    End Function


#End Region

End Class
