Imports HDF5DotNet

''' <summary>
''' Serves whole rows of 2D datasets by reading and caching the block of rows that holds each
''' requested row.
''' </summary>
Public Class H5ThreadsafeRowCache(Of T As Structure)
    Inherits H5ThreadsafeCache2D(Of T)

    Public Sub New(filename As String)
        MyBase.New(filename)
    End Sub

    ''' <summary>
    ''' Registers the dataset on first use, so callers can ask by name without adding it first.
    ''' </summary>
    Public Function EnsureGetRow(dataset As String, readRow As Integer) As T()
        ' One lock around the check and the add, so two threads cannot both register the dataset.
        SyncLock _datasetParameters
            If Not Datasets.Contains(dataset) Then
                AddDataset(dataset)
            End If
        End SyncLock
        Return Item(GetIndex(dataset), readRow)
    End Function

    ''' <summary>
    ''' Gets a row from the data set based off of the dataset index and the row index.
    ''' </summary>
    ''' <param name="dsetIndex">The index of the dataset.</param>
    ''' <param name="rowIndex">The row of the element.</param>
    ''' <returns>A row from the data set based off of the dataset index and the row index.</returns>
    ''' <remarks>The rowIndex must be zero based.</remarks>
    Public Overrides Function Item(dsetIndex As Integer, rowIndex As Integer) As T()
        Dim chunkD = _datasetParameters(dsetIndex).ChunkDimensions
        Dim dsetD = _datasetParameters(dsetIndex).Dimensions

        If IsOOB(dsetD, rowIndex) Then Throw New IndexOutOfRangeException("rowIndex")

        '+ We cache the height, width, and the chunkHeight, assuming there is only one chunk index (dim<n> = 1).
        '+ In the future this could be changed, of course, as long as all of the dimensions of the chunk are accounted for.
        Dim width As Integer = CInt(dsetD(1))
        ' Dimension 0 is rows and dimension 1 is columns; CInt throws OverflowException past
        ' Int32.MaxValue.
        Dim height As Integer = CInt(dsetD(0))

        Dim chunkHeight As Integer = CInt(chunkD(0))

        '+ The chunk index will map onto the cache (dictionary) as the key.
        Dim cIndex As Integer = Me.ChunkIndex(chunkD, rowIndex)
        Dim chunk As Chunk2D(Of T) = Nothing

        ' The dataset's block dictionary is locked from the look-up through the read, the add and
        ' the eviction, so two threads that miss the same block do not both add it.
        SyncLock Cache(dsetIndex)
            '+ If we successfully get the chunk.
            If Cache(dsetIndex).TryGetValue(cIndex, chunk) Then
                Return chunk.GetLine(rowIndex)
            Else
                Dim chunkToCache As Chunk2D(Of T)
                Dim dsetName As String = _datasetParameters(dsetIndex).Name
                Dim chunkStartRow As Integer = (cIndex * chunkHeight)
                Dim chunkHeightParameter As Integer
                Dim dim0length As Integer = height - chunkStartRow
                ' The last block can be short: height 250, chunk height 100, index 2 starts at row 200
                ' and reads 50 rows.
                chunkHeightParameter = Math.Min(dim0length, chunkHeight)

                Dim chunkData = New T(chunkHeightParameter - 1, width - 1) {}

                '+ Read H5 data into our data structure.
                Using fh As H5ThreadsafeReader = New H5ThreadsafeReader(_filename)
                    fh.ReadRows(Of T)(dsetName, chunkStartRow, chunkHeightParameter, chunkData)
                End Using

                ' The start row is passed in so GetLine can take the dataset row index, not the offset
                ' within the block.
                chunkToCache = Chunk2D(Of T).ParseRows(chunkData, chunkStartRow)

                '+ Add it to the cache and clean it if we need to.
                Me.Cache(dsetIndex).Add(cIndex, chunkToCache)
                Me.CleanIfNeeded(dsetIndex)

                Return chunkToCache.GetLine(rowIndex)
            End If
        End SyncLock
    End Function

#Region "CheckHelpers"
    Private Function ChunkIndex(chunkDims As Long(), rowIdx As Integer) As Integer
        ' With chunk height 100, row 250 gives 250 / 100 = 2.5, floored to block 2.
        Return CInt(Math.Floor(rowIdx / chunkDims(0)))
    End Function

    Private Function IsOOB(dsetDims As Long(), rowIdx As Integer) As Boolean
        If rowIdx >= dsetDims(0) Then
            Return True
        End If
        Return False
    End Function
#End Region
End Class
