Imports System.Runtime.InteropServices

''' <summary>
''' Specializes the thread-safe HDF5 chunk cache for two-dimensional datasets, storing Chunk2D
''' chunks of a value type and reporting two expected dimensions. Subclasses must supply Item, which
''' returns an array of T for a dataset index and item index.
''' </summary>
Public MustInherit Class H5ThreadsafeCache2D(Of T As Structure)
    Inherits H5ThreadsafeCache(Of T, Chunk2D(Of T))

    Public Sub New(ByVal filename As String)
        MyBase.New(filename)
    End Sub

    Public MustOverride Function Item(ByVal dsetIndex As Integer, _
                                      ByVal itemIndex As Integer) As T()

    ''' <summary>
    ''' Example: 100 x 100 Doubles gives 10000 * 8 = 80,000 bytes. Marshal.SizeOf uses the unmanaged
    ''' size of T.
    ''' </summary>
    Protected Overrides Function ComputeBytesPerChunk(ByVal chunkDims() As Long) As Integer
        ' CInt narrows the element count before it is multiplied by the element size, so an
        ' oversized chunk raises OverflowException.
        Return CInt(chunkDims(0) * chunkDims(1)) * Marshal.SizeOf(Activator.CreateInstance(Of T)())
    End Function

    Protected Overrides Function GetNumDimensionsExpected() As Integer
        Return 2
    End Function
End Class
