' Stand-in for the Windows-only HDF5DotNet wrapper: the entry points of Debian's HDF5 1.10 C library
' (package libhdf5-103-1) that the H5* classes of this folder call. The C library does the real work.

Friend Module Native
    Friend Const Library As String = "libhdf5_serial.so.103"
    Private ReadOnly _handle As IntPtr = NativeLibrary.Load(Library)
    ''' <summary>H5O_INFO_BASIC Or H5O_INFO_NUM_ATTRS: the fields of H5ObjectInfo that are filled.</summary>
    Friend Const InfoFields As UInteger = 5

    ''' <summary>
    ''' The library is started once, and its automatic printing of error stacks is turned off, so
    ''' that a failure comes back as an exception alone.
    ''' </summary>
    Sub New()
        H5open()
        H5Eset_auto2(0, IntPtr.Zero, IntPtr.Zero)
    End Sub

    ''' <summary>A negative status or id means the named C call failed.</summary>
    Friend Function Check(result As Long, name As String) As Long
        ' Every failure becomes a plain Exception that carries only the C call's name, unlike
        ' HDF5DotNet, which raises a call-specific exception type such as H5FopenException.
        If result < 0 Then Throw New Exception(name & " failed")
        Return result
    End Function

    ''' <summary>Reads one of the library's global ids, such as H5T_NATIVE_INT_g.</summary>
    Friend Function GlobalId(name As String) As Long
        Return Marshal.ReadInt64(NativeLibrary.GetExport(_handle, name))
    End Function

    ''' <summary>Asks a C call that fills a name buffer for the length first, then for the name.</summary>
    Friend Function ReadName(getName As Func(Of Byte(), Long, Long), name As String) As String
        Dim length As Integer = CInt(Check(getName(Nothing, 0), name))
        Dim buffer(length) As Byte
        Check(getName(buffer, length + 1), name)
        Return Encoding.UTF8.GetString(buffer, 0, length)
    End Function

    <DllImport(Library)> Function H5open() As Integer : End Function
    <DllImport(Library)> Function H5Eset_auto2(stack As Long, func As IntPtr, data As IntPtr) As Integer : End Function

    <DllImport(Library)> Function H5Fopen(name As String, flags As UInteger, fapl As Long) As Long : End Function
    <DllImport(Library)> Function H5Fcreate(name As String, flags As UInteger, fcpl As Long, fapl As Long) As Long : End Function
    <DllImport(Library)> Function H5Fflush(obj As Long, scope As Integer) As Integer : End Function
    <DllImport(Library)> Function H5Fclose(file As Long) As Integer : End Function

    <DllImport(Library)> Function H5Gopen2(loc As Long, name As String, gapl As Long) As Long : End Function
    <DllImport(Library)> Function H5Gcreate2(loc As Long, name As String, lcpl As Long, gcpl As Long, gapl As Long) As Long : End Function
    <DllImport(Library)> Function H5Gget_info(group As Long, ByRef info As H5GInfo) As Integer : End Function
    <DllImport(Library)> Function H5Gclose(group As Long) As Integer : End Function

    <DllImport(Library)> Function H5Dopen2(loc As Long, name As String, dapl As Long) As Long : End Function
    <DllImport(Library)> Function H5Dcreate2(loc As Long, name As String, type As Long, space As Long, lcpl As Long, dcpl As Long, dapl As Long) As Long : End Function
    <DllImport(Library)> Function H5Dget_space(dset As Long) As Long : End Function
    <DllImport(Library)> Function H5Dget_type(dset As Long) As Long : End Function
    <DllImport(Library)> Function H5Dget_create_plist(dset As Long) As Long : End Function
    <DllImport(Library)> Function H5Dread(dset As Long, memType As Long, memSpace As Long, fileSpace As Long, xfer As Long, buffer As IntPtr) As Integer : End Function
    <DllImport(Library)> Function H5Dwrite(dset As Long, memType As Long, memSpace As Long, fileSpace As Long, xfer As Long, buffer As IntPtr) As Integer : End Function
    <DllImport(Library)> Function H5Dset_extent(dset As Long, size As Long()) As Integer : End Function
    <DllImport(Library)> Function H5Dclose(dset As Long) As Integer : End Function

    <DllImport(Library)> Function H5Screate(type As Integer) As Long : End Function
    <DllImport(Library)> Function H5Screate_simple(rank As Integer, dims As Long(), maxDims As Long()) As Long : End Function
    <DllImport(Library)> Function H5Sget_simple_extent_ndims(space As Long) As Integer : End Function
    <DllImport(Library)> Function H5Sget_simple_extent_dims(space As Long, dims As Long(), maxDims As Long()) As Integer : End Function
    <DllImport(Library)> Function H5Sselect_hyperslab(space As Long, op As Integer, start As Long(), stride As Long(), count As Long(), block As Long()) As Integer : End Function
    <DllImport(Library)> Function H5Sselect_none(space As Long) As Integer : End Function
    <DllImport(Library)> Function H5Sclose(space As Long) As Integer : End Function

    <DllImport(Library)> Function H5Tcopy(type As Long) As Long : End Function
    <DllImport(Library)> Function H5Tequal(type1 As Long, type2 As Long) As Integer : End Function
    <DllImport(Library)> Function H5Tget_size(type As Long) As Long : End Function
    <DllImport(Library)> Function H5Tset_size(type As Long, size As Long) As Integer : End Function
    <DllImport(Library)> Function H5Tclose(type As Long) As Integer : End Function

    <DllImport(Library)> Function H5Pcreate(cls As Long) As Long : End Function
    <DllImport(Library)> Function H5Pset_chunk(plist As Long, rank As Integer, dims As Long()) As Integer : End Function
    <DllImport(Library)> Function H5Pget_chunk(plist As Long, maxRank As Integer, dims As Long()) As Integer : End Function
    <DllImport(Library)> Function H5Pset_deflate(plist As Long, level As UInteger) As Integer : End Function
    <DllImport(Library)> Function H5Pset_fill_value(plist As Long, type As Long, value As IntPtr) As Integer : End Function
    <DllImport(Library)> Function H5Pclose(plist As Long) As Integer : End Function

    <DllImport(Library)> Function H5Aopen(obj As Long, name As String, aapl As Long) As Long : End Function
    <DllImport(Library)> Function H5Aopen_by_name(loc As Long, objName As String, attrName As String, aapl As Long, lapl As Long) As Long : End Function
    <DllImport(Library)> Function H5Acreate2(loc As Long, name As String, type As Long, space As Long, acpl As Long, aapl As Long) As Long : End Function
    <DllImport(Library)> Function H5Aread(attr As Long, memType As Long, buffer As IntPtr) As Integer : End Function
    <DllImport(Library)> Function H5Awrite(attr As Long, memType As Long, buffer As IntPtr) As Integer : End Function
    <DllImport(Library)> Function H5Aexists(obj As Long, name As String) As Integer : End Function
    <DllImport(Library)> Function H5Adelete(loc As Long, name As String) As Integer : End Function
    <DllImport(Library)> Function H5Aget_type(attr As Long) As Long : End Function
    <DllImport(Library)> Function H5Aget_space(attr As Long) As Long : End Function
    <DllImport(Library)> Function H5Aget_name_by_idx(loc As Long, objName As String, index As H5IndexType, order As H5IterationOrder, n As Long, name As Byte(), size As Long, lapl As Long) As Long : End Function
    <DllImport(Library)> Function H5Aclose(attr As Long) As Integer : End Function

    <DllImport(Library)> Function H5Lexists(loc As Long, name As String, lapl As Long) As Integer : End Function
    <DllImport(Library)> Function H5Ldelete(loc As Long, name As String, lapl As Long) As Integer : End Function
    <DllImport(Library)> Function H5Lget_name_by_idx(loc As Long, groupName As String, index As H5IndexType, order As H5IterationOrder, n As Long, name As Byte(), size As Long, lapl As Long) As Long : End Function

    <DllImport(Library)> Function H5Ocopy(srcLoc As Long, srcName As String, dstLoc As Long, dstName As String, ocpypl As Long, lcpl As Long) As Integer : End Function
    <DllImport(Library)> Function H5Oget_info2(obj As Long, ByRef info As H5ObjectInfo, fields As UInteger) As Integer : End Function
    <DllImport(Library)> Function H5Oget_info_by_name2(loc As Long, name As String, ByRef info As H5ObjectInfo, fields As UInteger, lapl As Long) As Integer : End Function
    <DllImport(Library)> Function H5Oget_info_by_idx2(loc As Long, groupName As String, index As H5IndexType, order As H5IterationOrder, n As Long, ByRef info As H5ObjectInfo, fields As UInteger, lapl As Long) As Integer : End Function
End Module
