''' <summary>
''' Keeps two row caches over one file: one of Int32 info rows and one of T value rows, with each
''' info dataset name mapped to the value dataset added with it. Clear empties the map and both
''' caches together, then rereads the file's write time. VerifyFileDate calls Clear whenever that
''' write time differs from the stored one, so rows cached before the file changed are dropped.
''' </summary>
Public Class H5IndexedCache2D(Of T As Structure)
	Implements IH5Cache

	Protected _filename As String
	Protected _filedate As DateTime
	Private _info As H5RowCache(Of Int32)
	Private _values As H5RowCache(Of T)
	Private _infoValueMap As Dictionary(Of String, String)

	Sub New(ByVal filename As String)
		_filename = filename
		_filedate = IO.File.GetLastWriteTime(_filename)
		_info = New H5RowCache(Of Int32)(filename)
		_values = New H5RowCache(Of T)(filename)
		_infoValueMap = New Dictionary(Of String, String)
	End Sub

	Public Sub Clear() Implements IH5Cache.Clear
		_infoValueMap.Clear()
		_info.Clear()
		_values.Clear()
		_filedate = IO.File.GetLastWriteTime(_filename)
	End Sub

	Public Sub VerifyFileDate() Implements IH5Cache.VerifyFileDate
		Dim curFiledate = IO.File.GetLastWriteTime(_filename)
		If Not curFiledate = _filedate Then
			Clear() 'invalidates any previously read data
			_filedate = curFiledate
		End If
	End Sub

	''' <summary>
	''' A duplicate info dataset name makes Dictionary.Add throw, but only after both caches have
	''' already added their datasets.
	''' </summary>
	Public Sub AddDataset(ByVal infoDataset As String, ByVal valueDataset As String)
		_info.AddDataset(infoDataset)
		_values.AddDataset(valueDataset)
		_infoValueMap.Add(infoDataset, valueDataset)
	End Sub

	Public Function GetInfoIndex(ByVal dataset As String) As Integer
		Return _info.GetIndex(dataset)
	End Function

	Public Function GetValuesIndex(ByVal dataset As String) As Integer
		Return _values.GetIndex(dataset)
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
