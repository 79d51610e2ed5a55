Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class OOXMLMaker

    ''' <summary>
    ''' A new run holding parText, formatted as parStyle.
    ''' </summary>
    Public Shared Function Create1RunParagraphBodyFromElementStyle(parText As String, parStyle As MyTextStyle) As Run
        Dim newRun As New Run(parStyle.GetAsOpenXmlElement("run"))
        newRun.Append(New Text(parText) With {.Space = SpaceProcessingModeValues.Preserve})
        Return newRun
    End Function

End Class
