Imports HDF5DotNet
Imports HDF5DotNet.H5T
Imports HDF5DotNet.H5A
Imports HDF5DotNet.H5L
Imports HDF5DotNet.H5D
Imports HDF5DotNet.H5S
Imports HDF5DotNet.H5G
Imports HDF5DotNet.H5P
Imports HDF5DotNet.H5F
Imports System.Text

''' <summary>
''' H5Writer inherits the (read only) methods implemented in H5Reader but adds (write) methods
''' Do not Inherit from H5Writer
''' </summary>
''' <remarks>Remember to .Dispose (or use a Using Statement) the returned object to release
''' handles, memory etc.</remarks>
Public Class H5Writer
    Inherits H5Reader

    ''' <summary>
    ''' Also decides whether WriteArray makes a chunked dataset with unlimited maximum
    ''' dimensions or a fixed contiguous one. Extendible datasets are always chunked, and only
    ''' their deflate filter depends on this flag.
    ''' </summary>
    Public UseCompression As Boolean 'default value set by AutoCompress in constructors

    ''' <summary>
    ''' Default 1MB chunk size
    ''' </summary>
    Public MaxChunkSizeBytes As Integer = 1024 * 1024

    ''' <summary>
    ''' Creates (DeleteExistingFile is True) or opens readable/writeable an HDF5 file
    ''' </summary>
    ''' <param name="fileName">Name and optional path of the hdf5 file to write to/or create</param>
    ''' <param name="AutoCompress">True for attemped transparent compression with optimal chunking
    ''' (default), False for no compression.</param>
    ''' <param name="DeleteExistingFile">Use with caution. If an existing file exists, will be
    ''' deleted without warning and a new empty file with the same name created.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal fileName As String, Optional ByVal AutoCompress As Boolean = True, Optional ByVal DeleteExistingFile As Boolean = True)
        ' With DeleteExistingFile left at its default of True, an existing file is replaced.
        ' Pass False to open it for read/write. A missing file is always created.
        If DeleteExistingFile = True Or Not System.IO.File.Exists(fileName) Then
            ' File.Delete throws if the file is held open elsewhere, before HDF5 is touched.
            If System.IO.File.Exists(fileName) Then System.IO.File.Delete(fileName)
            FileId = H5F.create(fileName, H5F.CreateMode.ACC_TRUNC)
        Else
            FileId = H5F.open(fileName, H5F.OpenMode.ACC_RDWR)
        End If
        _HDF5File = fileName
        ' Read by WriteArray and the Create methods to decide on chunked storage and deflate.
        UseCompression = AutoCompress
    End Sub

    Private Sub New(ByVal fileName As String, ByVal openReadWriteMode As Boolean, ByVal AutoCompress As Boolean, ByVal DeleteExistingFile As Boolean)
        If openReadWriteMode = True Then
            ' Same create-or-open rule as the public constructor.
            If DeleteExistingFile = True Or Not System.IO.File.Exists(fileName) Then
                If System.IO.File.Exists(fileName) Then System.IO.File.Delete(fileName)
                FileId = H5F.create(fileName, H5F.CreateMode.ACC_TRUNC)
            Else
                FileId = H5F.open(fileName, H5F.OpenMode.ACC_RDWR)
            End If
        Else
            'readonly
            If System.IO.File.Exists(fileName) Then
                ' The handle is read-only, so HDF5 refuses the write methods on this file.
                FileId = H5F.open(fileName, H5F.OpenMode.ACC_RDONLY)
            Else
                ' A missing file is reported here rather than by H5F.open.
                Throw New Exception("Operation failed, does " & fileName & " exist?")
            End If
        End If
        _HDF5File = fileName
        UseCompression = AutoCompress
    End Sub

    ''' <summary>
    ''' DeleteExistingFile still defaults to True, so opening an existing file read/write
    ''' replaces it unless False is passed. Read-only mode ignores it.
    ''' </summary>
    Public Shared Function OpenWithPermissions(ByVal fileName As String, ByVal openReadWriteMode As Boolean, _
                                 Optional ByVal AutoCompress As Boolean = True, Optional ByVal DeleteExistingFile As Boolean = True) As H5Writer
        Return New H5Writer(fileName, openReadWriteMode, AutoCompress, DeleteExistingFile)
    End Function

    ''' <summary>
    ''' Copies one root attribute of element type T. nDims 0 is a scalar and 1 to 3 are arrays
    ''' of that rank; any higher rank throws.
    ''' </summary>
    Private Shared Sub Transfer(Of T)(ByVal h5r As H5Reader, ByVal h5w As H5Writer, ByVal name As String, ByVal nDims As Integer)
        If nDims = 0 Then
            Dim tmp As T
            h5r.ReadAttributeScalar(Of T)("/", name, tmp)
            h5w.WriteAttribute("/", name, tmp)
        ElseIf nDims = 1 Then
            Dim tmp() As T = Nothing
            h5r.ReadAttribute(Of T)("/", name, tmp)
            h5w.WriteAttribute("/", name, tmp)
        ElseIf nDims = 2 Then
            Dim tmp(,) As T = Nothing
            h5r.ReadAttribute(Of T)("/", name, tmp)
            h5w.WriteAttribute("/", name, tmp)
        ElseIf nDims = 3 Then
            Dim tmp(,,) As T = Nothing
            h5r.ReadAttribute(Of T)("/", name, tmp)
            h5w.WriteAttribute("/", name, tmp)
        Else
            Throw New NotImplementedException()
        End If
    End Sub


    ''' <summary>
    ''' Recreates the HDF file from scratch, removing any deleted datasets, thus reducing file
    ''' size (helpful as delete doesn't actually free the space).
    ''' </summary>
    ''' <param name="sourceFile">The location/name of the (bloated/fragmented) hdf file.</param>
    ''' <param name="destFile">The location/name of the file to be created (the squeezed version).</param>
    ''' <remarks></remarks>
    Public Shared Sub Squeeze(ByVal sourceFile As String, ByVal destFile As String)
        ' File.Delete does not throw when destFile is missing. The writer below would also
        ' replace the file through its default DeleteExistingFile.
        System.IO.File.Delete(destFile) 'overwrite the file. Throws exception if file exists and is open.
        Using reader As New H5Reader(sourceFile), writer As New H5Writer(destFile)
            'copy the root groups & datasets
            Dim rootGrp As List(Of String) = reader.GetGroupNames("/")
            Dim rootDat As List(Of String) = reader.GetDatasetNames("/")
            ' Groups are copied first, then root datasets, then root attributes.
            For Each grp In rootGrp
                reader.CopyTo(writer, grp, grp)
            Next
            For Each dat In rootDat
                reader.CopyTo(writer, dat, dat)
            Next
            'copy the root attributes
            Dim names As List(Of KeyValuePair(Of String, Type)) = reader.GetAttributeNamesAndTypes("/")
            For Each namekvp As KeyValuePair(Of String, Type) In names
                Dim name As String = namekvp.Key
                ' An attribute with no .NET type is skipped and not copied.
                If Not namekvp.Value Is Nothing Then
                    Dim t As Type = namekvp.Value
                    Dim nDims As Integer = 0
                    ' The array rank gives nDims and the element type picks the Transfer call.
                    ' Example: Double(,) gives nDims 2 and Double.
                    If t.IsArray Then
                        nDims = t.GetArrayRank
                        t = t.GetElementType
                    End If
                    If t Is GetType(String) Then
                        Transfer(Of String)(reader, writer, name, nDims)
                    ElseIf t Is GetType(Int32) Then
                        Transfer(Of Int32)(reader, writer, name, nDims)
                    ElseIf t Is GetType(Int64) Then
                        Transfer(Of Int64)(reader, writer, name, nDims)
                    ElseIf t Is GetType(Single) Then
                        Transfer(Of Single)(reader, writer, name, nDims)
                    ElseIf t Is GetType(Double) Then
                        Transfer(Of Double)(reader, writer, name, nDims)
                    Else
                        ' Any other element type, Byte included, throws
                        ' NotImplementedException and stops the copy partway, leaving destFile
                        ' partly written.
                        Throw New NotImplementedException
                    End If
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Creates a hdf5 group in the HDF5 file
    ''' </summary>
    ''' <param name="absolutePath">Starting at the root "/", the group name and path of each subgroup
    ''' seperated by "/" characters</param>
    ''' <remarks></remarks>
    Public Sub CreateGroup(ByVal absolutePath As String)
        If (_log And Log.RecordOperation) > 0 Then Debug.WriteLine("Make Group: " & absolutePath)
        Dim paths() As String, partialPath As String, groupId As H5GroupId
        paths = absolutePath.Split(New Char() {"/"c})
        Call StripEmpty(paths)
        partialPath = "/" 'you are HERE
        ' Walks down from the root, creating each missing level in turn, so "/a/b/c" with only
        ' "/a" present creates "/a/b" and then "/a/b/c". Levels that already exist are left as
        ' they are.
        Dim n As Integer = paths.Length - 1 'loop from root to new group
        For i As Integer = 0 To n
            ' partialPath always ends in "/", so appending the next name gives a full path.
            If ExistsAsGroup(partialPath & paths(i)) Then
                partialPath &= paths(i) & "/" 'don't create it exists, move to the next level and loop
            Else
                'create group
                groupId = H5G.create(FileId, partialPath & paths(i))
                partialPath &= paths(i) & "/" 'added level now created, so move to the next level and loop
                H5G.close(groupId)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Deletes the group or dataset and any objects it contains.
    ''' </summary>
    ''' <param name="setOrGroupName">The group or dataset name (and path if necessary).</param>
    ''' <remarks>Delete is very unreliable, the object will no longer be visible but the file size
    ''' will remain the same (at best), at worst, the file size will increase. A solution is to
    ''' re-write (squeeze) the file to a new file object using the <c>Squeeze</c> Sub.</remarks>
    Public Sub Delete(ByVal setOrGroupName As String)
        If (_log And Log.RecordOperation) > 0 Then Debug.WriteLine("Delete: " & setOrGroupName)

        ' H5L.Delete only removes the link, and the storage stays in the file until Squeeze
        ' rewrites it. A name that does not exist is ignored.
        If ExistsAsDataset(setOrGroupName) Or ExistsAsGroup(setOrGroupName) Then H5L.Delete(FileId, setOrGroupName)


    End Sub

    ''' <summary>
    ''' Writes an Attribute to a dataset
    ''' </summary>
    ''' <param name="absolutePath">The relative(to root) path to the dataset(name inc, excluding the file).</param>
    ''' <param name="name">Name of the Attribute to create</param>
    ''' <param name="value">Value to write</param>
    ''' <remarks></remarks>
    Public Sub WriteAttribute(ByVal absolutePath As String, ByVal name As String, ByVal value As Object)
        Dim msg As String = "Write Attribute: " & absolutePath & ", " & name
        ' The value is only added to the log message when it is not Nothing.
        If Not value Is Nothing Then msg = msg & ", " & value.ToString
        If (_log And Log.RecordOperation) > 0 Then Debug.WriteLine(msg)
        ' Datasets are checked before groups; a path that is neither throws.
        If ExistsAsDataset(absolutePath) Then
            Dim dataset As H5DataSetId
            dataset = H5D.open(FileId, absolutePath)
            ' H5A.create fails on an existing name, so the old attribute is deleted first. A
            ' value of an unsupported type, or Nothing, matches no branch in
            ' CreateAttributeFromH5ID, so the old attribute is removed and nothing new is
            ' written.
            If H5A.exists(dataset, name) Then H5A.Delete(dataset, name)
            CreateAttributeFromH5ID(dataset, name, value)
            H5D.close(dataset)
        ElseIf ExistsAsGroup(absolutePath) Then
            Dim grp As H5GroupId
            grp = H5G.open(FileId, absolutePath)
            If H5A.exists(grp, name) Then H5A.Delete(grp, name)
            CreateAttributeFromH5ID(grp, name, value)
            H5G.close(grp)
        Else
            Throw New Exception("Destination " & absolutePath & " doesn't exist in CreateAttribute.")
        End If
    End Sub


    Private Sub WriteAttributeArray(Of T)(ByVal objID As H5Id, ByVal name As String, ByVal value() As T, _
                                     ByVal h5type As H5Type, ByVal rank As Integer, ByVal dims() As Long)
        Dim dataSpaceId As H5DataSpaceId = H5S.create_simple(rank, dims)
        ' H5T.copy gives a handle of its own, so closing it leaves the predefined type alone.
        Dim dataTypeId As H5DataTypeId = H5T.copy(h5type)
        Dim attribID As H5AttributeId = H5A.create(objID, name, dataTypeId, dataSpaceId)
        ' The caller's rank and dims must describe the shape of value.
        H5A.write(Of T)(attribID, dataTypeId, New H5Array(Of T)(value))
        H5A.close(attribID)
        H5S.close(dataSpaceId)
        H5T.close(dataTypeId)
    End Sub

    Private Sub WriteAttributeArray(Of T)(ByVal objID As H5Id, ByVal name As String, ByVal value(,) As T, _
                                    ByVal h5type As H5Type, ByVal rank As Integer, ByVal dims() As Long)
        Dim dataSpaceId As H5DataSpaceId = H5S.create_simple(rank, dims)
        Dim dataTypeId As H5DataTypeId = H5T.copy(h5type)
        Dim attribID As H5AttributeId = H5A.create(objID, name, dataTypeId, dataSpaceId)
        H5A.write(Of T)(attribID, dataTypeId, New H5Array(Of T)(value))
        H5A.close(attribID)
        H5S.close(dataSpaceId)
        H5T.close(dataTypeId)
    End Sub

    Private Sub WriteAttributeArray(Of T)(ByVal objID As H5Id, ByVal name As String, ByVal value(,,) As T, _
                                    ByVal h5type As H5Type, ByVal rank As Integer, ByVal dims() As Long)
        Dim dataSpaceId As H5DataSpaceId = H5S.create_simple(rank, dims)
        Dim dataTypeId As H5DataTypeId = H5T.copy(h5type)
        Dim attribID As H5AttributeId = H5A.create(objID, name, dataTypeId, dataSpaceId)
        H5A.write(Of T)(attribID, dataTypeId, New H5Array(Of T)(value))
        H5A.close(attribID)
        H5S.close(dataSpaceId)
        H5T.close(dataTypeId)
    End Sub

    Private Sub WriteAttributeScalar(Of T)(ByVal dataset As H5Id, ByVal name As String, ByVal value As T, _
                                      ByVal h5type As H5Type)
        ' A scalar dataspace holds exactly one element, written from a one-element array.
        Dim dataSpaceId As H5DataSpaceId = H5S.create(H5S.H5SClass.SCALAR)
        Dim dataTypeId As H5DataTypeId = H5T.copy(h5type)
        Dim attribID As H5AttributeId = H5A.create(dataset, name, dataTypeId, dataSpaceId)
        H5A.write(Of T)(attribID, dataTypeId, New H5Array(Of T)(New T() {value}))
        H5A.close(attribID)
        H5S.close(dataSpaceId)
        H5T.close(dataTypeId)
    End Sub

    Private Sub WriteAttributeString(ByVal dataset As H5Id, ByVal name As String, ByVal value As String)
        Dim data() As Byte, attribID As H5AttributeId, dataSpaceId As H5DataSpaceId, dataTypeId As H5DataTypeId
        Dim ASCIIEncoding As New System.Text.ASCIIEncoding()
        If value = "" Then value = ControlChars.NullChar 'Empty fails to deleting empty strings back to nothing.
        data = ASCIIEncoding.GetBytes(value)
        dataSpaceId = H5S.create(H5S.H5SClass.SCALAR)
        dataTypeId = H5T.copy(H5T.H5Type.C_S1)
        ' After the empty-string substitution above, value.Length is at least 1, so the type
        ' size is never 0. With ASCII it equals the number of bytes in data.
        H5T.setSize(dataTypeId, value.Length)
        attribID = H5A.create(dataset, name, dataTypeId, dataSpaceId)
        H5A.write(Of Byte)(attribID, dataTypeId, New H5Array(Of Byte)(data))
        H5A.close(attribID)
        H5S.close(dataSpaceId)
        H5T.close(dataTypeId)
    End Sub


    ''' <summary>
    ''' Accounts for all string arrays being null terminated according to their maximum length
    ''' </summary>
    ''' <param name="objId">The object or root</param>
    ''' <param name="name">Name of the string attribute</param>
    ''' <param name="value">The string(s) to be written</param>
    ''' <remarks>Because h5 see's this array of strings as a block of binary data it needs to
    ''' know where to stop</remarks>
    Private Sub WriteAttributeString(ByVal objId As H5Id, ByVal name As String, ByVal value() As String)
        Dim data() As Byte
        Dim ASCIIEncoding As New System.Text.ASCIIEncoding()
        Dim MaxStringSize As Integer = GetMaxStringSize(value)
        'create an array of 0 terminated bytes 
        Dim stringNo As Integer
        Dim curString() As Byte

        Dim dims() As Long = New Long() {value.GetLength(0)}
        Dim dataSpaceId As H5DataSpaceId = H5S.create_simple(1, dims)
        Dim dataTypeId As H5DataTypeId = H5T.copy(H5T.H5Type.C_S1)
        ' Every string gets a slot of MaxStringSize bytes. ReDim zero-fills the buffer, so the
        ' bytes after a shorter string stay 0. Example: {"ab","xyz"} gives width 3 and the 6
        ' bytes a,b,0,x,y,z.
        ReDim data(dims(0) * MaxStringSize - 1)
        For stringNo = 0 To dims(0) - 1
            curString = ASCIIEncoding.GetBytes(value(stringNo))
            curString.CopyTo(data, stringNo * MaxStringSize)
        Next

        H5T.setSize(dataTypeId, MaxStringSize)
        Dim attribID As H5AttributeId = H5A.create(objId, name, dataTypeId, dataSpaceId)
        H5A.write(Of Byte)(attribID, dataTypeId, New H5Array(Of Byte)(data))
        H5A.close(attribID)
        H5S.close(dataSpaceId)
        H5T.close(dataTypeId)
    End Sub

    Private Sub WriteAttributeString(ByVal objId As H5Id, ByVal name As String, ByVal value(,) As String)
        Dim data(,) As Byte
        Dim ASCIIEncoding As New System.Text.ASCIIEncoding()
        Dim MaxStringSize As Integer = GetMaxStringSize(value)
        'create an array of 0 terminated bytes 
        Dim r As Integer, c As Integer, tmp() As Byte, a As Integer, b As Integer

        Dim dims() As Long = New Long() {value.GetLength(0), value.GetLength(1)}
        Dim dataSpaceId As H5DataSpaceId = H5S.create_simple(2, dims)
        Dim dataTypeId As H5DataTypeId = H5T.copy(H5T.H5Type.C_S1)
        ' Each row holds dims(1) slots of MaxStringSize bytes side by side, which is the
        ' row-major layout of a 2D array of fixed-length strings.
        ReDim data(dims(0) - 1, dims(1) * MaxStringSize - 1)
        For r = 0 To dims(0) - 1
            For c = 0 To dims(1) - 1
                tmp = ASCIIEncoding.GetBytes(value(r, c))
                For a = 0 To tmp.GetLength(0) - 1
                    data(r, c * MaxStringSize + a) = tmp(a)
                Next
                ' After the For loop above, a is one past the last copied index (equal to
                ' tmp's length), so this zero-pads the rest of the slot. Example: with width
                ' 3, "ab" fills bytes 0-1 of its slot and byte 2 becomes 0. An empty string
                ' leaves a at 0 and pads the whole slot.
                For b = a To MaxStringSize - 1
                    data(r, c * MaxStringSize + b) = 0
                Next
            Next
        Next

        H5T.setSize(dataTypeId, MaxStringSize)
        Dim attribID As H5AttributeId = H5A.create(objId, name, dataTypeId, dataSpaceId)
        H5A.write(Of Byte)(attribID, dataTypeId, New H5Array(Of Byte)(data))
        H5A.close(attribID)
        H5S.close(dataSpaceId)
        H5T.close(dataTypeId)
    End Sub

    ''' <summary>
    ''' Writes datasets of rank: 1,2,3 (or 0 for scalar). Datasets of Jagged Arrays not supported.
    ''' </summary>
    ''' <param name="DatasetName">The relative path to the dataset (not incl. .h5 suffix)</param>
    ''' <param name="values">The Array: </param>
    ''' <remarks></remarks>
    Public Sub WriteArray(Of T)(ByVal DatasetName As String, ByRef values() As T)
        If (_log And Log.RecordOperation) > 0 Then Debug.WriteLine("Write: " & DatasetName)
        ' H5D.create fails on a name that is already linked, so any dataset or group of this
        ' name is removed first. Its space stays in the file until Squeeze rewrites it.
        If ExistsAsDataset(DatasetName) Or ExistsAsGroup(DatasetName) Then Delete(DatasetName)

        Dim chunkSize() As Long
        ' String is a reference type with no fixed unmanaged size, so the chunk estimate
        ' assumes 16 bytes per value.
        If (values.GetType() Is GetType(String())) Then
            chunkSize = OptimalChunking(values.GetLength(0), 16)
        Else
            ' Marshal.SizeOf gives the unmanaged size of T, for example 8 for Double and 4 for
            ' Int32 or Single.
            chunkSize = OptimalChunking(values.GetLength(0), System.Runtime.InteropServices.Marshal.SizeOf(GetType(T)))
        End If

        'make sure groups exist
        Dim oneLevelUp As String = GetOneLevelUp(DatasetName)
        ' Parent groups are created first so that H5D.create finds the path in place.
        CreateGroup(oneLevelUp)

        'for the write
        Dim nDims As Integer, dims() As Long, datasetId As H5DataSetId, dataspaceId As H5DataSpaceId, _
            datatypeId As H5DataTypeId, sValues() As String = Nothing, maxStringSize As Integer


        nDims = values.Rank
        ReDim dims(nDims - 1)
        dims(0) = values.GetLength(0)
        dataspaceId = H5S.create_simple(nDims, dims)

        Dim ASCIIEncoding As New System.Text.ASCIIEncoding()

        Select Case values.GetType
            Case GetType(Single())
                datatypeId = H5T.copy(H5T.H5Type.NATIVE_FLOAT)
            Case GetType(Double())
                datatypeId = H5T.copy(H5T.H5Type.NATIVE_DOUBLE)
            Case GetType(Int32())
                datatypeId = H5T.copy(H5T.H5Type.NATIVE_INT)
            Case GetType(Int64())
                datatypeId = H5T.copy(H5T.H5Type.NATIVE_INT64)
            Case GetType(Byte())
                datatypeId = H5T.copy(H5T.H5Type.NATIVE_UINT8) 'NATIVE_B8??
            Case GetType(String())
                datatypeId = H5T.copy(H5T.H5Type.C_S1)
                'transform the original values array into a readable string array
                ReDim sValues(values.Length - 1)
                Array.Copy(values, sValues, values.Length)
                maxStringSize = GetMaxStringSize(sValues)
                H5T.setSize(datatypeId, maxStringSize) 'sets to the maximum length
            Case Else
                H5S.close(dataspaceId)
                Throw New Exception("Type not supported.")
        End Select

        ' A filter or an unlimited maximum dimension needs a chunked layout, so the chunk size
        ' computed above is only used on this path.
        If UseCompression = True Then

            ' -1 is the unlimited marker, so the dataset can later be grown with setExtent.
            Dim maxDims() As Long = {-1}
            H5S.close(dataspaceId) 'use the same data dims, but specify the max size as infinite
            dataspaceId = H5S.create_simple(nDims, dims, maxDims)

            Dim linkCreationPropertyListId As H5PropertyListId, datasetAccessPropertyListId As H5PropertyListId, _
                datasetCreationPropertyListId As H5PropertyListId

            linkCreationPropertyListId = H5P.create(H5P.PropertyListClass.LINK_CREATE)
            datasetAccessPropertyListId = H5P.create(H5P.PropertyListClass.DATASET_ACCESS)
            datasetCreationPropertyListId = H5P.create(H5P.PropertyListClass.DATASET_CREATE)

            H5P.setChunk(datasetCreationPropertyListId, chunkSize)
            ' Deflate level 1 is the fastest and lightest gzip setting.
            H5P.setDeflate(datasetCreationPropertyListId, 1)

            datasetId = H5D.create(FileId, DatasetName, datatypeId, dataspaceId, linkCreationPropertyListId, datasetCreationPropertyListId, datasetAccessPropertyListId)
            H5P.close(linkCreationPropertyListId)
            H5P.close(datasetAccessPropertyListId)
            H5P.close(datasetCreationPropertyListId)
        Else
            ' Without compression the dataset is contiguous and fixed at dims, so it cannot be
            ' grown by the Add methods.
            datasetId = H5D.create(FileId, DatasetName, datatypeId, dataspaceId)
        End If



        If values.GetType Is GetType(String()) Then

            Dim stringBytes(), str() As Byte
            ' Same layout as the string attributes: one zero-filled slot of maxStringSize
            ' bytes per element.
            ReDim stringBytes(dims(0) * maxStringSize - 1)
            For r = 0 To dims(0) - 1
                str = ASCIIEncoding.GetBytes(sValues(r))
                str.CopyTo(stringBytes, r * maxStringSize)
            Next
            ' The memory type is the same fixed string type, so HDF5 reads the packed buffer
            ' as dims(0) strings of maxStringSize bytes each.
            H5D.write(datasetId, datatypeId, New H5Array(Of Byte)(stringBytes))

        Else

            H5D.write(Of T)(datasetId, datatypeId, New H5Array(Of T)(values))

        End If


        Clean(datasetId, datatypeId, dataspaceId)
    End Sub


    ''' <summary>
    ''' Writes datasets of rank: 1,2,3 (or 0 for scalar). Datasets of Jagged Arrays not supported.
    ''' </summary>
    ''' <param name="DatasetName">The relative path to the dataset (not incl. .h5 suffix)</param>
    ''' <param name="values">The Array: </param>
    ''' <remarks></remarks>
    Public Sub WriteArray(Of T)(ByVal DatasetName As String, ByRef values(,) As T)
        If (_log And Log.RecordOperation) > 0 Then Debug.WriteLine("Write: " & DatasetName)
        If ExistsAsDataset(DatasetName) Or ExistsAsGroup(DatasetName) Then Delete(DatasetName)

        Dim chunkSize() As Long
        If (values.GetType() Is GetType(String(,))) Then
            chunkSize = OptimalChunking(values.GetLength(0), values.GetLength(1), 16)
        Else
            chunkSize = OptimalChunking(values.GetLength(0), values.GetLength(1), System.Runtime.InteropServices.Marshal.SizeOf(GetType(T)))
        End If

        'make sure groups exist
        Dim oneLevelUp As String = GetOneLevelUp(DatasetName)
        CreateGroup(oneLevelUp)

        'for the write
        Dim nDims As Integer, dims() As Long, datasetId As H5DataSetId, dataspaceId As H5DataSpaceId, _
            datatypeId As H5DataTypeId, sValues(,) As String = Nothing, maxStringSize As Integer


        nDims = values.Rank
        ReDim dims(nDims - 1)
        dims(0) = values.GetLength(0)
        dims(1) = values.GetLength(1)
        dataspaceId = H5S.create_simple(nDims, dims)

        Dim ASCIIEncoding As New System.Text.ASCIIEncoding()

        Select Case values.GetType
            Case GetType(Single(,))
                datatypeId = H5T.copy(H5T.H5Type.NATIVE_FLOAT)
            Case GetType(Double(,))
                datatypeId = H5T.copy(H5T.H5Type.NATIVE_DOUBLE)
            Case GetType(Int32(,))
                datatypeId = H5T.copy(H5T.H5Type.NATIVE_INT)
            Case GetType(Int64(,))
                datatypeId = H5T.copy(H5T.H5Type.NATIVE_INT64)
            Case GetType(Byte(,))
                datatypeId = H5T.copy(H5T.H5Type.NATIVE_UINT8) 'NATIVE_B8??
            Case GetType(String(,))
                datatypeId = H5T.copy(H5T.H5Type.C_S1)
                'transform the original values array into a readable string array
                ReDim sValues(values.GetLength(0) - 1, values.GetLength(1) - 1)
                ' Array.Copy treats both rank-2 arrays as one row-major sequence, so arrays of
                ' equal shape copy element for element.
                Array.Copy(values, sValues, values.GetLength(0) * values.GetLength(1))
                maxStringSize = GetMaxStringSize(sValues)
                H5T.setSize(datatypeId, maxStringSize) 'sets to the maximum length
            Case Else
                H5S.close(dataspaceId)
                Throw New Exception("Type not supported.")
        End Select

        If UseCompression = True Then

            Dim maxDims() As Long = {-1, -1}
            H5S.close(dataspaceId) 'use the same data dims, but specify the max size as infinite
            dataspaceId = H5S.create_simple(nDims, dims, maxDims)

            Dim linkCreationPropertyListId As H5PropertyListId, datasetAccessPropertyListId As H5PropertyListId, _
                datasetCreationPropertyListId As H5PropertyListId

            linkCreationPropertyListId = H5P.create(H5P.PropertyListClass.LINK_CREATE)
            datasetAccessPropertyListId = H5P.create(H5P.PropertyListClass.DATASET_ACCESS)
            datasetCreationPropertyListId = H5P.create(H5P.PropertyListClass.DATASET_CREATE)

            H5P.setChunk(datasetCreationPropertyListId, chunkSize)
            H5P.setDeflate(datasetCreationPropertyListId, 1)

            datasetId = H5D.create(FileId, DatasetName, datatypeId, dataspaceId, linkCreationPropertyListId, datasetCreationPropertyListId, datasetAccessPropertyListId)
            H5P.close(linkCreationPropertyListId)
            H5P.close(datasetAccessPropertyListId)
            H5P.close(datasetCreationPropertyListId)
        Else
            datasetId = H5D.create(FileId, DatasetName, datatypeId, dataspaceId)
        End If



        If values.GetType Is GetType(String(,)) Then

            Dim stringBytes(,), tmp() As Byte, a As Integer, b As Integer
            ' Each row holds dims(1) slots of maxStringSize bytes, matching the dataset's
            ' fixed string type.
            ReDim stringBytes(dims(0) - 1, dims(1) * maxStringSize - 1)
            For r = 0 To dims(0) - 1
                For c = 0 To dims(1) - 1
                    tmp = ASCIIEncoding.GetBytes(sValues(r, c))
                    For a = 0 To tmp.GetLength(0) - 1
                        stringBytes(r, c * maxStringSize + a) = tmp(a)
                    Next
                    ' As in the attribute writer, a ends equal to tmp's length, so padding
                    ' starts right after the string's last byte.
                    For b = a To maxStringSize - 1
                        stringBytes(r, c * maxStringSize + b) = 0
                    Next
                Next
            Next
            H5D.write(datasetId, datatypeId, New H5Array(Of Byte)(stringBytes))

        Else

            H5D.write(Of T)(datasetId, datatypeId, New H5Array(Of T)(values))

        End If


        Clean(datasetId, datatypeId, dataspaceId)
    End Sub

    ''' <summary>
    ''' Writes datasets of rank: 1,2,3 (or 0 for scalar). Datasets of Jagged Arrays not supported.
    ''' </summary>
    ''' <param name="DatasetName">The relative path to the dataset (not incl. .h5 suffix)</param>
    ''' <param name="values">The Array: </param>
    ''' <remarks>Does not support string(,,) datasets</remarks>
    Public Sub WriteArray(Of T)(ByVal DatasetName As String, ByRef values(,,) As T)
        If (_log And Log.RecordOperation) > 0 Then Debug.WriteLine("Write: " & DatasetName)
        ' The string check runs before Delete, so a rejected call leaves any existing dataset
        ' in place.
        If (values.GetType Is GetType(String(,,))) Then
            Throw New Exception("3D strings not supported")
        End If
        If ExistsAsDataset(DatasetName) Or ExistsAsGroup(DatasetName) Then Delete(DatasetName)

        Dim chunkSize() As Long = OptimalChunking(values.GetLength(0), values.GetLength(1), values.GetLength(2), System.Runtime.InteropServices.Marshal.SizeOf(GetType(T)))
        'make sure groups exist
        Dim oneLevelUp As String = GetOneLevelUp(DatasetName)
        CreateGroup(oneLevelUp)

        'for the write
        Dim nDims As Integer, dims() As Long, datasetId As H5DataSetId, dataspaceId As H5DataSpaceId, _
            datatypeId As H5DataTypeId


        nDims = values.Rank
        ReDim dims(nDims - 1)
        dims(0) = values.GetLength(0)
        dims(1) = values.GetLength(1)
        dims(2) = values.GetLength(2)
        dataspaceId = H5S.create_simple(nDims, dims)

        Select Case values.GetType
            Case GetType(Single(,,))
                datatypeId = H5T.copy(H5T.H5Type.NATIVE_FLOAT)
            Case GetType(Double(,,))
                datatypeId = H5T.copy(H5T.H5Type.NATIVE_DOUBLE)
            Case GetType(Int32(,,))
                datatypeId = H5T.copy(H5T.H5Type.NATIVE_INT)
            Case GetType(Int64(,,))
                datatypeId = H5T.copy(H5T.H5Type.NATIVE_INT64)
            Case GetType(Byte(,,))
                datatypeId = H5T.copy(H5T.H5Type.NATIVE_UINT8) 'NATIVE_B8??
            Case Else
                H5S.close(dataspaceId)
                Throw New Exception("Type not supported.")
        End Select

        If UseCompression = True Then

            Dim maxDims() As Long = {-1, -1, -1}
            H5S.close(dataspaceId) 'use the same data dims, but specify the max size as infinite
            dataspaceId = H5S.create_simple(nDims, dims, maxDims)

            Dim linkCreationPropertyListId As H5PropertyListId, datasetAccessPropertyListId As H5PropertyListId, _
                datasetCreationPropertyListId As H5PropertyListId

            linkCreationPropertyListId = H5P.create(H5P.PropertyListClass.LINK_CREATE)
            datasetAccessPropertyListId = H5P.create(H5P.PropertyListClass.DATASET_ACCESS)
            datasetCreationPropertyListId = H5P.create(H5P.PropertyListClass.DATASET_CREATE)

            H5P.setChunk(datasetCreationPropertyListId, chunkSize)
            H5P.setDeflate(datasetCreationPropertyListId, 1)


            datasetId = H5D.create(FileId, DatasetName, datatypeId, dataspaceId, linkCreationPropertyListId, datasetCreationPropertyListId, datasetAccessPropertyListId)
            H5P.close(linkCreationPropertyListId)
            H5P.close(datasetAccessPropertyListId)
            H5P.close(datasetCreationPropertyListId)

        Else
            datasetId = H5D.create(FileId, DatasetName, datatypeId, dataspaceId)

        End If


        H5D.write(Of T)(datasetId, datatypeId, New H5Array(Of T)(values))
        Clean(datasetId, datatypeId, dataspaceId)
    End Sub

#Region " Create Datasets "

    Public Sub Create2dExtendibleDataset(ByVal dsetName As String, ByVal type As Type, _
                                            ByVal NumberRowsPerChunk As Integer, ByVal NumberColumnsPerChunk As Integer)

        If (_log And Log.RecordOperation) > 0 Then Debug.Write(dsetName)

        Dim chunkSize(1) As Long 'set to the desired chunk size -- its rank determines dataset rank
        chunkSize(0) = NumberRowsPerChunk
        chunkSize(1) = NumberColumnsPerChunk

        Dim datasetId As H5DataSetId
        Dim oneLevelUp As String = GetOneLevelUp(dsetName)
        CreateGroup(oneLevelUp)
        If H5L.Exists(FileId, dsetName) Then
            Delete(dsetName)
        End If

        'create a dataspace with 0 elements (having a dimension with 0 elements makes it empty)
        ' according to the current dataset size
        Dim dims() As Long = {0, 0}
        'as well as a maximal dataspace (with unlimited dimensions)
        Dim maximalDims() As Long = {-1, -1}
        ' The current size is 0 x 0 and both maximum dimensions are unlimited. The dataset
        ' starts empty, and only setExtent in the Add methods gives it rows and columns.
        Dim dataspaceId As H5DataSpaceId = H5S.create_simple(2, dims, maximalDims)


        'Set chunking
        Dim datasetCreationPropertyListId As H5PropertyListId = H5P.create(H5P.PropertyListClass.DATASET_CREATE)

        ' Chunking is set whether or not UseCompression is on, because an unlimited dataspace
        ' needs a chunked layout. Only deflate depends on the flag.
        H5P.setChunk(datasetCreationPropertyListId, chunkSize)
        If UseCompression = True Then H5P.setDeflate(datasetCreationPropertyListId, 1)

        'set Fill Value
        Dim typeId As H5DataTypeId
        ' Fill values mark cells that exist after setExtent but were never written, such as
        ' old columns below the extra rows of a taller AddColumns block. Floats get NaN, Int32
        ' and Int64 get MinValue, and Byte gets 0. They must be on the creation property list
        ' before H5D.create.
        Select Case type
            Case GetType(Single) : typeId = H5T.copy(H5T.H5Type.NATIVE_FLOAT) : H5P.setFillValue(Of Single)(datasetCreationPropertyListId, typeId, Single.NaN)
            Case GetType(Double) : typeId = H5T.copy(H5T.H5Type.NATIVE_DOUBLE) : H5P.setFillValue(Of Double)(datasetCreationPropertyListId, typeId, Double.NaN)
            Case GetType(Int32) : typeId = H5T.copy(H5T.H5Type.NATIVE_INT) : H5P.setFillValue(Of Int32)(datasetCreationPropertyListId, typeId, Int32.MinValue)
            Case GetType(Int64) : typeId = H5T.copy(H5T.H5Type.NATIVE_INT64) : H5P.setFillValue(Of Int64)(datasetCreationPropertyListId, typeId, Int64.MinValue)
            Case GetType(Byte) : typeId = H5T.copy(H5T.H5Type.NATIVE_UINT8) : H5P.setFillValue(Of Byte)(datasetCreationPropertyListId, typeId, 0)
            Case Else
                Throw New Exception("Type not supported.")
        End Select

        'Create the dataset !!!Note transfer property list not used!!!!!!!!
        Dim linkCreationPropertyListId As H5PropertyListId = H5P.create(H5P.PropertyListClass.LINK_CREATE)
        Dim datasetAccessPropertyListId As H5PropertyListId = H5P.create(H5P.PropertyListClass.DATASET_ACCESS)
        datasetId = H5D.create(FileId, dsetName, typeId, dataspaceId, linkCreationPropertyListId, datasetCreationPropertyListId, datasetAccessPropertyListId)

        'Close HDF5 objects (including property lists !!!!) 
        Clean(datasetId, dataspaceId, typeId, datasetCreationPropertyListId, linkCreationPropertyListId, datasetAccessPropertyListId)

    End Sub

    Public Sub Create1dExtendibleStringDataset(ByVal dsetName As String, ByVal NumberElementsPerChunk As Integer, ByVal MaxStringSize As Integer)

        If (_log And Log.RecordOperation) > 0 Then Debug.Write(dsetName)


        Dim chunkSize(0) As Long 'set to the desired chunk size -- its rank determines dataset rank
        chunkSize(0) = NumberElementsPerChunk

        Dim datasetId As H5DataSetId
        Dim oneLevelUp As String = GetOneLevelUp(dsetName)
        CreateGroup(oneLevelUp)
        If H5L.Exists(FileId, dsetName) Then
            Delete(dsetName)
        End If

        'create a dataspace with 0 elements (having a dimension with 0 elements makes it empty)
        ' according to the current dataset size
        Dim dims(0) As Long
        'as well as a maximal dataspace (with unlimited dimensions)
        Dim maximalDims() As Long = {-1, -1}
        Dim typeId As H5DataTypeId = H5T.copy(H5T.H5Type.C_S1)
        ' Strings appended later are stored in slots of exactly MaxStringSize bytes.
        H5T.setSize(typeId, MaxStringSize)
        Dim dataspaceId As H5DataSpaceId = H5S.create_simple(1, dims, maximalDims)


        'Set chunking
        Dim datasetCreationPropertyListId As H5PropertyListId = H5P.create(H5P.PropertyListClass.DATASET_CREATE)

        H5P.setChunk(datasetCreationPropertyListId, chunkSize)
        If UseCompression = True Then H5P.setDeflate(datasetCreationPropertyListId, 1)

        Dim linkCreationPropertyListId As H5PropertyListId = H5P.create(H5P.PropertyListClass.LINK_CREATE)
        Dim datasetAccessPropertyListId As H5PropertyListId = H5P.create(H5P.PropertyListClass.DATASET_ACCESS)
        datasetId = H5D.create(FileId, dsetName, typeId, dataspaceId, linkCreationPropertyListId, datasetCreationPropertyListId, datasetAccessPropertyListId)

        Clean(datasetId, dataspaceId, typeId, datasetCreationPropertyListId, linkCreationPropertyListId, datasetAccessPropertyListId)


    End Sub

    Public Sub Create2dExtendibleStringDataset(ByVal dsetName As String, ByVal NumberRowsPerChunk As Integer, _
                                               ByVal NumberColumnsPerChunk As Integer, ByVal MaxStringSize As Integer)

        If (_log And Log.RecordOperation) > 0 Then Debug.Write(dsetName)

        Dim chunkSize(1) As Long 'set to the desired chunk size -- its rank determines dataset rank
        chunkSize(0) = NumberRowsPerChunk
        chunkSize(1) = NumberColumnsPerChunk

        Dim datasetId As H5DataSetId
        Dim oneLevelUp As String = GetOneLevelUp(dsetName)
        CreateGroup(oneLevelUp)
        If H5L.Exists(FileId, dsetName) Then
            Delete(dsetName)
        End If

        'create a dataspace with 0 elements (having a dimension with 0 elements makes it empty)
        ' according to the current dataset size
        Dim dims() As Long = {0, 0}
        'as well as a maximal dataspace (with unlimited dimensions)
        Dim maximalDims() As Long = {-1, -1}
        Dim typeId As H5DataTypeId = H5T.copy(H5T.H5Type.C_S1)
        ' Strings added later by AddStringRows are padded or laid out to this width.
        H5T.setSize(typeId, MaxStringSize) 'sets to the maximum length
        Dim dataspaceId As H5DataSpaceId = H5S.create_simple(2, dims, maximalDims)


        'Set chunking
        Dim datasetCreationPropertyListId As H5PropertyListId = H5P.create(H5P.PropertyListClass.DATASET_CREATE)

        H5P.setChunk(datasetCreationPropertyListId, chunkSize)
        If UseCompression = True Then H5P.setDeflate(datasetCreationPropertyListId, 1)

        'create the dataset
        Dim linkCreationPropertyListId As H5PropertyListId = H5P.create(H5P.PropertyListClass.LINK_CREATE)
        Dim datasetAccessPropertyListId As H5PropertyListId = H5P.create(H5P.PropertyListClass.DATASET_ACCESS)
        datasetId = H5D.create(FileId, dsetName, typeId, dataspaceId, linkCreationPropertyListId, datasetCreationPropertyListId, datasetAccessPropertyListId)

        Clean(datasetId, dataspaceId, typeId, datasetCreationPropertyListId, linkCreationPropertyListId, datasetAccessPropertyListId)

    End Sub

    Public Sub Create1dExtendibleDataset(ByVal dsetName As String, ByVal type As Type, ByVal NumberElementsPerChunk As Integer)

        If (_log And Log.RecordOperation) > 0 Then Debug.Write(dsetName)

        ' The requested chunk length is capped by OptimalChunking. Example: 1,000,000 Int32
        ' values (4,000,000 bytes) halve to 250,000 (1,000,000 bytes), so the chunk is 250,000
        ' elements. SizeOf runs before the type check below, so a type with no unmanaged size
        ' throws here instead.
        Dim chunkSize() As Long = OptimalChunking(NumberElementsPerChunk, System.Runtime.InteropServices.Marshal.SizeOf(type))

        Dim datasetId As H5DataSetId
        Dim oneLevelUp As String = GetOneLevelUp(dsetName)
        CreateGroup(oneLevelUp)
        If H5L.Exists(FileId, dsetName) Then
            Delete(dsetName)
        End If

        'create a dataspace with 0 elements (having a dimension with 0 elements makes it empty)
        Dim dims() As Long = {0}
        'as well as a maximal dataspace (with unlimited dimensions)
        Dim maximalDims() As Long = {-1}
        Dim dataspaceId As H5DataSpaceId = H5S.create_simple(1, dims, maximalDims)


        'Set chunking
        Dim datasetCreationPropertyListId As H5PropertyListId = H5P.create(H5P.PropertyListClass.DATASET_CREATE)

        H5P.setChunk(datasetCreationPropertyListId, chunkSize)
        If UseCompression = True Then H5P.setDeflate(datasetCreationPropertyListId, 1)

        'set Fill Value
        Dim typeId As H5DataTypeId
        ' As in the 2D version, the fill value must be set on the creation list before the
        ' dataset is created.
        Select Case type
            Case GetType(Single) : typeId = H5T.copy(H5T.H5Type.NATIVE_FLOAT) : H5P.setFillValue(Of Single)(datasetCreationPropertyListId, typeId, Single.NaN)
            Case GetType(Double) : typeId = H5T.copy(H5T.H5Type.NATIVE_DOUBLE) : H5P.setFillValue(Of Double)(datasetCreationPropertyListId, typeId, Double.NaN)
            Case GetType(Int32) : typeId = H5T.copy(H5T.H5Type.NATIVE_INT) : H5P.setFillValue(Of Int32)(datasetCreationPropertyListId, typeId, Int32.MinValue)
            Case GetType(Int64) : typeId = H5T.copy(H5T.H5Type.NATIVE_INT64) : H5P.setFillValue(Of Int64)(datasetCreationPropertyListId, typeId, Int64.MinValue)
            Case GetType(Byte) : typeId = H5T.copy(H5T.H5Type.NATIVE_UINT8) : H5P.setFillValue(Of Byte)(datasetCreationPropertyListId, typeId, 0)
            Case Else
                Throw New Exception("Type not supported.")
        End Select

        'create the dataset
        Dim linkCreationPropertyListId As H5PropertyListId = H5P.create(H5P.PropertyListClass.LINK_CREATE)
        Dim datasetAccessPropertyListId As H5PropertyListId = H5P.create(H5P.PropertyListClass.DATASET_ACCESS)
        datasetId = H5D.create(FileId, dsetName, typeId, dataspaceId, linkCreationPropertyListId, datasetCreationPropertyListId, datasetAccessPropertyListId)

        Clean(datasetId, dataspaceId, typeId, datasetCreationPropertyListId, linkCreationPropertyListId, datasetAccessPropertyListId)

    End Sub


#End Region

#Region " Add Elements "

    ''' <summary>
    ''' Adds strings to an existing string extendible dataset. (Supports Rank 1,2 only.)
    ''' </summary>
    ''' <param name="dsetName">Full path to the dataset</param>
    ''' <param name="values">An array of values conforming to the dataset type (will throw
    ''' an error if the array size is greater than the dataset width+StartElement)</param>
    ''' <param name="elementsToWrite">Number of rows to write/append to the dataset from the values
    ''' array. If omitted, or greater than the array length all rows will be written.</param>
    ''' <remarks>No longer writes numbers to strings.</remarks>
    Public Sub AddStringElements(ByVal dsetName As String, ByRef values() As String, _
                           Optional ByVal elementsToWrite As Integer = Int32.MinValue)

        If (_log And Log.RecordOperation) > 0 Then Debug.Write(dsetName)
        If (_log And Log.SafetyChecks) > 0 Then
            If Not ExistsAsDataset(dsetName) Then
                Throw New Exception(dsetName & " not found in AddStringElements")
            End If
        End If
        ' The existence check above only runs with safety checks on. Otherwise a missing name
        ' fails in H5D.open.
        Dim DsetId As H5DataSetId = H5D.open(FileId, dsetName)
        Dim DsetDtypeId As H5DataTypeId = H5D.getType(DsetId)
        Dim DsetDspaceId As H5DataSpaceId = H5D.getSpace(DsetId)
        Dim DsetDims() As Long = H5S.getSimpleExtentDims(DsetDspaceId)

        Dim nDims As Integer = values.Rank
        Dim Dims() As Long
        ReDim Dims(nDims - 1)
        ' Int32.MinValue, the default, means write the whole array.
        If elementsToWrite = Int32.MinValue Then Dims(0) = values.GetLength(0) Else Dims(0) = Math.Min(elementsToWrite, values.GetLength(0))
        Dim DspId As H5DataSpaceId = H5S.create_simple(nDims, Dims)


        Dim start(nDims - 1) As Long, endd(nDims - 1) As Long

        ' Appending starts at the current length. Example: 10 existing strings plus 5 new ones
        ' give start 10, a new extent of 15 and a hyperslab over elements 10 to 14.
        start(0) = DsetDims(0)
        endd(0) = DsetDims(0) + Dims(0)

        Dim xferId As H5PropertyListId = H5P.create(H5P.PropertyListClass.DATASET_XFER)

        ' The extent grows before the file dataspace is fetched again. The old DsetDspaceId
        ' still has the old size and cannot hold the new hyperslab.
        H5D.setExtent(DsetId, endd)
        Dim newSpaceId As H5DataSpaceId = H5D.getSpace(DsetId)

        'Select a hyperslab 
        H5S.selectHyperslab(newSpaceId, H5S.SelectOperator.SET, start, Dims)

        Dim size As Integer = H5T.getSize(DsetDtypeId)

        'transform the original values array into a readable string array
        Dim ASCIIEncoding As New System.Text.ASCIIEncoding()
        Dim stringBytes() As Byte, sb() As Byte
        ' The slot width comes from the dataset's existing string type, not from the values.
        ' It therefore matches the MaxStringSize given when the dataset was created.
        ReDim stringBytes((Dims(0)) * size - 1)
        For r = 0 To Dims(0) - 1
            sb = ASCIIEncoding.GetBytes(values(r))
            For i As Integer = 0 To sb.GetLength(0) - 1
                stringBytes(r * size + i) = sb(i)
            Next
            ' Zero-pads the rest of each slot after the string's bytes.
            For i As Integer = sb.GetLength(0) To size - 1
                stringBytes(r * size + i) = 0
            Next
        Next

        H5D.write(DsetId, DsetDtypeId, DspId, newSpaceId, xferId, New H5Array(Of Byte)(stringBytes))

        Clean(DsetId, DspId, DsetDspaceId, newSpaceId, DsetDtypeId, xferId)

    End Sub

    ''' <summary>
    ''' Adds elements to an existing extendible dataset. (Supports Rank 1 only.)
    ''' </summary>
    ''' <param name="dsetName">Full path to the dataset</param>
    ''' <param name="values">A 1d array of values conforming to the dataset type (will throw
    ''' an error if the array size is greater than the dataset width+StartElement)</param>
    ''' <param name="ElementsToWrite">Number of elements from the values array to add to 
    ''' the dataset. If omitted, or greater than the array length all elements will be written.</param>
    Public Sub AddElements(Of T)(ByVal dsetName As String, ByVal values() As T, _
                           Optional ByVal ElementsToWrite As Integer = Int32.MinValue)
        If (_log And Log.RecordOperation) > 0 Then Debug.Write(dsetName)
        If (_log And Log.SafetyChecks) > 0 Then
            If Not ExistsAsDataset(dsetName) Then
                Throw New Exception(dsetName & " not found in AddElements")
            End If
        End If
        ' Only an explicit count is checked. The default sentinel is always below the array
        ' length.
        If ElementsToWrite > values.Length Then
            Throw New Exception("Err: You're trying to write more elements than your array contains.")
        End If
        Dim DsetId As H5DataSetId = H5D.open(FileId, dsetName)
        Dim DsetDtypeId As H5DataTypeId = H5D.getType(DsetId)
        Dim DsetDspaceId As H5DataSpaceId = H5D.getSpace(DsetId)
        Dim DsetDims() As Long = H5S.getSimpleExtentDims(DsetDspaceId)

        If DsetDims.Length <> 1 Then
            Clean(DsetId, DsetDtypeId, DsetDspaceId, New Exception("Incorrect rank for " & dsetName & " in AddElements, only 1D allowed"))
        End If

        ' Byte arrays are not accepted here, unlike in AddRows. The dataset type must equal
        ' the native type for the array's element type.
        Select Case values.GetType
            Case GetType(Single()) : If Not H5T.equal(DsetDtypeId, H5T.copy(H5T.H5Type.NATIVE_FLOAT)) Then Clean(DsetId, DsetDtypeId, DsetDspaceId, New Exception("Incorrect Type in " & dsetName & "."))
            Case GetType(Double()) : If Not H5T.equal(DsetDtypeId, H5T.copy(H5T.H5Type.NATIVE_DOUBLE)) Then Clean(DsetId, DsetDtypeId, DsetDspaceId, New Exception("Incorrect Type in " & dsetName & "."))
            Case GetType(Int32()) : If Not H5T.equal(DsetDtypeId, H5T.copy(H5T.H5Type.NATIVE_INT)) Then Clean(DsetId, DsetDtypeId, DsetDspaceId, New Exception("Incorrect Type in " & dsetName & "."))
            Case GetType(Int64()) : If Not H5T.equal(DsetDtypeId, H5T.copy(H5T.H5Type.NATIVE_INT64)) Then Clean(DsetId, DsetDtypeId, DsetDspaceId, New Exception("Incorrect Type in " & dsetName & "."))
            Case Else
                Clean(DsetId, DsetDtypeId, DsetDspaceId, New Exception("Type not supported."))
        End Select

        Dim nDims As Integer = values.Rank
        Dim Dims() As Long
        ReDim Dims(nDims - 1)
        ' The H5Array wraps the whole array, but the memory dataspace has Dims(0) elements, so
        ' only the first Dims(0) values are written.
        If ElementsToWrite = Int32.MinValue Then Dims(0) = values.GetLength(0) Else Dims(0) = ElementsToWrite
        Dim DspId As H5DataSpaceId = H5S.create_simple(nDims, Dims)


        Dim start(nDims - 1) As Long, endd(nDims - 1) As Long

        ' Example: a dataset of 10 values with 5 appended grows to 15, and the new values land
        ' at 10 to 14.
        start(0) = DsetDims(0)
        endd(0) = DsetDims(0) + Dims(0)

        Dim xferId As H5PropertyListId = H5P.create(H5P.PropertyListClass.DATASET_XFER)
        H5D.setExtent(DsetId, endd)
        Dim newSpaceId As H5DataSpaceId = H5D.getSpace(DsetId)

        'Select a hyperslab 
        H5S.selectHyperslab(newSpaceId, H5S.SelectOperator.SET, start, Dims)

        H5D.write(Of T)(DsetId, DsetDtypeId, DspId, newSpaceId, xferId, New H5Array(Of T)(values))

        Clean(DsetId, DspId, DsetDspaceId, newSpaceId, DsetDtypeId, xferId)
    End Sub

    ''' <summary>
    ''' Adds columns to an existing 2d extendible dataset.
    ''' </summary>
    ''' <param name="dsetName">Full path to the dataset</param>
    ''' <param name="values">A 2d array of values to append to the dataset (the first index 
    ''' must match the row length, the second gives the number of columns being added. Throws an
    ''' error if type and dimensions don't match)</param>
    ''' <remarks></remarks>
    Public Sub AddColumns(Of T)(ByVal dsetName As String, ByVal values(,) As T)
        If (_log And Log.RecordOperation) > 0 Then Debug.Write(dsetName)
        If (_log And Log.SafetyChecks) > 0 Then
            If Not ExistsAsDataset(dsetName) Then
                Throw New Exception(dsetName & " not found in AddColumns")
            End If
        End If

        Dim DsetId As H5DataSetId = H5D.open(FileId, dsetName)
        Dim DsetDtypeId As H5DataTypeId = H5D.getType(DsetId)
        Dim DsetDspaceId As H5DataSpaceId = H5D.getSpace(DsetId)
        Dim DsetDims() As Long = H5S.getSimpleExtentDims(DsetDspaceId)

        If DsetDims.Length <> 2 Then
            Clean(DsetId, DsetDtypeId, DsetDspaceId, New Exception("Incorrect rank for " & dsetName & " in AddColumns, only 2D allowed"))
        End If

        Select Case values.GetType
            Case GetType(Single(,)) : If Not H5T.equal(DsetDtypeId, H5T.copy(H5T.H5Type.NATIVE_FLOAT)) Then Clean(DsetId, DsetDtypeId, DsetDspaceId, New Exception("Incorrect Type in " & dsetName & "."))
            Case GetType(Double(,)) : If Not H5T.equal(DsetDtypeId, H5T.copy(H5T.H5Type.NATIVE_DOUBLE)) Then Clean(DsetId, DsetDtypeId, DsetDspaceId, New Exception("Incorrect Type in " & dsetName & "."))
            Case GetType(Int32(,)) : If Not H5T.equal(DsetDtypeId, H5T.copy(H5T.H5Type.NATIVE_INT)) Then Clean(DsetId, DsetDtypeId, DsetDspaceId, New Exception("Incorrect Type in " & dsetName & "."))
            Case GetType(Int64(,)) : If Not H5T.equal(DsetDtypeId, H5T.copy(H5T.H5Type.NATIVE_INT64)) Then Clean(DsetId, DsetDtypeId, DsetDspaceId, New Exception("Incorrect Type in " & dsetName & "."))
            Case Else
                Clean(DsetId, DsetDtypeId, DsetDspaceId, New Exception("Type not supported."))
        End Select

        Dim nDims As Integer = values.Rank
        Dim Dims() As Long
        ReDim Dims(nDims - 1)
        ' Every row and column of values is written; there is no count to trim the block.
        Dims(0) = values.GetLength(0)
        Dims(1) = values.GetLength(1)
        Dim DspId As H5DataSpaceId = H5S.create_simple(nDims, Dims)


        Dim start(nDims - 1) As Long, endd(nDims - 1) As Long

        ' New columns go to the right of the existing ones, starting at row 0. The row extent
        ' takes the taller of the two, so a taller block grows every column. Example: a 100 x
        ' 3 dataset with a 120 x 2 block becomes 120 x 5, written at rows 0-119 and columns
        ' 3-4. Rows 100-119 of columns 0-2 hold the fill value.
        start(0) = 0
        start(1) = DsetDims(1)
        endd(0) = Math.Max(Dims(0), DsetDims(0))
        endd(1) = DsetDims(1) + Dims(1)

        Dim xferId As H5PropertyListId = H5P.create(H5P.PropertyListClass.DATASET_XFER)
        H5D.setExtent(DsetId, endd)
        Dim newSpaceId As H5DataSpaceId = H5D.getSpace(DsetId)

        'Select a hyperslab 
        H5S.selectHyperslab(newSpaceId, H5S.SelectOperator.SET, start, Dims)

        H5D.write(Of T)(DsetId, DsetDtypeId, DspId, newSpaceId, xferId, New H5Array(Of T)(values))

        Clean(DsetId, DspId, DsetDspaceId, newSpaceId, DsetDtypeId, xferId)

    End Sub

    ''' <summary>
    ''' Add rows to an existing 2D extendible dataset.
    ''' </summary>
    ''' <param name="dsetName">Full path to the dataset</param>
    ''' <param name="values">A 2d array of values to append to the dataset (the second index must
    ''' match the dataset width, the first gives the number of columns being added. Must be of the
    ''' correct type, throws an error otherwise)</param>
    ''' <param name="rowsToWrite">If omitted or greater than the available rows in the values 
    ''' array, all rows will be written.</param>
    ''' <remarks></remarks>
    Public Sub AddRows(Of T)(ByVal dsetName As String, ByVal values(,) As T, _
                            Optional ByVal rowsToWrite As Integer = Int32.MinValue)

        If (_log And Log.RecordOperation) > 0 Then Debug.Write(dsetName)
        If (_log And Log.SafetyChecks) > 0 Then
            If Not ExistsAsDataset(dsetName) Then
                Throw New Exception(dsetName & " not found in AddRows")
            End If
        End If
        Dim DsetId As H5DataSetId = H5D.open(FileId, dsetName)
        Dim DsetDtypeId As H5DataTypeId = H5D.getType(DsetId)
        Dim DsetDspaceId As H5DataSpaceId = H5D.getSpace(DsetId)
        Dim DsetDims() As Long = H5S.getSimpleExtentDims(DsetDspaceId)

        If (_log And Log.SafetyChecks) > 0 Then
            If DsetDims.Length <> 2 Then
                Clean(DsetId, DsetDtypeId, DsetDspaceId, New Exception("Incorrect rank for " & dsetName & " in AddRows, only 2d allowed at the moment"))
            End If
        End If

        Select Case values.GetType
            Case GetType(Single(,)) : If Not H5T.equal(DsetDtypeId, H5T.copy(H5T.H5Type.NATIVE_FLOAT)) Then Clean(DsetId, DsetDtypeId, DsetDspaceId, New Exception("Incorrect Type in " & dsetName & "."))
            Case GetType(Double(,)) : If Not H5T.equal(DsetDtypeId, H5T.copy(H5T.H5Type.NATIVE_DOUBLE)) Then Clean(DsetId, DsetDtypeId, DsetDspaceId, New Exception("Incorrect Type in " & dsetName & "."))
            Case GetType(Int32(,)) : If Not H5T.equal(DsetDtypeId, H5T.copy(H5T.H5Type.NATIVE_INT)) Then Clean(DsetId, DsetDtypeId, DsetDspaceId, New Exception("Incorrect Type in " & dsetName & "."))
            Case GetType(Int64(,)) : If Not H5T.equal(DsetDtypeId, H5T.copy(H5T.H5Type.NATIVE_INT64)) Then Clean(DsetId, DsetDtypeId, DsetDspaceId, New Exception("Incorrect Type in " & dsetName & "."))
            Case GetType(Byte(,)) : If Not H5T.equal(DsetDtypeId, H5T.copy(H5T.H5Type.NATIVE_UINT8)) Then Clean(DsetId, DsetDtypeId, DsetDspaceId, New Exception("Incorrect Type in " & dsetName & "."))
            Case Else
                Clean(DsetId, DsetDtypeId, DsetDspaceId, New Exception("Type not supported."))
        End Select

        Dim nDims As Integer = values.Rank
        Dim Dims() As Long
        ReDim Dims(nDims - 1)
        ' Trimming rows works because rows are contiguous in row-major memory, so a memory
        ' space of Dims(0) x Dims(1) takes the leading rows of values.
        If rowsToWrite = Int32.MinValue Then Dims(0) = values.GetLength(0) Else Dims(0) = Math.Min(rowsToWrite, values.GetLength(0))
        Dims(1) = values.GetLength(1)
        Dim DspId As H5DataSpaceId = H5S.create_simple(nDims, Dims)


        Dim start(nDims - 1) As Long, endd(nDims - 1) As Long

        ' Example: a 10 x 4 dataset with a 5 x 4 block grows to 15 x 4, and the block lands at
        ' rows 10-14. A narrower block leaves the remaining columns of those rows at the fill
        ' value. A wider block widens the dataset.
        start(0) = DsetDims(0)
        start(1) = 0
        endd(0) = DsetDims(0) + Dims(0)
        endd(1) = Math.Max(Dims(1), DsetDims(1))

        Dim xferId As H5PropertyListId = H5P.create(H5P.PropertyListClass.DATASET_XFER)
        H5D.setExtent(DsetId, endd)
        Dim newSpaceId As H5DataSpaceId = H5D.getSpace(DsetId)

        'Select a hyperslab 
        H5S.selectHyperslab(newSpaceId, H5S.SelectOperator.SET, start, Dims)

        H5D.write(Of T)(DsetId, DsetDtypeId, DspId, newSpaceId, xferId, New H5Array(Of T)(values))

        Clean(DsetId, DspId, DsetDspaceId, newSpaceId, DsetDtypeId, xferId)

    End Sub

    ''' <summary>
    ''' Adds rows to an existing 2D extendible dataset setting them from a specified row.
    ''' </summary>
    ''' <param name="dsetName">The full path and name of the dataste</param>
    ''' <param name="values">The array elements to write, must be of the correct type and of the correct width, (but not necessarily length).</param>
    ''' <param name="RowsToWrite">The number of rows to write, if this exceeds the length of the input array an error is thrown.</param>
    ''' <param name="DstStartRow">Specifies an existing row to overwrite.</param>
    ''' <remarks></remarks>
    Public Sub AddRows(Of T)(ByVal dsetName As String, ByVal values(,) As T, _
                            ByVal RowsToWrite As Integer, ByVal DstStartRow As Integer)

        If (_log And Log.RecordOperation) > 0 Then Debug.Write(dsetName)
        If (_log And Log.SafetyChecks) > 0 Then
            If Not ExistsAsDataset(dsetName) Then
                Throw New Exception(dsetName & " not found in AddRows")
            End If
        End If
        If RowsToWrite > values.GetLength(0) Then
            Throw New Exception("Err: You're trying to write more rows than your array contains.")
        End If
        Dim DsetId As H5DataSetId = H5D.open(FileId, dsetName)
        Dim DsetDtypeId As H5DataTypeId = H5D.getType(DsetId)
        Dim DsetDspaceId As H5DataSpaceId = H5D.getSpace(DsetId)


        Select Case values.GetType
            Case GetType(Single(,)) : If Not H5T.equal(DsetDtypeId, H5T.copy(H5T.H5Type.NATIVE_FLOAT)) Then Clean(DsetId, DsetDtypeId, DsetDspaceId, New Exception("Incorrect Type in " & dsetName & "."))
            Case GetType(Double(,)) : If Not H5T.equal(DsetDtypeId, H5T.copy(H5T.H5Type.NATIVE_DOUBLE)) Then Clean(DsetId, DsetDtypeId, DsetDspaceId, New Exception("Incorrect Type in " & dsetName & "."))
            Case GetType(Int32(,)) : If Not H5T.equal(DsetDtypeId, H5T.copy(H5T.H5Type.NATIVE_INT)) Then Clean(DsetId, DsetDtypeId, DsetDspaceId, New Exception("Incorrect Type in " & dsetName & "."))
            Case GetType(Int64(,)) : If Not H5T.equal(DsetDtypeId, H5T.copy(H5T.H5Type.NATIVE_INT64)) Then Clean(DsetId, DsetDtypeId, DsetDspaceId, New Exception("Incorrect Type in " & dsetName & "."))
            Case GetType(Byte(,)) : If Not H5T.equal(DsetDtypeId, H5T.copy(H5T.H5Type.NATIVE_UINT8)) Then Clean(DsetId, DsetDtypeId, DsetDspaceId, New Exception("Incorrect Type in " & dsetName & "."))
            Case Else
                Clean(DsetId, DsetDtypeId, DsetDspaceId, New Exception("Type not supported."))
        End Select

        Dim nDims As Integer = values.Rank
        Dim DsetDims() As Long = H5S.getSimpleExtentDims(DsetDspaceId)
        Dim Dims() As Long
        ReDim Dims(nDims - 1)
        ' RowsToWrite is used as given, and the memory space takes the leading RowsToWrite
        ' rows of values.
        Dims(0) = RowsToWrite
        Dims(1) = values.GetLength(1)
        Dim DspId As H5DataSpaceId = H5S.create_simple(nDims, Dims)


        Dim start(nDims - 1) As Long, endd(nDims - 1) As Long

        ' Writes at DstStartRow instead of appending. Math.Max means the extent never shrinks.
        ' Example: with 10 rows, DstStartRow 8 and 5 rows give an extent of 13, overwriting
        ' rows 8-9 and adding rows 10-12. A start beyond the end leaves the skipped rows at
        ' the fill value.
        start(0) = DstStartRow
        start(1) = 0
        endd(0) = Math.Max(DsetDims(0), start(0) + Dims(0))
        endd(1) = Math.Max(DsetDims(1), Dims(1))

        Dim xferId As H5PropertyListId = H5P.create(H5P.PropertyListClass.DATASET_XFER)
        H5D.setExtent(DsetId, endd)
        Dim newSpaceId As H5DataSpaceId = H5D.getSpace(DsetId)

        'Select a hyperslab 
        H5S.selectHyperslab(newSpaceId, H5S.SelectOperator.SET, start, Dims)

        H5D.write(Of T)(DsetId, DsetDtypeId, DspId, newSpaceId, xferId, New H5Array(Of T)(values))

        Clean(DsetId, DspId, DsetDspaceId, newSpaceId, DsetDtypeId, xferId)


    End Sub

    ''' <summary>
    ''' Adds String rows to an existing 2D extendible dataset.
    ''' </summary>
    ''' <param name="dsetName">Full path to the dataset</param>
    ''' <param name="values">A 2d array of values to append to the dataset (the second index must
    ''' match the dataset width, the first gives the number of columns being added. Must be of the
    ''' correct type, throws an error otherwise)</param>
    ''' <param name="rowsToWrite">If omitted or greater than the available rows in the values 
    ''' array, all rows will be written.</param>
    ''' <remarks></remarks>
    Public Sub AddStringRows(ByVal dsetName As String, ByVal values(,) As String, _
    Optional ByVal rowsToWrite As Integer = Int32.MinValue)

        If (_log And Log.RecordOperation) > 0 Then Debug.Write(dsetName)
        If (_log And Log.SafetyChecks) > 0 Then
            If Not ExistsAsDataset(dsetName) Then
                Throw New Exception(dsetName & " not found in AddColumns")
            End If
        End If

        Dim DsetId As H5DataSetId = H5D.open(FileId, dsetName)
        Dim DsetDtypeId As H5DataTypeId = H5D.getType(DsetId)
        Dim DsetDspaceId As H5DataSpaceId = H5D.getSpace(DsetId)
        Dim DsetDims() As Long = H5S.getSimpleExtentDims(DsetDspaceId)

        Dim nDims As Integer = values.Rank
        Dim Dims() As Long
        ReDim Dims(nDims - 1)
        ' As in AddRows, a smaller count writes only the leading rows of values.
        If rowsToWrite = Int32.MinValue Then Dims(0) = values.GetLength(0) Else Dims(0) = Math.Min(rowsToWrite, values.GetLength(0))
        Dims(1) = values.GetLength(1)
        Dim DspId As H5DataSpaceId = H5S.create_simple(nDims, Dims)


        Dim start(nDims - 1) As Long, endd(nDims - 1) As Long

        ' Appends after the last row as in AddRows; the width takes the wider of the dataset
        ' and the block.
        start(0) = DsetDims(0)
        start(1) = 0
        endd(0) = DsetDims(0) + Dims(0)
        endd(1) = Math.Max(Dims(1), DsetDims(1))

        Dim xferId As H5PropertyListId = H5P.create(H5P.PropertyListClass.DATASET_XFER)
        H5D.setExtent(DsetId, endd)
        Dim newSpaceId As H5DataSpaceId = H5D.getSpace(DsetId)

        'Select a hyperslab 
        H5S.selectHyperslab(newSpaceId, H5S.SelectOperator.SET, start, Dims)

        ' The width comes from the dataset's type, as set by Create2dExtendibleStringDataset.
        Dim size As Integer = H5T.getSize(DsetDtypeId)

        'transform the original values array into a readable string array
        Dim ASCIIEncoding As New System.Text.ASCIIEncoding()
        Dim stringBytes(,) As Byte, sb() As Byte
        ' Rows of Dims(1) slots, each size bytes wide, in the order the hyperslab is written.
        ReDim stringBytes((Dims(0)) - 1, Dims(1) * size - 1)
        For r = 0 To Dims(0) - 1
            For c = 0 To Dims(1) - 1
                sb = ASCIIEncoding.GetBytes(values(r, c))
                For i As Integer = 0 To sb.GetLength(0) - 1
                    stringBytes(r, c * size + i) = sb(i)
                Next
                For i As Integer = sb.GetLength(0) To size - 1
                    stringBytes(r, c * size + i) = 0
                Next
            Next
        Next

        H5D.write(DsetId, DsetDtypeId, DspId, newSpaceId, xferId, New H5Array(Of Byte)(stringBytes))

        Clean(DsetId, DspId, DsetDspaceId, newSpaceId, DsetDtypeId, xferId)

    End Sub

#End Region

    Public Sub Flush()
        If (_log And Log.RecordOperation) > 0 Then
            Debug.WriteLine("Flush " & _HDF5File)
        End If
        ' GLOBAL scope flushes the whole virtual file, including any files mounted in it,
        ' without closing it.
        H5F.flush(FileId, H5F.Scope.GLOBAL)
    End Sub

#Region " Utilities (mostly private) "

    Private Function OptimalChunking(ByVal datasetLength As Integer, ByVal bytesPerVal As Integer) As Long()
        Dim chunkSize(0) As Long
        chunkSize(0) = datasetLength
        ' Halves the chunk, rounding odd lengths up, until it fits in MaxChunkSizeBytes.
        ' Example: 1,000,000 doubles is 8,000,000 bytes. 500,000 and 250,000 are still too
        ' big, but 125,000 (1,000,000 bytes) fits, so the chunk is 125,000 elements.
        While chunkSize(0) * bytesPerVal > MaxChunkSizeBytes
            If chunkSize(0) Mod 2 = 1 Then chunkSize(0) += 1
            chunkSize(0) \= 2
        End While
        ' A dataset length of 0 skips the loop and leaves 0, which HDF5 rejects as a chunk
        ' dimension, so the chunk becomes 1.
        If chunkSize(0) = 0 Then chunkSize(0) = 1
        Return chunkSize
    End Function

    Private Function OptimalChunking(ByVal datasetHeight As Integer, ByVal datasetWidth As Integer, ByVal bytesPerVal As Integer) As Long()
        Dim chunkSize(1) As Long
        chunkSize(0) = datasetHeight : chunkSize(1) = datasetWidth
        Dim bytesPerRow As Integer = datasetWidth * bytesPerVal
        ' "/" is floating division here, so Floor gives whole rows per chunk while the columns
        ' stay at full width. Example: 100 doubles per row is 800 bytes and 1,048,576 / 800 =
        ' 1310.72, so 1310 rows. The lines below cap that at the dataset height and raise it
        ' to at least 1.
        chunkSize(0) = Math.Floor(MaxChunkSizeBytes / bytesPerRow)
        chunkSize(0) = Math.Min(chunkSize(0), datasetHeight)
        chunkSize(0) = Math.Max(chunkSize(0), 1)
        Return chunkSize
    End Function

    Private Function OptimalChunking(ByVal datasetDepth As Integer, ByVal datasetHeight As Integer, _
                                   ByVal datasetWidth As Integer, ByVal bytesPerVal As Integer) As Long()
        Dim chunkSize(2) As Long
        chunkSize(0) = datasetDepth : chunkSize(1) = datasetHeight : chunkSize(2) = datasetWidth
        Dim bytesPerRow As Integer = datasetWidth * bytesPerVal
        Dim bytesPerPlane As Integer = bytesPerRow * datasetHeight
        ' Whole planes fit, so the chunk spans several planes at full height and width.
        ' Example: a 64 x 64 plane of doubles is 32,768 bytes, which gives 32 planes per chunk
        ' before the cap by depth.
        If bytesPerPlane < MaxChunkSizeBytes Then
            chunkSize(0) = Math.Floor(MaxChunkSizeBytes / bytesPerPlane)
            chunkSize(0) = Math.Min(chunkSize(0), datasetDepth)
            chunkSize(0) = Math.Max(chunkSize(0), 1)
        Else
            ' One plane is already too big, so the chunk is a single plane cut down to whole
            ' rows. Example: 1024 doubles per row is 8,192 bytes, which gives 128 rows per
            ' chunk.
            chunkSize(0) = 1
            chunkSize(1) = Math.Floor(MaxChunkSizeBytes / bytesPerRow)
            chunkSize(1) = Math.Min(chunkSize(1), datasetHeight)
            chunkSize(1) = Math.Max(chunkSize(1), 1)
        End If
        Return chunkSize
    End Function

    Private Function GetMaxStringSize(ByVal values() As String) As Integer
        ' Starting at 1 keeps the fixed string type at least one byte wide, as HDF5 requires,
        ' even when every string is empty. Length counts characters. The ASCII encoder writes
        ' one byte per character, so this is also the byte width of each slot. An element that
        ' is Nothing throws here.
        Dim MaxStringSize As Integer = 1
        For i As Integer = 0 To values.GetLength(0) - 1
            If values(i).Length > MaxStringSize Then MaxStringSize = values(i).Length
        Next
        Return MaxStringSize
    End Function

    Private Function GetMaxStringSize(ByVal values(,) As String) As Integer
        ' Same rule as the 1D overload: minimum width 1, one byte per character.
        Dim MaxStringSize As Integer = 1
        For i As Integer = 0 To values.GetLength(0) - 1
            For j As Integer = 0 To values.GetLength(1) - 1
                If values(i, j).Length > MaxStringSize Then MaxStringSize = values(i, j).Length
            Next
        Next
        Return MaxStringSize
    End Function

    Private Function GetMaxStringSize(ByVal values(,,) As String) As Integer
        ' Same rule as the 1D overload: minimum width 1, one byte per character.
        Dim MaxStringSize As Integer = 1
        For i As Integer = 0 To values.GetLength(0) - 1
            For j As Integer = 0 To values.GetLength(1) - 1
                For k As Integer = 0 To values.GetLength(2) - 1
                    If values(i, j, k).Length > MaxStringSize Then MaxStringSize = values(i, j, k).Length
                Next
            Next
        Next
        Return MaxStringSize
    End Function


    ''' <summary>
    ''' Picks the HDF5 type from the runtime type of value. Int32 maps to NATIVE_INT, Int64 to
    ''' NATIVE_INT64, Single to NATIVE_FLOAT, Double to NATIVE_DOUBLE, Byte to NATIVE_UINT8, and
    ''' strings to fixed-length C_S1. Any other type, and Nothing, falls through without writing
    ''' anything.
    ''' </summary>
    Private Sub CreateAttributeFromH5ID(ByVal dataset As H5Id, ByVal name As String, ByVal value As Object)
        If TypeOf value Is Int32 Then
            WriteAttributeScalar(Of Int32)(dataset, name, CType(value, Int32), H5T.H5Type.NATIVE_INT)
        ElseIf TypeOf value Is Int64 Then
            WriteAttributeScalar(Of Int64)(dataset, name, CType(value, Int64), H5T.H5Type.NATIVE_INT64)
        ElseIf TypeOf value Is Single Then
            WriteAttributeScalar(Of Single)(dataset, name, CType(value, Single), H5T.H5Type.NATIVE_FLOAT)
        ElseIf TypeOf value Is Double Then
            WriteAttributeScalar(Of Double)(dataset, name, CType(value, Double), H5T.H5Type.NATIVE_DOUBLE)
        ElseIf TypeOf value Is Byte Then
            WriteAttributeScalar(Of Byte)(dataset, name, CType(value, Byte), H5T.H5Type.NATIVE_UINT8)
        ElseIf TypeOf value Is String Then
            WriteAttributeString(dataset, name, CType(value, String))
        ElseIf TypeOf value Is Int32() Then
            Dim var() As Int32 = CType(value, Int32())
            WriteAttributeArray(Of Int32)(dataset, name, var, H5T.H5Type.NATIVE_INT, var.Rank, New Long() {var.GetLength(0)})
        ElseIf TypeOf value Is Int64() Then
            Dim var() As Int64 = CType(value, Int64())
            WriteAttributeArray(Of Int64)(dataset, name, var, H5T.H5Type.NATIVE_INT64, var.Rank, New Long() {var.GetLength(0)})
        ElseIf TypeOf value Is Single() Then
            Dim var() As Single = CType(value, Single())
            WriteAttributeArray(Of Single)(dataset, name, var, H5T.H5Type.NATIVE_FLOAT, var.Rank, New Long() {var.GetLength(0)})
        ElseIf TypeOf value Is Double() Then
            Dim var() As Double = CType(value, Double())
            WriteAttributeArray(Of Double)(dataset, name, var, H5T.H5Type.NATIVE_DOUBLE, var.Rank, New Long() {var.GetLength(0)})
        ElseIf TypeOf value Is Byte() Then
            Dim var() As Byte = CType(value, Byte())
            WriteAttributeArray(Of Byte)(dataset, name, var, H5T.H5Type.NATIVE_UINT8, var.Rank, New Long() {var.GetLength(0)})
        ElseIf TypeOf value Is String() Then
            Dim var() As String = CType(value, String())
            WriteAttributeString(dataset, name, var)
        ElseIf TypeOf value Is Int32(,) Then
            Dim var(,) As Int32 = CType(value, Int32(,))
            WriteAttributeArray(Of Int32)(dataset, name, var, H5T.H5Type.NATIVE_INT, var.Rank, New Long() {var.GetLength(0), var.GetLength(1)})
        ElseIf TypeOf value Is Int64(,) Then
            Dim var(,) As Int64 = CType(value, Int64(,))
            WriteAttributeArray(Of Int64)(dataset, name, var, H5T.H5Type.NATIVE_INT64, var.Rank, New Long() {var.GetLength(0), var.GetLength(1)})
        ElseIf TypeOf value Is Single(,) Then
            Dim var(,) As Single = CType(value, Single(,))
            WriteAttributeArray(Of Single)(dataset, name, var, H5T.H5Type.NATIVE_FLOAT, var.Rank, New Long() {var.GetLength(0), var.GetLength(1)})
        ElseIf TypeOf value Is Double(,) Then
            Dim var(,) As Double = CType(value, Double(,))
            WriteAttributeArray(Of Double)(dataset, name, var, H5T.H5Type.NATIVE_DOUBLE, var.Rank, New Long() {var.GetLength(0), var.GetLength(1)})
        ElseIf TypeOf value Is Byte(,) Then
            Dim var(,) As Byte = CType(value, Byte(,))
            WriteAttributeArray(Of Byte)(dataset, name, var, H5T.H5Type.NATIVE_UINT8, var.Rank, New Long() {var.GetLength(0), var.GetLength(1)})
        ElseIf TypeOf value Is String(,) Then
            Dim var(,) As String = CType(value, String(,))
            WriteAttributeString(dataset, name, var)
        ElseIf TypeOf value Is Int32(,,) Then
            Dim var(,,) As Int32 = CType(value, Int32(,,))
            WriteAttributeArray(Of Int32)(dataset, name, var, H5T.H5Type.NATIVE_INT, var.Rank, New Long() {var.GetLength(0), var.GetLength(1), var.GetLength(2)})
        ElseIf TypeOf value Is Int64(,,) Then
            Dim var(,,) As Int64 = CType(value, Int64(,,))
            WriteAttributeArray(Of Int64)(dataset, name, var, H5T.H5Type.NATIVE_INT64, var.Rank, New Long() {var.GetLength(0), var.GetLength(1), var.GetLength(2)})
        ElseIf TypeOf value Is Single(,,) Then
            Dim var(,,) As Single = CType(value, Single(,,))
            WriteAttributeArray(Of Single)(dataset, name, var, H5T.H5Type.NATIVE_FLOAT, var.Rank, New Long() {var.GetLength(0), var.GetLength(1), var.GetLength(2)})
        ElseIf TypeOf value Is Double(,,) Then
            Dim var(,,) As Double = CType(value, Double(,,))
            WriteAttributeArray(Of Double)(dataset, name, var, H5T.H5Type.NATIVE_DOUBLE, var.Rank, New Long() {var.GetLength(0), var.GetLength(1), var.GetLength(2)})
        ElseIf TypeOf value Is Byte(,,) Then
            Dim var(,,) As Byte = CType(value, Byte(,,))
            WriteAttributeArray(Of Byte)(dataset, name, var, H5T.H5Type.NATIVE_UINT8, var.Rank, New Long() {var.GetLength(0), var.GetLength(1), var.GetLength(2)})
        End If
    End Sub

    ''' <summary>
    ''' Joins every path element but the last, each after a "/", and ends with "/". Example: the
    ''' elements {"a","b","c"} give "/a/b/", and a single element gives "/".
    ''' </summary>
    Private Function GetOneLevelUp(ByVal setOrGroupName As String) As String
        Dim oneLevelUp As String = ""
        Dim paths() As String
        paths = setOrGroupName.Split(New Char() {"/"c})
        Call StripEmpty(paths)
        For i As Integer = 0 To paths.Length - 2
            oneLevelUp &= "/" & paths(i)
        Next
        oneLevelUp &= "/"
        Return oneLevelUp
    End Function

#End Region

End Class
