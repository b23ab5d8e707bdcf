''' <summary>
''' C1 to C10: the caches and thread-safe readers over small chunked datasets, so that a read
''' crosses several blocks and the last block is short.
''' </summary>
Public Class CacheTests
    Inherits TempFolder

    ''' <summary>
    ''' A 1-D Integer dataset /values of ten items i + offset in blocks of 4, and a 5 x 3 Double
    ''' dataset /table whose cell (r, c) holds 10 * r + c + offset, in blocks of 2 x 2.
    ''' </summary>
    Private Function WriteBlocks(Optional offset As Integer = 0) As String
        ' WriteBlocks rewrites blocks.h5 at the same path on each call. C1 and C6 rely on this: a
        ' second call with an offset changes the data under a cache that is already open.
        Dim file As String = PathOf("blocks.h5")
        ' The sizes give ten items and a 5 x 3 table, which are small enough that the block sizes
        ' below leave a short last block in every dimension.
        Dim values(9) As Integer, table(4, 2) As Double
        For i As Integer = 0 To 9
            ' An offset of 100 turns item i into i + 100, so after a rewrite a value shows whether
            ' it came from a block still held or from a fresh read of the file.
            values(i) = i + offset
        Next
        For r As Integer = 0 To 4
            For c As Integer = 0 To 2
                ' For example, cell (2, 1) holds 21 with no offset and 121 with offset 100.
                table(r, c) = 10 * r + c + offset
            Next
        Next
        ' End Using disposes the writer before the file path is returned to any reader.
        Using writer As New H5Writer(file)
            ' With blocks of 4, the ten items fall into blocks 0 to 3, 4 to 7 and 8 to 9, so block
            ' 2 is short.
            writer.Create1dExtendibleDataset("/values", GetType(Integer), 4)
            writer.AddElements("/values", values)
            ' With 2 x 2 blocks over 5 x 3, the row blocks are rows 0-1, 2-3 and 4, and the column
            ' blocks are columns 0-1 and 2.
            writer.Create2dExtendibleDataset("/table", GetType(Double), 2, 2)
            writer.AddRows("/table", table)
        End Using
        Return file
    End Function

    ''' <summary>Row r of /table as WriteBlocks wrote it.</summary>
    Private Shared Function Row(r As Integer, Optional offset As Integer = 0) As Double()
        ' For example, Row(3) is {30, 31, 32} and Row(3, 100) is {130, 131, 132}.
        Return {10 * r + offset, 10 * r + 1 + offset, 10 * r + 2 + offset}
    End Function

    <Fact>
    Public Sub C1_Cache1DReadsItemsAndBlocks()
        Dim file As String = WriteBlocks()
        Using reader As New H5Reader(file)
            ' One cache is built over an open reader and one over a bare file path, and the same
            ' checks run on both.
            For Each cache As H5Cache1D(Of Integer) In {New H5Cache1D(Of Integer)(reader), New H5Cache1D(Of Integer)(file)}
                cache.AddDataset("/values")
                ' GetIndex returns the slot that AddDataset gave the name, and every later call
                ' addresses the dataset by that slot.
                Dim index As Integer = cache.GetIndex("/values")
                Assert.Equal({0, 5, 9}, {cache.Item(index, 0), cache.Item(index, 5), cache.Item(index, 9)})
                ' Item 9 lies in block 9 \ 4 = 2.
                Assert.Equal(2, cache.GetLineIndex(index, 9))
                Dim start As Integer
                ' Block 2 holds only items 8 and 9 because the dataset ends at ten items, and
                ' start is set to the block's first item index.
                Assert.Equal({8, 9}, cache.GetLineContaining(index, 2, start))
                Assert.Equal(8, start)
                ' Block 1 is a full block of four, starting at item 4.
                Assert.Equal({4, 5, 6, 7}, cache.GetLineContaining(index, 1, start))
                Assert.Equal(4, start)
                ' Index 10 is one past the last item.
                Assert.Throws(Of IndexOutOfRangeException)(Function() cache.Item(index, 10))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub C1_Cache1DEvictsTheOldestBlock()
        Dim file As String = WriteBlocks()
        Dim cache As New H5Cache1D(Of Integer)(file)
        ' The per-dataset size is so small that even one block exceeds it, and the expectations
        ' below show that only the newest block stays.
        cache.CacheSizePerDataset = 0.000001F
        cache.AddDataset("/values")
        ' Slot 0 is used directly because /values is the first and only dataset added; reading
        ' item 0 loads block 0.
        Assert.Equal(0, cache.Item(0, 0))
        ' Item 5 is in block 5 \ 4 = 1, so this load replaces block 0.
        Assert.Equal(5, cache.Item(0, 5))
        ' The file now holds i + 100, so any block read again from disk differs from one still in
        ' memory.
        WriteBlocks(100)
        ' Block 1 is still held; block 0 was dropped when block 1 came in, so it is read again.
        Assert.Equal(5, cache.Item(0, 5))
        ' The value 100 shows that item 0 was fetched from the rewritten file.
        Assert.Equal(100, cache.Item(0, 0))
    End Sub

    <Fact>
    Public Sub C2_RowCacheGetsWholeRows()
        Dim file As String = WriteBlocks()
        Using reader As New H5Reader(file)
            Dim cache As New H5RowCache(Of Double)(reader)
            ' Rows 0, 3 and 4 touch all three row blocks, including the short last block that
            ' holds only row 4.
            Assert.Equal(Row(0), cache.EnsureGetRow("/table", 0))
            Assert.Equal(Row(3), cache.EnsureGetRow("/table", 3))
            Assert.Equal(Row(4), cache.EnsureGetRow("/table", 4))
            ' EnsureGetRow adds the dataset by itself, so /table is listed without any AddDataset
            ' call.
            Assert.Equal({"/table"}, cache.Datasets)
            ' Slot 0 is /table, the only dataset EnsureGetRow added.
            Assert.Equal(Row(2), cache.Item(0, 2))
            ' Row 5 is past the five rows.
            Assert.Throws(Of IndexOutOfRangeException)(Function() cache.EnsureGetRow("/table", 5))
        End Using
    End Sub

    <Fact>
    Public Sub C3_ColumnCacheGetsWholeColumns()
        Dim cache As New H5ColumnCache(Of Double)(WriteBlocks())
        ' Column 0 is 10 * r for rows 0 to 4.
        Assert.Equal(New Double() {0, 10, 20, 30, 40}, cache.EnsureGetColumn("/table", 0))
        ' Column 2 lies in the short second column block.
        Assert.Equal(New Double() {2, 12, 22, 32, 42}, cache.EnsureGetColumn("/table", 2))
        Assert.Equal(New Double() {1, 11, 21, 31, 41}, cache.Item(0, 1))
        ' Column 3 is past the three columns.
        Assert.Throws(Of IndexOutOfRangeException)(Function() cache.EnsureGetColumn("/table", 3))
    End Sub

    ''' <summary>An Int32 info dataset of (start, count) rows over /values, for C4, C5 and C7.</summary>
    Private Function WriteIndexed(Optional offset As Integer = 0) As String
        Dim file As String = WriteBlocks(offset)
        ' This second writer adds /info to the file WriteBlocks just wrote, and C4 still reads
        ' /values from it afterwards.
        Using writer As New H5Writer(file, True, False)
            writer.Create2dExtendibleDataset("/info", GetType(Integer), 2, 2)
            ' Each row is (start, count) over /values. Row 2 takes items 2 to 9 across all three
            ' blocks, ending in the short one, and row 3 has count 0.
            writer.AddRows("/info", New Integer(,) {{1, 2}, {3, 3}, {2, 8}, {4, 0}})
        End Using
        Return file
    End Function

    <Fact>
    Public Sub C4_IndexedCache1DReadsSlicesAcrossBlocks()
        Dim file As String = WriteIndexed()
        Dim cache As New H5IndexedCache1D(Of Integer)(file)
        ' The info dataset and the values dataset are added together as a pair.
        cache.AddDataset("/info", "/values")
        Dim info As Integer = cache.GetInfoIndex("/info"), values As Integer = cache.GetValuesIndex("/values")
        ' infoRow is filled by each Item call with the info row it used.
        Dim infoRow() As Integer = Nothing
        Assert.Equal({1, 2}, cache.Item(info, values, 0, infoRow))
        Assert.Equal({1, 2}, infoRow)
        Assert.Equal({3, 4, 5}, cache.Item(info, values, 1, infoRow))
        ' Enumerable.Range(2, 8) is 2 through 9, the eight items that row 2 selects.
        Assert.Equal(Enumerable.Range(2, 8), cache.Item(info, values, 2, infoRow))
        ' A count of 0 gives an empty result rather than an error.
        Assert.Empty(cache.Item(info, values, 3, infoRow))
        ' While the file is unchanged, VerifyFileDate keeps the datasets, as the next line checks.
        cache.VerifyFileDate()
        Assert.Equal({"/values"}, cache.ValuesDatasets)
        ' The pause puts time between the first write and the rewrite so that the change can be
        ' seen.
        Thread.Sleep(20)
        WriteIndexed(100)
        ' After the rewrite, VerifyFileDate drops every dataset, so the pair must be added again
        ' before reading.
        cache.VerifyFileDate()
        Assert.Empty(cache.InfoDatasets)
        cache.AddDataset("/info", "/values")
        ' The old slot numbers still work after the re-add, and row 1 now reads 3 + 100 to 5 +
        ' 100.
        Assert.Equal({103, 104, 105}, cache.Item(info, values, 1, infoRow))
    End Sub

    <Fact>
    Public Sub C5_IndexedCache2DPairsInfoAndValues()
        Dim cache As New H5IndexedCache2D(Of Double)(WriteIndexed())
        cache.AddDataset("/info", "/table")
        ' Info and values datasets are numbered in separate lists, so each starts at slot 0.
        Assert.Equal(0, cache.GetInfoIndex("/info"))
        Assert.Equal(0, cache.GetValuesIndex("/table"))
        Assert.Equal({"/info"}, cache.InfoDatasets)
        Assert.Equal({"/table"}, cache.ValuesDatasets)
        ' Adding a pair that is already present throws instead of being ignored.
        Assert.Throws(Of ArgumentException)(Sub() cache.AddDataset("/info", "/table"))
        cache.VerifyFileDate()
        Assert.Equal({"/info"}, cache.InfoDatasets)
        ' Clear empties the lists, and afterwards asking for a name not present throws
        ' ArgumentException.
        cache.Clear()
        Assert.Empty(cache.InfoDatasets)
        Assert.Throws(Of ArgumentException)(Function() cache.GetInfoIndex("/info"))
    End Sub

    <Fact>
    Public Sub C6_ThreadsafeRowCacheGetsRowsEvictsAndClears()
        Dim file As String = WriteBlocks()
        Dim cache As New H5ThreadsafeRowCache(Of Double)(file)
        ' The tiny size keeps only the newest block, as in the H5Cache1D eviction test.
        cache.CacheSizePerDataset = 0.000001F
        ' Row 0 loads block 0 and row 4 loads the short block 2.
        Assert.Equal(Row(0), cache.EnsureGetRow("/table", 0))
        Assert.Equal(Row(4), cache.EnsureGetRow("/table", 4))
        ' Row 3 loads block 1 last, which is the block the check after the rewrite expects to
        ' still be held.
        Assert.Equal(Row(3), cache.Item(0, 3))
        Assert.Throws(Of IndexOutOfRangeException)(Function() cache.EnsureGetRow("/table", 5))
        ' The file is unchanged, so the dataset stays listed.
        cache.VerifyFileDate()
        Assert.Equal({"/table"}, cache.Datasets)
        Thread.Sleep(20)
        WriteBlocks(100)
        ' Block 1 (rows 2 and 3) is still held; block 0 was dropped, so row 0 is read again.
        Assert.Equal(Row(3), cache.Item(0, 3))
        ' Row 0 came from disk again, so it carries the offset.
        Assert.Equal(Row(0, 100), cache.Item(0, 0))
        ' Now the file has changed, so VerifyFileDate clears the list.
        cache.VerifyFileDate()
        Assert.Empty(cache.Datasets)
        ' EnsureGetRow re-adds /table and reads the new values.
        Assert.Equal(Row(3, 100), cache.EnsureGetRow("/table", 3))
        cache.Clear()
        Assert.Empty(cache.Datasets)
    End Sub

    <Fact>
    Public Sub C6_ThreadsafeRowCacheServesSeveralThreads()
        Dim file As String = PathOf("many.h5")
        ' This gives 400 rows of 11 columns.
        Dim table(399, 10) As Double
        For r As Integer = 0 To 399
            For c As Integer = 0 To 10
                ' Row r holds 11r to 11r + 10, so every cell is distinct and a row mixed up with
                ' another fails the check.
                table(r, c) = 11 * r + c
            Next
        Next
        Using writer As New H5Writer(file)
            ' Blocks of 8 x 11 hold eight whole rows each, so 400 rows make 50 blocks.
            writer.Create2dExtendibleDataset("/table", GetType(Double), 8, 11)
            writer.AddRows("/table", table)
        End Using
        ' Each of the 30 trials uses a fresh cache, so the threads race again for the first load
        ' of each block and for adding the dataset.
        For trial As Integer = 1 To 30
            Dim cache As New H5ThreadsafeRowCache(Of Double)(file)
            Dim readers(3) As Task
            For t As Integer = 0 To 3
                ' All four tasks read every row in the same order, so they ask for the same blocks
                ' at about the same time.
                readers(t) = Task.Run(Sub()
                                          For r As Integer = 0 To 399
                                              Dim expected(10) As Double
                                              For c As Integer = 0 To 10
                                                  expected(c) = 11 * r + c
                                              Next
                                              ' A failed Assert inside a task is rethrown by
                                              ' Task.WaitAll, wrapped in an AggregateException.
                                              Assert.Equal(expected, cache.EnsureGetRow("/table", r))
                                          Next
                                      End Sub)
            Next
            Task.WaitAll(readers)
            ' Although four threads asked for /table at once, it is listed exactly once.
            Assert.Equal({"/table"}, cache.Datasets)
        Next
    End Sub

    <Fact>
    Public Sub C7_CacheCollectionHoldsOneCachePerFileAndType()
        Dim file As String = WriteIndexed()
        Dim other As String = PathOf("other.h5")
        ' The copy has identical contents under a different path, so any difference between the
        ' caches comes from the path alone.
        System.IO.File.Copy(file, other)
        Dim caches As New H5ThreadsafeCacheCollection
        Dim rows As H5RowCache(Of Double) = caches.GetRowCache(Of Double)(file)
        ' The same file and element type return the same cache object.
        Assert.Same(rows, caches.GetRowCache(Of Double)(file))
        Assert.NotSame(rows, caches.GetRowCache(Of Double)(other))
        ' Integer row caches are also kept per file.
        Assert.NotSame(caches.GetRowCache(Of Integer)(file), caches.GetRowCache(Of Integer)(other))
        Dim columns As H5ColumnCache(Of Double) = caches.GetColumnCache(Of Double)(file)
        Assert.Same(columns, caches.GetColumnCache(Of Double)(file))
        ' A Single column cache is a separate object from the Double one for the same file.
        Assert.NotSame(columns, caches.GetColumnCache(Of Single)(file))
        Dim indexed As H5IndexedCache1D(Of Integer) = caches.GetIndexedCache(Of Integer)(file)
        Assert.Same(indexed, caches.GetIndexedCache(Of Integer)(file))
        Assert.NotSame(indexed, caches.GetIndexedCache(Of Integer)(other))

        ' Each cache gets something loaded, so the clearing below has something to remove.
        rows.EnsureGetRow("/table", 1)
        columns.EnsureGetColumn("/table", 1)
        indexed.AddDataset("/info", "/values")
        ' Nothing has changed, so all the caches keep their datasets.
        caches.VerifyFileDate()
        Assert.Equal({"/table"}, rows.Datasets)
        Assert.Equal({"/info"}, indexed.InfoDatasets)
        Thread.Sleep(20)
        ' Only file is rewritten; other keeps its old data.
        WriteIndexed(100)
        ' One call on the collection clears the row, column and indexed caches of the changed
        ' file.
        caches.VerifyFileDate()
        Assert.Empty(rows.Datasets)
        Assert.Empty(columns.Datasets)
        Assert.Empty(indexed.InfoDatasets)
        ' The row cache is still usable after clearing and reads the rewritten values.
        Assert.Equal(Row(1, 100), rows.EnsureGetRow("/table", 1))
        caches.Clear()
        Assert.Empty(rows.Datasets)
    End Sub

    <Fact>
    Public Sub C8_ThreadsafeReaderReadsUnderASharedMutex()
        Dim file As String = WriteBlocks()
        Dim expected(,) As Double = Nothing, viaFirst(,) As Double = Nothing, viaSecond() As Integer = Nothing
        Using reader As New H5Reader(file)
            ' A plain H5Reader reads /table first, giving the expected values.
            reader.ReadDataset("/table", expected)
        End Using
        ' Both readers take the same Mutex, so a call on one waits for a call on the other.
        Dim mutex As New Mutex
        Using first As New H5ThreadsafeReader(file, mutex), second As New H5ThreadsafeReader(file, mutex)
            first.ReadDataset("/table", viaFirst)
            ' ReadElements(name, start, count) with start 8 and count 2 gives the last two items.
            second.ReadElements("/values", 8, 2, viaSecond)
            Assert.Equal(expected, viaFirst)
            Assert.Equal({8, 9}, viaSecond)

            ' Test holds the mutex for 100 ms, so two calls on two threads take turns.
            Dim clock As Stopwatch = Stopwatch.StartNew()
            Task.WaitAll(Task.Run(Sub() first.Test()), Task.Run(Sub() second.Test()))
            ' If the two calls overlapped, the elapsed time would be close to 100 ms instead of
            ' 200 ms.
            Assert.True(clock.ElapsedMilliseconds >= 200)

            ' broke is read through reflection as a non-public instance field.
            Dim broke As Reflection.FieldInfo = GetType(H5ThreadsafeReader).GetField("broke", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            ' TestCaughtException is called repeatedly until broke on first rises above 0.
            Do
                first.TestCaughtException()
                Thread.Sleep(1)
            Loop Until CInt(broke.GetValue(first)) > 0
            ' Wait(5000) is False if the call has not finished within five seconds, so this checks
            ' that second can still get the shared mutex after first's calls to
            ' TestCaughtException.
            Assert.True(Task.Run(Function() second.GetDatasetNames("/")).Wait(5000))
        End Using
    End Sub

    <Fact>
    Public Sub C9_SynchReadsColumnsAndRows()
        Dim file As String = WriteBlocks()
        ' Built with only a file, this H5Synch has its own lock.
        Using own As New H5Synch(Of Double)(file)
            Assert.Equal(New Double() {0, 10, 20, 30, 40}, own.GetColumn("/table", 0))
            Assert.Equal(New Double() {2, 12, 22, 32, 42}, own.GetColumn("/table", 2))
            ' Column 1 is asked for after column 2, so the columns do not have to come in order.
            Assert.Equal(New Double() {1, 11, 21, 31, 41}, own.GetColumn("/table", 1))
            ' GetRow takes the file path on each call.
            Assert.Equal(Row(0), own.GetRow(file, "/table", 0))
            Assert.Equal(Row(3), own.GetRow(file, "/table", 3))
            Assert.Equal(Row(4), own.GetRow(file, "/table", 4))
        End Using
        Dim lock As New Object
        ' first and second are built with the same lock object.
        Using first As New H5Synch(Of Double)(file, lock), second As New H5Synch(Of Double)(file, lock)
            Assert.Equal(New Double() {2, 12, 22, 32, 42}, first.GetColumn("/table", 2))
            Assert.Equal(Row(2), second.GetRow(file, "/table", 2))
        End Using
    End Sub

    <Fact>
    Public Sub C10_SingleStringSharesOneInstance()
        Dim strings As New SingleString
        ' New String over a char array makes a new object each time, so Assert.Same below can only
        ' pass if the first stored instance is returned instead of the argument.
        Dim first As String = strings.GetFirstInstance(New String("load".ToCharArray))
        Assert.Same(first, strings.GetFirstInstance(New String("load".ToCharArray)))
        Assert.NotSame(first, strings.GetFirstInstance("other"))
        ' A different value gets its own instance, and its text comes back unchanged.
        Assert.Equal("other", strings.GetFirstInstance("other"))
    End Sub
End Class
