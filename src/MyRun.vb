' Wraps one Open XML Wordprocessing Run so the rest of the program can render it as an HTML
' fragment or build it from parsed HTML. For output, GetAsHTML picks a path: runs with no embedded
' object or drawing go through GetTextInHtmlFormat and are wrapped in a span carrying the run's
' CSS from MyTextStyle, while the rest go through GetEmbededInHtmlFormat. Both paths turn pictures
' into inline PNG data URIs through GetImageAsBase64String. Drawings are looked up in the header
' part when the run was created with the header flag, and in the main document part otherwise.
' Both paths also handle AlternateContent by wrapping its nested runs in new MyRun objects and
' rendering them. For input, SetFromHTMLElement and SetFromText append properties, text and breaks
' to the run, and runProperties must be refreshed whenever the run's properties element is
' replaced.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports System.Drawing.Imaging
Imports A = DocumentFormat.OpenXml.Drawing

''' <summary>
''' Most methods catch exceptions, log them and return the value built so far, so callers get an
''' empty or partial result instead of an exception.
''' </summary>
Public Class MyRun

    ''' <summary>
    ''' When built from an existing Run this is the caller's object in the document tree, so every
    ''' change made through this class appears in that document.
    ''' </summary>
    Public run As DocumentFormat.OpenXml.Wordprocessing.Run
    ''' <summary>
    ''' Mirror of run.RunProperties; it is Nothing for a new empty run or for a run without a
    ''' properties element, and is passed to MyTextStyle as it stands.
    ''' </summary>
    Public runProperties As DocumentFormat.OpenXml.Wordprocessing.RunProperties
    ''' <summary>
    ''' Decides where drawing relationship ids are resolved: the enclosing header's part when True,
    ''' the main document part when False.
    ''' </summary>
    Private isInHeader As Boolean = False

    ''' <summary>
    ''' empty text
    ''' </summary>
    Public Sub New()
        ' A new Run has no properties element, so runProperties starts as Nothing.
        run = New DocumentFormat.OpenXml.Wordprocessing.Run
        runProperties = run.RunProperties
    End Sub

    ''' <summary>
    ''' copy constructor
    ''' </summary>
    Public Sub New(parMyRun As MyRun)
        ' The copy wraps a deep clone of the Run, so an edit through it leaves the original alone.
        ' isInHeader is not copied and stays False.
        run = parMyRun.run.CloneNode(True)
        runProperties = run.RunProperties
    End Sub

    Public Sub New(ByRef parRun As DocumentFormat.OpenXml.Wordprocessing.Run, Optional parIsInHeader As Boolean = False)
        ' ByRef is never used to reassign the argument; the field refers to the caller's run
        ' itself, not to a copy.
        run = parRun
        isInHeader = parIsInHeader
        ' runProperties is read here, and again whenever GetStyleFromRunProperties or
        ' GetStyleFromParagraphMarkRunProperties puts new properties on the run. GetAsHTML and
        ' IsRunPropertiesEqual use this field.
        runProperties = run.RunProperties
    End Sub

    Public Function IsRunPropertiesEqual(ByRef parRunProperties As DocumentFormat.OpenXml.Wordprocessing.RunProperties) As Boolean

        ' The default False also covers missing properties on either side and any exception raised
        ' while comparing.
        IsRunPropertiesEqual = False
        Try
            ProcessingWord.Log("method MyRun.IsRunPropertiesEqual: runProperties:" & (Not runProperties Is Nothing).ToString & ", parRunProperties:" & (Not parRunProperties Is Nothing).ToString)
            ' Two runs count as equal when MyTextStyle renders the same CSS text for both, so
            ' properties that differ only in ways the CSS does not show still compare equal. If
            ' either side is Nothing the result is False, even when both are Nothing.
            If Not runProperties Is Nothing And Not parRunProperties Is Nothing Then
                ProcessingWord.Log("runProperties.GetAsCSSText:" & (New MyTextStyle(runProperties).GetAsCSSText))
                ProcessingWord.Log("parRunProperties.GetAsCSSText:" & (New MyTextStyle(parRunProperties).GetAsCSSText))
                If (New MyTextStyle(runProperties).GetAsCSSText) = (New MyTextStyle(parRunProperties).GetAsCSSText) Then
                    IsRunPropertiesEqual = True
                End If
            End If
        Catch ex As Exception
            ProcessingWord.Log("MyRun.IsRunPropertiesEqual exception: " & ex.Message)
        End Try

    End Function

    Public Function IsHaveBreak() As Boolean
        IsHaveBreak = False
        Try

            ' Descendants searches the whole subtree, so a break nested inside AlternateContent
            ' also counts.
            If run.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Break).Count > 0 Then IsHaveBreak = True

        Catch ex As Exception
            ProcessingWord.Log("MyRun.IsHaveBreak exception: " & ex.Message)
        End Try

    End Function

    Public Function IsHaveEmbeddedObject() As Boolean
        IsHaveEmbeddedObject = False
        Try

            ' The search covers descendants, so an object or drawing anywhere in the run,
            ' including inside AlternateContent, makes GetAsHTML take the embedded path.
            If run.Descendants(Of EmbeddedObject).Count > 0 Then
                IsHaveEmbeddedObject = True

            Else

                If run.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Drawing).Count > 0 Then
                    IsHaveEmbeddedObject = True

                Else

                    If run.Descendants(Of AlternateContent).Count > 0 Then
                    End If

                End If

            End If

        Catch ex As Exception
            ProcessingWord.Log("MyRun.IsHaveEmbeddedObject exception: " & ex.Message)
        End Try

    End Function

    Public Sub RemoveChildElementByType(parTypeName As String)
        Try
            ' Matching ignores case, so "Break" and "BREAK" both work; other names do nothing, and
            ' only direct children of the run are removed.
            Select Case parTypeName.ToLower
                Case "break"
                    run.RemoveAllChildren(Of DocumentFormat.OpenXml.Wordprocessing.Break)()
                Case "text"
                    run.RemoveAllChildren(Of DocumentFormat.OpenXml.Wordprocessing.Text)()
            End Select

        Catch ex As Exception
            ProcessingWord.Log("MyRun.RemoveChildElementByType exception: " & ex.Message)
        End Try
    End Sub

    Public Function GetLastTextElement() As DocumentFormat.OpenXml.Wordprocessing.Text
        GetLastTextElement = Nothing
        Try
            ' Only direct Text children are considered. When there are none, an empty Text is
            ' appended and returned, so the run itself changes and the caller's writes land in it;
            ' for example, a run holding only a break gains an empty Text after the break.
            If run.Elements(Of DocumentFormat.OpenXml.Wordprocessing.Text).Count > 0 Then
                GetLastTextElement = run.Elements(Of DocumentFormat.OpenXml.Wordprocessing.Text).Last
            Else
                Dim t As New DocumentFormat.OpenXml.Wordprocessing.Text("")
                run.Append(t)
                GetLastTextElement = t
            End If
        Catch ex As Exception
            ProcessingWord.Log("MyRun.GetText exception: " & ex.Message)
        End Try
    End Function

    Public Function GetAsText() As String
        GetAsText = ""
        Try
            ' Joins the Text of every descendant, nested ones included, in document order. Breaks
            ' and pictures add nothing, so a run of "a", a break and "b" gives "ab".
            For Each t As DocumentFormat.OpenXml.Wordprocessing.Text In run.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Text)
                GetAsText &= t.Text
            Next

        Catch ex As Exception
            ProcessingWord.Log("MyRun.GetText exception: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Walks the run's direct children in order: text becomes encoded HTML, breaks become br, VML
    ''' pictures and drawings become img tags, and runs nested in AlternateContent are rendered in
    ''' turn. Other child types, the properties element among them, add nothing. An exception
    ''' outside the per-drawing Catch stops the loop, and the method returns what was built so far.
    ''' </summary>
    Public Function GetTextInHtmlFormat(ByRef document As WordprocessingDocument) As String
        GetTextInHtmlFormat = ""
        Try
            ProcessingWord.Log("method MyRun.GetTextInHtmlFormat * begin")
            ProcessingWord.LogElementStructure(run)
            ProcessingWord.Log("child loop:")
            For Each e As OpenXmlElement In run.ChildElements
                ProcessingWord.Log("child TypeName:" & TypeName(e))
                If TypeOf e Is DocumentFormat.OpenXml.Wordprocessing.Text Then
                    ProcessingWord.Log(" * Text")
                    ' Encoding turns characters such as <, > and & into entities, so run text is
                    ' never read as markup.
                    Dim textValue As String = System.Net.WebUtility.HtmlEncode(CType(e, DocumentFormat.OpenXml.Wordprocessing.Text).Text)
                    ' Text that is only spaces would collapse to nothing in HTML, so each space
                    ' becomes &nbsp;. For example, "  " becomes "&nbsp;&nbsp;", while "a b" is
                    ' left as it is. Encoding runs first, so the &nbsp; entities are not encoded
                    ' again.
                    If textValue <> "" And Trim(textValue) = "" Then textValue = Replace(textValue, " ", "&nbsp;")
                    GetTextInHtmlFormat &= textValue
                ElseIf TypeOf e Is DocumentFormat.OpenXml.Wordprocessing.Break Then
                    ProcessingWord.Log(" * Break")
                    GetTextInHtmlFormat &= "<br>"
                ElseIf TypeOf e Is EmbeddedObject Then
                    ProcessingWord.Log(" * EmbeddedObject")
                    ' Only a VML shape's image data produces output; an OLE object child adds
                    ' nothing by itself.
                    For Each ee As OpenXmlElement In e.ChildElements
                        If TypeName(ee) = "Shape" Then
                            Dim relationshipId As String = ""
                            ' The shape's style is reused as the img style, encoded so that quotes
                            ' inside it cannot end the attribute. A shape without a style
                            ' attribute throws here, and the outer Catch then ends the whole
                            ' method.
                            Dim imageCSS As String = System.Net.WebUtility.HtmlEncode(CType(ee, DocumentFormat.OpenXml.Vml.Shape).Style.ToString)
                            For Each eeee As OpenXmlElement In ee.ChildElements
                                If TypeOf eeee Is DocumentFormat.OpenXml.Vml.ImageData Then
                                    relationshipId = CType(eeee, DocumentFormat.OpenXml.Vml.ImageData).RelationshipId
                                    ' This lookup always uses the main document part, whatever the
                                    ' header flag says.
                                    Dim p As ImagePart = document.MainDocumentPart.GetPartById(relationshipId)
                                    If Not p Is Nothing Then
                                        Dim imageAsString As String = GetImageAsBase64String(p)
                                        If imageAsString <> "" Then
                                            ' GetImageAsBase64String always re-encodes to PNG, so
                                            ' the data URI can name image/png whatever format is
                                            ' stored in the package.
                                            GetTextInHtmlFormat &= "<img style=""" & imageCSS & """ src=""data:image/png;base64," & imageAsString & """/>"
                                        End If
                                    End If
                                End If
                            Next

                        ElseIf TypeName(ee) = "OleObject" Then
                        End If
                    Next
                ElseIf TypeOf e Is DocumentFormat.OpenXml.Wordprocessing.Drawing Then
                    ProcessingWord.Log(" * Drawing")
                    Try
                        ProcessingWord.LogElementStructure(e)
                        Dim myImageParameters As String = ""
                        ' Anchor and Inline are only logged here; on this path the img style stays
                        ' empty.
                        Dim parentAnchor As DocumentFormat.OpenXml.Drawing.Wordprocessing.Anchor = CType(e, DocumentFormat.OpenXml.Wordprocessing.Drawing).Anchor
                        If Not parentAnchor Is Nothing Then
                            ProcessingWord.LogElementStructure(parentAnchor)
                        End If

                        Dim parentInline As DocumentFormat.OpenXml.Drawing.Wordprocessing.Inline = CType(e, DocumentFormat.OpenXml.Wordprocessing.Drawing).Inline
                        If Not parentInline Is Nothing Then
                            ProcessingWord.LogElementStructure(parentInline)
                        End If

                        Dim imageStyle As String = ""
                        Dim imageId As String = "default value"
                        ' First throws when the drawing holds no Blip. The inner Catch logs it,
                        ' this drawing adds nothing, and later children are still processed.
                        Dim blipElement As A.Blip = e.Descendants(Of A.Blip).First
                        If Not blipElement Is Nothing Then
                            ProcessingWord.Log("blipElement not empty")
                            ' Embed holds the relationship id that names the picture's part.
                            imageId = blipElement.Embed.Value
                            ProcessingWord.Log("imageId:" & imageId)
                        End If
                        ProcessingWord.Log("ok1")
                        Dim part As DocumentFormat.OpenXml.Packaging.ImagePart
                        If isInHeader Then
                            ProcessingWord.Log("HEADER")
                            ' Header pictures are looked up in the header part that holds the run.
                            ' Outside a header, First throws, the inner Catch logs it, and this
                            ' drawing adds nothing.
                            part = run.Ancestors(Of Header)().First().HeaderPart.GetPartById(imageId)
                        Else
                            ProcessingWord.Log("DOCUMENT")
                            ' GetPartById throws for an unknown id; the inner Catch then skips
                            ' only this drawing.
                            part = document.MainDocumentPart.GetPartById(imageId)
                        End If
                        ProcessingWord.Log("1")
                        Dim imageAsString As String = GetImageAsBase64String(part)
                        ProcessingWord.Log("2")
                        If imageAsString <> "" Then
                            imageStyle &= myImageParameters
                            GetTextInHtmlFormat &= "<img style=""" & imageStyle & """ src=""data:image/png;base64," & imageAsString & """/>"
                        End If
                        ProcessingWord.Log("Ok2, GetTextInHtmlFormat:" & GetTextInHtmlFormat)
                    Catch ex2 As Exception
                        ProcessingWord.Log("Drawing procession exception:" & ex2.Message)
                    End Try
                ElseIf TypeOf e Is DocumentFormat.OpenXml.AlternateContent Then
                    ProcessingWord.Log("* AlternateContent")
                    Dim parentAlternateContentElement As OpenXmlElement = Nothing
                    ' The Choice branch wins, and Fallback is used only when there is no Choice;
                    ' First takes the earliest such element in document order.
                    If e.Descendants(Of DocumentFormat.OpenXml.AlternateContentChoice).Count > 0 Then
                        parentAlternateContentElement = e.Descendants(Of DocumentFormat.OpenXml.AlternateContentChoice).First
                    ElseIf e.Descendants(Of DocumentFormat.OpenXml.AlternateContentFallback).Count > 0 Then
                        parentAlternateContentElement = e.Descendants(Of DocumentFormat.OpenXml.AlternateContentFallback).First
                    End If
                    If Not parentAlternateContentElement Is Nothing Then
                        For Each r As DocumentFormat.OpenXml.Wordprocessing.Run In parentAlternateContentElement.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Run)()
                            ' Nested runs keep the header flag, so their pictures are looked up in
                            ' the header's part. Each nested run is rendered through GetAsHTML and
                            ' gets its own span.
                            GetTextInHtmlFormat &= (New MyRun(r, isInHeader)).GetAsHTML(document)
                        Next
                    End If
                End If
            Next
            ProcessingWord.Log("* method MyRun.GetTextInHtmlFormat:" & GetTextInHtmlFormat)

        Catch ex As Exception
            ProcessingWord.Log("MyRun.GetTextInHtmlFormat exception: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Decodes the part with System.Drawing, saves it again as PNG and returns the Base64 of the
    ''' PNG bytes. Nothing, or data that System.Drawing cannot decode, gives "" after logging, and
    ''' callers then write no img tag.
    ''' </summary>
    Public Function GetImageAsBase64String(img As DocumentFormat.OpenXml.Packaging.ImagePart) As String
        GetImageAsBase64String = ""
        Try
            If Not img Is Nothing Then
                ' The part stream and the decoded image are both disposed when the block ends,
                ' including on an exception.
                Using partStream As IO.Stream = img.GetStream(), newImage As System.Drawing.Image = System.Drawing.Image.FromStream(partStream)
                    ProcessingWord.Log("1")
                    ' The PNG is made in memory, so the image part keeps its own bytes.
                    Using pngStream As New IO.MemoryStream()
                        newImage.Save(pngStream, ImageFormat.Png)
                        ProcessingWord.Log("2")
                        GetImageAsBase64String = Convert.ToBase64String(pngStream.ToArray())
                    End Using
                    ProcessingWord.Log("5")
                End Using
            End If
        Catch ex As Exception
            ProcessingWord.Log("MyRun.GetImageAsBase64String exception: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' GetAsHTML uses this for runs that contain an embedded object or drawing. It handles the same
    ''' picture and AlternateContent children as GetTextInHtmlFormat but has no branch for Text or
    ''' Break, so text in such a run is not output. Drawings get the position style instead of an
    ''' empty style.
    ''' </summary>
    Public Function GetEmbededInHtmlFormat(ByRef document As WordprocessingDocument) As String
        GetEmbededInHtmlFormat = ""
        Try
            ProcessingWord.Log("method MyRun.GetEmbededInHtmlFormat() * begin")
            ProcessingWord.LogElementStructure(run)
            For Each e As OpenXmlElement In run.ChildElements
                ProcessingWord.Log("child TypeName:" & TypeName(e))
                If TypeOf e Is DocumentFormat.OpenXml.Wordprocessing.EmbeddedObject Then
                    ProcessingWord.Log(" * EmbeddedObject")
                    For Each ee As OpenXmlElement In e.ChildElements
                        If TypeName(ee) = "Shape" Then
                            Dim relationshipId As String = ""
                            Dim imageCSS As String = System.Net.WebUtility.HtmlEncode(CType(ee, DocumentFormat.OpenXml.Vml.Shape).Style.ToString)
                            For Each eeee As OpenXmlElement In ee.ChildElements
                                If TypeOf eeee Is DocumentFormat.OpenXml.Vml.ImageData Then
                                    relationshipId = CType(eeee, DocumentFormat.OpenXml.Vml.ImageData).RelationshipId
                                    Dim p As ImagePart = document.MainDocumentPart.GetPartById(relationshipId)
                                    If Not p Is Nothing Then
                                        Dim imageAsString As String = GetImageAsBase64String(p)
                                        If imageAsString <> "" Then
                                            GetEmbededInHtmlFormat &= "<img style=""" & imageCSS & """ src=""data:image/png;base64," & imageAsString & """/>"
                                        End If
                                    End If
                                End If
                            Next

                        ElseIf TypeName(ee) = "OleObject" Then
                        End If
                    Next
                ElseIf TypeOf e Is DocumentFormat.OpenXml.Wordprocessing.Drawing Then
                    ProcessingWord.Log(" * Drawing")
                    Try
                        ProcessingWord.LogElementStructure(e)
                        ' Every drawing on this path gets "position:relative;" as its img style.
                        Dim myImageParameters As String = GetPositionAsStyleCSS(e)
                        Dim imageStyle As String = ""
                        Dim imageId As String = "default value"
                        Dim blipElement As A.Blip = e.Descendants(Of A.Blip).First
                        If Not blipElement Is Nothing Then
                            ProcessingWord.Log("blipElement not empty")
                            imageId = blipElement.Embed.Value
                            ProcessingWord.Log("imageId:" & imageId)
                        End If
                        ProcessingWord.Log("ok1")
                        Dim part As DocumentFormat.OpenXml.Packaging.ImagePart
                        If isInHeader Then
                            ProcessingWord.Log("HEADER")
                            part = run.Ancestors(Of Header)().First().HeaderPart.GetPartById(imageId)
                        Else
                            ProcessingWord.Log("DOCUMENT")
                            part = document.MainDocumentPart.GetPartById(imageId)
                        End If
                        ProcessingWord.Log("1")
                        Dim imageAsString As String = GetImageAsBase64String(part)
                        ProcessingWord.Log("2")
                        If imageAsString <> "" Then
                            imageStyle &= myImageParameters
                            GetEmbededInHtmlFormat &= "<img style=""" & imageStyle & """ src=""data:image/png;base64," & imageAsString & """/>"
                        End If
                        ProcessingWord.Log("Ok2, GetTextInHtmlFormat:" & GetEmbededInHtmlFormat)
                    Catch ex2 As Exception
                        ProcessingWord.Log("Drawing procession exception:" & ex2.Message)
                    End Try
                ElseIf TypeOf e Is DocumentFormat.OpenXml.AlternateContent Then
                    ProcessingWord.Log("* AlternateContent")
                    ' The position style is set only when a Choice branch exists; a Fallback-only
                    ' element gets an empty style attribute on its span.
                    Dim myImageParameters As String = ""
                    Dim parentAlternateContentElement As OpenXmlElement = Nothing
                    If e.Descendants(Of DocumentFormat.OpenXml.AlternateContentChoice).Count > 0 Then
                        parentAlternateContentElement = e.Descendants(Of DocumentFormat.OpenXml.AlternateContentChoice).First
                        myImageParameters = GetPositionAsStyleCSS(e)
                    ElseIf e.Descendants(Of DocumentFormat.OpenXml.AlternateContentFallback).Count > 0 Then
                        parentAlternateContentElement = e.Descendants(Of DocumentFormat.OpenXml.AlternateContentFallback).First
                    End If
                    If Not parentAlternateContentElement Is Nothing Then
                        For Each r As DocumentFormat.OpenXml.Wordprocessing.Run In parentAlternateContentElement.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Run)()
                            GetEmbededInHtmlFormat &= (New MyRun(r, isInHeader)).GetAsHTML(document)
                        Next
                        ' The span encloses the whole result built so far in this method, so
                        ' output from earlier children ends up inside it too. For example, a
                        ' Choice holding two runs yields their two fragments inside a span with
                        ' style "position:relative;".
                        GetEmbededInHtmlFormat = "<span style=""" & myImageParameters & """>" & GetEmbededInHtmlFormat & "</span>"
                    End If
                End If
            Next
            ProcessingWord.Log("* method MyRun.GetTextInHtmlFormat:" & GetEmbededInHtmlFormat)

        Catch ex As Exception
            ProcessingWord.Log("MyRun.GetTextInHtmlFormat exception: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns "position:relative;" for every element; the argument is never read.
    ''' </summary>
    Private Function GetPositionAsStyleCSS(ByRef parElement As OpenXmlElement) As String
        GetPositionAsStyleCSS = "position:relative;"
    End Function

    Public Function GetAsHTML(ByRef document As WordprocessingDocument) As String
        GetAsHTML = ""
        Try
            ProcessingWord.Log("* method MyRun.GetAsHTML * begin")
            Dim runStyle As String = ""
            ' runProperties is passed as stored, and may be Nothing.
            runStyle = (New MyTextStyle(runProperties)).GetAsCSSText
            ProcessingWord.Log("runStyle:" & runStyle)
            If Not IsHaveEmbeddedObject() Then
                Dim runText As String = GetTextInHtmlFormat(document)
                ProcessingWord.Log("runText:" & runText)
                ' When the text path yields "", the result is "" rather than an empty span.
                If runText <> "" Then
                    ' For example, CSS "font-weight:bold" and text "Hi" give <span
                    ' style="font-weight:bold">Hi</span>, while a run with no CSS gives "<span
                    ' >Hi</span>".
                    If runStyle <> "" Then runStyle = "style=""" & runStyle & """"
                    GetAsHTML = "<span " & runStyle & ">" & runText & "</span>"
                End If
            Else
                ' The embedded path gets no span carrying the run's own text style.
                GetAsHTML = GetEmbededInHtmlFormat(document)
            End If
            ProcessingWord.Log("* MyRun.GetAsHTML:" & GetAsHTML)

        Catch ex As Exception
            ProcessingWord.Log("MyRun.GetRunAsHTML exception: " & ex.Message)
        End Try
    End Function

    Public Sub GetStyleFromRunProperties(ByRef parPropertiesObject As DocumentFormat.OpenXml.Wordprocessing.RunProperties)
        Try
            If Not parPropertiesObject Is Nothing Then
                ' The deep clone keeps the run from sharing an element with the source. Assigning
                ' run.RunProperties replaces the old element, which is why the field is read
                ' again; a Nothing source leaves both unchanged.
                run.RunProperties = parPropertiesObject.CloneNode(True)
                runProperties = run.RunProperties
            End If
        Catch ex As Exception
            ProcessingWord.Log("MyRun.GetStyleFromRunProperties exception: " & ex.Message)
        End Try

    End Sub

    Public Sub GetStyleFromParagraphMarkRunProperties(ByRef parPropertiesObject As DocumentFormat.OpenXml.Wordprocessing.ParagraphMarkRunProperties)
        Try
            ' A missing properties element is created and stored in the field. An existing one is
            ' cleared in place, so the field still refers to it. Either way the run ends with
            ' exactly the source's children, or with an empty properties element when the source
            ' is Nothing.
            If run.RunProperties Is Nothing Then
                run.RunProperties = New DocumentFormat.OpenXml.Wordprocessing.RunProperties
                runProperties = run.RunProperties
            Else
                run.RunProperties.RemoveAllChildren()
            End If
            If Not parPropertiesObject Is Nothing Then
                For Each child As OpenXmlElement In parPropertiesObject.ChildElements
                    ' Each child is cloned because an Open XML element can have only one parent,
                    ' and the source must keep its own children.
                    run.RunProperties.Append(child.CloneNode(True))
                Next
            End If

        Catch ex As Exception
            ProcessingWord.Log("MyRun.GetStyleFromParagraphMarkRunProperties exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' get from parElement properties for text style and text value
    ''' </summary>
    Public Sub SetFromHTMLElement(ByRef parElement As mshtml.IHTMLElement)
        ' The tag name is upper-cased, so case does not matter. Only SPAN and BR change the run,
        ' and any other tag is ignored.
        Select Case parElement.tagName.ToUpper
            Case "SPAN"
                ProcessingWord.Log("SPAN:")
                ProcessingWord.Log("cssText:" & parElement.style.cssText)
                ProcessingWord.Log("innerText:" & parElement.innerText)
                Dim textStyle As New MyTextStyle()
                textStyle.SetFromHTMLElement(parElement)
                ' The style element built by MyTextStyle is appended after whatever the run
                ' already holds, and the span's text follows it.
                run.Append(textStyle.GetAsOpenXmlElement("run"))
                Dim txt As New DocumentFormat.OpenXml.Wordprocessing.Text(parElement.innerText)
                ' Preserve keeps the leading, trailing and repeated spaces of innerText in the
                ' saved XML.
                txt.Space = SpaceProcessingModeValues.Preserve
                run.Append(txt)
            Case "BR"
                ProcessingWord.Log("BR:")
                run.Append(New DocumentFormat.OpenXml.Wordprocessing.Break)
        End Select
    End Sub

    Public Sub SetFromText(ByRef parElement As String)
        ' The text is appended without the Preserve flag that SetFromHTMLElement sets.
        run.Append(New DocumentFormat.OpenXml.Wordprocessing.Text(parElement))
    End Sub

End Class
