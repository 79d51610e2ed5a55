Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' Recognises content controls and wraps them as MySdt.
''' </summary>
Public Class MySdtCreator

    Public Shared Function IsMySdt(parElement As OpenXmlElement) As Boolean
        Return TypeOf parElement Is SdtElement
    End Function

    Public Shared Function CollectSdtValues(parElement As SdtElement) As MySdt
        Return New MySdt(parElement)
    End Function

End Class
