Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml
''' <summary>
''' Represents a note that kindly sticks to other notes on the refrigerator. This one happens to represent an SDT, though the SDT is small.
''' </summary>
Public Class MySdt
Inherits SdtType

    Sub New(parSdtElement As SdtElement)
        MyBase.New(parSdtElement)
        ' Copies the element's SdtProperties after the base constructor has run with it.
        SdtProperties = parSdtElement.SdtProperties
    End Sub

End Class
