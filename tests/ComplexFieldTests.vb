Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Xunit

Public Class ComplexFieldTests

    ''' <summary>
    ''' A document whose first paragraph holds the field as Word writes it, each part in a bold run
    ''' of its own: begin, the field code, separate, the given content, end; then a run of text.
    ''' </summary>
    Private Shared Function CreateDocument(code As String, begin As FieldChar, ParamArray content As OpenXmlElement()) As WordprocessingDocument
        ' The package lives only in a MemoryStream, so each test needs no file, and the caller's
        ' Using disposes it.
        Dim doc As WordprocessingDocument = WordprocessingDocument.Create(New MemoryStream(), DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
        ' The order begin, field code, separate gives the first half of the field as Word writes
        ' it. Every run is bold, so the test of CreateFormattedRun can check that bold carries
        ' over from the range.
        Dim paragraph As New Paragraph(New ParagraphProperties(), BoldRun(begin), BoldRun(New FieldCode(code)), BoldRun(New FieldChar() With {.FieldCharType = FieldCharValues.Separate}))
        ' The content goes between separate and end, where a field's result sits, so it lies
        ' inside the range that the helper examines.
        paragraph.Append(content)
        ' The trailing "after" run sits past the end char and so outside the range under test. It
        ' also keeps the end char from being the paragraph's last child.
        paragraph.Append(BoldRun(New FieldChar() With {.FieldCharType = FieldCharValues.End}), BoldRun(New Text("after")))
        doc.AddMainDocumentPart().Document = New Document(New Body(paragraph))
        Return doc
    End Function

    ''' <summary>
    ''' Wraps any children in a run whose properties hold only Bold. Callers can pass field chars,
    ''' field code, text or a drawing.
    ''' </summary>
    Private Shared Function BoldRun(ParamArray children As OpenXmlElement()) As Run
        Dim run As New Run(New RunProperties(New Bold()))
        run.Append(children)
        Return run
    End Function

    ''' <summary>
    ''' A begin char that carries form field data with a check box is how a legacy check box field
    ''' starts. The tests pass this same instance as the range start so they can compare by
    ''' reference.
    ''' </summary>
    Private Shared Function LegacyCheckBox() As FieldChar
        Return New FieldChar(New FormFieldData(New CheckBox(New DefaultCheckBoxFormFieldState()))) With {.FieldCharType = FieldCharValues.Begin}
    End Function

    <Fact>
    Public Sub RangeWithCheckBoxContentControlAndPicture()
        Dim begin As FieldChar = LegacyCheckBox()
        Dim picture As New Drawing(New DocumentFormat.OpenXml.Drawing.Wordprocessing.Inline(New DocumentFormat.OpenXml.Drawing.Graphic(New DocumentFormat.OpenXml.Drawing.GraphicData(
            New DocumentFormat.OpenXml.Drawing.Pictures.Picture(New DocumentFormat.OpenXml.Drawing.Pictures.BlipFill(New DocumentFormat.OpenXml.Drawing.Blip() With {.Embed = "rId1"}))))))
        ' The result part holds a content control tagged "tag" and then a run with a picture. This
        ' gives the range a content control for the check box to attach to, and a graphic.
        Using doc = CreateDocument(" FORMCHECKBOX ", begin, New SdtRun(New SdtProperties(New Tag() With {.Val = "tag"}), New SdtContentRun(BoldRun(New Text("control")))), BoldRun(picture))
            ' The last FieldChar in the body is this field's end char, because CreateDocument
            ' appends it after everything else in the paragraph.
            Dim range As New ComplexFieldRangeHelper(begin, LastFieldChar(doc), New OOXMLExaminer(doc))
            Assert.True(range.ContainsCheckBoxesOrOleControls)
            Assert.True(range.HasSingleCheckBoxAttachedToControl)
            ' Assert.Same compares references, so the attached check box must be the begin char
            ' itself and not a copy. The cast is needed because the getter returns a different
            ' type.
            Assert.Same(begin, CType(range.GetSingleCheckBoxAttachedToControl, OpenXmlElement))
            Assert.True(range.GetSingleCheckBoxFirstAndFollowedByControl.IsFirstCheckBoxOfGroup)
            Assert.Equal(1, range.SdtList.Count)
            Assert.Equal("tag", range.SdtList.First.SdtProperties.GetFirstChild(Of Tag)().Val.Value)
            Assert.True(range.Graphics)
            Assert.True(range.BeginsFirstParagraph)
            ' No ocx element lies in the range, so OleControlValue stays Nothing even though the
            ' range does contain a check box.
            Assert.Null(range.OleControlValue)

            Dim formatted As Run = range.CreateFormattedRun()
            Assert.NotNull(formatted.RunProperties.Bold)
            ' The formatted run takes the range's bold formatting but none of its text, so its
            ' InnerText is empty.
            Assert.Equal("", formatted.InnerText)
        End Using
    End Sub

    <Fact>
    Public Sub RangeWithoutCheckBoxes()
        Dim begin As New FieldChar() With {.FieldCharType = FieldCharValues.Begin}
        Using doc = CreateDocument(" PAGE ", begin, BoldRun(New Text("1")))
            ' A check box elsewhere in the body is not in the range.
            doc.MainDocumentPart.Document.Body.PrependChild(New Paragraph(BoldRun(LegacyCheckBox())))
            Dim range As New ComplexFieldRangeHelper(begin, LastFieldChar(doc), New OOXMLExaminer(doc))
            Assert.False(range.ContainsCheckBoxesOrOleControls)
            Assert.False(range.HasSingleCheckBoxAttachedToControl)
            ' With no check box the getter throws rather than returning Nothing. xUnit's
            ' Assert.Throws(Of Exception) passes only when the exception's type is exactly
            ' Exception.
            Assert.Throws(Of Exception)(Function() range.GetSingleCheckBoxAttachedToControl)
            Assert.False(range.Graphics)
            Assert.True(range.SdtList.IsEmpty)
        End Using
    End Sub

    <Fact>
    Public Sub OleControlInTheRangeCountsAsTheCheckBoxOfItsRun()
        Dim begin As New FieldChar() With {.FieldCharType = FieldCharValues.Begin}
        ' The control and its data are unknown elements in one bold run, inside the field's
        ' result.
        Dim control As New OpenXmlUnknownElement("w", "ocx", "http://example.com/ocx")
        Using doc = CreateDocument(" CONTROL ", begin, BoldRun(control, New OpenXmlUnknownElement("w", "ocxData", "http://example.com/ocx")))
            Dim range As New ComplexFieldRangeHelper(begin, LastFieldChar(doc), New OOXMLExaminer(doc))
            Assert.True(range.ContainsCheckBoxesOrOleControls)
            Assert.Equal(1, range.CheckBoxList.Count)
            ' OleControlValue is the run that holds the control (its parent), not the ocx element
            ' itself.
            Assert.Same(control.Parent, range.OleControlValue)
            ' The OLE control fills the range's single CheckBoxList entry, yet with no content
            ' control in the range nothing counts as attached.
            Assert.False(range.HasSingleCheckBoxAttachedToControl)
        End Using
    End Sub

    Private Shared Function LastFieldChar(doc As WordprocessingDocument) As FieldChar
        ' Last() throws on a body with no field chars.
        Return doc.MainDocumentPart.Document.Body.Descendants(Of FieldChar)().Last()
    End Function

End Class
