Imports System.IO

Imports HDF5DotNet

Public Class H5Reader
    Implements IDisposable

#Region "Log Options"

    ''' <summary>
    ''' Safety checks (existence tests before opening) are on by default, and operation recording is
    ''' off.
    ''' </summary>
    Protected Shared _log As Log = Log.SafetyChecks

    <Flags()> _
    Protected Enum Log As Integer
        None = 0
        RecordOperation = 1
        SafetyChecks = 2
    End Enum

    Public Shared Sub SetLogging(ByVal log As Boolean)
        If log Then
            ' Only the RecordOperation bit is changed, so the current SafetyChecks setting is
            ' kept.
            _log = _log Or H5Reader.Log.RecordOperation
        Else
            _log = _log And Not H5Reader.Log.RecordOperation
        End If
    End Sub

    Public Shared Sub SetSafetyChecks(ByVal val As Boolean)
        If val Then
            ' Turning the checks off skips the extra existence lookups in the read methods. A
            ' missing object then surfaces as an HDF5 exception from the open call instead of a
            ' message naming the object.
            _log = _log Or Log.SafetyChecks
        Else
            _log = _log And Not Log.SafetyChecks
        End If
    End Sub

#End Region

#Region "Constants"

    ''' <summary>Used by HDF5 to denote the path from one element to the next.</summary>
    Public Const PathSeparator As String = "/"
    ''' <summary>Default HDF5 root name.</summary>
    Public Const Root As String = "/"

#End Region

#Region "Public Methods"

#Region "Constructor/Destructor"

    ''' <summary>Opens an existing H5 file. The file is not implicitly closed. Only one file 
    ''' can be opened by a H5Util object at a time, if you need more instantiate another H5Util object. 
    ''' Opens the file with read-only access. If the file exists already, then it 
    ''' opens it, else throws an exception. </summary>
    ''' <param name="fileName">Name of the file to open.</param>
    Sub New(ByVal fileName As String)
        If File.Exists(fileName) Then
            ' The file is opened read-only. FileId stays open until Dispose, so every other member
            ' assumes the handle is valid.
            FileId = H5F.open(fileName, H5F.OpenMode.ACC_RDONLY)
        Else
            Throw New Exception("Operation failed, does " + fileName + " exist?")
        End If
        _HDF5File = fileName
    End Sub

    ''' <summary>
    ''' This leaves FileId and _HDF5File unset, so a derived type must open a file itself before
    ''' calling any member.
    ''' </summary>
    Protected Sub New()
    End Sub

    ''' <summary>Closes the HDF5 file that was opened in a constructor. If there are open elements
    ''' inside that were obtained by this file object, then this may fail and throw exceptions. 
    ''' Consider for-each iteration or surround this method with a try-catch block.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The file handle is closed once here. Any dataset, group or attribute handle still open
        ' keeps the file in use, so callers must close those first.
        H5F.close(FileId)
    End Sub

#End Region

    ''' <summary>
    ''' With Conditional("DEBUG"), calls to this method and the evaluation of their arguments are
    ''' removed from non-DEBUG builds.
    ''' </summary>
    <Conditional("DEBUG")> _
    Protected Sub LogOperation(ByVal ParamArray lines() As String)
    End Sub

    Public Sub CopyTo(ByVal Writer As H5Writer, ByVal SourceObject As String, ByVal DestinationObject As String)
        If (_log And Log.RecordOperation) > 0 Then

        End If
        If Writer.ExistsAsGroup(DestinationObject) Or Writer.ExistsAsDataset(DestinationObject) Then
            Writer.Delete(DestinationObject) ' sorry, no merge yet.
        End If
        ' H5O.copy will not write over an existing object, so any group or dataset already at
        ' DestinationObject is deleted first. The copy replaces the old object; it never merges
        ' with it.
        H5O.copy(FileId, SourceObject, Writer.FileId, DestinationObject)

    End Sub

    Public Shared Function IsValid(ByVal filename As String) As Boolean
        Try
            ' The reader is opened only to prove that the file exists and opens as HDF5. Using
            ' closes it at once. Any exception, including a missing file, means invalid.
            Using temp As H5Reader = New H5Reader(filename)

            End Using
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns the Names of attributes on a given object.
    ''' </summary>
    ''' <param name="setOrGroupName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAttributeNames(ByVal SetOrGroupName As String) As List(Of String)
        If (_log And Log.RecordOperation) > 0 Then

        End If

        Dim attribNames As New List(Of String)
        If ExistsAsDataset(SetOrGroupName) Then
            Dim dsetId As H5DataSetId = H5D.open(FileId, SetOrGroupName)
            Dim count As Integer = H5A.getNumberOfAttributes(dsetId)
            For i As Integer = 0 To count - 1
                ' Names are listed by index in increasing name order. "." refers to the object
                ' that is already open. An object with no attributes gives an empty list.
                Dim nam As String = H5A.getNameByIndex(dsetId, ".", H5IndexType.NAME, H5IterationOrder.INCREASING, i)
                attribNames.Add(nam)
            Next
            H5D.close(dsetId)
            Return attribNames
        ElseIf ExistsAsGroup(SetOrGroupName) Then
            Dim groupId As H5GroupId = H5G.open(FileId, SetOrGroupName)
            Dim count As Integer = H5A.getNumberOfAttributes(groupId)
            For i As Integer = 0 To count - 1
                Dim nam As String = H5A.getNameByIndex(groupId, ".", H5IndexType.NAME, H5IterationOrder.INCREASING, i)
                attribNames.Add(nam)
            Next
            H5G.close(groupId)
            Return attribNames
        Else
            Throw New Exception("ERROR: dataset " + SetOrGroupName + " not found in GetAttributeNames.")
        End If
    End Function

    Public Function GetAttributeType(ByVal SetOrGroupName As String, ByVal attributeName As String) As Type
        If (_log And Log.RecordOperation) > 0 Then

        End If

        If ExistsAsDataset(SetOrGroupName) Then
            Dim dsetId As H5DataSetId = H5D.open(FileId, SetOrGroupName)
            ' The attribute's existence is tested before it is opened, so a missing name gives a
            ' readable message instead of an HDF5 error. The dataset handle is closed first.
            If H5A.exists(dsetId, attributeName) = 0 Then H5D.close(dsetId) : Throw New Exception("Attribute " & attributeName & " DNE.")
            Dim attrId As H5AttributeId = H5A.openByName(dsetId, ".", attributeName)
            Dim dtypeId As H5DataTypeId = H5A.getType(attrId)
            Dim dspaceId As H5DataSpaceId = H5A.getSpace(attrId)
            Dim ndims As Integer = H5S.getSimpleExtentNDims(dspaceId)
            ' Passing the attribute's rank makes TypeConvert return an array type for non-scalar
            ' attributes, e.g. Single() for a 1-d float attribute. It returns Nothing for types it
            ' does not recognise.
            Dim tt As Type = TypeConvert(dtypeId, ndims)
            H5D.close(dsetId)
            H5A.close(attrId)
            H5T.close(dtypeId)
            H5S.close(dspaceId)
            Return tt
        ElseIf ExistsAsGroup(SetOrGroupName) Then
            Dim gId As H5GroupId = H5G.open(FileId, SetOrGroupName)
            If H5A.exists(gId, attributeName) = 0 Then H5G.close(gId) : Throw New Exception("Attribute " & attributeName & " DNE.")
            Dim attrId As H5AttributeId = H5A.openByName(gId, ".", attributeName)
            Dim dtypeId As H5DataTypeId = H5A.getType(attrId)
            Dim dspaceId As H5DataSpaceId = H5A.getSpace(attrId)
            Dim ndims As Integer = H5S.getSimpleExtentNDims(dspaceId)
            Dim tt As Type = TypeConvert(dtypeId, ndims)
            H5G.close(gId)
            H5A.close(attrId)
            H5T.close(dtypeId)
            H5S.close(dspaceId)
            Return tt
        Else
            Throw New Exception("Source " + SetOrGroupName + " doesn't exist for GetAttributeType.")
        End If
    End Function

    Public Function GetAttributeNamesAndTypes(ByVal SetOrGroupName As String) As List(Of KeyValuePair(Of String, Type))
        If (_log And Log.RecordOperation) > 0 Then

        End If

        GetAttributeNamesAndTypes = New List(Of KeyValuePair(Of String, Type))

        Dim dspaceId As H5DataSpaceId
        Dim valueType As Type
        Dim dtypeId As H5DataTypeId
        If ExistsAsDataset(SetOrGroupName) Then
            Dim dsetId As H5DataSetId = H5D.open(FileId, SetOrGroupName)
            Dim count As Integer = H5A.getNumberOfAttributes(dsetId)
            For i As Integer = 0 To count - 1
                Dim nam As String = H5A.getNameByIndex(dsetId, ".", H5IndexType.NAME, H5IterationOrder.INCREASING, i)
                Dim attrId As H5AttributeId = H5A.openByName(dsetId, ".", nam)
                dtypeId = H5A.getType(attrId)
                dspaceId = H5A.getSpace(attrId)
                Dim ndims As Integer = H5S.getSimpleExtentNDims(dspaceId)
                valueType = TypeConvert(dtypeId, ndims)
                GetAttributeNamesAndTypes.Add(New KeyValuePair(Of String, Type)(nam, valueType))
                ' Clean with Nothing closes the attribute, type and space handles and returns
                ' normally, so the loop continues with the next index.
                Clean(attrId, dtypeId, dspaceId, Nothing)
            Next
            H5D.close(dsetId)
            Return GetAttributeNamesAndTypes
        ElseIf ExistsAsGroup(SetOrGroupName) Then
            Dim groupId As H5GroupId = H5G.open(FileId, SetOrGroupName)
            Dim count As Integer = H5A.getNumberOfAttributes(groupId)
            For i As Integer = 0 To count - 1
                Dim nam As String = H5A.getNameByIndex(groupId, ".", H5IndexType.NAME, H5IterationOrder.INCREASING, i)
                Dim attrId As H5AttributeId = H5A.openByName(groupId, ".", nam)
                dtypeId = H5A.getType(attrId)
                dspaceId = H5A.getSpace(attrId)
                Dim ndims As Integer = H5S.getSimpleExtentNDims(dspaceId)
                valueType = TypeConvert(dtypeId, ndims)
                GetAttributeNamesAndTypes.Add(New KeyValuePair(Of String, Type)(nam, valueType))
                Clean(attrId, dtypeId, dspaceId, Nothing)
            Next
            H5G.close(groupId)
            Return GetAttributeNamesAndTypes
        Else
            Throw New Exception("ERROR: dataset " + SetOrGroupName + " not found in GetAttributeNames.")
        End If
    End Function

    Public Function GetAttributeNDims(ByVal SetOrGroupName As String, ByVal AttributeName As String) As Integer
        If (_log And Log.RecordOperation) > 0 Then

        End If

        If ExistsAsDataset(SetOrGroupName) Then
            Dim datasetId As H5DataSetId = H5D.open(FileId, SetOrGroupName)
            Dim attributeId As H5AttributeId = H5A.open(datasetId, AttributeName)
            Dim dims() As Long
            Dim dataspaceId As H5DataSpaceId = H5A.getSpace(attributeId)
            dims = H5S.getSimpleExtentDims(dataspaceId)
            H5A.close(attributeId)
            H5D.close(datasetId)
            H5S.close(dataspaceId)
            Return dims.Length
        ElseIf ExistsAsGroup(SetOrGroupName) Then
            Dim groupId As H5GroupId = H5G.open(FileId, SetOrGroupName)
            Dim attributeId As H5AttributeId = H5A.open(groupId, AttributeName)
            Dim dims() As Long
            Dim dataspaceId As H5DataSpaceId = H5A.getSpace(attributeId)
            dims = H5S.getSimpleExtentDims(dataspaceId)
            H5A.close(attributeId)
            H5G.close(groupId)
            H5S.close(dataspaceId)
            Return dims.Length
        Else
            Throw New Exception("ERROR: dataset " + SetOrGroupName + " not found in GetNDims.")
        End If

    End Function

    Public Function GetNumAttributes(ByVal datasetOrGroupName As String) As Integer
        If (_log And Log.RecordOperation) > 0 Then

        End If

        Dim numAttributes As Integer = 0
        If ExistsAsDataset(datasetOrGroupName) Then
            Dim datasetId As H5DataSetId = H5D.open(FileId, datasetOrGroupName)
            Dim info As H5ObjectInfo = H5O.getInfo(datasetId)
            ' The count comes from the object header info, so no attribute is opened to find it.
            numAttributes = CInt(info.nAttributes)
            H5D.close(datasetId)
        ElseIf ExistsAsGroup(datasetOrGroupName) Then
            Dim groupId As H5GroupId = H5G.open(FileId, datasetOrGroupName)
            Dim info As H5ObjectInfo = H5O.getInfo(groupId)
            numAttributes = CInt(info.nAttributes)
            H5G.close(groupId)
        Else
            Throw New Exception("Destination " + datasetOrGroupName + " doesn't exist in CreateAttribute.")
        End If
        Return numAttributes

    End Function

    ''' <summary>
    ''' Aids the caller of GetChunkSize to knoe what the column chunk (width or number of columns
    ''' ideally would be given constraints such as a maximum number of bytes to write at once. That
    ''' chunk can be used to set up a dataset:  CreateDataset(...,rowChunk, colChunk, ...) and will
    ''' be used in subsequent calls to WriteColumn's.  ReadDataset doesnt honor chunks
    ''' </summary>
    ''' <param name="dsetHeight"></param>
    ''' <param name="dsetWidth"></param>
    ''' <param name="maxBytesPerWrite"></param>
    ''' <returns></returns>
    ''' <remarks>This may not be necessary</remarks>
    Public Shared Function ColumnChunkSize(ByVal dsetHeight As Integer, ByVal dsetWidth As _
                                     Integer, ByVal maxBytesPerWrite As Integer, _
                                     ByVal bytesPerValue As Integer) As Integer
        Dim value As Integer
        Dim columnSize As Integer = dsetHeight * bytesPerValue
        ' Example: height 1,000 with 4-byte values gives 4,000 bytes per column. A 10,000-byte
        ' budget gives Ceiling(2.5) = 3 columns, which is 12,000 bytes, so rounding up can exceed
        ' the budget by up to one column. The result is then limited to the range 1 to dsetWidth.
        ' dsetHeight and bytesPerValue must be positive.
        value = CInt(Math.Ceiling(maxBytesPerWrite / columnSize))
        value = Math.Min(value, dsetWidth)
        value = Math.Max(value, 1)
        Return value
    End Function

    ''' <summary>
    ''' Aids the caller of GetChunkSize to knoe what the row chunk (height or number of rows
    ''' ideally would be given constraints such as a maximum number of bytes to write at once. That
    ''' chunk can be used to set up a dataset:  CreateDataset(...,rowChunk, colChunk, ...) and will
    ''' be used in subsequent calls to WriteColumn's.  ReadDataset doesnt honor chunks
    ''' </summary>
    ''' <param name="dsetHeight"></param>
    ''' <param name="dsetWidth"></param>
    ''' <param name="maxBytesPerWrite"></param>
    ''' <returns></returns>
    ''' <remarks>This may not be necessary</remarks>
    Public Shared Function RowChunkSize(ByVal dsetHeight As Integer, ByVal dsetWidth As _
                                     Integer, ByVal maxBytesPerWrite As Integer, _
                                     ByVal bytesPerValue As Integer) As Integer
        Dim value As Integer
        Dim rowSize As Integer = dsetWidth * bytesPerValue
        ' Example: width 500 with 8-byte values gives 4,000 bytes per row, and a 1,000,000-byte
        ' budget gives 250 rows. The result is then limited to the range 1 to dsetHeight.
        value = CInt(Math.Ceiling(maxBytesPerWrite / rowSize))
        value = Math.Min(value, dsetHeight)
        value = Math.Max(value, 1)
        Return value
    End Function

    Public Function GetChunkSize(ByVal dsetName As String) As Long()
        If (_log And Log.RecordOperation) > 0 Then

        End If

        If Not ExistsAsDataset(dsetName) Then Throw New Exception("Dataset name " & _
            dsetName & " does not exist in GetChunk.")
        Dim dsetId As H5DataSetId = H5D.open(FileId, dsetName)
        Dim dspaceId As H5DataSpaceId = H5D.getSpace(dsetId)
        Dim dims As Long()
        dims = H5S.getSimpleExtentDims(dspaceId)
        Dim p As H5PropertyListId = H5D.getCreatePropertyList(dsetId)
        Dim chunks() As Long

        Try
            ' H5P.getChunk throws for a dataset whose layout is not chunked. That case returns an
            ' empty array, so a zero-length result means "not chunked". For a chunked dataset the
            ' result has one entry per dimension.
            chunks = H5P.getChunk(p, dims.Length)
        Catch ex As H5PgetChunkException
            chunks = New Long() {}
        End Try

        H5P.close(p)
        H5D.close(dsetId)
        H5S.close(dspaceId)
        Return chunks

    End Function

#Region "Get Dataset Names"

    Public Function GetGroupNames(ByVal absolutePath As String) As List(Of String)
        If (_log And Log.RecordOperation) > 0 Then

        End If

        Dim groupId As H5GroupId
        ' An empty path or "/" both mean the root group. Any other path must exist, or this
        ' throws.
        If absolutePath <> Root And absolutePath <> "" Then
            If Not H5L.Exists(FileId, absolutePath) Then
                Throw New Exception("GetSubgroups: " & absolutePath & " does not exist!")
            End If
            groupId = H5G.open(FileId, absolutePath)
        Else
            groupId = H5G.open(FileId, Root)
        End If
        Dim info As H5GInfo = H5G.getInfo(groupId)
        Dim numElements As Integer = CInt(info.nLinks)
        Dim names As List(Of String) = New List(Of String)
        Dim i As Long
        For i = 0 To numElements - 1
            ' Links are visited by index in name order, and only those that point to groups are
            ' kept. info.nLinks counts every link type, so datasets are skipped, not miscounted.
            Dim objInfo As H5ObjectInfo = H5O.getInfoByIndex(groupId, ".", H5IndexType.NAME, H5IterationOrder.INCREASING, i)
            If objInfo.objectType = H5ObjectType.GROUP Then
                names.Add(H5L.getNameByIndex(groupId, ".", H5IndexType.NAME, H5IterationOrder.INCREASING, i))
            End If
        Next
        H5G.close(groupId)
        Return names
    End Function

    Public Function GetDatasetNames(ByVal absolutePath As String) As List(Of String)
        If (_log And Log.RecordOperation) > 0 Then

        End If

        Dim groupId As H5GroupId
        If absolutePath <> Root And absolutePath <> "" Then
            If Not H5L.Exists(FileId, absolutePath) Then
                Throw New Exception("GetSubDatasets: " & absolutePath & " does not exist!")
            End If
            groupId = H5G.open(FileId, absolutePath)
        Else
            groupId = H5G.open(FileId, Root)
        End If
        Dim info As H5GInfo = H5G.getInfo(groupId)
        Dim names As List(Of String)
        Dim numElements As Integer = CInt(info.nLinks)
        names = New List(Of String)
        Dim i As Long
        For i = 0 To numElements - 1
            ' This mirrors GetGroupNames but keeps only links to datasets. Subgroups are not
            ' searched.
            Dim objInfo As H5ObjectInfo = H5O.getInfoByIndex(groupId, ".", H5IndexType.NAME, H5IterationOrder.INCREASING, i)
            If objInfo.objectType = H5ObjectType.DATASET Then
                names.Add(H5L.getNameByIndex(groupId, ".", H5IndexType.NAME, H5IterationOrder.INCREASING, i))
            End If
        Next
        H5G.close(groupId)
        Return names
    End Function

#End Region

    Public Function GetDatasetNDims(ByVal DatasetName As String) As Integer
        If (_log And Log.RecordOperation) > 0 Then

        End If

        ' H5L.Exists is called on the full path here. An intermediate group that is missing raises
        ' an HDF5 error instead of this message.
        If Not H5L.Exists(FileId, DatasetName) Then
            Throw New Exception("ERROR: dataset " + DatasetName + " not found in GetDatasetNDims.")
        End If
        Dim datasetId As H5DataSetId = H5D.open(FileId, DatasetName)
        Dim dimensions() As Long
        Dim dataspaceId As H5DataSpaceId = H5D.getSpace(datasetId)
        dimensions = H5S.getSimpleExtentDims(dataspaceId)
        H5D.close(datasetId)
        H5S.close(dataspaceId)
        Return dimensions.Length
    End Function

    Public Function GetDatasetDimensions(ByVal DatasetName As String) As Long()
        If (_log And Log.RecordOperation) > 0 Then

        End If

        If Not H5L.Exists(FileId, DatasetName) Then
            Throw New Exception("ERROR: dataset " + DatasetName + " not found in GetNDims.")
        End If
        Dim DatasetId As H5DataSetId = H5D.open(FileId, DatasetName)
        Dim Dimensions() As Long
        Dim DataspaceId As H5DataSpaceId = H5D.getSpace(DatasetId)
        Dimensions = H5S.getSimpleExtentDims(DataspaceId)
        H5D.close(DatasetId)
        H5S.close(DataspaceId)

        Return Dimensions
    End Function

    Public Function GetDatasetType(ByVal datasetName As String) As Type

        If (_log And Log.RecordOperation) > 0 Then

        End If

        If (_log And Log.SafetyChecks) > 0 Then
            If Not ExistsAsDataset(datasetName) Then Throw New Exception("Source " +
                                                             datasetName + " doesn't exist for GetDatasetType.")
        End If

        Dim datasetId As H5DataSetId = H5D.open(FileId, datasetName)
        Dim typeId As H5DataTypeId = H5D.getType(datasetId)
        ' Rank 0 is passed so the element type (e.g. Single) is returned, not an array type. Types
        ' TypeConvert does not recognise yield Nothing.
        GetDatasetType = TypeConvert(typeId, 0)
        H5T.close(typeId)
        H5D.close(datasetId)

    End Function

    ''' <summary>Tests if the name exists in the file as a group. Case sensitive.</summary>
    ''' <param name="absolutePath">The name to test by reference to root.</param>
    ''' <returns>Whether or not the name exists as a group in the file.</returns>
    ''' <remarks></remarks>
    Public Function ExistsAsGroup(ByVal absolutePath As String) As Boolean
        If (_log And Log.RecordOperation) > 0 Then

        End If

        Return ObjectTypeExists(absolutePath, H5ObjectType.GROUP)
    End Function

    ''' <summary>Tests if the name exists in the file as a dataset. Case sensitive.</summary>
    ''' <param name="absolutePath">The name to test by reference to root.</param>
    ''' <returns>Whether or not the name exists as a dataset in the file.</returns>
    ''' <remarks></remarks>
    Public Function ExistsAsDataset(ByVal absolutePath As String) As Boolean
        If (_log And Log.RecordOperation) > 0 Then

        End If

        Return ObjectTypeExists(absolutePath, H5ObjectType.DATASET)
    End Function

    ''' <summary>Tests if the name exists in the file as a group or dataset. Case sensitive.</summary>
    ''' <param name="absolutePath">The name to test by reference to root.</param>
    ''' <param name="dsetOrGroup"></param>
    ''' <returns>Whether or not the name exists as a H5ObjectType in the file.</returns>
    ''' <remarks></remarks>
    Private Function ObjectTypeExists(ByVal absolutePath As String, ByVal dsetOrGroup As H5ObjectType) As Boolean
        ' H5O.getInfoByName fails on a path that does not exist, so the path is checked first. A
        ' path that exists as some other kind of object returns False.
        If Not PathExists(absolutePath) Then
            Return False
        End If
        Dim info As H5ObjectInfo = H5O.getInfoByName(FileId, absolutePath)
        If info.objectType = dsetOrGroup Then Return True
        Return False
    End Function

    ''' <summary>Returns true if the path exists at each link in the chain, else return false.</summary>
    ''' <param name="path">The path to test for existing elements.</param>
    ''' <returns>Whether or not the elements in the path all exist.</returns>
    ''' <remarks>This looks weird, but it gets around the odd crash in H5L.Exists() due to type mismatches.</remarks>
    Private Function PathExists(ByVal path As String) As Boolean

        If path = "" Then
            Return False
        End If

        ' Splitting "/a//b/" gives {"", "a", "", "b", ""}, and StripEmpty reduces it to {"a",
        ' "b"}. The root "/" alone leaves no names, so the loop is skipped and the root counts as
        ' existing.
        Dim names() As String = path.Split(New Char() {PathSeparator})

        StripEmpty(names)

        Dim current As String = ""


        ' H5L.Exists fails, rather than returning False, when an earlier link in the path is
        ' missing. So each prefix is tested from the top down: "/a/b/c" is checked as "a", then
        ' "a/b", then "a/b/c". The prefixes are relative to the file's root group, so the leading
        ' separator is not needed. Any exception while testing counts as "does not exist".
        For Each nam As String In names
            If current.Length > 0 Then
                current &= Root
            End If
            current &= nam

            Try
                If Not H5L.Exists(FileId, current) Then
                    Return False
                End If
            Catch e As Exception
                Return False
            End Try


        Next
        Return True
    End Function
#End Region

#Region "Internal Attributes"

    Protected FileId As H5FileId
    Protected _HDF5File As String = Nothing

#End Region

#Region "Public Read Attributes"

    Public ReadOnly Property Filename() As String
        Get
            Return _HDF5File
        End Get
    End Property

#End Region

#Region "ReadWrite"

    Public Sub ReadAttributeScalar(Of T)(ByVal SetOrGroupName As String,
                              ByVal AttributeName As String, ByRef values As T)
        If (_log And Log.RecordOperation) > 0 Then

        End If

        ' The root is exempt from the existence check because "/" needs no link lookup. Any other
        ' missing path throws before the attribute is opened.
        If SetOrGroupName <> Root AndAlso Not H5L.Exists(FileId, SetOrGroupName) Then
            Throw New Exception("ERROR: dataset " + SetOrGroupName + " not found in GetDataset.")
        End If
        Dim attributeId As H5AttributeId = H5A.openByName(FileId, SetOrGroupName, AttributeName)
        Dim typeId As H5DataTypeId = H5A.getType(attributeId)
        Dim dataspaceId As H5DataSpaceId = H5A.getSpace(attributeId)

        ' Only scalar attributes (rank 0) are accepted. Arrays go through the ReadAttribute
        ' overloads.
        If H5S.getSimpleExtentNDims(dataspaceId) <> 0 Then
            Clean(attributeId, typeId, dataspaceId, New Exception("Incorrect Dimensions in " & SetOrGroupName & "."))
        End If

        If Not TypeMatch(Of T)(typeId) Then
            Clean(attributeId, typeId, dataspaceId, New Exception("Incorrect Type in " & SetOrGroupName & "."))
        End If
        If GetType(T) Is GetType(String) Then
            'need to read ascii bytes 
            Dim convertor = New System.Text.ASCIIEncoding

            Dim size As Integer
            size = H5T.getSize(typeId)

            Dim dataBytes = New Byte(0 To size - 1) {}

            H5A.read(attributeId, typeId, New H5Array(Of Byte)(dataBytes))
            ' The attribute is read as raw bytes of its fixed size. Trim strips NUL characters
            ' from both ends, so a NUL-padded value such as "abc" in an 8-byte field comes back as
            ' "abc".
            values = CType(CObj(convertor.GetString(dataBytes).Trim(Convert.ToChar(0))), T)
        Else

            Dim readBuf(0 To 0) As T
            H5A.read(attributeId, typeId, New H5Array(Of T)(readBuf))
            values = readBuf(0)
        End If


        Clean(attributeId, typeId, dataspaceId, Nothing)
    End Sub ' read attribute

    Public Sub ReadAttribute(Of T)(ByVal SetOrGroupName As String,
                              ByVal AttributeName As String, ByRef values() As T)
        If (_log And Log.RecordOperation) > 0 Then

        End If

        If (_log And Log.SafetyChecks) > 0 Then
            If Not PathExists(SetOrGroupName) Then Throw New Exception("Object " & SetOrGroupName & " doesnt exist.")
            If Not GetAttributeNames(SetOrGroupName).Contains(AttributeName) Then Throw New Exception("Attribute " & AttributeName & " on " & SetOrGroupName & " does not exist.")
        End If
        Dim attributeId As H5AttributeId = H5A.openByName(FileId, SetOrGroupName, AttributeName)

        Dim dtypeId As H5DataTypeId = H5A.getType(attributeId)
        Dim dspaceId As H5DataSpaceId = H5A.getSpace(attributeId)
        Dim dims() As Long = H5S.getSimpleExtentDims(dspaceId)

        ' Make sure values is the right size.
        Try
            RedimIfNecessary(values, dims)
        Catch ex As Exception
            Clean(attributeId, dtypeId, dspaceId, ex)
        End Try

        ' values was just shaped to the attribute's dimensions. RedimIfNecessary throws first when
        ' the attribute's rank differs from the array's, so this check is a second guard.
        If H5S.getSimpleExtentNDims(dspaceId) <> values.Rank Then
            Clean(attributeId, dtypeId, dspaceId, New Exception("Incorrect Dimensions in " & SetOrGroupName & "."))
        End If

        If Not TypeMatch(Of T)(dtypeId) Then
            Clean(attributeId, dtypeId, dspaceId, New Exception("Incorrect Type in " & SetOrGroupName & "."))
        End If

        If values.GetType Is GetType(String()) Then
            Dim convertor = New System.Text.ASCIIEncoding

            Dim size As Integer
            size = H5T.getSize(dtypeId)

            ' Fixed-length strings are stored back to back, size bytes each. With 3 strings of 8
            ' bytes the buffer is 24 bytes, and string 1 is bytes 8 to 15.
            Dim dataBytes = New Byte(0 To CInt(dims(0)) * size - 1) {}

            H5A.read(attributeId, dtypeId, New H5Array(Of Byte)(dataBytes))
            For i As Integer = 0 To CInt(dims(0)) - 1
                values(i) = CType(CObj(convertor.GetString(dataBytes, i * size, size).Trim(Convert.ToChar(0))), T)
            Next i
        Else
            H5A.read(attributeId, dtypeId, New H5Array(Of T)(values))

        End If

        Clean(attributeId, dtypeId, dspaceId, Nothing)
    End Sub ' read attribute

    Public Sub ReadAttribute(Of T)(ByVal SetOrGroupName As String,
                              ByVal AttributeName As String, ByRef values(,) As T)
        If (_log And Log.RecordOperation) > 0 Then

        End If

        If (_log And Log.SafetyChecks) > 0 Then
            If Not PathExists(SetOrGroupName) Then Throw New Exception("Object " & SetOrGroupName & " doesnt exist.")
            If Not GetAttributeNames(SetOrGroupName).Contains(AttributeName) Then Throw New Exception("Attribute " & AttributeName & " on " & SetOrGroupName & " does not exist.")
        End If
        Dim attributeId As H5AttributeId = H5A.openByName(FileId, SetOrGroupName, AttributeName)

        Dim dtypeId As H5DataTypeId = H5A.getType(attributeId)
        Dim dspaceId As H5DataSpaceId = H5A.getSpace(attributeId)
        Dim dims() As Long = H5S.getSimpleExtentDims(dspaceId)

        ' Make sure values is the right size.
        Try
            RedimIfNecessary(values, dims)
        Catch ex As Exception
            Clean(attributeId, dtypeId, dspaceId, ex)
        End Try

        If H5S.getSimpleExtentNDims(dspaceId) <> values.Rank Then
            Clean(attributeId, dtypeId, dspaceId, New Exception("Incorrect Dimensions in " & SetOrGroupName & "."))
        End If

        If Not TypeMatch(Of T)(dtypeId) Then
            Clean(attributeId, dtypeId, dspaceId, New Exception("Incorrect Type in " & SetOrGroupName & "."))
        End If

        If values.GetType Is GetType(String(,)) Then
            Dim convertor = New System.Text.ASCIIEncoding

            Dim size As Integer
            size = H5T.getSize(dtypeId)

            ' Each row holds dims(1) strings of size bytes each, side by side. Element (i, j)
            ' starts at byte j * size of row i.
            Dim dataBytes(0 To CInt(dims(0)) - 1, 0 To CInt(dims(1)) * size - 1) As Byte

            H5A.read(attributeId, dtypeId, New H5Array(Of Byte)(dataBytes))
            Dim dr() As Byte
            Dim k As Integer
            For i As Integer = 0 To CInt(dims(0)) - 1
                For j As Integer = 0 To CInt(dims(1)) - 1
                    ReDim dr(0 To size - 1)
                    For k = 0 To size - 1
                        ' Text ends at the first NUL or at the full field width, whichever comes
                        ' first. k is then the number of bytes kept.
                        If dataBytes(i, j * size + k) = 0 Then
                            Exit For
                        Else
                            dr(k) = dataBytes(i, j * size + k)
                        End If
                    Next k
                    values(i, j) = CType(CObj(convertor.GetString(dr,
                                              0, k)), T)
                Next j
            Next i
        Else
            H5A.read(attributeId, dtypeId, New H5Array(Of T)(values))

        End If

        Clean(attributeId, dtypeId, dspaceId, Nothing)
    End Sub ' read attribute

    Public Sub ReadAttribute(Of T)(ByVal SetOrGroupName As String,
                                   ByVal AttributeName As String, ByRef values(,,) As T)
        If (_log And Log.RecordOperation) > 0 Then

        End If

        If (_log And Log.SafetyChecks) > 0 Then
            ' Strings are refused only while safety checks are on. The read below has no string
            ' handling and uses the raw typed read.
            If GetType(T) Is GetType(String) Then
                Throw New Exception("Strings not supported for 3d datasets")
            End If
            If Not PathExists(SetOrGroupName) Then Throw New Exception("Object " & SetOrGroupName & " doesnt exist.")
            If Not GetAttributeNames(SetOrGroupName).Contains(AttributeName) Then Throw New Exception("Attribute " & AttributeName & " on " & SetOrGroupName & " does not exist.")
        End If
        Dim attributeId As H5AttributeId = H5A.openByName(FileId, SetOrGroupName, AttributeName)

        Dim dtypeId As H5DataTypeId = H5A.getType(attributeId)
        Dim dspaceId As H5DataSpaceId = H5A.getSpace(attributeId)
        Dim hsdims() As Long = H5S.getSimpleExtentDims(dspaceId)

        ' Make sure values is the right size.
        Try
            RedimIfNecessary(values, hsdims)
        Catch ex As Exception
            Clean(attributeId, dtypeId, dspaceId, ex)
        End Try

        If H5S.getSimpleExtentNDims(dspaceId) <> values.Rank Then
            Clean(attributeId, dtypeId, dspaceId, New Exception("Incorrect Dimensions in " & SetOrGroupName & "."))
        End If

        If Not TypeMatch(Of T)(dtypeId) Then
            Clean(attributeId, dtypeId, dspaceId, New Exception("Incorrect Type in " & SetOrGroupName & "."))
        End If

        H5A.read(attributeId, dtypeId, New H5Array(Of T)(values))

        Clean(attributeId, dtypeId, dspaceId, Nothing)
    End Sub ' read attribute

    Public Function TryReadAttributeScalar(Of T)(ByVal setOrGroupName As String, ByVal attributeName As String, ByRef value As T) As Boolean
        If (_log And Log.RecordOperation) > 0 Then

        End If

        ' Any failure, including a type or rank mismatch, returns False and hides the exception.
        ' values may already have been reallocated to the attribute's shape before the failure.
        Try
            If PathExists(setOrGroupName) Then
                If GetAttributeNames(setOrGroupName).Contains(attributeName) Then
                    ReadAttributeScalar(setOrGroupName, attributeName, value)
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function TryReadAttribute(Of T)(ByVal setOrGroupName As String, ByVal attributeName As String, ByRef values() As T) As Boolean
        If (_log And Log.RecordOperation) > 0 Then

        End If

        Try
            If PathExists(setOrGroupName) Then
                If GetAttributeNames(setOrGroupName).Contains(attributeName) Then
                    ReadAttribute(setOrGroupName, attributeName, values)
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function



    Public Function TryReadAttribute(Of T)(ByVal setOrGroupName As String, ByVal attributeName As String, ByRef values(,) As T) As Boolean
        If (_log And Log.RecordOperation) > 0 Then

        End If

        Try
            If PathExists(setOrGroupName) Then
                If GetAttributeNames(setOrGroupName).Contains(attributeName) Then
                    ReadAttribute(setOrGroupName, attributeName, values)
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function TryReadAttribute(Of T)(ByVal setOrGroupName As String, ByVal attributeName As String, ByRef values(,,) As T) As Boolean
        If (_log And Log.RecordOperation) > 0 Then

        End If

        Try
            If PathExists(setOrGroupName) Then
                If GetAttributeNames(setOrGroupName).Contains(attributeName) Then
                    ReadAttribute(setOrGroupName, attributeName, values)
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the attribute value of attribute attributeName from set or group setOrGroupName, or the
    ''' default specified low if it doesn't exist
    ''' </summary>
    ''' <param name="setOrGroupName"></param>
    ''' <param name="attributeName"></param>
    ''' <param name="defaultValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TryReadSingleAttributeScalar(ByVal setOrGroupName As String, ByVal attributeName As String, Optional defaultValue As Single = Single.NaN) As Single
        If (_log And Log.RecordOperation) > 0 Then

        End If

        ' The default (NaN unless given) is returned when the object or attribute is missing or
        ' the read fails for any reason, e.g. the attribute is not a scalar Single.
        Try
            If ExistsAsDataset(setOrGroupName) OrElse ExistsAsGroup(setOrGroupName) Then
                If GetAttributeNames(setOrGroupName).Contains(attributeName) Then
                    Dim val As Single
                    ReadAttributeScalar(setOrGroupName, attributeName, val)
                    Return val
                End If
            End If
            Return defaultValue
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' Returns the attribute value of attribute attributeName from set or group setOrGroupName, or the
    ''' default specified low if it doesn't exist
    ''' </summary>
    ''' <param name="setOrGroupName"></param>
    ''' <param name="attributeName"></param>
    ''' <param name="defaultValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TryReadStringAttributeScalar(ByVal setOrGroupName As String, ByVal attributeName As String, Optional defaultValue As String = "") As String
        If (_log And Log.RecordOperation) > 0 Then

        End If

        Try
            If ExistsAsDataset(setOrGroupName) OrElse ExistsAsGroup(setOrGroupName) Then
                If GetAttributeNames(setOrGroupName).Contains(attributeName) Then
                    ' val starts as the default, so a read that throws after this point returns
                    ' defaultValue, never a partial value.
                    Dim val As String = defaultValue
                    ReadAttributeScalar(setOrGroupName, attributeName, val)
                    Return val
                End If
            End If
            Return defaultValue
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function


    ''' <summary>
    ''' Returns the attribute value of attribute attributeName from set or group setOrGroupName, or the
    ''' default specified low if it doesn't exist
    ''' </summary>
    ''' <param name="setOrGroupName"></param>
    ''' <param name="attributeName"></param>
    ''' <param name="defaultValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TryReadStringAttribute1D(ByVal setOrGroupName As String, ByVal attributeName As String, Optional defaultValue As String() = Nothing) As String()
        If (_log And Log.RecordOperation) > 0 Then

        End If

        Try
            If ExistsAsDataset(setOrGroupName) OrElse ExistsAsGroup(setOrGroupName) Then
                If GetAttributeNames(setOrGroupName).Contains(attributeName) Then
                    ' The default array may be replaced by the attribute's values. The caller's
                    ' defaultValue array itself is only reallocated, never written, when the
                    ' attribute's length differs.
                    Dim val() As String = defaultValue
                    ReadAttribute(setOrGroupName, attributeName, val)
                    Return val
                End If
            End If
            Return defaultValue
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

#Region "Reads"

#Region "Read datasets"

    Public Sub ReadDataset(Of T)(ByVal dsetName As String, ByRef values() As T)
        If (_log And Log.RecordOperation) > 0 Then

        End If

        If (_log And Log.SafetyChecks) > 0 Then
            If Not H5L.Exists(FileId, dsetName) Then
                Throw New Exception("ERROR: dataset " + dsetName + " not found in GetDataset.")
            End If
        End If

        Dim datasetId As H5DataSetId = H5D.open(FileId, dsetName)
        Dim dims() As Long

        Dim typeId As H5DataTypeId = H5D.getType(datasetId)
        Dim dataspaceId As H5DataSpaceId
        dataspaceId = H5D.getSpace(datasetId)
        dims = H5S.getSimpleExtentDims(dataspaceId)

        ' Make sure values is the right size.
        Try
            RedimIfNecessary(values, dims)
        Catch ex As Exception
            Clean(datasetId, typeId, dataspaceId, ex)
        End Try

        ' A dataset with zero elements redimensions values to length 0, and nothing is read. The
        ' handles are still closed below.
        If values.Count > 0 Then
            If H5S.getSimpleExtentNDims(dataspaceId) <> values.Rank Then
                Clean(datasetId, typeId, dataspaceId, New Exception("Incorrect Dimensions in " & dsetName & "."))
            End If

            If Not TypeMatch(Of T)(typeId) Then
                Clean(datasetId, typeId, dataspaceId, New Exception("Incorrect Type in " & dsetName & "."))
            End If
            If values.GetType Is GetType(String()) Then
                'need to read ascii bytes or specified array length only returns 1st char
                'this presumes dimension of string is second dimension with variable text enclosed in
                'ascii Null (byte=0), probably following 0xFF (byte=255)
                'to get resultant byte array into string, it needs turned into an ASCII encoding
                'ultimately, difficulty was in reading string type because LibraryVersion.Lastest is not request library then
                'and H5T.getSize(typeId) is returned as 1.  Fix was to set LibraryVersion.Lastest on H5F.open and H5F.create
                'we know datset is array of singular value so dims(0) = the length needed in the read array

                Dim convertor = New System.Text.ASCIIEncoding

                Dim size As Integer
                size = H5T.getSize(typeId)

                Dim dataBytes = New Byte(0 To CInt(dims(0)) * size - 1) {}


                H5D.read(datasetId, typeId, New H5Array(Of Byte)(dataBytes))
                For i As Integer = 0 To CInt(dims(0)) - 1
                    Dim stringBytes = New Byte(0 To size - 1) {}
                    Dim j As Integer

                    For j = 0 To size - 1
                        If dataBytes(i * size + j) = 0 Then
                            Exit For
                        Else
                            stringBytes(j) = dataBytes(i * size + j)
                        End If
                    Next
                    values(i) = CType(CObj(convertor.GetString(stringBytes,
                                                               0, j)), T)
                Next

            Else
                H5D.read(datasetId, typeId, New H5Array(Of T)(values)) ' read all datasets
            End If
        End If

        Clean(datasetId, typeId, dataspaceId, Nothing)
    End Sub

    ''' <summary>Reads a 2-d dataset into a 2-d (dimensioned) array. If the array&apos;s size does not match, 
    ''' then it is redimensioned.</summary>
    ''' <param name="dsetName">The full path of the dataset (including its name) to read.</param>
    ''' <param name="values">An object of the appropriate type to read into.</param>
    ''' <remarks></remarks>
    Public Sub ReadDataset(Of T)(ByVal dsetName As String, ByRef values(,) As T)
        If (_log And Log.RecordOperation) > 0 Then

        End If

        If (_log And Log.SafetyChecks) > 0 Then
            If Not H5L.Exists(FileId, dsetName) Then
                Throw New Exception("ERROR: dataset " + dsetName + " not found in GetDataset.")
            End If
        End If
        Dim datasetId As H5DataSetId = H5D.open(FileId, dsetName)
        Dim dims() As Long

        Dim typeId As H5DataTypeId = H5D.getType(datasetId)
        Dim dataspaceId As H5DataSpaceId
        dataspaceId = H5D.getSpace(datasetId)
        dims = H5S.getSimpleExtentDims(dataspaceId)

        ' Make sure values is the right size.
        Try
            RedimIfNecessary(values, dims)
        Catch ex As Exception
            Clean(datasetId, typeId, dataspaceId, ex)
        End Try

        If H5S.getSimpleExtentNDims(dataspaceId) <> values.Rank Then
            Clean(datasetId, typeId, dataspaceId, New Exception("Incorrect Dimensions in " & dsetName & "."))
        End If

        If Not TypeMatch(Of T)(typeId) Then
            Clean(datasetId, typeId, dataspaceId, New Exception("Incorrect Type in " & dsetName & "."))
        End If

        If values.GetType Is GetType(String(,)) Then
            'need to read ascii bytes or specified array length only returns 1st char
            'this presumes dimension of string is second dimension with variable text enclosed in
            'ascii Null (byte=0), probably following 0xFF (byte=255)
            'to get resultant byte array into string, it needs turned into an ASCII encoding
            'ultimately, difficulty was in reading string type because LibraryVersion.Lastest is not request library then
            'and H5T.getSize(typeId) is returned as 1.  Fix was to set LibraryVersion.Lastest on H5F.open and H5F.create
            'we know datset is 2d array of singular value so dims(0) = the length needed in the read array

            Dim convertor = New System.Text.ASCIIEncoding

            Dim size As Integer
            size = H5T.getSize(typeId)

            Dim dataBytes(0 To CInt(dims(0)) - 1, 0 To CInt(dims(1)) * size - 1) As Byte

            H5D.read(datasetId, typeId, New H5Array(Of Byte)(dataBytes))
            Dim stringBytes() As Byte
            Dim k As Integer
            For i As Integer = 0 To CInt(dims(0)) - 1
                For j As Integer = 0 To CInt(dims(1)) - 1
                    ReDim stringBytes(0 To size - 1)
                    For k = 0 To size - 1
                        If dataBytes(i, j * size + k) = 0 Then
                            Exit For
                        Else
                            stringBytes(k) = dataBytes(i, j * size + k)
                        End If
                    Next k
                    values(i, j) = CType(CObj(convertor.GetString(stringBytes,
                                              0, k)), T)
                Next j
            Next i

        Else
            H5D.read(datasetId, typeId, New H5Array(Of T)(values)) ' read all datasets
        End If
        Clean(datasetId, typeId, dataspaceId, Nothing)
    End Sub

    Public Sub ReadDataset(Of T)(ByVal dsetName As String, ByRef values(,,) As T)
        If (_log And Log.RecordOperation) > 0 Then

        End If

        If (_log And Log.SafetyChecks) > 0 Then
            If Not H5L.Exists(FileId, dsetName) Then
                Throw New Exception("ERROR: dataset " + dsetName + " not found in GetDataset.")
            End If
        End If
        Dim datasetId As H5DataSetId = H5D.open(FileId, dsetName)

        ' Get the dimensions.
        Dim hsdims() As Long

        Dim typeId As H5DataTypeId = H5D.getType(datasetId)
        Dim dataspaceId As H5DataSpaceId
        dataspaceId = H5D.getSpace(datasetId)
        hsdims = H5S.getSimpleExtentDims(dataspaceId)

        ' Make sure values is the right size.
        Try
            RedimIfNecessary(values, hsdims)
        Catch ex As Exception
            Clean(datasetId, typeId, dataspaceId, ex)
        End Try

        If H5S.getSimpleExtentNDims(dataspaceId) <> values.Rank Then
            Clean(datasetId, typeId, dataspaceId, New Exception("Incorrect Dimensions in " & dsetName & "."))
        End If

        If Not TypeMatch(Of T)(typeId) Then
            Clean(datasetId, typeId, dataspaceId, New Exception("Incorrect Type in " & dsetName & "."))
        End If
        H5D.read(datasetId, typeId, New H5Array(Of T)(values))

        Clean(datasetId, typeId, dataspaceId, Nothing)
    End Sub

#End Region

#Region "Read Rows"

    Public Sub ReadRows(Of T)(ByVal dsetName As String, ByVal row As Integer, ByRef values(,) As T)
        ReadRows(dsetName, row, 1, values)
    End Sub

    ''' <summary>Reads a numRows x columns hyperslab from the file starting at (startRow, 0) and saves per row.</summary>
    ''' <typeparam name="T">The element type of the dataset.</typeparam>
    ''' <param name="dsetName">The full path to the dataset that you want.</param>
    ''' <param name="startRow">The row to begin reading from (0-based).</param>
    ''' <param name="numRows">The number of rows to read.</param>
    ''' <param name="values">The array to write to. If it is null or the wrong dimensions, it will be redimensioned to be 
    ''' numRows x columns.</param>
    ''' <remarks></remarks>
    Public Sub ReadRows(Of T)(ByVal dsetName As String, ByVal startRow As Integer, ByVal numRows As Integer, ByRef values(,) As T)
        If (_log And Log.RecordOperation) > 0 Then

        End If

        ' A count of zero or less, or a negative start, is rejected before any handle is opened,
        ' so no clean-up is needed.
        If numRows <= 0 Then Throw New Exception("Must have a positive number for numRows for dataset: " & dsetName)
        If startRow < 0 Then Throw New Exception("Must have a non-negative number for startRow: " & dsetName)

        If (_log And Log.SafetyChecks) > 0 Then
            If Not H5L.Exists(FileId, dsetName) Then Throw New Exception("ERROR: dataset " + dsetName + " not found in GetDataset.")
        End If

        ' values.Rank below needs an array instance, so a Nothing argument gets a 1x1 placeholder.
        ' It is reshaped to the real hyperslab size before the read.
        If values Is Nothing Then Init(values)

        Dim datasetId As H5DataSetId = H5D.open(FileId, dsetName)
        Dim dims() As Long, hsdims() As Long, rank As Integer, hsSpace As H5DataSpaceId

        Dim dataspaceId As H5DataSpaceId = H5D.getSpace(datasetId)
        Dim typeId As H5DataTypeId = H5D.getType(datasetId)

        dims = H5S.getSimpleExtentDims(dataspaceId)

        ' The type is checked before the extents are compared, so a type mismatch is reported even
        ' when the row range is also invalid.
        If Not TypeMatch(Of T)(typeId) Then Clean(datasetId, typeId, dataspaceId, New Exception("Incorrect Type in " & dsetName & "."))

        ' HDF5 interfaces wants long values for array lengths
        If startRow + 1 > dims(0) Then Clean(datasetId, typeId, dataspaceId, New Exception("Start row is beyond extent of dataset: " & dsetName))
        ' Both bounds are checked before any read. With 100 rows, startRow 98 and numRows 3, 3 >
        ' 100 - 98, so this throws. startRow 100 is already rejected by the previous check.
        If numRows > (dims(0) - startRow) Then Clean(datasetId, typeId, dataspaceId, New Exception("Start row + number of rows goes beyond extent of dataset: " & dsetName))

        rank = values.Rank
        ReDim hsdims(0 To rank - 1)
        hsdims(0) = numRows
        ' Every column of the selected rows is read, starting at column 0. The dataset is taken to
        ' be 2-d, since only dims(0) and dims(1) are used.
        hsdims(1) = dims(1)


        ' The memory dataspace has the same shape as the file hyperslab, so the selected block is
        ' written into values starting at (0, 0).
        hsSpace = H5S.create_simple(rank, hsdims)

        Dim propId As H5PropertyListId = H5P.create(H5P.PropertyListClass.DATASET_XFER)
        Dim start(0 To rank - 1) As Long
        start(0) = startRow : start(1) = 0
        ' values is reshaped to numRows x columns only when its shape differs, so a caller looping
        ' over row blocks of equal size reuses one buffer.
        If values Is Nothing OrElse values.GetLength(0) <> hsdims(0) OrElse values.GetLength(1) <> hsdims(1) Then ReDim values(0 To CInt(hsdims(0)) - 1, 0 To CInt(hsdims(1)) - 1)

        H5S.selectHyperslab(dataspaceId, H5S.SelectOperator.[SET], start, hsdims)
        H5D.read(datasetId, typeId, hsSpace, dataspaceId, propId, New H5Array(Of T)(values))

        Clean(datasetId, dataspaceId, typeId, hsSpace, propId, Nothing)
    End Sub

    Public Sub ReadStringRows(ByVal dsetName As String, ByVal startRow As Integer, ByVal numRows As Integer, ByRef values(,) As String)
        If (_log And Log.RecordOperation) > 0 Then

        End If

        ' No TypeMatch check is made here. The string layout is taken from the dataset's own type
        ' size below.
        If numRows <= 0 Then Throw New Exception("Must have a positive number for numRows for dataset: " & dsetName)
        If startRow < 0 Then Throw New Exception("Must have a non-negative number for startRow: " & dsetName)
        If (_log And Log.SafetyChecks) > 0 Then
            If Not H5L.Exists(FileId, dsetName) Then Throw New Exception("ERROR: dataset " + dsetName + " not found in GetDataset.")
        End If
        If values Is Nothing Then Init(values)
        Dim datasetId As H5DataSetId = H5D.open(FileId, dsetName)

        Dim dims() As Long
        Dim dataspaceId As H5DataSpaceId = H5D.getSpace(datasetId)

        Dim typeId As H5DataTypeId = H5D.getType(datasetId)

        dims = H5S.getSimpleExtentDims(dataspaceId)

        ' HDF5 interfaces wants long values for array lengths
        If startRow + 1 > dims(0) Then Clean(datasetId, typeId, dataspaceId, New Exception("Start row is beyond extent of dataset: " & dsetName))
        If numRows > (dims(0) - startRow) Then Clean(datasetId, typeId, dataspaceId, New Exception("Start row + number of rows goes beyond extent of dataset: " & dsetName))

        Dim rank As Integer = values.Rank
        Dim hsdims(0 To rank - 1) As Long
        hsdims(0) = numRows
        hsdims(1) = dims(1)

        'create hyperslab on dataset
        Dim hsSpace As H5DataSpaceId = H5S.create_simple(rank, hsdims)

        Dim propId As H5PropertyListId = H5P.create(H5P.PropertyListClass.DATASET_XFER)
        Dim start(0 To rank - 1) As Long

        start(0) = startRow : start(1) = 0

        If values Is Nothing OrElse values.GetLength(0) <> hsdims(0) OrElse values.GetLength(1) <> hsdims(1) Then ReDim values(0 To CInt(hsdims(0)) - 1, 0 To CInt(hsdims(1)) - 1)

        H5S.selectHyperslab(dataspaceId, H5S.SelectOperator.[SET], start, hsdims)

        'need to read ascii bytes or specified array length only returns 1st char
        Dim convertor = New System.Text.ASCIIEncoding

        Dim size As Integer
        size = H5T.getSize(typeId)

        ' The buffer mirrors the selected block: numRows rows, each holding dims(1) strings of
        ' size bytes each. The file type is used as the memory type, so the bytes arrive
        ' unconverted.
        Dim dataBytes(0 To CInt(hsdims(0)) - 1, 0 To CInt(hsdims(1)) * size - 1) As Byte

        H5D.read(datasetId, typeId, hsSpace, dataspaceId, propId, New H5Array(Of Byte)(dataBytes))
        For i As Integer = 0 To CInt(hsdims(0)) - 1
            For j As Integer = 0 To CInt(hsdims(1)) - 1
                Dim stringBytes = New Byte(0 To size - 1) {}
                Dim k As Integer
                For k = 0 To size - 1
                    If dataBytes(i, j * size + k) = 0 Then
                        Exit For
                    Else
                        stringBytes(k) = dataBytes(i, j * size + k)
                    End If
                Next
                values(i, j) = convertor.GetString(stringBytes, 0, k)
            Next j
        Next i

        Clean(datasetId, dataspaceId, typeId, hsSpace, propId, Nothing)
    End Sub


#End Region

#Region "Read Cols"

    Public Sub ReadColumns(Of T)(ByVal dsetName As String, ByVal startCol As Integer, ByRef values(,) As T)
        ReadColumns(dsetName, startCol, 1, values)
    End Sub

    ''' <summary>Reads a numCols x rows hyperslab from the file starting at (startRow, 0) and saves per row.</summary>
    ''' <typeparam name="T">Any data type that you want. If the correct size does not match 
    ''' the dataset dimensions, then the array will be redimensioned. The type, however, must match the type of the dataset.</typeparam>
    ''' <param name="dsetName">The full path to the dataset that you want.</param>
    ''' <param name="startCol">The column to begin reading from (0-based).</param>
    ''' <param name="numCols">The number of columns to read.</param>
    ''' <param name="values">The array to write to. If it is null or the wrong dimensions, it will be redimensioned to be 
    ''' numCols x rows.</param>
    ''' <remarks></remarks>
    Public Sub ReadColumns(Of T)(ByVal dsetName As String, ByVal startCol As Integer, ByVal numCols As Integer, ByRef values(,) As T)
        If (_log And Log.RecordOperation) > 0 Then

        End If

        ' As with rows, the column range is validated before the dataset is opened.
        If numCols <= 0 Then Throw New Exception("Must have a positive number for numCols for dataset: " & dsetName)
        If startCol < 0 Then Throw New Exception("Must have a non-negative number for startCol for dataset: " & dsetName)
        If (_log And Log.SafetyChecks) > 0 Then
            If Not H5L.Exists(FileId, dsetName) Then Throw New Exception("ERROR: dataset " + dsetName + " not found in GetDataset.")
        End If
        If values Is Nothing Then Init(values)
        Dim datasetId As H5DataSetId = H5D.open(FileId, dsetName)
        Dim dims() As Long, hsdims() As Long, rank As Integer, hsSpace As H5DataSpaceId

        Dim dataspaceId As H5DataSpaceId = H5D.getSpace(datasetId)
        Dim typeId As H5DataTypeId = H5D.getType(datasetId)

        dims = H5S.getSimpleExtentDims(dataspaceId)

        If Not TypeMatch(Of T)(typeId) Then Clean(datasetId, typeId, dataspaceId, New Exception("Incorrect Type in " & dsetName & "."))

        ' HDF5 interfaces wants long values for array lengths
        If startCol + 1 > dims(1) Then Clean(datasetId, typeId, dataspaceId, New Exception("Start Column is beyond extent of dataset: " & dsetName))
        ' Example: 10 columns, startCol 8, numCols 3 gives 3 > 10 - 8, so this throws.
        If numCols > (dims(1) - startCol) Then Clean(datasetId, typeId, dataspaceId, New Exception("Start column + number of cols goes beyond extent of dataset: " & dsetName))

        rank = values.Rank
        ReDim hsdims(0 To rank - 1)
        ' Every row is read for the chosen columns, so values becomes rows x numCols, not numCols
        ' x rows.
        hsdims(0) = dims(0)
        hsdims(1) = numCols

        hsSpace = H5S.create_simple(rank, hsdims)

        Dim propId As H5PropertyListId = H5P.create(H5P.PropertyListClass.DATASET_XFER)
        Dim start(0 To rank - 1) As Long
        start(0) = 0 : start(1) = startCol

        If values Is Nothing OrElse values.GetLength(0) <> hsdims(0) OrElse values.GetLength(1) <> hsdims(1) Then ReDim values(0 To CInt(hsdims(0)) - 1, 0 To CInt(hsdims(1)) - 1)

        H5S.selectHyperslab(dataspaceId, H5S.SelectOperator.[SET], start, hsdims)
        H5D.read(datasetId, typeId, hsSpace, dataspaceId, propId, New H5Array(Of T)(values))

        Clean(datasetId, dataspaceId, typeId, hsSpace, propId, Nothing)
    End Sub

    Public Sub ReadColumns(Of T)(ByVal dsetName As String, ByVal startColumns As List(Of Integer), ByRef values(,) As T)
        Dim numCols As New List(Of Integer)
        numCols.Capacity = startColumns.Capacity
        ' Each listed column is read on its own with width 1. Duplicate start columns would
        ' overlap and must be avoided.
        For i As Integer = 1 To startColumns.Count : numCols.Add(1) : Next
        ReadColumns(dsetName, startColumns, numCols, values)
    End Sub

    Public Sub ReadColumns(Of T)(ByVal dsetName As String, ByVal startColumns As List(Of Integer), ByVal numColumns As List(Of Integer), ByRef values(,) As T)
        If (_log And Log.RecordOperation) > 0 Then

        End If

        If values Is Nothing Then Init(values)

        If (_log And Log.SafetyChecks) > 0 Then
            If Not H5L.Exists(FileId, dsetName) Then Throw New Exception("ERROR: dataset " + dsetName + " not found in GetDataset.")
        End If
        Dim datasetId As H5DataSetId = H5D.open(FileId, dsetName)
        Dim p As H5PropertyListId

        ' Use dims to figure out how much space to make.
        Dim dims() As Long
        Dim dataspace As H5DataSpaceId = H5D.getSpace(datasetId)
        Dim typeId As H5DataTypeId = H5D.getType(datasetId)
        If Not TypeMatch(Of T)(typeId) Then Clean(datasetId, typeId, dataspace, New Exception("Incorrect Type in " & dsetName & "."))

        dims = H5S.getSimpleExtentDims(dataspace)
        If dims.Length <> 2 Then Clean(datasetId, typeId, dataspace, New Exception("Incorrect rank in MultiReadColumns for " & dsetName))
        Dim numElements As Long = dims(0)
        Dim datasetColumns As Long = dims(1)
        ' Start from an empty selection, so that only the ranges added in the loop below are read.
        H5S.selectNone(dataspace)
        Dim rank As Integer = values.Rank
        Dim hsSize(0 To rank - 1) As Long,
            hsOffsets(0 To rank - 1) As Long,
            hsdims(0 To rank - 1) As Long
        hsSize(0) = numElements
        For i As Integer = 0 To startColumns.Count - 1
            ' Each range is checked separately. startColumns and numColumns must have the same
            ' length.
            If startColumns(i) + 1 > dims(1) Then Clean(datasetId, typeId, dataspace, New Exception("Start column is beyond extent of dataset: " & dsetName))
            If numColumns(i) > (dims(1) - startColumns(i)) Then Clean(datasetId, typeId, dataspace, New Exception("Start column + number of cols goes beyond extent of dataset: " & dsetName))
            hsSize(1) += numColumns(i) ' space we are making

            hsOffsets(0) = 0 : hsOffsets(1) = startColumns(i) ' space we are reading from
            hsdims(0) = numElements : hsdims(1) = numColumns(i)  ' ensure we only read the space that we want
            ' The selection is the union of all column ranges, and HDF5 visits a selection in
            ' ascending file order. So the columns land in values left to right by file position,
            ' whatever order the list gives them in. The ranges must not overlap. The union counts
            ' a shared column once, but hsSize(1) counts it once per range, and H5D.read needs the
            ' file selection and the memory space to hold the same number of elements. Example:
            ' starts {7, 2} with counts {1, 2} put columns 2, 3, 7 into values columns 0, 1, 2.
            Dim operation As H5S.SelectOperator = If(i = 0, H5S.SelectOperator.[SET], H5S.SelectOperator.[OR]) ' can't or into a nonselected dataspace
            H5S.selectHyperslab(dataspace, operation, hsOffsets, hsdims)
        Next

        ' reshape values
        If values Is Nothing OrElse values.GetLength(0) <> hsSize(0) OrElse values.GetLength(1) <> hsSize(1) Then ReDim values(0 To CInt(hsSize(0)) - 1, 0 To CInt(hsSize(1)) - 1)

        ' The memory space is all rows x the total width of all ranges. values is shaped to match
        ' above.
        Dim hsSpace As H5DataSpaceId = H5S.create_simple(rank, hsSize)
        p = H5P.create(H5P.PropertyListClass.DATASET_XFER)

        H5D.read(datasetId, typeId, hsSpace, dataspace, p, New H5Array(Of T)(values))
        Clean(datasetId, dataspace, typeId, hsSpace, p, Nothing)
    End Sub


#End Region

#Region "Read Elements"

    Public Sub ReadElements(Of T)(ByVal dsetName As String, ByVal startElement As Integer, ByVal numElements As Integer, ByRef values() As T)
        If (_log And Log.RecordOperation) > 0 Then

        End If

        If numElements <= 0 Then Throw New Exception("Must have a positive number for numElements for dataset: " & dsetName)
        If startElement < 0 Then Throw New Exception("Must have a non-negative number for startElement for dataset: " & dsetName)
        If values Is Nothing Then Init(values)
        If (_log And Log.SafetyChecks) > 0 Then
            If Not H5L.Exists(FileId, dsetName) Then Throw New Exception("ERROR: dataset " + dsetName + " not found in GetDataset.")
        End If
        Dim datasetId As H5DataSetId = H5D.open(FileId, dsetName)
        Dim dims() As Long, hsdims() As Long, rank As Integer, hsSpace As H5DataSpaceId

        Dim dataspace As H5DataSpaceId = H5D.getSpace(datasetId)
        Dim typeId As H5DataTypeId = H5D.getType(datasetId)

        dims = H5S.getSimpleExtentDims(dataspace)
        ' Only 1-d datasets are accepted. Multi-dimensional data goes through ReadRows or
        ' ReadColumns.
        If dims.Length <> 1 Then Clean(datasetId, typeId, dataspace, New Exception("Incorrect rank in ReadElements for dataset " & dsetName & ". (It's not 1-dimensional)"))

        If Not TypeMatch(Of T)(typeId) Then Clean(datasetId, typeId, dataspace, New Exception("Incorrect Type in " & dsetName & "."))

        ' HDF5 interfaces wants long values for array lengths
        If startElement + 1 > dims(0) Then Clean(datasetId, typeId, dataspace, New Exception("Start Element is beyond extent of dataset: " & dsetName))
        If numElements > (dims(0) - startElement) Then Clean(datasetId, typeId, dataspace, New Exception("Start column + number of cols goes beyond extent of dataset: " & dsetName))

        rank = values.Rank
        ReDim hsdims(0 To rank - 1)
        hsdims(0) = numElements

        hsSpace = H5S.create_simple(rank, hsdims)

        Dim propId As H5PropertyListId = H5P.create(H5P.PropertyListClass.DATASET_XFER)
        Dim start(0 To rank - 1) As Long
        start(0) = startElement

        ' The caller's array is reused when its length is already numElements. Otherwise it is
        ' reallocated to exactly that length.
        If values Is Nothing OrElse values.GetLength(0) <> hsdims(0) Then ReDim values(0 To CInt(hsdims(0)) - 1)

        H5S.selectHyperslab(dataspace, H5S.SelectOperator.[SET], start, hsdims)
        H5D.read(datasetId, typeId, hsSpace, dataspace, propId, New H5Array(Of T)(values))

        Clean(datasetId, dataspace, typeId, hsSpace, propId, Nothing)
    End Sub

    Public Sub ReadStringElements(ByVal dsetName As String, ByVal startElement As Integer, ByVal numElements As Integer, ByRef values() As String)
        If (_log And Log.RecordOperation) > 0 Then

        End If

        If numElements <= 0 Then Throw New Exception("Must have a positive number for numElements for dataset: " & dsetName)
        If startElement < 0 Then Throw New Exception("Must have a non-negative number for startElement for dataset: " & dsetName)

        If (_log And Log.SafetyChecks) > 0 Then
            If Not H5L.Exists(FileId, dsetName) Then Throw New Exception("ERROR: dataset " + dsetName + " not found in GetDataset.")
        End If
        If values Is Nothing Then
            Init(values)
        End If

        Dim datasetId As H5DataSetId = H5D.open(FileId, dsetName)
        Dim dims() As Long
        Dim dataspace As H5DataSpaceId = H5D.getSpace(datasetId)
        Dim typeId As H5DataTypeId = H5D.getType(datasetId)

        dims = H5S.getSimpleExtentDims(dataspace)
        If (startElement + 1) > dims(0) Then Clean(datasetId, typeId, dataspace, New Exception("Start Element is beyond extent of dataset: " & dsetName))
        If numElements > (dims(0) - startElement) Then Clean(datasetId, typeId, dataspace, New Exception("Start column + number of cols goes beyond extent of dataset: " & dsetName))

        Dim rank As Integer = values.Rank
        Dim hsdims(0 To rank - 1) As Long
        hsdims(0) = numElements
        Dim hsSpace As H5DataSpaceId = H5S.create_simple(rank, hsdims)
        Dim propId As H5PropertyListId = H5P.create(H5P.PropertyListClass.DATASET_XFER)
        Dim start(0 To rank - 1) As Long
        start(0) = startElement


        If values Is Nothing OrElse values.GetLength(0) <> hsdims(0) Then ReDim values(0 To CInt(hsdims(0)) - 1)

        H5S.selectHyperslab(dataspace, H5S.SelectOperator.[SET], start, hsdims)

        'need to read ascii bytes or specified array length only returns 1st char
        Dim convertor = New System.Text.ASCIIEncoding

        Dim size As Integer
        size = H5T.getSize(typeId)

        ' numElements fixed-length strings of size bytes each, read as raw bytes. Element i starts
        ' at byte i * size.
        Dim dataBytes(0 To CInt(hsdims(0)) * size - 1) As Byte

        H5D.read(datasetId, typeId, hsSpace, dataspace, propId, New H5Array(Of Byte)(dataBytes))
        For i As Integer = 0 To CInt(hsdims(0)) - 1
            Dim stringBytes = New Byte(0 To size - 1) {}
            Dim j As Integer
            For j = 0 To size - 1
                If dataBytes(i * size + j) = 0 Then
                    Exit For
                Else
                    stringBytes(j) = dataBytes(i * size + j)
                End If
            Next
            ' j is the index of the first NUL, or size when the field has none, so it is the
            ' number of text bytes.
            values(i) = convertor.GetString(stringBytes, 0, j)
        Next

        Clean(datasetId, dataspace, typeId, hsSpace, propId, Nothing)
    End Sub

    ''' <summary>This loads elements specified by startElement multiple times and loads it into the array windows sequentially</summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="dsetName"></param>
    ''' <param name="startElement">an array of starting positions corresponding to 1 element array indices in value </param>
    ''' <param name="numElements">an array of positions that specify the length inwhich the startelement is read into the array value</param>
    ''' <param name="values">a one element array which will be used to collect data in each of the window or row
    ''' specified by startElement and numElments.   If values is declared with length 25, then the sum of the numElements
    ''' should be 25</param>
    ''' <remarks></remarks>
    Public Sub MultiReadElements(Of T)(ByVal dsetName As String, ByVal startElement() As Integer, ByVal numElements() As Integer, ByRef values() As T)
        If (_log And Log.RecordOperation) > 0 Then

        End If

        If (_log And Log.SafetyChecks) > 0 Then
            If Not H5L.Exists(FileId, dsetName) Then Throw New Exception("ERROR: dataset " + dsetName + " not found in GetDataset.")
        End If

        If values Is Nothing Then Init(values)


        Dim datasetId As H5DataSetId = H5D.open(FileId, dsetName)

        ' Use dims to figure out how much space to make.
        Dim dims() As Long
        Dim dataspace As H5DataSpaceId = H5D.getSpace(datasetId)
        Dim typeId As H5DataTypeId = H5D.getType(datasetId)
        dims = H5S.getSimpleExtentDims(dataspace)
        If dims.Length <> 1 Then Clean(datasetId, typeId, dataspace, New Exception("Incorrect rank in ReadElements for dataset " & dsetName & ". (It's not 1-dimensional)"))
        If Not TypeMatch(Of T)(typeId) Then Clean(datasetId, typeId, dataspace, New Exception("Incorrect Type in " & dsetName & "."))


        ' Make hyperslab for first read.
        H5S.selectNone(dataspace)
        Dim rank As Integer = values.Rank
        Dim hsSize(0 To rank - 1) As Long,
            hsOffsets(0 To rank - 1) As Long,
            hsDims(0 To rank - 1) As Long
        ' Each window is checked against the extent, appended to the selection and added to the
        ' total length. Example: starts {0, 10} and counts {5, 3} give 8 values: elements 0 to 4,
        ' then 10 to 12. As with columns, the windows come back in ascending file order and must
        ' not overlap. startElement and numElements must have the same length.
        For i As Integer = 0 To startElement.Length - 1
            If startElement(i) + 1 > dims(0) Then Clean(datasetId, typeId, dataspace, New Exception("Start Element is beyond extent of dataset: " & dsetName))
            If numElements(i) > (dims(0) - startElement(i)) Then Clean(datasetId, typeId, dataspace, New Exception("Start column + number of cols goes beyond extent of dataset: " & dsetName))
            hsSize(0) += numElements(i) ' space we are making

            hsOffsets(0) = startElement(i) ' space we are reading from
            hsDims(0) = numElements(i)  ' ensure we only read the space that we want
            Dim operation As H5S.SelectOperator = H5S.SelectOperator.[OR]
            If i = 0 Then operation = H5S.SelectOperator.[SET] ' only thing in the hs
            H5S.selectHyperslab(dataspace, operation, hsOffsets, hsDims)

        Next

        ' reshape values
        If values Is Nothing OrElse values.GetLength(0) <> hsSize(0) Then ReDim values(0 To CInt(hsSize(0)) - 1)

        Dim hsSpace As H5DataSpaceId = H5S.create_simple(rank, hsSize)
        Dim propId As H5PropertyListId = H5P.create(H5P.PropertyListClass.DATASET_XFER)

        H5D.read(datasetId, typeId, hsSpace, dataspace, propId, New H5Array(Of T)(values))

        Clean(datasetId, dataspace, typeId, hsSpace, propId, Nothing)
    End Sub


#End Region

#Region "Read Lines"

    Public Sub ReadJaggedLine(Of T)(ByVal infoDataset As String, ByVal valuesDataset As String, ByVal element As Integer, ByRef values() As T)
        If (_log And Log.RecordOperation) > 0 Then

        End If

        Dim info(,) As Integer = Nothing, startElement As Integer, numElements As Integer
        ReadRows(infoDataset, element, info)
        ' Each row of infoDataset holds the start index in column 0 and the element count in
        ' column 1. A row {120, 15} reads elements 120 to 134 of valuesDataset.
        startElement = info(0, 0)
        numElements = info(0, 1)
        ReadElements(valuesDataset, startElement, numElements, values)
    End Sub

    Public Sub ReadJaggedLine(Of T)(ByVal infoDataset As String, ByVal valuesDataset As String, ByVal element As Integer, ByRef values(,) As T)
        If (_log And Log.RecordOperation) > 0 Then

        End If

        Dim info(,) As Integer = Nothing, startElement As Integer, numElements As Integer
        ReadRows(infoDataset, element, info)
        startElement = info(0, 0)
        numElements = info(0, 1)
        ' Here the start and count address rows of a 2-d valuesDataset. Every column of those rows
        ' is read.
        ReadRows(valuesDataset, startElement, numElements, values)
    End Sub

#End Region

#End Region

#End Region

#Region "Protected Methods"

    ''' <summary>Tests if the type corresponding to the type id matches that of the type parameter.</summary>
    ''' <typeparam name="T">The type that you want to test against.</typeparam>
    ''' <param name="typeId">The type of the variable represented by the type id, e.g. test if variable name real8 matches typeId 
    ''' that you retrieved from that variable's handle.</param>
    ''' <returns>True if and only if T and typeId represent the same type.</returns>
    ''' <remarks>Sadly type ids can't be inquired, they can only be modified and then compared to newly created typeids. To 
    ''' make this work I create a new type and modify it to see how it compares to the original input. This allows us to 
    ''' more or less execute run-time type queries.</remarks>
    Protected Function TypeMatch(Of T)(ByVal typeId As H5DataTypeId) As Boolean
        Dim requestedType As Type = GetType(T)
        ' Each supported .NET type must equal the matching native HDF5 type. Long maps to
        ' NATIVE_LLONG and Byte to NATIVE_UCHAR, and any other numeric width is a mismatch. String
        ' always passes here; the string readers check the layout themselves by reading raw bytes
        ' of H5T.getSize. Any other T throws rather than returning False.
        If requestedType Is GetType(Single) Then
            If H5T.equal(typeId, H5T.copy(H5T.H5Type.NATIVE_FLOAT)) = False Then Return False
        ElseIf requestedType Is GetType(Double) Then
            If H5T.equal(typeId, H5T.copy(H5T.H5Type.NATIVE_DOUBLE)) = False Then Return False
        ElseIf requestedType Is GetType(Integer) Then
            If H5T.equal(typeId, H5T.copy(H5T.H5Type.NATIVE_INT)) = False Then Return False
        ElseIf requestedType Is GetType(Long) Then
            If H5T.equal(typeId, H5T.copy(H5T.H5Type.NATIVE_LLONG)) = False Then Return False
        ElseIf requestedType Is GetType(Byte) Then
            If H5T.equal(typeId, H5T.copy(H5T.H5Type.NATIVE_UCHAR)) = False Then Return False

        ElseIf requestedType Is GetType(String) Then
        Else
            Throw New Exception("Type " & GetType(T).ToString & " not supported.")
        End If
        Return True
    End Function

    Protected Sub Clean(ByVal datasetId As H5DataSetId, ByVal typeId As H5DataTypeId, _
                        ByVal spaceId As H5DataSpaceId, Optional ByVal ex As Exception = Nothing)
        H5D.close(datasetId)
        H5T.close(typeId)
        H5S.close(spaceId)
        ' Every Clean overload closes its handles and then throws the exception it was given.
        ' Callers pass an exception to abort with and Nothing to just release the handles. A Clean
        ' call with an exception never returns, which is why the code after the error checks can
        ' assume they passed.
        If ex IsNot Nothing Then Throw ex
    End Sub

    Protected Sub Clean(ByVal attributeId As H5AttributeId, ByVal typeId As H5DataTypeId,
                        ByVal spaceId As H5DataSpaceId, ByVal ex As Exception)
        H5A.close(attributeId)
        H5T.close(typeId)
        H5S.close(spaceId)
        If ex IsNot Nothing Then Throw ex
    End Sub

    ''' <summary>
    ''' Arguments are the dataset, its file dataspace, the type, the memory (hyperslab) dataspace
    ''' and the transfer property list, in that order.
    ''' </summary>
    Protected Sub Clean(ByVal datasetId As H5DataSetId, ByVal spaceId As H5DataSpaceId, ByVal typeId As H5DataTypeId,
                     ByVal hyperslabId As H5DataSpaceId, ByVal xferId As H5PropertyListId,
                     ByVal ex As Exception)
        H5D.close(datasetId)
        H5S.close(spaceId)
        H5T.close(typeId)
        H5S.close(hyperslabId)
        H5P.close(xferId)
        If ex IsNot Nothing Then Throw ex
    End Sub

    Protected Sub Clean(ByVal datasetId As H5DataSetId, ByVal spaceId As H5DataSpaceId, ByVal typeId As H5DataTypeId,
                        ByVal p1 As H5PropertyListId, ByVal p2 As H5PropertyListId, ByVal p3 As H5PropertyListId,
                        Optional ByVal ex As Exception = Nothing)
        H5D.close(datasetId)
        H5S.close(spaceId)
        H5T.close(typeId)
        H5P.close(p1)
        H5P.close(p2)
        H5P.close(p3)
        If ex IsNot Nothing Then Throw ex
    End Sub


    Protected Sub Clean(ByVal datasetId As H5DataSetId, hyperslabId As H5DataSpaceId,
                     oldSpaceId As H5DataSpaceId, newSpaceId As H5DataSpaceId,
                     typeId As H5DataTypeId, xfer As H5PropertyListId, Optional ex As Exception = Nothing)
        H5D.close(datasetId)
        H5S.close(hyperslabId)
        H5S.close(oldSpaceId)
        H5S.close(newSpaceId)
        H5T.close(typeId)
        H5P.close(xfer)
        If ex IsNot Nothing Then Throw ex
    End Sub

    ''' <summary>Allocates a default array of one element of the given type.</summary>
    ''' <typeparam name="T">The type to initialize.</typeparam>
    ''' <param name="arr">The default array.</param>
    ''' <remarks></remarks>
    Private Sub Init(Of T)(ByRef arr() As T)
        ' A one-element array gives Rank and GetLength something to query. Callers reshape it
        ' before reading.
        ReDim arr(0 To 0)
    End Sub

    ''' <summary>Allocates a default array of one element of the given type.</summary>
    ''' <typeparam name="T">The type to initialize.</typeparam>
    ''' <param name="arr">The default array.</param>
    ''' <remarks></remarks>
    Private Sub Init(Of T)(ByRef arr(,) As T)
        ReDim arr(0 To 0, 0 To 0)
    End Sub

    ''' <summary>Allocates a default array of one element of the given type.</summary>
    ''' <typeparam name="T">The type to initialize.</typeparam>
    ''' <param name="arr">The default array.</param>
    ''' <remarks></remarks>
    Private Sub Init(Of T)(ByRef arr(,,) As T)
        ReDim arr(0 To 0, 0 To 0, 0 To 0)
    End Sub

    ''' <summary>
    ''' Converts the hdf5 type identifier to a .Net type.
    ''' </summary>
    ''' <param name="typeId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Shared Function TypeConvert(ByVal typeId As H5DataTypeId, ByVal ndims As Integer) As Type
        ' ndims picks the array rank of the returned type: 0 is scalar, 1 to 3 are arrays. Any
        ' higher rank returns Nothing.
        If ndims = 0 Then
            If H5T.equal(typeId, H5T.copy(H5T.H5Type.NATIVE_FLOAT)) Then
                Return GetType(Single)
            End If
            If H5T.equal(typeId, H5T.copy(H5T.H5Type.NATIVE_DOUBLE)) Then
                Return GetType(Double)
            End If
            If H5T.equal(typeId, H5T.copy(H5T.H5Type.NATIVE_INT)) Then
                Return GetType(Integer)
            End If
            If H5T.equal(typeId, H5T.copy(H5T.H5Type.NATIVE_LLONG)) Then
                Return GetType(Long)
            End If

            ' A fixed-length string type is recognised by building a C string type of the same
            ' byte size and comparing. Only types that match the library's default C string in
            ' every property return String. Variable-length strings, unsigned bytes and any other
            ' type fall through, and the function returns Nothing.
            Dim tid As H5DataTypeId
            tid = H5T.copy(H5T.H5Type.C_S1)
            H5T.setSize(tid, H5T.getSize(typeId))
            If H5T.equal(typeId, tid) Then
                Return GetType(String)
            End If

        ElseIf ndims = 1 Then
            If H5T.equal(typeId, H5T.copy(H5T.H5Type.NATIVE_FLOAT)) Then
                Return GetType(Single())
            End If
            If H5T.equal(typeId, H5T.copy(H5T.H5Type.NATIVE_DOUBLE)) Then
                Return GetType(Double())
            End If
            If H5T.equal(typeId, H5T.copy(H5T.H5Type.NATIVE_INT)) Then
                Return GetType(Integer())
            End If
            If H5T.equal(typeId, H5T.copy(H5T.H5Type.NATIVE_LLONG)) Then
                Return GetType(Long())
            End If

            Dim tid As H5DataTypeId
            tid = H5T.copy(H5T.H5Type.C_S1)
            H5T.setSize(tid, H5T.getSize(typeId))
            If H5T.equal(typeId, tid) Then
                Return GetType(String())
            End If

        ElseIf ndims = 2 Then
            If H5T.equal(typeId, H5T.copy(H5T.H5Type.NATIVE_FLOAT)) Then
                Return GetType(Single(,))
            End If
            If H5T.equal(typeId, H5T.copy(H5T.H5Type.NATIVE_DOUBLE)) Then
                Return GetType(Double(,))
            End If
            If H5T.equal(typeId, H5T.copy(H5T.H5Type.NATIVE_INT)) Then
                Return GetType(Integer(,))
            End If
            If H5T.equal(typeId, H5T.copy(H5T.H5Type.NATIVE_LLONG)) Then
                Return GetType(Long(,))
            End If

            Dim tid As H5DataTypeId
            tid = H5T.copy(H5T.H5Type.C_S1)
            H5T.setSize(tid, H5T.getSize(typeId))
            If H5T.equal(typeId, tid) Then
                Return GetType(String(,))
            End If

        ElseIf ndims = 3 Then
            If H5T.equal(typeId, H5T.copy(H5T.H5Type.NATIVE_FLOAT)) Then
                Return GetType(Single(,,))
            End If
            If H5T.equal(typeId, H5T.copy(H5T.H5Type.NATIVE_DOUBLE)) Then
                Return GetType(Double(,,))
            End If
            If H5T.equal(typeId, H5T.copy(H5T.H5Type.NATIVE_INT)) Then
                Return GetType(Integer(,,))
            End If
            If H5T.equal(typeId, H5T.copy(H5T.H5Type.NATIVE_LLONG)) Then
                Return GetType(Long(,,))
            End If


            Dim tid As H5DataTypeId
            tid = H5T.copy(H5T.H5Type.C_S1)
            H5T.setSize(tid, H5T.getSize(typeId))
            If H5T.equal(typeId, tid) Then
                Return GetType(String(,,))
            End If
        End If
        ' Nothing means the type or rank is not one of those recognised above.
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the size of the given dataset and redims values if it has the wrong size.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="values">The object to check.</param>
    ''' <param name="size">The size of the dataset.</param>
    ''' <remarks></remarks>
    Private Sub RedimIfNecessary(Of T)(ByRef values As T(), ByVal size() As Long)
        ' The dataset's rank must equal the array's rank. A mismatch throws before any read.
        If size.GetLength(0) <> 1 Then
            Throw New Exception("Requested array is dimensioned incorrectly.")
        End If
        ' The caller's array is reused when its length already matches the dataset, and
        ' reallocated otherwise. Because values is ByRef, the caller sees the new array.
        If values Is Nothing OrElse values.GetLength(0) <> size(0) Then ReDim values(0 To CInt(size(0)) - 1)
    End Sub

    ''' <summary>
    ''' Finds the size of the given dataset and redims values if it has the wrong size.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="values">The object to check.</param>
    ''' <param name="size">The size of the dataset.</param>
    ''' <remarks></remarks>
    Private Sub RedimIfNecessary(Of T)(ByRef values As T(,), ByVal size() As Long)
        If size.GetLength(0) <> 2 Then
            Throw New Exception("Requested array is dimensioned incorrectly.")
        End If
        If values Is Nothing OrElse values.GetLength(0) <> size(0) OrElse values.GetLength(1) <> size(1) Then ReDim values(0 To CInt(size(0)) - 1, 0 To CInt(size(1)) - 1)
    End Sub

    ''' <summary>
    ''' Finds the size of the given dataset and redims values if it has the wrong size.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="values">The object to check.</param>
    ''' <param name="size">The size of the dataset.</param>
    ''' <remarks></remarks>
    Private Sub RedimIfNecessary(Of T)(ByRef values As T(,,), ByVal size() As Long)
        If size.GetLength(0) <> 3 Then
            Throw New Exception("Requested array is dimensioned incorrectly.")
        End If
        If values Is Nothing OrElse values.GetLength(0) <> size(0) _
                            OrElse values.GetLength(1) <> size(1) OrElse values.GetLength(2) <> size(2) Then
            ReDim values(0 To CInt(size(0)) - 1, 0 To CInt(size(1)) - 1, 0 To CInt(size(2)) - 1)
        End If
    End Sub


    ''' <summary>Strips empty strings from the given array and ReDims the array so that there are no empty strings.</summary>
    ''' <param name="newStrings">The array to strip empty strings from.</param>
    ''' <remarks></remarks>
    Protected Shared Sub StripEmpty(ByRef newStrings() As String)
        Dim index As Integer = 0
        ' temp has one slot more than the input, so it can hold every entry even when none are
        ' empty.
        Dim temp(0 To newStrings.Length) As String
        For i As Integer = 0 To newStrings.Length - 1
            If newStrings(i) = "" Then
                Continue For
            End If
            temp(index) = newStrings(i)
            index += 1
        Next
        ' The loop keeps the non-empty strings in order, and the array is reallocated to exactly
        ' that count. An input with only empty strings ends as a zero-length array, since index is
        ' 0 and ReDim (0 To -1) makes an empty array.
        If newStrings Is Nothing OrElse newStrings.Length <> index Then
            ReDim newStrings(0 To index - 1)
        End If
        Array.Copy(temp, newStrings, index)
    End Sub

#End Region

#Region "Testing"

    Public Shared Sub TestDifferences(ByVal f1 As String, ByVal f2 As String)
        Using h5r1 As New H5Reader(f1)
            Using h5r2 As New H5Reader(f2)
                ' Only objects reachable from the first file's groups are compared. Each dataset
                ' found under a subgroup of f1 must exist in f2 and hold equal values. The first
                ' difference throws.
                RecursiveCheckFolder("/", h5r1, h5r2)
            End Using
        End Using
    End Sub

    Private Shared Sub RecursiveCheckFolder(ByVal folder As String, ByVal h5r1 As H5Reader, ByVal h5r2 As H5Reader)

        For Each sub1 As String In h5r1.GetGroupNames(folder)
            ' The folder "/" plus "/" gives names that begin with "//". ExistsAsDataset tolerates
            ' this because PathExists drops empty path components.
            Dim nn As String = folder & "/" & sub1
            RecursiveCheckFolder(nn, h5r1, h5r2)
            ' A group's subgroups are compared before its own datasets, depth first. Datasets
            ' placed directly under the root are not visited, because this is called only for
            ' subgroups.
            CheckSubDsets(nn, h5r1, h5r2)
        Next

    End Sub

    Private Shared Sub CheckSubDsets(ByVal folder As String, ByVal h5r1 As H5Reader, ByVal h5r2 As H5Reader)
        ' The comparison runs one way only. Datasets that exist in f2 but not in f1 are not
        ' detected.
        For Each sub1 As String In h5r1.GetDatasetNames(folder)
            Dim nn As String = folder & "/" & sub1
            If h5r2.ExistsAsDataset(nn) = False Then
                Throw New Exception("it should exist!")
            Else
                ' Only 1-d and 2-d Single, Double and Integer datasets are compared value by
                ' value. Datasets of other types or ranks are only checked for existence. Each
                ' loop assumes both arrays have the same shape, since vals2 is indexed by vals1's
                ' bounds.
                If h5r1.GetDatasetType(nn) Is GetType(Single) AndAlso h5r1.GetDatasetNDims(nn) = 1 Then
                    Dim vals1() As Single = Nothing
                    Dim vals2() As Single = Nothing
                    h5r1.ReadDataset(Of Single)(nn, vals1)
                    h5r2.ReadDataset(Of Single)(nn, vals2)
                    For i As Integer = 0 To vals1.GetLength(0) - 1
                        If vals1(i) <> vals2(i) Then
                            ' NaN never equals NaN, so two NaNs at the same position count as
                            ' equal here. This exception applies only to 1-d Single datasets.
                            If Single.IsNaN(vals1(i)) AndAlso Single.IsNaN(vals2(i)) Then Continue For
                            Throw New Exception("err")
                        End If
                    Next
                ElseIf h5r1.GetDatasetType(nn) Is GetType(Single) AndAlso h5r1.GetDatasetNDims(nn) = 2 Then
                    Dim vals1(,) As Single = Nothing
                    Dim vals2(,) As Single = Nothing
                    h5r1.ReadDataset(Of Single)(nn, vals1)
                    h5r2.ReadDataset(Of Single)(nn, vals2)
                    For i As Integer = 0 To vals1.GetLength(0) - 1
                        For j As Integer = 0 To vals1.GetLength(1) - 1
                            If vals1(i, j) <> vals2(i, j) Then
                                Throw New Exception("err")
                            End If
                        Next
                    Next
                ElseIf h5r1.GetDatasetType(nn) Is GetType(Double) AndAlso h5r1.GetDatasetNDims(nn) = 1 Then
                    Dim vals1() As Double = Nothing
                    Dim vals2() As Double = Nothing
                    h5r1.ReadDataset(Of Double)(nn, vals1)
                    h5r2.ReadDataset(Of Double)(nn, vals2)
                    For i As Integer = 0 To vals1.GetLength(0) - 1
                        If vals1(i) <> vals2(i) Then
                            Throw New Exception("err")
                        End If
                    Next
                ElseIf h5r1.GetDatasetType(nn) Is GetType(Double) AndAlso h5r1.GetDatasetNDims(nn) = 2 Then
                    Dim vals1(,) As Double = Nothing
                    Dim vals2(,) As Double = Nothing
                    h5r1.ReadDataset(Of Double)(nn, vals1)
                    h5r2.ReadDataset(Of Double)(nn, vals2)
                    For i As Integer = 0 To vals1.GetLength(0) - 1
                        For j As Integer = 0 To vals1.GetLength(1) - 1
                            If vals1(i, j) <> vals2(i, j) Then
                                Throw New Exception("err")
                            End If
                        Next
                    Next
                ElseIf h5r1.GetDatasetType(nn) Is GetType(Integer) AndAlso h5r1.GetDatasetNDims(nn) = 1 Then
                    Dim vals1() As Integer = Nothing
                    Dim vals2() As Integer = Nothing
                    h5r1.ReadDataset(Of Integer)(nn, vals1)
                    h5r2.ReadDataset(Of Integer)(nn, vals2)
                    For i As Integer = 0 To vals1.GetLength(0) - 1
                        If vals1(i) <> vals2(i) Then
                            Throw New Exception("err")
                        End If
                    Next
                ElseIf h5r1.GetDatasetType(nn) Is GetType(Integer) AndAlso h5r1.GetDatasetNDims(nn) = 2 Then
                    Dim vals1(,) As Integer = Nothing
                    Dim vals2(,) As Integer = Nothing
                    h5r1.ReadDataset(Of Integer)(nn, vals1)
                    h5r2.ReadDataset(Of Integer)(nn, vals2)
                    For i As Integer = 0 To vals1.GetLength(0) - 1
                        For j As Integer = 0 To vals1.GetLength(1) - 1
                            If vals1(i, j) <> vals2(i, j) Then
                                Throw New Exception("err")
                            End If
                        Next
                    Next
                End If
            End If
        Next
    End Sub

#End Region

End Class
