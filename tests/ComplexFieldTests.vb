Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Xunit

Public Class ComplexFieldTests

    ''' <summary>
    ''' A document whose first paragraph holds one bold run with the field's parts as siblings:
    ''' begin, the given content, end.
    ''' </summary>
    Private Shared Function CreateDocument(begin As FieldChar, [end] As FieldChar, ParamArray content As OpenXmlElement()) As WordprocessingDocument
        Dim doc As WordprocessingDocument = WordprocessingDocument.Create(New MemoryStream(), DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
        Dim run As New Run(New RunProperties(New Bold()), begin)
        run.Append(content)
        run.Append([end])
        doc.AddMainDocumentPart().Document = New Document(New Body(New Paragraph(New ParagraphProperties(), run, New Run(New Text("after")))))
        Return doc
    End Function

    Private Shared Function LegacyCheckBox() As FieldChar
        Return New FieldChar(New FormFieldData(New CheckBox(New DefaultCheckBoxFormFieldState()))) With {.FieldCharType = FieldCharValues.Begin}
    End Function

    Private Shared Function FieldEnd() As FieldChar
        Return New FieldChar() With {.FieldCharType = FieldCharValues.End}
    End Function

    <Fact>
    Public Sub RangeWithCheckBoxContentControlAndPicture()
        Dim begin As FieldChar = LegacyCheckBox()
        Using doc = CreateDocument(begin, FieldEnd(), New SdtRun(New SdtProperties(New Tag() With {.Val = "tag"})), New Picture())
            Dim range As New ComplexFieldRangeHelper(begin, LastFieldChar(doc), New OOXMLExaminer(doc))
            Assert.True(range.ContainsCheckBoxesOrOleControls)
            Assert.True(range.HasSingleCheckBoxAttachedToControl)
            Assert.Same(begin, CType(range.GetSingleCheckBoxAttachedToControl, OpenXmlElement))
            Assert.True(range.GetSingleCheckBoxFirstAndFollowedByControl.IsFirstCheckBoxOfGroup)
            Assert.Equal(1, range.SdtList.Count)
            Assert.Equal("tag", range.SdtList.First.SdtProperties.GetFirstChild(Of Tag)().Val.Value)
            Assert.True(range.Graphics)
            Assert.True(range.BeginsFirstParagraph)
            Assert.Null(range.OleControlValue)

            Dim formatted As Run = range.CreateFormattedRun()
            Assert.NotNull(formatted.RunProperties.Bold)
            Assert.Equal("", formatted.InnerText)
        End Using
    End Sub

    <Fact>
    Public Sub RangeWithoutCheckBoxes()
        Dim begin As New FieldChar() With {.FieldCharType = FieldCharValues.Begin}
        Using doc = CreateDocument(begin, FieldEnd(), New FieldCode(" PAGE "))
            Dim range As New ComplexFieldRangeHelper(begin, LastFieldChar(doc), New OOXMLExaminer(doc))
            Assert.False(range.ContainsCheckBoxesOrOleControls)
            Assert.False(range.HasSingleCheckBoxAttachedToControl)
            Assert.Throws(Of Exception)(Function() range.GetSingleCheckBoxAttachedToControl)
            Assert.False(range.Graphics)
            Assert.True(range.SdtList.IsEmpty)
        End Using
    End Sub

    <Fact>
    Public Sub OleControlInTheRangeCountsAsTheCheckBoxOfItsRun()
        Dim begin As New FieldChar() With {.FieldCharType = FieldCharValues.Begin}
        Dim control As New OpenXmlUnknownElement("w", "ocx", "http://example.com/ocx")
        Using doc = CreateDocument(begin, FieldEnd(), control, New OpenXmlUnknownElement("w", "ocxData", "http://example.com/ocx"))
            Dim range As New ComplexFieldRangeHelper(begin, LastFieldChar(doc), New OOXMLExaminer(doc))
            Assert.True(range.ContainsCheckBoxesOrOleControls)
            Assert.Equal(1, range.CheckBoxList.Count)
            Assert.Same(control.Parent, range.OleControlValue)
            Assert.False(range.HasSingleCheckBoxAttachedToControl)
        End Using
    End Sub

    Private Shared Function LastFieldChar(doc As WordprocessingDocument) As FieldChar
        Return doc.MainDocumentPart.Document.Body.Descendants(Of FieldChar)().Last()
    End Function

End Class
