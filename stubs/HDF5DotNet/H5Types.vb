' Stand-in for the Windows-only HDF5DotNet wrapper: its id, array, enum, info and exception types,
' laid out as Debian's HDF5 1.10 C library (package libhdf5-103-1) expects them.

''' <summary>A native hid_t, 64 bits wide in HDF5 1.10.</summary>
Public MustInherit Class H5Id
    Public ReadOnly Property Id As Long

    Friend Sub New(id As Long)
        Me.Id = id
    End Sub
End Class

Public Class H5FileId
    Inherits H5Id
    Friend Sub New(id As Long)
        MyBase.New(id)
    End Sub
End Class

Public Class H5GroupId
    Inherits H5Id
    Friend Sub New(id As Long)
        MyBase.New(id)
    End Sub
End Class

Public Class H5DataSetId
    Inherits H5Id
    Friend Sub New(id As Long)
        MyBase.New(id)
    End Sub
End Class

Public Class H5DataSpaceId
    Inherits H5Id
    Friend Sub New(id As Long)
        MyBase.New(id)
    End Sub
End Class

Public Class H5DataTypeId
    Inherits H5Id
    Friend Sub New(id As Long)
        MyBase.New(id)
    End Sub
End Class

Public Class H5PropertyListId
    Inherits H5Id
    Friend Sub New(id As Long)
        MyBase.New(id)
    End Sub
End Class

Public Class H5AttributeId
    Inherits H5Id
    Friend Sub New(id As Long)
        MyBase.New(id)
    End Sub
End Class

''' <summary>Wraps a caller's array of any rank; a call pins it while HDF5 reads into or writes from it.</summary>
Public Class H5Array(Of T)
    Private ReadOnly _data As Array

    Public Sub New(data As Array)
        _data = data
    End Sub

    Friend Function Pinned(nativeCall As Func(Of IntPtr, Integer)) As Integer
        Dim handle As GCHandle = GCHandle.Alloc(_data, GCHandleType.Pinned)
        Try
            Return nativeCall(handle.AddrOfPinnedObject())
        Finally
            handle.Free()
        End Try
    End Function
End Class

Public Enum H5ObjectType
    GROUP = 0
    DATASET = 1
End Enum

Public Enum H5IndexType
    NAME = 0
End Enum

Public Enum H5IterationOrder
    INCREASING = 0
End Enum

''' <summary>The C library's H5O_info_t; only objectType and nAttributes are filled.</summary>
<StructLayout(LayoutKind.Sequential, Size:=160)>
Public Structure H5ObjectInfo
    Public fileNumber As ULong
    Public address As ULong
    Public objectType As H5ObjectType
    Public referenceCount As UInteger
    Public accessTime As Long
    Public modificationTime As Long
    Public changeTime As Long
    Public birthTime As Long
    Public nAttributes As Long
End Structure

''' <summary>The C library's H5G_info_t.</summary>
<StructLayout(LayoutKind.Sequential)>
Public Structure H5GInfo
    Public storageType As Integer
    Public nLinks As Long
    Public maxCreationOrder As Long
    Public mounted As Byte
End Structure

''' <summary>Raised by H5P.getChunk for a dataset whose layout is not chunked.</summary>
Public Class H5PgetChunkException
    Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
