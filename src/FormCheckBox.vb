Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' A check box of the document: the begin field char of a legacy form check box, or the run that
''' holds an OLE/ActiveX control.
''' </summary>
Public Class FormCheckBox
    Public element As OpenXmlElement = Nothing

    Sub New(parElement As OpenXmlElement)
        element = parElement
    End Sub

    ''' <summary>
    ''' True for a begin field char whose form field data holds a check box.
    ''' </summary>
    Public Shared Function IsLegacyCheckBox(parElement As OpenXmlElement) As Boolean
        Dim fieldChar As FieldChar = TryCast(parElement, FieldChar)
        Return fieldChar IsNot Nothing AndAlso fieldChar.FieldCharType IsNot Nothing _
            AndAlso fieldChar.FieldCharType.Value = FieldCharValues.Begin _
            AndAlso fieldChar.Descendants(Of CheckBox)().Any()
    End Function

    ''' <summary>
    ''' True when no other check box stands before this one in the same paragraph.
    ''' </summary>
    Public ReadOnly Property IsFirstCheckBoxOfGroup As Boolean
        Get
            Dim pg As Paragraph = DocumentStore.GetParentOfType(Of Paragraph)(element)
            If pg Is Nothing Then
                Return True
            End If
            For Each current As OpenXmlElement In pg.Descendants()
                If current Is element Then
                    Return True
                End If
                If IsLegacyCheckBox(current) AndAlso Not element.Descendants().Contains(current) Then
                    Return False
                End If
            Next
            Return True
        End Get
    End Property

    Public Shared Widening Operator CType(parCheckBox As FormCheckBox) As OpenXmlElement
        If parCheckBox Is Nothing Then
            Return Nothing
        End If
        Return parCheckBox.element
    End Operator

End Class
