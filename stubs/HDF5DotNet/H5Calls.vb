' Stand-in for the Windows-only HDF5DotNet wrapper: its classes of shared members, each a thin call
' into Debian's HDF5 1.10 C library (package libhdf5-103-1), which does the real work. A failing
' call raises an exception.

Public NotInheritable Class H5F
    Public Enum OpenMode As UInteger
        ACC_RDONLY = 0
        ACC_RDWR = 1
    End Enum

    Public Enum CreateMode As UInteger
        ACC_TRUNC = 2
    End Enum

    Public Enum Scope
        [GLOBAL] = 1
    End Enum

    Public Shared Function open(name As String, mode As OpenMode) As H5FileId
        Return New H5FileId(Check(H5Fopen(name, mode, 0), "H5Fopen"))
    End Function

    Public Shared Function create(name As String, mode As CreateMode) As H5FileId
        Return New H5FileId(Check(H5Fcreate(name, mode, 0, 0), "H5Fcreate"))
    End Function

    Public Shared Sub flush(obj As H5Id, flushScope As Scope)
        Check(H5Fflush(obj.Id, flushScope), "H5Fflush")
    End Sub

    Public Shared Sub close(file As H5FileId)
        Check(H5Fclose(file.Id), "H5Fclose")
    End Sub
End Class

Public NotInheritable Class H5G
    Public Shared Function open(loc As H5Id, name As String) As H5GroupId
        Return New H5GroupId(Check(H5Gopen2(loc.Id, name, 0), "H5Gopen2"))
    End Function

    Public Shared Function create(loc As H5Id, name As String) As H5GroupId
        Return New H5GroupId(Check(H5Gcreate2(loc.Id, name, 0, 0, 0), "H5Gcreate2"))
    End Function

    Public Shared Function getInfo(group As H5Id) As H5GInfo
        Dim info As H5GInfo
        Check(H5Gget_info(group.Id, info), "H5Gget_info")
        Return info
    End Function

    Public Shared Sub close(group As H5GroupId)
        Check(H5Gclose(group.Id), "H5Gclose")
    End Sub
End Class

Public NotInheritable Class H5D
    Public Shared Function open(loc As H5Id, name As String) As H5DataSetId
        Return New H5DataSetId(Check(H5Dopen2(loc.Id, name, 0), "H5Dopen2"))
    End Function

    Public Shared Function create(loc As H5Id, name As String, type As H5DataTypeId, space As H5DataSpaceId) As H5DataSetId
        Return New H5DataSetId(Check(H5Dcreate2(loc.Id, name, type.Id, space.Id, 0, 0, 0), "H5Dcreate2"))
    End Function

    Public Shared Function create(loc As H5Id, name As String, type As H5DataTypeId, space As H5DataSpaceId,
                                  linkCreate As H5PropertyListId, datasetCreate As H5PropertyListId,
                                  datasetAccess As H5PropertyListId) As H5DataSetId
        Return New H5DataSetId(Check(H5Dcreate2(loc.Id, name, type.Id, space.Id, linkCreate.Id, datasetCreate.Id, datasetAccess.Id), "H5Dcreate2"))
    End Function

    Public Shared Function getSpace(dset As H5DataSetId) As H5DataSpaceId
        Return New H5DataSpaceId(Check(H5Dget_space(dset.Id), "H5Dget_space"))
    End Function

    Public Shared Shadows Function [getType](dset As H5DataSetId) As H5DataTypeId
        Return New H5DataTypeId(Check(H5Dget_type(dset.Id), "H5Dget_type"))
    End Function

    Public Shared Function getCreatePropertyList(dset As H5DataSetId) As H5PropertyListId
        Return New H5PropertyListId(Check(H5Dget_create_plist(dset.Id), "H5Dget_create_plist"))
    End Function

    ''' <summary>Reads the whole dataset (H5S_ALL, default transfer) into the array.</summary>
    Public Shared Sub read(Of T)(dset As H5DataSetId, memType As H5DataTypeId, data As H5Array(Of T))
        read(dset, memType, Nothing, Nothing, Nothing, data)
    End Sub

    Public Shared Sub read(Of T)(dset As H5DataSetId, memType As H5DataTypeId, memSpace As H5DataSpaceId,
                                 fileSpace As H5DataSpaceId, xfer As H5PropertyListId, data As H5Array(Of T))
        Check(data.Pinned(Function(p) H5Dread(dset.Id, memType.Id, IdOrDefault(memSpace), IdOrDefault(fileSpace), IdOrDefault(xfer), p)), "H5Dread")
    End Sub

    Public Shared Sub write(Of T)(dset As H5DataSetId, memType As H5DataTypeId, data As H5Array(Of T))
        write(dset, memType, Nothing, Nothing, Nothing, data)
    End Sub

    Public Shared Sub write(Of T)(dset As H5DataSetId, memType As H5DataTypeId, memSpace As H5DataSpaceId,
                                  fileSpace As H5DataSpaceId, xfer As H5PropertyListId, data As H5Array(Of T))
        Check(data.Pinned(Function(p) H5Dwrite(dset.Id, memType.Id, IdOrDefault(memSpace), IdOrDefault(fileSpace), IdOrDefault(xfer), p)), "H5Dwrite")
    End Sub

    ''' <summary>0 stands for H5S_ALL and H5P_DEFAULT.</summary>
    Private Shared Function IdOrDefault(id As H5Id) As Long
        Return If(id Is Nothing, 0, id.Id)
    End Function

    Public Shared Sub setExtent(dset As H5DataSetId, dims As Long())
        Check(H5Dset_extent(dset.Id, dims), "H5Dset_extent")
    End Sub

    Public Shared Sub close(dset As H5DataSetId)
        Check(H5Dclose(dset.Id), "H5Dclose")
    End Sub
End Class

Public NotInheritable Class H5S
    Public Enum SelectOperator
        [SET] = 0
        [OR] = 1
    End Enum

    Public Enum H5SClass
        ''' <summary>
        ''' Only SCALAR is defined here, while HDF5DotNet's H5SClass also has SIMPLE and NULL.
        ''' </summary>
        SCALAR = 0
    End Enum

    Public Shared Function create(spaceClass As H5SClass) As H5DataSpaceId
        Return New H5DataSpaceId(Check(H5Screate(spaceClass), "H5Screate"))
    End Function

    Public Shared Function create_simple(rank As Integer, dims As Long()) As H5DataSpaceId
        Return create_simple(rank, dims, Nothing)
    End Function

    ''' <summary>A maximum dimension of -1 is H5S_UNLIMITED.</summary>
    Public Shared Function create_simple(rank As Integer, dims As Long(), maxDims As Long()) As H5DataSpaceId
        Return New H5DataSpaceId(Check(H5Screate_simple(rank, dims, maxDims), "H5Screate_simple"))
    End Function

    Public Shared Function getSimpleExtentNDims(space As H5DataSpaceId) As Integer
        Return CInt(Check(H5Sget_simple_extent_ndims(space.Id), "H5Sget_simple_extent_ndims"))
    End Function

    Public Shared Function getSimpleExtentDims(space As H5DataSpaceId) As Long()
        Dim dims(getSimpleExtentNDims(space) - 1) As Long
        Check(H5Sget_simple_extent_dims(space.Id, dims, Nothing), "H5Sget_simple_extent_dims")
        Return dims
    End Function

    Public Shared Sub selectHyperslab(space As H5DataSpaceId, op As SelectOperator, start As Long(), count As Long())
        Check(H5Sselect_hyperslab(space.Id, op, start, Nothing, count, Nothing), "H5Sselect_hyperslab")
    End Sub

    Public Shared Sub selectNone(space As H5DataSpaceId)
        Check(H5Sselect_none(space.Id), "H5Sselect_none")
    End Sub

    Public Shared Sub close(space As H5DataSpaceId)
        Check(H5Sclose(space.Id), "H5Sclose")
    End Sub
End Class

Public NotInheritable Class H5T
    ''' <summary>Each name is that of the library's global H5T_name_g.</summary>
    Public Enum H5Type
        ''' <summary>
        ''' Only these eight types are defined here, while HDF5DotNet's H5Type lists many more, such
        ''' as NATIVE_SHORT and the IEEE and STD types.
        ''' </summary>
        NATIVE_FLOAT
        NATIVE_DOUBLE
        NATIVE_INT
        NATIVE_LLONG
        NATIVE_INT64
        NATIVE_UCHAR
        NATIVE_UINT8
        C_S1
    End Enum

    Public Shared Function copy(type As H5Type) As H5DataTypeId
        Return New H5DataTypeId(Check(H5Tcopy(GlobalId("H5T_" & type.ToString() & "_g")), "H5Tcopy"))
    End Function

    Public Shared Function equal(type1 As H5DataTypeId, type2 As H5DataTypeId) As Boolean
        Return Check(H5Tequal(type1.Id, type2.Id), "H5Tequal") > 0
    End Function

    Public Shared Function getSize(type As H5DataTypeId) As Integer
        Return CInt(H5Tget_size(type.Id))
    End Function

    Public Shared Sub setSize(type As H5DataTypeId, size As Integer)
        Check(H5Tset_size(type.Id, size), "H5Tset_size")
    End Sub

    Public Shared Sub close(type As H5DataTypeId)
        Check(H5Tclose(type.Id), "H5Tclose")
    End Sub
End Class

Public NotInheritable Class H5P
    ''' <summary>Each name is that of the library's global H5P_CLS_name_ID_g.</summary>
    Public Enum PropertyListClass
        ''' <summary>
        ''' Only four classes are defined here, while HDF5DotNet's PropertyListClass has more, such
        ''' as FILE_CREATE and FILE_ACCESS.
        ''' </summary>
        DATASET_CREATE
        DATASET_ACCESS
        DATASET_XFER
        LINK_CREATE
    End Enum

    Public Shared Function create(listClass As PropertyListClass) As H5PropertyListId
        Return New H5PropertyListId(Check(H5Pcreate(GlobalId("H5P_CLS_" & listClass.ToString() & "_ID_g")), "H5Pcreate"))
    End Function

    Public Shared Sub setChunk(plist As H5PropertyListId, dims As Long())
        Check(H5Pset_chunk(plist.Id, dims.Length, dims), "H5Pset_chunk")
    End Sub

    Public Shared Function getChunk(plist As H5PropertyListId, maxRank As Integer) As Long()
        Dim dims(maxRank - 1) As Long
        Dim rank As Integer = H5Pget_chunk(plist.Id, maxRank, dims)
        If rank < 0 Then Throw New H5PgetChunkException("H5Pget_chunk failed: the layout is not chunked")
        ReDim Preserve dims(rank - 1)
        Return dims
    End Function

    Public Shared Sub setDeflate(plist As H5PropertyListId, level As Integer)
        Check(H5Pset_deflate(plist.Id, CUInt(level)), "H5Pset_deflate")
    End Sub

    Public Shared Sub setFillValue(Of T)(plist As H5PropertyListId, type As H5DataTypeId, value As T)
        Check(New H5Array(Of T)(New T() {value}).Pinned(Function(p) H5Pset_fill_value(plist.Id, type.Id, p)), "H5Pset_fill_value")
    End Sub

    Public Shared Sub close(plist As H5PropertyListId)
        Check(H5Pclose(plist.Id), "H5Pclose")
    End Sub
End Class

Public NotInheritable Class H5A
    Public Shared Function open(obj As H5Id, name As String) As H5AttributeId
        Return New H5AttributeId(Check(H5Aopen(obj.Id, name, 0), "H5Aopen"))
    End Function

    Public Shared Function openByName(loc As H5Id, objName As String, attrName As String) As H5AttributeId
        Return New H5AttributeId(Check(H5Aopen_by_name(loc.Id, objName, attrName, 0, 0), "H5Aopen_by_name"))
    End Function

    Public Shared Function create(obj As H5Id, name As String, type As H5DataTypeId, space As H5DataSpaceId) As H5AttributeId
        Return New H5AttributeId(Check(H5Acreate2(obj.Id, name, type.Id, space.Id, 0, 0), "H5Acreate2"))
    End Function

    Public Shared Sub read(Of T)(attr As H5AttributeId, memType As H5DataTypeId, data As H5Array(Of T))
        Check(data.Pinned(Function(p) H5Aread(attr.Id, memType.Id, p)), "H5Aread")
    End Sub

    Public Shared Sub write(Of T)(attr As H5AttributeId, memType As H5DataTypeId, data As H5Array(Of T))
        Check(data.Pinned(Function(p) H5Awrite(attr.Id, memType.Id, p)), "H5Awrite")
    End Sub

    Public Shared Function exists(obj As H5Id, name As String) As Boolean
        Return Check(H5Aexists(obj.Id, name), "H5Aexists") > 0
    End Function

    Public Shared Sub Delete(obj As H5Id, name As String)
        Check(H5Adelete(obj.Id, name), "H5Adelete")
    End Sub

    Public Shared Shadows Function [getType](attr As H5AttributeId) As H5DataTypeId
        Return New H5DataTypeId(Check(H5Aget_type(attr.Id), "H5Aget_type"))
    End Function

    Public Shared Function getSpace(attr As H5AttributeId) As H5DataSpaceId
        Return New H5DataSpaceId(Check(H5Aget_space(attr.Id), "H5Aget_space"))
    End Function

    Public Shared Function getNumberOfAttributes(obj As H5Id) As Integer
        Return CInt(H5O.getInfo(obj).nAttributes)
    End Function

    Public Shared Function getNameByIndex(obj As H5Id, objName As String, index As H5IndexType,
                                          order As H5IterationOrder, n As Long) As String
        Return ReadName(Function(buffer, size) H5Aget_name_by_idx(obj.Id, objName, index, order, n, buffer, size, 0), "H5Aget_name_by_idx")
    End Function

    Public Shared Sub close(attr As H5AttributeId)
        Check(H5Aclose(attr.Id), "H5Aclose")
    End Sub
End Class

Public NotInheritable Class H5L
    Public Shared Function Exists(loc As H5Id, name As String) As Boolean
        Return Check(H5Lexists(loc.Id, name, 0), "H5Lexists") > 0
    End Function

    Public Shared Sub Delete(loc As H5Id, name As String)
        Check(H5Ldelete(loc.Id, name, 0), "H5Ldelete")
    End Sub

    Public Shared Function getNameByIndex(loc As H5Id, groupName As String, index As H5IndexType,
                                          order As H5IterationOrder, n As Long) As String
        Return ReadName(Function(buffer, size) H5Lget_name_by_idx(loc.Id, groupName, index, order, n, buffer, size, 0), "H5Lget_name_by_idx")
    End Function
End Class

Public NotInheritable Class H5O
    Public Shared Sub copy(srcLoc As H5Id, srcName As String, dstLoc As H5Id, dstName As String)
        Check(H5Ocopy(srcLoc.Id, srcName, dstLoc.Id, dstName, 0, 0), "H5Ocopy")
    End Sub

    Public Shared Function getInfo(obj As H5Id) As H5ObjectInfo
        Dim info As H5ObjectInfo
        Check(H5Oget_info2(obj.Id, info, InfoFields), "H5Oget_info2")
        Return info
    End Function

    Public Shared Function getInfoByName(loc As H5Id, name As String) As H5ObjectInfo
        Dim info As H5ObjectInfo
        Check(H5Oget_info_by_name2(loc.Id, name, info, InfoFields, 0), "H5Oget_info_by_name2")
        Return info
    End Function

    Public Shared Function getInfoByIndex(loc As H5Id, groupName As String, index As H5IndexType,
                                          order As H5IterationOrder, n As Long) As H5ObjectInfo
        Dim info As H5ObjectInfo
        Check(H5Oget_info_by_idx2(loc.Id, groupName, index, order, n, info, InfoFields, 0), "H5Oget_info_by_idx2")
        Return info
    End Function
End Class
