''' <summary>
''' Hands out one shared cache object per file name, element type and access kind (row, column or
''' indexed), creating it on first request, so callers asking twice get the same instance. Each
''' lookup walks two dictionaries, file name then GetType(T), under one lock. Every cache created is
''' also appended to a flat list so Clear and VerifyFileDate can reach all kinds at once without
''' walking the three maps.
''' </summary>
Public Class H5ThreadsafeCacheCollection

    Private _filenames As List(Of String) = New List(Of String)
    ''' <summary>
    ''' Inner dictionaries hold caches as Object because their generic types differ per element
    ''' type; the GetType(T) key guarantees the later DirectCast matches.
    ''' </summary>
    Private _rowCaches As Dictionary(Of String, Dictionary(Of Type, Object)) = New Dictionary(Of String, Dictionary(Of Type, Object))
    Private _columnCaches As Dictionary(Of String, Dictionary(Of Type, Object)) = New Dictionary(Of String, Dictionary(Of Type, Object))
    Private _indexedCaches As Dictionary(Of String, Dictionary(Of Type, Object)) = New Dictionary(Of String, Dictionary(Of Type, Object))
    ''' <summary>
    ''' Grows only; caches are never removed, so each one stays reachable for clearing.
    ''' </summary>
    Private _cachesToClear As List(Of IH5Cache) = New List(Of IH5Cache)

    ''' <summary>
    ''' Guards all the collections above. SyncLock is re-entrant on the same thread, so the Get
    ''' methods can call EnsureAddFile while already holding it.
    ''' </summary>
    Private _fileAccessLock As New Object
    ''' <summary>
    ''' Returns the file's position in _filenames, adding it if absent. File names are compared as
    ''' exact strings, so two spellings of one path count as different files.
    ''' </summary>
    Private Function EnsureAddFile(ByVal fn As String) As Integer
        SyncLock _fileAccessLock
            Dim findex As Integer = _filenames.IndexOf(fn)
            If findex = -1 Then
                _filenames.Add(fn)
                findex = _filenames.IndexOf(fn)
                If findex = -1 Then
                    Throw New Exception("Could not add " & fn)
                End If
            End If
            Return findex
        End SyncLock
    End Function

#Region "Add accessors"
    ''' <summary>
    ''' Returns the row cache for fn and T, creating and registering it if none exists yet.
    ''' </summary>
    Public Function GetRowCache(Of T As Structure)(ByVal fn As String) As H5RowCache(Of T)
        SyncLock _fileAccessLock
            EnsureAddFile(fn)

            Dim typeCaches As Dictionary(Of Type, Object) = Nothing
            If _rowCaches.TryGetValue(fn, typeCaches) Then
                Dim ty As Type = GetType(T)
                Dim foundTypeCache As Object = Nothing
                If typeCaches.TryGetValue(ty, foundTypeCache) Then
                    Return DirectCast(foundTypeCache, H5RowCache(Of T))
                Else
                    ' Add a new cache
                    Dim newRowCache As New H5RowCache(Of T)(fn)
                    typeCaches.Add(ty, newRowCache)
                    _cachesToClear.Add(newRowCache)
                    Return newRowCache
                End If

            Else
                typeCaches = New Dictionary(Of Type, Object)
                Dim ty As Type = GetType(T)
                Dim newRowCache As New H5RowCache(Of T)(fn)
                typeCaches.Add(ty, newRowCache)
                _cachesToClear.Add(newRowCache)
                ' The outer entry is added last so a failed construction leaves no empty per-file
                ' dictionary behind.
                _rowCaches.Add(fn, typeCaches)
                Return newRowCache
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Same two-level lookup as GetRowCache, for column caches.
    ''' </summary>
    Public Function GetColumnCache(Of T As Structure)(ByVal fn As String) As H5ColumnCache(Of T)
        SyncLock _fileAccessLock
            EnsureAddFile(fn)

            Dim typeCaches As Dictionary(Of Type, Object) = Nothing
            If _columnCaches.TryGetValue(fn, typeCaches) Then
                Dim ty As Type = GetType(T)
                Dim foundTypeCache As Object = Nothing
                If typeCaches.TryGetValue(ty, foundTypeCache) Then
                    Return DirectCast(foundTypeCache, H5ColumnCache(Of T))
                Else
                    ' Add a new cache
                    Dim newColumnCache As New H5ColumnCache(Of T)(fn)
                    _cachesToClear.Add(newColumnCache)
                    typeCaches.Add(ty, newColumnCache)
                    Return newColumnCache
                End If

            Else
                typeCaches = New Dictionary(Of Type, Object)
                Dim ty As Type = GetType(T)
                Dim newColumnCache As New H5ColumnCache(Of T)(fn)
                typeCaches.Add(ty, newColumnCache)
                _cachesToClear.Add(newColumnCache)
                _columnCaches.Add(fn, typeCaches)
                Return newColumnCache
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Same two-level lookup as GetRowCache, for one-dimensional indexed caches.
    ''' </summary>
    Public Function GetIndexedCache(Of T As Structure)(ByVal fn As String) As H5IndexedCache1D(Of T)
        SyncLock _fileAccessLock
            EnsureAddFile(fn)

            Dim typeCaches As Dictionary(Of Type, Object) = Nothing
            If _indexedCaches.TryGetValue(fn, typeCaches) Then
                Dim ty As Type = GetType(T)
                Dim foundTypeCache As Object = Nothing
                If typeCaches.TryGetValue(ty, foundTypeCache) Then
                    Return DirectCast(foundTypeCache, H5IndexedCache1D(Of T))
                Else
                    ' Add a new cache
                    Dim newIndexedCache As New H5IndexedCache1D(Of T)(fn)
                    _cachesToClear.Add(newIndexedCache)
                    typeCaches.Add(ty, newIndexedCache)
                    Return newIndexedCache
                End If

            Else
                typeCaches = New Dictionary(Of Type, Object)
                Dim ty As Type = GetType(T)
                Dim newIndexedCache As New H5IndexedCache1D(Of T)(fn)
                _cachesToClear.Add(newIndexedCache)
                typeCaches.Add(ty, newIndexedCache)
                _indexedCaches.Add(fn, typeCaches)
                Return newIndexedCache
            End If
        End SyncLock
    End Function
#End Region

#Region "SCC"
    Public Property TotalCacheSizeMB As Single = 50

    ''' <summary>
    ''' Empties every registered cache but keeps them registered, so later Get calls return the
    ''' same, now empty, instances.
    ''' </summary>
    Public Sub Clear()
        SyncLock _fileAccessLock
            For Each cache As IH5Cache In _cachesToClear
                cache.Clear()
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Each cache checks its own file's write time and clears itself only if that time changed.
    ''' </summary>
    Public Sub VerifyFileDate()
        SyncLock _fileAccessLock
            For Each cache As IH5Cache In _cachesToClear
                cache.VerifyFileDate()
            Next
        End SyncLock
    End Sub
#End Region

End Class
