Imports System.Runtime.InteropServices

''' <summary>
''' Caches a 2D dataset by row blocks. Each chunk holds chunkDims(0) adjacent rows with all of their
''' columns.
''' </summary>
Public Class H5RowCache(Of T As Structure)
	Inherits H5Cache2D(Of T)

	Public Sub New(ByVal h5r As H5Reader)
		MyBase.New(h5r)
	End Sub

	Public Sub New(ByVal filename As String)
		MyBase.New(filename)
	End Sub

	Public Function EnsureGetRow(ByVal dataset As String, ByVal readRow As Int32) As T()
		If Not Datasets.Contains(dataset) Then AddDataset(dataset)
		Return Item(GetIndex(dataset), readRow)
	End Function

	Public Overrides Function Item(ByVal dsetIndex As Integer, ByVal rowIndex As Integer) As T()
		Dim dsetChunkDims = _datasetParameters(dsetIndex).ChunkDimensions
		Dim dsetDims = _datasetParameters(dsetIndex).Dimensions

		'Are we OOB?
		If IsOOB(dsetDims, rowIndex) Then Throw New IndexOutOfRangeException("rowIndex")

		'As deliveries are defined by column:
		'-chunk length is equal to the stride (# of columns in a delivery)
		'-chunkIdx is the _raw index to the delivery floor(in/outIdx / dims)
		Dim dsetLen As Int32 = dsetDims(1)
		Dim dsetWid As Int32 = dsetDims(0)
		Dim chunkLen As Int32 = dsetChunkDims(0)
		Dim chunkIdx As Int32 = ChunkIndex(dsetChunkDims, rowIndex)

		'Is chunk already cached?
		Dim cc As Chunk2D(Of T) = Nothing
		If Cache(dsetIndex).TryGetValue(chunkIdx, cc) Then
			'yes, chunk is already cached
			Return cc.GetLine(rowIndex)
		End If

		'No, chunk is not yet cached
		Dim dsetName As String = _datasetParameters(dsetIndex).Name
		Dim startRow As Int32 = chunkIdx * chunkLen
		
		'get chunk chunk; set random access to chunk (delivery) index
		Dim nRows As Int32 = Math.Min(dsetWid - startRow, chunkLen)
		Dim init2Darray(nRows - 1, dsetLen - 1) As T
		If _openFileOnDemand Then
			Using h5rTemp = New H5Reader(_filename)
				h5rTemp.ReadRows(dsetName, startRow, nRows, init2Darray)
			End Using
		Else
			_h5r.ReadRows(dsetName, startRow, nRows, init2Darray)
		End If
		'New chunk will secondarily set row index defining order of chunk in file
		Dim c = Chunk2D(Of T).ParseRows(init2Darray, startRow)
		
		'add chunk to cache & sort LRU to MRU
		Cache(dsetIndex).Add(chunkIdx, c)
		CleanIfNeeded(dsetIndex)

		Return c.GetLine(rowIndex)
	End Function

	Private Function ChunkIndex(ByVal chunkDims As Int64(), ByVal rowIdx As Int32) As Int32
		'chunking sole dimension is number of points in a row
		Return Math.Floor(rowIdx / chunkDims(0))
	End Function

	Private Function IsOOB(ByVal dsetDims As Int64(), ByVal rowIdx As Int32) As Boolean
		'we set both the rowIdx and colIdx internally, so our only reference dimension is our upper bounds
		If rowIdx >= dsetDims(0) Then Return True
		Return False
	End Function

End Class
