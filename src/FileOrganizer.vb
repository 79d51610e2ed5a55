Namespace FileOrganizer

    ''' <summary>
    ''' A list that holds each object once, in the order the objects were first added.
    ''' </summary>
    Public Class UniqueObjectList(Of T As Class)
        Private items As New List(Of T)

        Public Shared Function Create() As UniqueObjectList(Of T)
            Return New UniqueObjectList(Of T)
        End Function

        ''' <summary>
        ''' Nothing and objects already held are not added.
        ''' </summary>
        Public Sub AddObjectToList(parItem As T)
            If parItem IsNot Nothing AndAlso Not items.Contains(parItem) Then
                items.Add(parItem)
            End If
        End Sub

        Public ReadOnly Property HasItems As Boolean
            Get
                Return items.Count > 0
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return items.Count = 0
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Public ReadOnly Property First As T
            Get
                Return items.First()
            End Get
        End Property

    End Class

End Namespace
