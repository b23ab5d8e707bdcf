''' <summary>
''' Single-reader sibling of H5ThreadsafeCache. Built on an H5Reader it reads through that reader;
''' built on a file name it opens a reader for each read. The i-th dictionary in Cache holds the
''' blocks of dataset i, keyed by block index, and pairs with _datasetParameters(i).
''' </summary>
Public MustInherit Class H5Cache(Of T As Structure, ChunkType As Chunk(Of T))
    Implements IH5Cache

    Protected _filename As String
    Protected _filedate As Date
    Protected _h5r As H5Reader
    Protected _openFileOnDemand As Boolean
    Friend _datasetParameters As New List(Of DatasetParameters)
    Friend Cache As New List(Of Dictionary(Of Integer, ChunkType))

    Protected MustOverride Function GetNumDimensionsExpected() As Integer

    Protected MustOverride Function ComputeBytesPerChunk(chunkDims() As Long) As Integer

    Protected Sub New(ByVal h5r As H5Reader)
        _h5r = h5r
        _filename = h5r.Filename
        _filedate = IO.File.GetLastWriteTime(_filename)
    End Sub

    Protected Sub New(ByVal filename As String)
        _filename = filename
        _filedate = IO.File.GetLastWriteTime(_filename)
        _openFileOnDemand = True
    End Sub

    ''' <summary>
    ''' Size limit in megabytes for each dataset, not for the whole file.
    ''' </summary>
    Public Property CacheSizePerDataset As Single = 10.0F

    Public Sub AddDataset(ByVal dset As String)
        If _openFileOnDemand Then
            Using h5r As New H5Reader(_filename)
                AddFileInternal(h5r, dset)
            End Using
        Else
            AddFileInternal(_h5r, dset)
        End If
    End Sub

    Private Sub AddFileInternal(ByVal h5r As H5Reader, ByVal dset As String)
        Dim param As New DatasetParameters
        param.Name = dset
        param.ChunkDimensions = h5r.GetChunkSize(dset)
        param.Dimensions = h5r.GetDatasetDimensions(dset)
        If param.Dimensions.Length <> GetNumDimensionsExpected() Then
            Throw New Exception("Dataset " & dset & " had incorrect dimensions.")
        End If
        ' A dataset that is not chunked is cached as a single block.
        If param.ChunkDimensions.Length <> GetNumDimensionsExpected() Then param.ChunkDimensions = param.Dimensions
        param.BytesPerChunk = ComputeBytesPerChunk(param.ChunkDimensions)
        _datasetParameters.Add(param)
        Cache.Add(New Dictionary(Of Integer, ChunkType))
    End Sub

    Public Function GetIndex(ByVal dataset As String) As Integer
        Dim index As Integer = Datasets.IndexOf(dataset)
        If index < 0 Then Throw New ArgumentException("Dataset " & dataset & " was not found.")
        Return index
    End Function

    Public ReadOnly Property Datasets As List(Of String)
        Get
            Return (From param As DatasetParameters In _datasetParameters Select param.Name).ToList
        End Get
    End Property

    ''' <summary>
    ''' H5ThreadsafeCache's rule: once a dataset holds more blocks than CacheSizePerDataset allows,
    ''' the least recently read CACHE_EVICTION_FRAC of them are dropped.
    ''' </summary>
    Protected Sub CleanIfNeeded(ByVal dsetIndex As Integer)
        Dim blocks As Dictionary(Of Integer, ChunkType) = Cache(dsetIndex)
        Dim maxentries As Integer = CInt(Math.Ceiling(CacheSizePerDataset * 1024 * 1024 / _datasetParameters(dsetIndex).BytesPerChunk))
        If blocks.Count > maxentries Then
            Dim numDestroy As Integer = Math.Max(1, CInt(H5ThreadsafeCache(Of T, ChunkType).CACHE_EVICTION_FRAC * blocks.Count))
            Dim oldest As List(Of Integer) = (From kvp In blocks Order By kvp.Value.GetLastAccessedDate Take numDestroy Select kvp.Key).ToList
            For Each key As Integer In oldest
                blocks.Remove(key)
            Next
        End If
    End Sub

    Public Sub VerifyFileDate() Implements IH5Cache.VerifyFileDate
        If IO.File.GetLastWriteTime(_filename) <> _filedate Then Clear()
    End Sub

    ''' <summary>
    ''' This also drops the dataset list, so GetIndex fails until each dataset is added again.
    ''' </summary>
    Public Sub Clear() Implements IH5Cache.Clear
        Cache.Clear()
        _datasetParameters.Clear()
        _filedate = IO.File.GetLastWriteTime(_filename)
    End Sub
End Class
