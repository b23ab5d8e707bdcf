' Wraps an H5Reader so that most of its calls run while a Threading.Mutex is held, letting several
' threads share one open file. Each public member copies its arguments or ByRef buffer into
' locals, hands a lambda to Guard, which waits on the mutex, runs the lambda and releases the
' mutex in a Finally block, then copies the result back to the caller. The mutex is either created
' per instance or passed in, so several wrappers can be serialized by one shared mutex. Dispose
' closes the reader under the same lock and disposes the mutex only when this instance created it.
Imports HDF5DotNet
Public Class H5ThreadsafeReader
    Implements IDisposable
    ''' <summary>
    ''' The wrapped reader; apart from the Filename getter and the first constructor it is only
    ''' reached from inside Guard.
    ''' </summary>
    Private _h5r As H5Reader
    ''' <summary>
    ''' A Mutex belongs to the thread that acquired it, so ReleaseMutex must run on that same
    ''' thread; Guard waits and releases within one call, which keeps this true.
    ''' </summary>
    Private _mutex As Threading.Mutex
    ''' <summary>
    ''' True only when the first constructor created the mutex; Dispose uses it to decide whether
    ''' the mutex is this instance's to dispose.
    ''' </summary>
    Private _ownsMutex As Boolean

#Region "Constructor"
    ''' <summary>
    ''' The reader is opened before any mutex exists, so opening is not serialized, and the private
    ''' mutex only orders calls made through this one wrapper.
    ''' </summary>
    Sub New(filename As String)
        _h5r = New H5Reader(filename)
        _mutex = New Threading.Mutex
        _ownsMutex = True
    End Sub
    ''' <summary>
    ''' _mutex must be assigned before Guard runs, because Guard waits on it; opening the file then
    ''' cannot overlap with calls through other wrappers sharing this mutex. _ownsMutex keeps its
    ''' default False, so Dispose leaves this mutex alone.
    ''' </summary>
    Sub New(filename As String, mutex As Threading.Mutex)
        _mutex = mutex
        Guard(Sub() _h5r = New H5Reader(filename))
    End Sub


#End Region

#Region "Concurrency Management"
    ''' <summary>
    ''' These counters are touched only by the test routines at the end of the class.
    ''' </summary>
    Dim waiting As Integer = 0
    Dim worked As Integer = 0
    Dim broke As Integer = 0

    Private Sub Block()
        ' WaitOne with no timeout blocks until the mutex is free, so a call that never returns
        ' inside Guard stalls every other caller sharing the mutex.
        _mutex.WaitOne()
    End Sub
    Private Sub Release()
        _mutex.ReleaseMutex()
    End Sub
    ''' <summary>
    ''' Block sits outside the Try, so if the wait throws, Release is not called on a mutex this
    ''' thread does not own. The Finally releases the lock whether the operation returns or throws,
    ''' and the bare Throw passes the original exception on with its stack trace.
    ''' </summary>
    Private Sub Guard(operation As Action)
        Block()
        Try
            operation.Invoke
        Catch ex As Exception
            Throw
        Finally
            Release()
        End Try
    End Sub

    ''' <summary>
    ''' The reader is disposed under the lock, so it is not closed while another thread is using it.
    ''' The reader's own mutex is disposed afterwards because Guard still needs it; a mutex that was
    ''' passed in is shared with other readers and is left to its owner.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Guard(Sub() _h5r.Dispose)
        If _ownsMutex Then _mutex.Dispose()
    End Sub
#End Region


    ''' <summary>
    ''' The getter does not take the lock.
    ''' </summary>
    Public ReadOnly Property Filename As String
        Get
            Return _h5r.Filename
        End Get
    End Property
    ''' <summary>
    ''' The lambda assigns the captured local results, so the value is visible here once Guard
    ''' returns. If the reader throws, the exception leaves through Guard and Return is never
    ''' reached.
    ''' </summary>
    Public Function GetAttributeNames(datasetOrGroup As String) As List(Of String)
        Dim results As List(Of String)
        Guard(Sub() results = _h5r.GetAttributeNames(datasetOrGroup))
        Return results
    End Function
    Public Function GetAttributeType(datasetOrGroup As String, attributeName As String) As Type
        Dim results As Type
        Guard(Sub() results = _h5r.GetAttributeType(datasetOrGroup, attributeName))
        Return results
    End Function
    Public Function GetAttributeNamesAndTypes(datasetOrGroup As String) As List(Of KeyValuePair(Of String, Type))
        Dim results As List(Of KeyValuePair(Of String, Type))
        Guard(Sub() results = _h5r.GetAttributeNamesAndTypes(datasetOrGroup))
        Return results
    End Function
    Public Function GetAttributeNDims(datasetOrGroup As String, attributeName As String) As Integer
        Dim results As Integer
        Guard(Sub() results = _h5r.GetAttributeNDims(datasetOrGroup, attributeName))
        Return results
    End Function
    Public Function GetNumAttributes(datasetOrGroup As String) As Integer
        Dim results As Integer
        Guard(Sub() results = _h5r.GetNumAttributes(datasetOrGroup))
        Return results
    End Function

    Public Function GetGroupNames(absolutePath As String) As List(Of String)
        Dim results As List(Of String)
        Guard(Sub() results = _h5r.GetGroupNames(absolutePath))
        Return results
    End Function

#Region "Dataset info"
    Public Function GetChunkSize(dataset As String) As Int64()
        Dim results As Int64()
        Guard(Sub() results = _h5r.GetChunkSize(dataset))
        Return results
    End Function
    Public Function GetDatasetNames(absolutePath As String) As List(Of String)
        Dim results As List(Of String)
        Guard(Sub() results = _h5r.GetDatasetNames(absolutePath))
        Return results
    End Function
    Public Function GetDatasetNDims(dataset As String) As Integer
        Dim results As Integer
        Guard(Sub() results = _h5r.GetDatasetNDims(dataset))
        Return results
    End Function
    Public Function GetDatasetDimensions(dataset As String) As Int64()
        Dim results As Int64()
        Guard(Sub() results = _h5r.GetDatasetDimensions(dataset))
        Return results
    End Function
    Public Function GetDatasetType(dataset As String) As Type
        Dim results As Type
        Guard(Sub() results = _h5r.GetDatasetType(dataset))
        Return results
    End Function
#End Region

#Region "Query"
    Public Function ExistsAsGroup(absolutePath As String) As Boolean
        Dim results As Boolean
        Guard(Sub() results = _h5r.ExistsAsGroup(absolutePath))
        Return results
    End Function
    Public Function ExistsAsDataset(absolutePath As String) As Boolean
        Dim results As Boolean
        Guard(Sub() results = _h5r.ExistsAsDataset(absolutePath))
        Return results
    End Function
#End Region

#Region "Read attributes"
    ''' <summary>
    ''' VB lambdas cannot capture ByRef parameters, so the caller's value is copied into v, the
    ''' lambda passes v on, and whatever v holds afterwards is written back. If the call throws, the
    ''' caller's variable is left unchanged.
    ''' </summary>
    Public Sub ReadAttributeScalar(Of T)(datasetOrGroup As String, attributeName As String, ByRef values As T)
        Dim v As T = values
        Guard(Sub() _h5r.ReadAttributeScalar(datasetOrGroup, attributeName, v))
        values = v
    End Sub
    ''' <summary>
    ''' The caller's array reference goes in through v and the reference in v afterwards comes back.
    ''' Either filling the array in place or replacing it therefore reaches the caller.
    ''' </summary>
    Public Sub ReadAttribute(Of T)(datasetOrGroup As String, attributeName As String, ByRef values As T())
        Dim v As T() = values
        Guard(Sub() _h5r.ReadAttribute(datasetOrGroup, attributeName, v))
        values = v
    End Sub
    Public Sub ReadAttribute(Of T)(datasetOrGroup As String, attributeName As String, ByRef values As T(,))
        Dim v As T(,) = values
        Guard(Sub() _h5r.ReadAttribute(datasetOrGroup, attributeName, v))
        values = v
    End Sub
    Public Sub ReadAttribute(Of T)(datasetOrGroup As String, attributeName As String, ByRef values As T(,,))
        Dim v As T(,,) = values
        Guard(Sub() _h5r.ReadAttribute(datasetOrGroup, attributeName, v))
        values = v
    End Sub
    ''' <summary>
    ''' The success flag and the value both come from one locked call, so no other thread's call can
    ''' fall between them.
    ''' </summary>
    Public Function TryReadAttributeScalar(Of T)(datasetOrGroup As String, attributeName As String, ByRef value As T) As Boolean
        Dim results As Boolean
        Dim v As T = value
        Guard(Sub() results = _h5r.TryReadAttributeScalar(datasetOrGroup, attributeName, v))
        value = v
        Return results
    End Function
    Public Function TryReadAttribute(Of T)(datasetOrGroup As String, attributeName As String, ByRef values As T()) As Boolean
        Dim results As Boolean
        Dim v As T() = values
        Guard(Sub() results = _h5r.TryReadAttribute(datasetOrGroup, attributeName, v))
        values = v
        Return results
    End Function
    Public Function TryReadAttribute(Of T)(datasetOrGroup As String, attributeName As String, ByRef values As T(,)) As Boolean
        Dim results As Boolean
        Dim v As T(,) = values
        Guard(Sub() results = _h5r.TryReadAttribute(datasetOrGroup, attributeName, v))
        values = v
        Return results
    End Function
    Public Function TryReadAttribute(Of T)(datasetOrGroup As String, attributeName As String, ByRef values As T(,,)) As Boolean
        Dim results As Boolean
        Dim v As T(,,) = values
        Guard(Sub() results = _h5r.TryReadAttribute(datasetOrGroup, attributeName, v))
        values = v
        Return results
    End Function
    ''' <summary>
    ''' The default NaN, or any value given, is passed through unchanged; which value comes back is
    ''' decided by the reader.
    ''' </summary>
    Public Function TryReadSingleAttributeScalar(datasetOrGroup As String, attributeName As String, Optional defaultValue As Single = Single.NaN) As Single
        Dim results As Single
        Guard(Sub() results = _h5r.TryReadSingleAttributeScalar(datasetOrGroup, attributeName, defaultValue))
        Return results
    End Function
    ''' <summary>
    ''' With no default given, the empty string is passed on as the fallback.
    ''' </summary>
    Public Function TryReadStringAttributeScalar(datasetOrGroup As String, attributeName As String, Optional defaultValue As String = "") As String
        Dim results As String
        Guard(Sub() results = _h5r.TryReadStringAttributeScalar(datasetOrGroup, attributeName, defaultValue))
        Return results
    End Function
    ''' <summary>
    ''' With no default given, Nothing is passed on, so callers may get back Nothing.
    ''' </summary>
    Public Function TryReadStringAttribute1D(datasetOrGroup As String, attributeName As String, Optional defaultValue As String() = Nothing) As String()
        Dim results As String()
        Guard(Sub() results = _h5r.TryReadStringAttribute1D(datasetOrGroup, attributeName, defaultValue))
        Return results
    End Function
#End Region

#Region "Read entire dataset (1D, 2D, 3D)"
    Public Sub ReadDataset(Of T)(dataset As String, ByRef values As T())
        Dim v As T() = values
        Guard(Sub() _h5r.ReadDataset(dataset, v))
        values = v
    End Sub
    Public Sub ReadDataset(Of T)(dataset As String, ByRef values As T(,))
        Dim v As T(,) = values
        Guard(Sub() _h5r.ReadDataset(dataset, v))
        values = v
    End Sub
    Public Sub ReadDataset(Of T)(dataset As String, ByRef values As T(,,))
        Dim v As T(,,) = values
        Guard(Sub() _h5r.ReadDataset(dataset, v))
        values = v
    End Sub
#End Region


    ''' <summary>
    ''' The row overloads follow the same copy-in, locked call, copy-out pattern; row, startRow and
    ''' numRows go through as given, with no range checks here.
    ''' </summary>
    Public Sub ReadRows(Of T)(dataset As String, row As Integer, ByRef values As T(,))
        Dim v As T(,) = values
        Guard(Sub() _h5r.ReadRows(dataset, row, v))
        values = v
    End Sub
    Public Sub ReadRows(Of T)(dataset As String, startRow As Integer, numRows As Integer, ByRef values As T(,))
        Dim v As T(,) = values
        Guard(Sub() _h5r.ReadRows(dataset, startRow, numRows, v))
        values = v
    End Sub
    Public Sub ReadStringRows(dataset As String, startRow As Integer, numRows As Integer, ByRef values As String(,))
        Dim v As String(,) = values
        Guard(Sub() _h5r.ReadStringRows(dataset, startRow, numRows, v))
        values = v
    End Sub

#Region "ReadColumns"
    ''' <summary>
    ''' The column overloads follow the same copy-in, locked call, copy-out pattern; startCol and
    ''' numCols go through as given, with no range checks here.
    ''' </summary>
    Public Sub ReadColumns(Of T)(dataset As String, startCol As Integer, ByRef values As T(,))
        Dim v As T(,) = values
        Guard(Sub() _h5r.ReadColumns(dataset, startCol, v))
        values = v
    End Sub
    Public Sub ReadColumns(Of T)(dataset As String, startCol As Integer, numCols As Integer, ByRef values As T(,))
        Dim v As T(,) = values
        Guard(Sub() _h5r.ReadColumns(dataset, startCol, numCols, v))
        values = v
    End Sub
    ''' <summary>
    ''' The lists are handed to the reader as they are, and the reader reads them while the lock is
    ''' held.
    ''' </summary>
    Public Sub ReadColumns(Of T)(dataset As String, startColumns As List(Of Integer), ByRef values As T(,))
        Dim v As T(,) = values
        Guard(Sub() _h5r.ReadColumns(dataset, startColumns, v))
        values = v
    End Sub
    Public Sub ReadColumns(Of T)(dataset As String, startColumns As List(Of Integer), numColumns As List(Of Integer), ByRef values As T(,))
        Dim v As T(,) = values
        Guard(Sub() _h5r.ReadColumns(dataset, startColumns, numColumns, v))
        values = v
    End Sub
#End Region

#Region "ReadElements"
    Public Sub ReadElements(Of T)(dataset As String, startElement As Integer, numElements As Integer, ByRef values As T())
        Dim v As T() = values
        Guard(Sub() _h5r.ReadElements(dataset, startElement, numElements, v))
        values = v
    End Sub
    Public Sub ReadStringElements(dataset As String, startElement As Integer, numElements As Integer, ByRef values As String())
        Dim v As String() = values
        Guard(Sub() _h5r.ReadStringElements(dataset, startElement, numElements, v))
        values = v
    End Sub
    ''' <summary>
    ''' startElement and numElements are passed as given; any pairing between the two arrays is left
    ''' to the reader.
    ''' </summary>
    Public Sub MultiReadElements(Of T)(dataset As String, startElement As Integer(), numElements As Integer(), ByRef values As T())
        Dim v As T() = values
        Guard(Sub() _h5r.MultiReadElements(dataset, startElement, numElements, v))
        values = v
    End Sub
    
#End Region

#Region "Test"
    ''' <summary>
    ''' Holds the lock for 100 ms after getting it, so threads calling this at the same time queue
    ''' on the mutex. The stopwatch measures how long this thread waited, and waiting counts threads
    ''' that have entered but not yet acquired the lock.
    ''' </summary>
    Sub Test()
        Dim s As Stopwatch = Stopwatch.StartNew()
        waiting += 1
        Block()
        s.Stop()
        waiting -= 1
        Threading.Thread.Sleep(100)
        Dim x = waiting
        Release()

    End Sub

    ''' <summary>
    ''' Throws when the current millisecond is a multiple of 5, for example at 340 ms, so roughly
    ''' one call in five fails; broke and worked count the two outcomes.
    ''' </summary>
    Sub TestException()
        Threading.Thread.Sleep(100)
        If DateTime.Now.Millisecond Mod 5 = 0 Then
            broke += 1
            Throw New Exception("Ugh")
        Else
            worked += 1
        End If
    End Sub
    ''' <summary>
    ''' Runs TestException under Guard and discards any exception. Because Guard releases in its
    ''' Finally block, a failed run still frees the mutex for the next caller.
    ''' </summary>
    Sub TestCaughtException()
        Try
            Guard(Sub() Me.TestException())
        Catch ex As Exception

        End Try
    End Sub
#End Region
End Class
