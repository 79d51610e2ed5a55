' Keeps one MyNumbering per numbering id for a document, so paragraphs sharing an id also share
' counters. AddNumbering ignores an id already present, leaving its counters running, and
' GetNumbering returns Nothing for an id never added.
Imports DocumentFormat.OpenXml.Packaging

Public Class MyNumberingCollection
    Private document As WordprocessingDocument
    Private numberings As IDictionary(Of Integer, MyNumbering)

    Public Sub New(ByRef parDocument As WordprocessingDocument)
        document = parDocument
        numberings = New Dictionary(Of Integer, MyNumbering)
    End Sub

    Public Function IsContainsId(parId As Integer)
        Return numberings.ContainsKey(parId)
    End Function

    Public Sub AddNumbering(parId As Integer)
        If Not IsContainsId(parId) Then
            numberings.Add(parId, New MyNumbering(document, parId))

        End If
    End Sub

    Public Function GetNumbering(parId As Integer) As MyNumbering
        If IsContainsId(parId) Then
            Return numberings.Item(parId)
        Else
            Return Nothing
        End If
    End Function


End Class
