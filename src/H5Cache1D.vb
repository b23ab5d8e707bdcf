Imports System.Runtime.InteropServices

''' <summary>
''' Caches a 1D dataset in blocks of chunkDims(0) contiguous items, keyed by block number, per
''' registered dataset.
''' </summary>
Public Class H5Cache1D(Of T As Structure)
	Inherits H5Cache(Of T, Chunk1D(Of T))

	Public Sub New(ByVal h5r As H5Reader)
		MyBase.New(h5r)
	End Sub

	Public Sub New(ByVal filename As String)
		MyBase.New(filename)
	End Sub

	Protected Overrides Function GetNumDimensionsExpected() As Integer
		Return 1
	End Function

	Protected Overrides Function ComputeBytesPerChunk(chunkDims() As Int64) As Integer
		' For example, a 1000-item chunk of Double needs 1000 * 8 = 8000 bytes.
		Return CInt(chunkDims(0))*Marshal.SizeOf(Activator.CreateInstance(Of T)())
	End Function

	''' <summary>
	''' Maps an item index to its chunk number, which lets callers find every chunk a range spans.
	''' </summary>
	Public Function GetLineIndex(ByVal dsetIndex As Int32, ByVal itemIndex As Int32) As Int32
		Return ChunkIndex(_datasetParameters(dsetIndex).ChunkDimensions, itemIndex)
	End Function

	Private Function ChunkIndex(ByVal chunkDims As Int64(), ByVal itemIdx As Int32) As Int32
		'chunking sole dimension is number of items in a row
		Return Math.Floor(itemIdx / chunkDims(0))
	End Function

	Private Function IsOOB(ByVal dsetDims As Int64(), ByVal itemIdx As Int32) As Boolean
		'we set both the rowIdx and colIdx internally, so our only reference dimension is our upper bounds
		If itemIdx >= dsetDims(0) Then Return True
		Return False
	End Function

	Public Function Item(ByVal dsetIndex As Int32, ByVal itemIndex As Int32) As T
		Dim dsetChunkDims = _datasetParameters(dsetIndex).ChunkDimensions
		Dim dsetDims = _datasetParameters(dsetIndex).Dimensions

		'Are we OOB?
		If IsOOB(dsetDims, itemIndex) Then Throw New IndexOutOfRangeException("start index")

		'chunk length is equal to the stride (# of items in a chunk)
		Dim dsetLen As Int32 = dsetDims(0)
		Dim chunkLen As Int32 = dsetChunkDims(0)
		Dim chunkIdx As Int32 = ChunkIndex(dsetChunkDims, itemIndex)

		'Is chunk already cached?
		Dim cc As Chunk1D(Of T) = Nothing
		If Cache(dsetIndex).TryGetValue(chunkIdx, cc) Then
			'yes, chunk is already cached
			Return cc.GetItem(itemIndex)
		End If

		'No, chunk is not yet cached
		Dim dsetName As String = _datasetParameters(dsetIndex).Name
		Dim startItem = chunkIdx * chunkLen
		' The final chunk may be short. For example, with 250 items and a chunk of 100, chunk 2
		' holds 50 items.
		Dim nItems = Math.Min(dsetLen - startItem, chunkLen)

		'get chunk; set random access to chunk index
		Dim init1Darray(nItems - 1) As T
		If _openFileOnDemand Then           
			Using h5rTemp = New H5Reader(_filename)                
				h5rTemp.ReadElements(dsetName, startItem, nItems, init1Darray)
			End Using
		Else            
			_h5r.ReadElements(dsetName, startItem, nItems, init1Darray)
		End If
        'create chunk item
        Dim c = New Chunk1D(Of T)(init1Darray, startItem)

		'add chunk to cache & sort LRU to MRU
		Cache(dsetIndex).Add(chunkIdx, c)
		CleanIfNeeded(dsetIndex)

		Return c.GetItem(itemIndex)
	End Function

	''' <summary>
	''' Takes a chunk number, not an item index. It returns that chunk's items and passes the
	''' chunk's first item index back through startItemIdx.
	''' </summary>
	Public Function GetLineContaining(ByVal dsetIndex As Int32, ByVal chunkIdx As Int32, ByRef startItemIdx As Int32) As T()
		Dim dsetChunkDims = _datasetParameters(dsetIndex).ChunkDimensions
		Dim dsetDims = _datasetParameters(dsetIndex).Dimensions
		Dim dsetLen As Int32 = dsetDims(0)
		Dim chunkLen As Int32 = dsetChunkDims(0)

		' This is set before the cache lookup, so callers receive it on both a hit and a miss.
		startItemIdx = chunkIdx * chunkLen

		'Is chunk already cached?
		Dim cc As Chunk1D(Of T) = Nothing
		If Cache(dsetIndex).TryGetValue(chunkIdx, cc) Then
			'yes, chunk is already cached
			Return cc.GetLine()
		End If

		'No, chunk is not yet cached
		Dim dsetName As String = _datasetParameters(dsetIndex).Name

		'get chunk, resize if required
		Dim nItems As Int32 = Math.Min(dsetLen - startItemIdx, chunkLen)
		Dim init1Darray(nItems - 1) As T
		If _openFileOnDemand Then
			Using h5rTemp = New H5Reader(_filename)
				h5rTemp.ReadElements(dsetName, startItemIdx, nItems, init1Darray)
			End Using
		Else
			_h5r.ReadElements(dsetName, startItemIdx, nItems, init1Darray)
		End If
        'create chunk
        cc = New Chunk1D(Of T)(init1Darray, startItemIdx)

		'add chunk to cache & sort LRU to MRU
		Cache(dsetIndex).Add(chunkIdx, cc)
		CleanIfNeeded(dsetIndex)

		Return init1Darray
	End Function

End Class
