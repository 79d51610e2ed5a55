' Holds the state kept for one open Word document: the package, a numbering collection built from
' it, a paragraph map keyed by string, a paragraph counter starting at 1, and settings.
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Public Class DocumentEnvironment
    Public document As WordprocessingDocument = Nothing
    Public numberings As MyNumberingCollection = Nothing
    Public paragraphsMap As IDictionary(Of String, Paragraph)
    Public iLastParagraphCounterId As Integer = 1
    Public settings As Settings

    Public Sub New(ByRef parDocument As WordprocessingDocument)
        Me.document = parDocument
        ' Built from Me.document, so the assignment above must come first.
        Me.numberings = New MyNumberingCollection(Me.document)
        Me.paragraphsMap = New Dictionary(Of String, Paragraph)()
        Me.settings = New Settings
    End Sub

End Class
