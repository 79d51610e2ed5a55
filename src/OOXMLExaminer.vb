Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' Examines a Word document for the check boxes and controls that ComplexFieldRangeHelper
''' collects.
''' </summary>
Public Class OOXMLExaminer
    Public body As BodyExaminer
    Public document As DocumentExaminer

    Sub New(parDocument As WordprocessingDocument)
        body = New BodyExaminer(parDocument.MainDocumentPart.Document.Body)
        document = New DocumentExaminer()
    End Sub

    Public Class BodyExaminer
        ''' <summary>
        ''' The body's legacy form check boxes in document order.
        ''' </summary>
        Public checkobxes As List(Of FormCheckBox)

        Sub New(parBody As Body)
            checkobxes = parBody.Descendants(Of FieldChar)().Where(Function(fc) FormCheckBox.IsLegacyCheckBox(fc)).Select(Function(fc) New FormCheckBox(fc)).ToList()
        End Sub
    End Class

    Public Class DocumentExaminer
        Private containers As New Dictionary(Of Run, FormCheckBox)

        ''' <summary>
        ''' The check box of the run that holds an OLE/ActiveX control's element, the same object
        ''' each time for the same run; Nothing outside a run.
        ''' </summary>
        Public Function GetOleElementContainer(parElement As OpenXmlElement) As FormCheckBox
            Dim ownRun As Run = DocumentStore.GetParentOfType(Of Run)(parElement)
            If ownRun Is Nothing Then
                Return Nothing
            End If
            If Not containers.ContainsKey(ownRun) Then
                containers.Add(ownRun, New FormCheckBox(ownRun))
            End If
            Return containers(ownRun)
        End Function
    End Class

End Class
