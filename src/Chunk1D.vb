''' <summary>
''' A block of contiguous items of a 1D dataset, starting at dataset index startItem.
''' </summary>
Public Class Chunk1D(Of T)
    Inherits Chunk(Of T)

    Private _items As T()
    Private _startItem As Integer

    Public Sub New(ByVal items As T(), ByVal startItem As Integer)
        _items = items
        _startItem = startItem
    End Sub

    ''' <summary>
    ''' Takes a dataset index, not an index within the block.
    ''' </summary>
    Public Function GetItem(ByVal itemIndex As Integer) As T
        Touch()
        Return _items(itemIndex - _startItem)
    End Function

    Public Function GetLine() As T()
        Touch()
        Return _items
    End Function
End Class
