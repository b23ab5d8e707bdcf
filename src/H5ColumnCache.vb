Imports System.Runtime.InteropServices

''' <summary>
''' Caches a 2D dataset by column blocks. Each chunk holds every row for chunkDims(1) adjacent
''' columns and is keyed by its block number.
''' </summary>
Public Class H5ColumnCache(Of T As Structure)
	Inherits H5Cache2D(Of T)

	Public Sub New(ByVal h5r As H5Reader)
		MyBase.New(h5r)
	End Sub

	Public Sub New(ByVal filename As String)
		MyBase.New(filename)
	End Sub

	Public Function EnsureGetColumn(ByVal dataset As String, ByVal readCol As Int32) As T()
		' The dataset is registered on first use, so callers can ask by name alone.
		If Not Datasets.Contains(dataset) Then AddDataset(dataset)
		Return Item(GetIndex(dataset), readCol)
	End Function

	Public Overrides Function Item(ByVal dsetIndex As Integer, ByVal columnIndex As Integer) As T()
		Dim dsetChunkDims = _datasetParameters(dsetIndex).ChunkDimensions
		Dim dsetDims = _datasetParameters(dsetIndex).Dimensions

		'Are we OOB?
		If IsOOB(dsetDims, columnIndex) Then Throw New IndexOutOfRangeException("columnIndex")

		'As deliveries are defined by column:
		'-chunk length is equal to the stride (# of columns in a delivery)
		'-chunkIdx is the _raw index to the delivery floor(in/outIdx / dims)
		Dim dsetLen As Int32 = dsetDims(0)
		Dim dsetWid As Int32 = dsetDims(1)
		Dim chunkWid As Int32 = dsetChunkDims(1)
		' For example, with a chunk width of 8, column 19 is in chunk 2, which starts at column
		' 16.
		Dim chunkIdx As Int32 = ChunkIndex(dsetChunkDims, columnIndex)

		'Is chunk already cached?
		Dim cc As Chunk2D(Of T) = Nothing
		If Cache(dsetIndex).TryGetValue(chunkIdx, cc) Then
			'yes, chunk is already cached
			Return cc.GetLine(columnIndex)
		End If

		'No, chunk is not yet cached
		Dim dsetName As String = _datasetParameters(dsetIndex).Name
		Dim startColumn As Int32 = chunkIdx * chunkWid

		'get chunk chunk; set random access to chunk (delivery) index
		Dim nColumns As Int32 = Math.Min(dsetWid - startColumn, chunkWid)
		Dim init2Darray(dsetLen - 1, nColumns - 1) As T
		' In on-demand mode a reader is opened and disposed for each cache miss, so the file is
		' not held open between reads.
		If _openFileOnDemand Then
			Using h5rTemp = New H5Reader(_filename)
				h5rTemp.ReadColumns(dsetName, startColumn, nColumns, init2Darray)
			End Using
		Else
			_h5r.ReadColumns(dsetName, startColumn, nColumns, init2Darray)
		End If
		'New chunk will secondarily set column index defining order of chunk in file
		Dim c = Chunk2D(Of T).ParseColumns(init2Darray, startColumn)

		'add chunk to cache & sort LRU to MRU
		Cache(dsetIndex).Add(chunkIdx, c)
		CleanIfNeeded(dsetIndex)

		Return c.GetLine(columnIndex)
	End Function

	Private Function ChunkIndex(ByVal chunkDims As Int64(), ByVal colIdx As Int32) As Int32
		'chunking sole dimension is number of points in a column
		Return Math.Floor(colIdx / chunkDims(1))
	End Function

	Private Function IsOOB(ByVal dsetDims As Int64(), ByVal colIdx As Int32) As Boolean
		'we set both the rowIdx and colIdx internally, so our only reference dimension is our upper bounds
		If colIdx >= dsetDims(1) Then Return True
		Return False
	End Function

End Class
