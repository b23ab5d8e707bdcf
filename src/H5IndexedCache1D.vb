''' <summary>
''' Pairs an Int32 info dataset with a 1D value dataset. Each info row holds (start, count) into the
''' values, and Item returns that slice as one array, even when it spans several chunks.
''' </summary>
Public Class H5IndexedCache1D(Of T As Structure)
	Implements IH5Cache

	Protected _filename As String
	Protected _filedate As DateTime
	Private _info As H5RowCache(Of Int32)
	Private _values As H5Cache1D(Of T)
	Private _infoValueMap As Dictionary(Of String, String)


	Sub New(ByVal filename As String)
		_filename = filename
		_filedate = IO.File.GetLastWriteTime(_filename)
		_info = New H5RowCache(Of Int32)(filename)
		_values = New H5Cache1D(Of T)(filename)
		_infoValueMap = New Dictionary(Of String, String)
	End Sub

	Public Sub Clear() Implements IH5Cache.Clear
		_infoValueMap.Clear()
		_info.Clear()
		_values.Clear()
		' The write time is recorded here so that a later VerifyFileDate compares against the
		' moment the cache was emptied.
		_filedate = IO.File.GetLastWriteTime(_filename)
	End Sub

	Public Sub VerifyFileDate() Implements IH5Cache.VerifyFileDate
		Dim curFiledate = IO.File.GetLastWriteTime(_filename)
		If Not curFiledate = _filedate Then
			Clear() 'invalidates any previously read data
			_filedate = curFiledate
		End If
	End Sub

	Public Sub AddDataset(ByVal infoDataset As String, ByVal valueDataset As String)
		_info.AddDataset(infoDataset)
		_values.AddDataset(valueDataset)
		' Add throws on a repeated info dataset name, but only after both caches have already
		' registered their datasets.
		_infoValueMap.Add(infoDataset, valueDataset)
	End Sub

	Public Function GetInfoIndex(ByVal dataset As String) As Integer
		Return _info.GetIndex(dataset)
	End Function

	Public Function GetValuesIndex(ByVal dataset As String) As Integer
		Return _values.GetIndex(dataset)
	End Function

	Public Function Item(ByVal infoDatasetIndex As Integer, ByVal valuesDatasetIndex As Integer, ByVal itemIndex As Integer, ByRef infoRow As Int32()) As T()
		'Context sensitive: uses/sets last index member of the info dataset to get start & count parameters
		infoRow = _info.Item(infoDatasetIndex, itemIndex)
		Dim startInt As Int32 = infoRow(0)  'start line
		Dim countInt As Int32 = infoRow(1)  'count of items
		' A row with no values gets an empty array. Its end, start - 1, lies in the chunk before the
		' start's when the start opens a chunk, so no chunk would be fetched to copy from.
		If countInt = 0 Then Return New T() {}

		' endInt is inclusive. For example, start 250 with count 200 covers items 250 to 449.
		Dim endInt As Int32 = startInt + countInt - 1
		Dim value_lines As List(Of T())
		Dim pKeys As List(Of Int32)
		' With a chunk length of 100, items 250 to 449 fall in chunks 2 to 4.
		Dim startChunk As Int32 = _values.GetLineIndex(valuesDatasetIndex, startInt)  'chunk #
		Dim endChunk As Int32 = _values.GetLineIndex(valuesDatasetIndex, endInt)  'chunk #

		'if itemIndex requires data from multiple chunks, fetch and concatenate chunks,
		'trim out items, and return in a continuous array
		Dim getItemRange As T()
		Dim nBytesPerItem As Int32
		pKeys = New List(Of Int32)
		value_lines = New List(Of T())()
		' Chunks are fetched in ascending order, so value_lines(i) and pKeys(i) belong to chunk
		' startChunk + i. pKeys holds each chunk's first item index.
		For chunkIdx = startChunk To endChunk
			Dim pStartItem As Int32
			Dim value_line = _values.GetLineContaining(valuesDatasetIndex, chunkIdx, pStartItem)
			pKeys.Add(pStartItem)
			value_lines.Add(value_line)
		Next chunkIdx
		ReDim getItemRange(countInt - 1)     'resize & copy to return variable

		' BlockCopy works in bytes, so every offset and length is scaled by the marshalled size of
		' T. BlockCopy accepts only arrays of primitive types.
		nBytesPerItem = Runtime.InteropServices.Marshal.SizeOf(Activator.CreateInstance(Of T)())
		If startChunk = endChunk Then
			'single chunk
			Dim value_line = value_lines(0)  'contains the requested items
			Dim pKey = pKeys(0)
			Dim relStartIndex = startInt - pKey
			Buffer.BlockCopy(value_line, relStartIndex*nBytesPerItem, getItemRange, 0, countInt*nBytesPerItem)
		Else
			'need to stitch together region from multiple chunks
			'first line is partial; from startItemIdx to centerIdx - 1
			Dim value_line = value_lines(0)
			Dim pKey = pKeys(0)
			Dim relStartIndex = startInt - pKey
			' This is the number of items from relStartIndex to the end of the first chunk. For
			' example, pKey 200 and start 250 in a 100-item chunk give offset 50 and copy 50
			' items.
			Dim relEndIndex = value_line.Count - relStartIndex
			Dim nItems As Int32
			Dim nBytes As Int32
			Dim outByteOffset As Int32
			
			outByteOffset = 0
			nItems = relEndIndex
			nBytes = nItems * nBytesPerItem
			Buffer.BlockCopy(value_line, relStartIndex*nBytesPerItem, getItemRange, outByteOffset, nBytes)
			outByteOffset += nBytes

			'center lines are complete
			For chunkIdx = startChunk + 1 To endChunk - 1
				value_line = value_lines(chunkIdx - startChunk)
				nItems = value_line.Count
				nBytes = nItems * nBytesPerItem
				Buffer.BlockCopy(value_line, 0, getItemRange, outByteOffset, nBytes)
				outByteOffset += nBytes
			Next chunkIdx

			'last line is partial; from idx to endIdx
			value_line = value_lines.Last()
			pKey = pKeys.Last()
			' This counts items from the chunk start through endInt. For example, end 449 with
			' pKey 400 gives 50, so 50 + 100 + 50 = 200 = countInt.
			relEndIndex = (endInt - pKey + 1)
			nItems = relEndIndex
			nBytes = nItems * nBytesPerItem
			Buffer.BlockCopy(value_line, 0, getItemRange, outByteOffset, nBytes)
		End If                ' If startChunk = endChunk Then

		Return getItemRange  'contains the item's value
	End Function

	Public ReadOnly Property Filename() As String
		Get
			Return _filename
		End Get
	End Property

	Public ReadOnly Property ValuesDatasets() As List(Of String)
		Get
			Return _infoValueMap.Values.ToList()
		End Get
	End Property

	Public ReadOnly Property InfoDatasets() As List(Of String)
		Get
			Return _infoValueMap.Keys.ToList()
		End Get
	End Property

End Class
