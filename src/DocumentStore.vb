Imports DocumentFormat.OpenXml

Public Class DocumentStore

    ''' <summary>
    ''' The nearest ancestor of type T, or Nothing when there is none.
    ''' </summary>
    Public Shared Function GetParentOfType(Of T As OpenXmlElement)(parElement As OpenXmlElement) As T
        If parElement Is Nothing Then
            Return Nothing
        End If
        Return parElement.Ancestors(Of T)().FirstOrDefault()
    End Function

End Class
