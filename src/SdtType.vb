Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' Base of the content controls (structured document tags) collected from a document range.
''' </summary>
Public Class SdtType
    Public sdtElement As SdtElement = Nothing
    Public Property SdtProperties As SdtProperties

    Sub New(parSdtElement As SdtElement)
        sdtElement = parSdtElement
    End Sub

End Class
