''' <summary>
''' Single-reader sibling of H5ThreadsafeCache2D: caches blocks of rows or columns of 2D datasets.
''' </summary>
Public MustInherit Class H5Cache2D(Of T As Structure)
    Inherits H5Cache(Of T, Chunk2D(Of T))

    Public Sub New(ByVal h5r As H5Reader)
        MyBase.New(h5r)
    End Sub

    Public Sub New(ByVal filename As String)
        MyBase.New(filename)
    End Sub

    Public MustOverride Function Item(ByVal dsetIndex As Integer, _
                                      ByVal itemIndex As Integer) As T()

    Protected Overrides Function ComputeBytesPerChunk(ByVal chunkDims() As Long) As Integer
        ' Bytes per block are the number of elements in the block times the unmanaged size of T: a
        ' 2 x 2 block of Single gives 4 x 4 = 16 bytes, which CleanIfNeeded divides into the
        ' per-dataset megabyte limit.
        Return CInt(chunkDims(0) * chunkDims(1)) * Runtime.InteropServices.Marshal.SizeOf(Activator.CreateInstance(Of T)())
    End Function

    Protected Overrides Function GetNumDimensionsExpected() As Integer
        Return 2
    End Function
End Class
