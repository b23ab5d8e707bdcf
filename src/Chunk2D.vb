''' <summary>
''' A block of adjacent rows or columns of a 2D dataset, each held as one line, the first of them
''' at dataset row or column startIndex.
''' </summary>
Public Class Chunk2D(Of T)
    Inherits Chunk(Of T)

    Private _lines As List(Of T())
    Private _startIndex As Integer

    Public Sub New(ByVal lines As List(Of T()), ByVal startIndex As Integer)
        _lines = lines
        _startIndex = startIndex
    End Sub

    ''' <summary>
    ''' Takes a dataset row or column index, not an index within the block.
    ''' </summary>
    Public Function GetLine(ByVal index As Integer) As T()
        Touch()
        Return _lines(index - _startIndex)
    End Function

    ''' <summary>
    ''' Makes a line of each row of values, the first being dataset row startRow.
    ''' </summary>
    Public Shared Function ParseRows(ByVal values(,) As T, ByVal startRow As Integer) As Chunk2D(Of T)
        Return Parse(values.GetLength(0), values.GetLength(1), Function(line, i) values(line, i), startRow)
    End Function

    ''' <summary>
    ''' Makes a line of each column of values, the first being dataset column startColumn.
    ''' </summary>
    Public Shared Function ParseColumns(ByVal values(,) As T, ByVal startColumn As Integer) As Chunk2D(Of T)
        Return Parse(values.GetLength(1), values.GetLength(0), Function(line, i) values(i, line), startColumn)
    End Function

    Private Shared Function Parse(ByVal numLines As Integer, ByVal lineLength As Integer,
                                  ByVal valueAt As Func(Of Integer, Integer, T), ByVal startIndex As Integer) As Chunk2D(Of T)
        Dim lines As New List(Of T())
        For line As Integer = 0 To numLines - 1
            Dim items(lineLength - 1) As T
            For i As Integer = 0 To lineLength - 1
                items(i) = valueAt(line, i)
            Next
            lines.Add(items)
        Next
        Return New Chunk2D(Of T)(lines, startIndex)
    End Function
End Class
