Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Base for per-file caches of data blocks. The i-th dictionary in Cache holds the blocks of
''' dataset i, keyed by block index, and pairs with _datasetParameters(i).
''' </summary>
Public MustInherit Class H5ThreadsafeCache(Of T As Structure, ChunkType As Chunk(Of T))
    Implements IH5Cache

#Region "Member variables"
    Protected _filename As String
    Protected _filedate As Date
    ''' <summary>
    ''' Chunk dimension for each dataset
    ''' </summary>
    Friend _datasetParameters As List(Of DatasetParameters)

    ''' <summary>
    ''' Every read is cached against the file datestamp.  This ensures that
    ''' reads against older versions of the file are not returned
    ''' </summary>
    ''' <remarks>Make sure to set the datestamp for this cache when reading anything</remarks>
    Friend Cache As Concurrent.ConcurrentQueue(Of Dictionary(Of Integer, ChunkType)) = New Concurrent.ConcurrentQueue(Of Dictionary(Of Integer, ChunkType))
    Private _bwSynchronousWork As BackgroundWorker
#End Region

#Region "SCC/Construction"
    ''' <summary>
    ''' For a 2D cache, the cache array must be 2D and contain square chunks;
    ''' for a 1D cache, must be 1D
    ''' </summary>
    Protected MustOverride Function GetNumDimensionsExpected() As Integer

    ''' <summary>
    ''' Compute the number of bytes per chunk, given the length of the chunk
    ''' in each dimension
    ''' </summary>
    ''' <param name="chunkDims">Dimensions of the chunk, in index-count</param>
    ''' <returns>Number of bytes in a chunk of these dimensions</returns>
    Protected MustOverride Function ComputeBytesPerChunk(chunkDims() As Long) As Integer

    ''' <summary>
    ''' Throws if the file is missing. The write time taken here is the baseline that VerifyFileDate
    ''' compares against.
    ''' </summary>
    Protected Sub New(ByVal filename As String)
        If Not System.IO.File.Exists(filename) Then
            Throw New ArgumentException("File " & filename & " does not exist")
        End If
        _filename = filename
        ' Set the file datestamp for the cache
        _filedate = File.GetLastWriteTime(_filename)
        _datasetParameters = New List(Of DatasetParameters)

        Me._bwSynchronousWork = New BackgroundWorker

        AddHandler _bwSynchronousWork.DoWork, AddressOf DoWork  'What to do in the background thread
        AddHandler _bwSynchronousWork.RunWorkerCompleted, AddressOf Done  'What to do when worker completes its task
    End Sub
    Private Sub DoWork(ByVal ob As Object, ByVal ev As DoWorkEventArgs)
    End Sub
    Private Sub Done(ByVal ob As Object, ByVal ev As RunWorkerCompletedEventArgs)
    End Sub
#End Region

#Region "Cache allocation and lookup"
    ''' <summary>
    ''' Size limit in megabytes for each dataset, not for the whole file.
    ''' </summary>
    Private _CacheSizePerDataset As Single = 10.0F
    Public Property CacheSizePerDataset() As Single
        Get
            Return _CacheSizePerDataset
        End Get
        Set(ByVal value As Single)
            _CacheSizePerDataset = value
        End Set
    End Property

    ''' <summary>
    ''' Example: 10 MB with 80,000-byte blocks gives 10485760 / 80000 = 131.07, rounded up to 132.
    ''' The ceiling keeps at least one block for any positive limit.
    ''' </summary>
    Protected Function GetNumChunksAllowed(ByVal dsetIndex As Integer) As Integer
        Return CInt(Math.Ceiling(CacheSizePerDataset * 1024 * 1024 / _datasetParameters(dsetIndex).BytesPerChunk))
    End Function

    ''' <summary>
    ''' Add a dataset to the cache
    ''' </summary>
    ''' <param name="dset">Name of the dataset</param>
    Protected Overridable Sub AddDataset(ByVal dset As String)
        ' Opens its own reader and disposes it once the dataset is added.
        Using hr As New H5ThreadsafeReader(_filename)
            AddFileInternal(hr, dset)
        End Using
    End Sub

    ''' <summary>
    ''' Private code to add a dataset.  Assumes that all sync locks and 
    ''' using statements are already in place
    ''' </summary>
    Protected Sub AddFileInternal(ByVal hr As H5ThreadsafeReader, ByVal dset As String)
        Dim param As New DatasetParameters
        param.Name = dset
        param.ChunkDimensions = hr.GetChunkSize(dset)
        param.Dimensions = hr.GetDatasetDimensions(dset)
        ' Validation runs before the byte count because it may replace the block shape with the
        ' full dataset shape.
        If Not ValidateDatasetDimensions(param) Then
            Throw New Exception("Dataset " & dset & " had incorrect dimensions.")
        End If
        param.BytesPerChunk = ComputeBytesPerChunk(param.ChunkDimensions)
        ' The parameters and the empty dictionary are appended together so the two stay aligned by
        ' index.
        _datasetParameters.Add(param)
        Cache.Enqueue(New Dictionary(Of Integer, ChunkType))
    End Sub

    Protected Function ValidateDatasetDimensions(ByVal param As DatasetParameters) As Boolean
        If param.Dimensions.Length <> GetNumDimensionsExpected() Then
            Return False
        End If
        ' With no block shape, or one of the wrong rank, the whole dataset is treated as a single
        ' block.
        If param.ChunkDimensions Is Nothing OrElse param.ChunkDimensions.Count <> GetNumDimensionsExpected Then
            ' Assume that the dataset is not chunked
            param.ChunkDimensions = param.Dimensions
        End If
        Return True
    End Function

    ''' <summary>
    ''' Linear search that returns the first dataset with this name. Throws ArgumentException when
    ''' none matches.
    ''' </summary>
    Public Overridable Function GetIndex(ByVal dataset As String) As Integer
        For i As Integer = 0 To _datasetParameters.Count - 1
            If _datasetParameters(i).Name = dataset Then
                Return i
            End If
        Next
        Throw New ArgumentException("Dataset " & dataset & " was not found.")
    End Function
#End Region

#Region "Cleaning"
    ''' <summary>
    ''' Share of the current entries that is dropped on each eviction.
    ''' </summary>
    Public Const CACHE_EVICTION_FRAC As Single = 0.5
    ''' <summary>
    ''' If the number of items in the cache for the specified row
    ''' is over the max row size, then remove the excess
    ''' </summary>
    ''' <param name="dsetIndex">Index of the dataset</param>
    Protected Overloads Sub CleanIfNeeded(ByVal dsetIndex As Integer)
        Dim numentries As Integer = Cache(dsetIndex).Count
        Dim maxentries As Integer = GetNumChunksAllowed(dsetIndex)
        If numentries > maxentries Then
            ' Each deletion needs to be informed by the access dates for the
            ' elements in the array...  Remove the oldest ones.
            Dim numDestroy As Integer = CInt(CACHE_EVICTION_FRAC * numentries)
            numDestroy = Math.Min(numentries, Math.Max(1, numDestroy))
            ' Ascending order by last access, so the least recently used blocks come first.
            Dim chunkIndicesDescendingByOldness As IEnumerable(Of Integer) = From kvp As KeyValuePair(Of Integer, ChunkType) _
                                                    In Cache(dsetIndex) _
                                                    Order By kvp.Value.GetLastAccessedDate _
                                                    Take numDestroy _
                                                    Select kvp.Key

            ' Order By reads the whole dictionary before it yields the first key, so removing keys
            ' inside this loop does not disturb the enumeration.
            For Each key As Integer In chunkIndicesDescendingByOldness
                Cache(dsetIndex).Remove(key)
            Next
        End If
    End Sub
#End Region

#Region "File updating"
    Public Sub VerifyFileDate() Implements IH5Cache.VerifyFileDate
        Dim fd As Date = File.GetLastWriteTime(_filename)
        ' Any change of write time, earlier or later, clears everything.
        If fd <> _filedate Then
            Me.Clear()
            _filedate = fd
        End If
    End Sub

    ''' <summary>
    ''' This also drops the dataset list, so GetIndex fails until each dataset is added again.
    ''' </summary>
    Public Sub Clear() Implements IH5Cache.Clear
        Me.Cache = New Concurrent.ConcurrentQueue(Of Dictionary(Of Integer, ChunkType))
        _datasetParameters.Clear()
        _filedate = File.GetLastWriteTime(_filename)
    End Sub
#End Region

#Region "Public properties"
    Public ReadOnly Property Filename As String
        Get
            Return _filename
        End Get
    End Property

    ''' <summary>
    ''' Each call builds a new list in dataset index order.
    ''' </summary>
    Public ReadOnly Property Datasets As List(Of String)
        Get
            Return (From param As DatasetParameters In _datasetParameters Select param.Name).ToList
        End Get
    End Property

    Public ReadOnly Property DatasetChunkDimensions As List(Of Int64())
        Get
            Return (From param As DatasetParameters In _datasetParameters Select param.ChunkDimensions).ToList
        End Get
    End Property

    Public ReadOnly Property DatasetDimensions As List(Of Int64())
        Get
            Return (From param As DatasetParameters In _datasetParameters Select param.Dimensions).ToList
        End Get
    End Property
#End Region

End Class
