' Lets several threads read 2D datasets from one HDF5 file by running every H5Reader call under a
' single lock, which the second constructor can take from the caller so that other objects can
' share it. Each dataset's dimensions and chunk sizes are read once and then kept in memory.
' GetColumn reads the whole chunk-wide band of columns that contains the requested column. It
' splits that band into per-column arrays and caches it by dataset and band index, so other
' columns in the same band are served from memory. GetRow reads its band of rows on every call.
Option Explicit On
Option Infer On

Imports HDF5DotNet
Imports System.Collections.Concurrent
Public Class H5Synch(Of T As Structure)
    Implements IDisposable

    Public Property CacheSizeMB As Single = 25

    Dim _h5Lock As New Object
    Dim _h5r As H5Reader
    Dim _datasetChunking As New ConcurrentDictionary(Of String, Long())
    Dim _datasetDimensions As New ConcurrentDictionary(Of String, Long())

    Sub New(filename As String)
        SyncLock _h5Lock
            _h5r = New H5Reader(filename)
        End SyncLock
    End Sub

    Sub New(filename As String, manualLock As Object)
        ' Assigned before any SyncLock runs, so every reader call in this instance locks on the
        ' caller's object instead of a private one.
        _h5Lock = manualLock

        SyncLock _h5Lock
            _h5r = New H5Reader(filename)
        End SyncLock
    End Sub


    Private Function ReadLoadDims(dset As String) As Long()
        ' The check runs outside the lock, so two threads can both read the same value; TryAdd
        ' keeps the first one and the return still reads a stored value.
        If Not _datasetDimensions.ContainsKey(dset) Then
            SyncLock _h5Lock
                _datasetDimensions.TryAdd(dset, _h5r.GetDatasetDimensions(dset))
            End SyncLock
        End If
        Return _datasetDimensions(dset)
    End Function

    Private Function ReadLoadChunks(dset As String) As Long()
        If Not _datasetChunking.ContainsKey(dset) Then
            SyncLock _h5Lock
                _datasetChunking.TryAdd(dset, _h5r.GetChunkSize(dset))
            End SyncLock
        End If
        Return _datasetChunking(dset)
    End Function


    Public Function GetColumn(dset As String, colIdx As Integer) As T()
        Dim chksz = ReadLoadChunks(dset)
        Dim dims = ReadLoadDims(dset)
        If dims.Count <> 2 OrElse chksz.Count <> 2 Then Throw New Exception("Only 2D Datasets are currently supported.")


        Dim nrows As Integer = dims(0)
        Dim chunkWidth As Integer = chksz(1)
        'First, just an exclusion of the columns in a chunk that we've already retrieved
        Dim ch As Chunk2D(Of T)

        Dim chunkTempStart As Integer
        Dim chunkTempWidth As Integer

        Dim ht As ConcurrentDictionary(Of Integer, Chunk2D(Of T)) = Nothing
        If _cache.TryGetValue(dset, ht) Then
            'dset represents a cache
            Dim indx As Integer = Math.Floor(colIdx / chunkWidth)
            ch = Nothing
            If ht.TryGetValue(indx, ch) Then

                Return ch.GetLine(colIdx)
            End If
        End If
        chunkTempStart = Math.Floor(colIdx / chunkWidth) * chunkWidth
        ' For that band the start is 20; with 25 columns the width is Min(25-20, 10) = 5, so the
        ' last band can be narrower.
        chunkTempWidth = Math.Min(dims(1) - chunkTempStart, chunkWidth)

        Dim buf(nrows - 1, chunkTempWidth - 1) As T

        SyncLock _h5Lock
            _h5r.ReadColumns(dset, chunkTempStart, chunkTempWidth, buf)
        End SyncLock


        Dim lc As New List(Of T())
        For cc As Integer = 0 To buf.GetLength(1) - 1
            Dim vv(nrows - 1) As T
            For rr = 0 To nrows - 1
                vv(rr) = buf(rr, cc)
            Next
            lc.Add(vv)
        Next
        ch = New Chunk2D(Of T)(lc, chunkTempStart)
        Dim chunkIdx As Integer = Math.Floor(colIdx / chunkWidth)
        ' If another thread cached this band first, TryAdd leaves its copy in place, and this call
        ' still returns from its own chunk.
        _cache.GetOrAdd(dset, Function(key) New ConcurrentDictionary(Of Integer, Chunk2D(Of T))).TryAdd(chunkIdx, ch)
        Return ch.GetLine(colIdx)
    End Function

    ''' <summary>
    ''' Reads the block of rows that holds the row. Rows are not kept in _cache, which holds columns.
    ''' </summary>
    Public Function GetRow(fn As String, dset As String, rowIdx As Integer) As T()
        Dim chksz = ReadLoadChunks(dset)
        Dim dims = ReadLoadDims(dset)
        If dims.Count <> 2 OrElse chksz.Count <> 2 Then Throw New Exception("Only 2D Datasets are currently supported.")
        ' Example: with 100-row chunks, rowIdx 250 gives rowStart 200 and reads up to 100 rows.
        Dim rowStart As Integer = Math.Floor(rowIdx / chksz(0)) * chksz(0)
        Dim buf(,) As T = Nothing
        SyncLock _h5Lock
            _h5r.ReadRows(dset, rowStart, Math.Min(dims(0) - rowStart, chksz(0)), buf)
        End SyncLock
        Return Chunk2D(Of T).ParseRows(buf, rowStart).GetLine(rowIdx)
    End Function

    ''' <summary>
    ''' Outer key is the dataset name, inner key is the column band index from GetColumn.
    ''' </summary>
    Private _cache As New ConcurrentDictionary(Of String, ConcurrentDictionary(Of Integer, Chunk2D(Of T)))

    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock _h5Lock
            _h5r.Dispose()
        End SyncLock
    End Sub
End Class
