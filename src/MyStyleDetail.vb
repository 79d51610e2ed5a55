Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' The text style of an element, read from its run properties through MyTextStyle.
''' </summary>
Public Class MyStyleDetail
    Inherits MyTextStyle

    Sub New(parPropertiesObject As OpenXmlElement)
        MyBase.New(parPropertiesObject)
    End Sub

    Public Sub CreateFromRunPr(parRunProperties As RunProperties)
        GetFromObject(parRunProperties)
    End Sub

End Class
