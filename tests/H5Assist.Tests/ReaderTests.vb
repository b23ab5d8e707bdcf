''' <summary>
''' R1 to R15: each job of H5Reader on a small file that H5Writer writes first.
''' </summary>
Public Class ReaderTests
    Inherits TempFolder

    <Fact>
    Public Sub R1_OpensAndChecksAFile()
        Dim file As String = PathOf("r1.h5")
        ' The empty Using creates a file with no objects, which is enough for the checks below.
        Using writer As New H5Writer(file)
        End Using
        Using reader As New H5Reader(file)
            Assert.Equal(file, reader.Filename)
        End Using
        Assert.True(H5Reader.IsValid(file))
        Assert.False(H5Reader.IsValid(PathOf("missing.h5")))
        ' A file named .h5 that holds text fails IsValid, so the check goes by the file's content
        ' and not its name.
        System.IO.File.WriteAllText(PathOf("text.h5"), "not an HDF5 file")
        Assert.False(H5Reader.IsValid(PathOf("text.h5")))
        ' Opening a missing file throws a plain Exception whose message names the path.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() New H5Reader(PathOf("missing.h5")))
        Assert.Equal("Operation failed, does " & PathOf("missing.h5") & " exist?", ex.Message)
    End Sub

    <Fact>
    Public Sub R2_BrowsesTheTree()
        Dim file As String = PathOf("r2.h5")
        Using writer As New H5Writer(file)
            ' One CreateGroup call makes both /g1 and /g1/g2.
            writer.CreateGroup("/g1/g2")
            writer.WriteArray("/d0", New Integer() {1})
            writer.WriteArray("/g1/d1", New Integer() {1})
        End Using
        Using reader As New H5Reader(file)
            ' The root can be given as "/" or as "", with the same results.
            For Each root As String In {"/", ""}
                ' Listings hold only direct children, so /g1/d1 does not appear at the root.
                Assert.Equal({"g1"}, reader.GetGroupNames(root))
                Assert.Equal({"d0"}, reader.GetDatasetNames(root))
            Next
            Assert.Equal({"g2"}, reader.GetGroupNames("/g1"))
            Assert.Equal({"d1"}, reader.GetDatasetNames("/g1"))
            Assert.True(reader.ExistsAsGroup("/g1/g2"))
            Assert.False(reader.ExistsAsDataset("/g1/g2"))
            Assert.True(reader.ExistsAsDataset("/g1/d1"))
            Assert.False(reader.ExistsAsGroup("/g1/d1"))
            ' The Exists checks return False when a parent group is missing, while listing a
            ' missing group throws.
            Assert.False(reader.ExistsAsGroup("/none/g2"))
            Assert.False(reader.ExistsAsDataset("/none"))
            Assert.Throws(Of Exception)(Function() reader.GetGroupNames("/none"))
            Assert.Throws(Of Exception)(Function() reader.GetDatasetNames("/none"))
        End Using
    End Sub

    <Fact>
    Public Sub R3_DescribesDatasets()
        Dim file As String = PathOf("r3.h5")
        Using writer As New H5Writer(file)
            writer.WriteArray("/single", New Single(,) {{1, 2, 3}, {4, 5, 6}})
            writer.WriteArray("/double", New Double() {1})
            writer.WriteArray("/integer", New Integer(,,) {{{1}}})
            writer.WriteArray("/long", New Long() {1})
            writer.WriteArray("/string", New String() {"a"})
        End Using
        ' This writer adds /contiguous to the existing file, and /single stays readable;
        ' /contiguous's chunk size comes back empty below.
        Using writer As New H5Writer(file, False, False)
            writer.WriteArray("/contiguous", New Double() {1, 2})
        End Using
        Using reader As New H5Reader(file)
            Assert.Equal(2, reader.GetDatasetNDims("/single"))
            Assert.Equal(3, reader.GetDatasetNDims("/integer"))
            ' Dimensions come back as Long, in row-major order.
            Assert.Equal(New Long() {2, 3}, reader.GetDatasetDimensions("/single"))
            Assert.Equal(GetType(Single), reader.GetDatasetType("/single"))
            Assert.Equal(GetType(Double), reader.GetDatasetType("/double"))
            Assert.Equal(GetType(Integer), reader.GetDatasetType("/integer"))
            Assert.Equal(GetType(Long), reader.GetDatasetType("/long"))
            Assert.Equal(GetType(String), reader.GetDatasetType("/string"))
            ' /single was written in one chunk of its full 2 x 3 shape.
            Assert.Equal(New Long() {2, 3}, reader.GetChunkSize("/single"))
            ' A dataset without chunks gives an empty array, not Nothing.
            Assert.Empty(reader.GetChunkSize("/contiguous"))
            Assert.Throws(Of Exception)(Function() reader.GetDatasetDimensions("/none"))
        End Using
    End Sub

    ''' <summary>Attributes on a dataset, a group and the root, for R4 to R6.</summary>
    Private Function WriteAttributes() As String
        Dim file As String = PathOf("attributes.h5")
        Using writer As New H5Writer(file)
            ' /g/d is written without first creating /g, yet /g then takes an attribute of its
            ' own.
            writer.WriteArray("/g/d", New Double() {1})
            writer.WriteAttribute("/g/d", "int", 7)
            writer.WriteAttribute("/g/d", "single", 2.5F)
            writer.WriteAttribute("/g/d", "text", "hello")
            writer.WriteAttribute("/g/d", "longs", New Long() {1, 2, 3})
            writer.WriteAttribute("/g/d", "singles", New Single(,) {{1, 2}, {3, 4}})
            writer.WriteAttribute("/g/d", "doubles", New Double(,,) {{{1, 2}}, {{3, 4}}})
            writer.WriteAttribute("/g", "texts", New String() {"ab", "c"})
            ' The empty cell checks that an empty string round-trips inside a string array
            ' attribute.
            writer.WriteAttribute("/", "table", New String(,) {{"ab", "c"}, {"", "def"}})
        End Using
        Return file
    End Function

    <Fact>
    Public Sub R4_DescribesAttributes()
        Using reader As New H5Reader(WriteAttributes())
            ' Names come back in alphabetical order, not the order they were written, and texts on
            ' /g is not included.
            Assert.Equal({"doubles", "int", "longs", "single", "singles", "text"}, reader.GetAttributeNames("/g/d"))
            ' A scalar reports its element type, while array attributes report an array type of
            ' matching rank.
            Assert.Equal(GetType(Integer), reader.GetAttributeType("/g/d", "int"))
            Assert.Equal(GetType(Long()), reader.GetAttributeType("/g/d", "longs"))
            Assert.Equal(GetType(Double(,,)), reader.GetAttributeType("/g/d", "doubles"))
            Assert.Equal(GetType(String()), reader.GetAttributeType("/g", "texts"))
            ' Each pair holds the attribute name and its .NET type.
            Assert.Equal({New KeyValuePair(Of String, Type)("table", GetType(String(,)))}, reader.GetAttributeNamesAndTypes("/"))
            ' A scalar attribute has rank 0.
            Assert.Equal(0, reader.GetAttributeNDims("/g/d", "int"))
            Assert.Equal(2, reader.GetAttributeNDims("/g/d", "singles"))
            Assert.Equal(1, reader.GetAttributeNDims("/g", "texts"))
            Assert.Equal(6, reader.GetNumAttributes("/g/d"))
            Assert.Equal(1, reader.GetNumAttributes("/"))
            ' A missing attribute throws, and the message names the attribute.
            Assert.Equal("Attribute none DNE.", Assert.Throws(Of Exception)(Function() reader.GetAttributeType("/g/d", "none")).Message)
            Assert.Throws(Of Exception)(Function() reader.GetAttributeNames("/none"))
        End Using
    End Sub

    <Fact>
    Public Sub R5_ReadsAttributes()
        Using reader As New H5Reader(WriteAttributes())
            Dim int As Integer, text As String = Nothing
            reader.ReadAttributeScalar("/g/d", "int", int)
            reader.ReadAttributeScalar("/g/d", "text", text)
            Assert.Equal(7, int)
            Assert.Equal("hello", text)
            Dim longs() As Long = Nothing, singles(,) As Single = Nothing, doubles(,,) As Double = Nothing
            reader.ReadAttribute("/g/d", "longs", longs)
            reader.ReadAttribute("/g/d", "singles", singles)
            reader.ReadAttribute("/g/d", "doubles", doubles)
            Assert.Equal(New Long() {1, 2, 3}, longs)
            Assert.Equal(New Single(,) {{1, 2}, {3, 4}}, singles)
            Assert.Equal(New Double(,,) {{{1, 2}}, {{3, 4}}}, doubles)
            Dim texts() As String = Nothing, table(,) As String = Nothing
            reader.ReadAttribute("/g", "texts", texts)
            reader.ReadAttribute("/", "table", table)
            Assert.Equal({"ab", "c"}, texts)
            Assert.Equal(New String(,) {{"ab", "c"}, {"", "def"}}, table)

            Dim wrongType As Double
            ' Reading an Integer attribute into a Double throws, and the message names the object
            ' path, not the attribute.
            Assert.Equal("Incorrect Type in /g/d.", Assert.Throws(Of Exception)(Sub() reader.ReadAttributeScalar("/g/d", "int", wrongType)).Message)
            ' A 1-D attribute read into a scalar fails on dimensions instead.
            Assert.Equal("Incorrect Dimensions in /g/d.", Assert.Throws(Of Exception)(Sub() reader.ReadAttributeScalar("/g/d", "longs", int)).Message)
            Dim wrongRank(,) As Long = Nothing
            ' A rank mismatch for an array target also throws.
            Assert.Throws(Of Exception)(Sub() reader.ReadAttribute("/g/d", "longs", wrongRank))
        End Using
    End Sub

    <Fact>
    Public Sub R6_ReadsAttributesWithAFallback()
        Using reader As New H5Reader(WriteAttributes())
            Dim int As Integer
            Assert.True(reader.TryReadAttributeScalar("/g/d", "int", int))
            Assert.Equal(7, int)
            ' A missing attribute and a missing object both give False instead of throwing.
            Assert.False(reader.TryReadAttributeScalar("/g/d", "none", int))
            Assert.False(reader.TryReadAttributeScalar("/none", "int", int))
            Dim longs() As Long = Nothing, singles(,) As Single = Nothing, doubles(,,) As Double = Nothing
            Assert.True(reader.TryReadAttribute("/g/d", "longs", longs))
            Assert.True(reader.TryReadAttribute("/g/d", "singles", singles))
            Assert.True(reader.TryReadAttribute("/g/d", "doubles", doubles))
            Assert.Equal(New Double(,,) {{{1, 2}}, {{3, 4}}}, doubles)
            Assert.False(reader.TryReadAttribute("/g/d", "none", singles))
            ' A type or shape mismatch, here the Integer scalar into Long(), also gives False.
            Assert.False(reader.TryReadAttribute("/g/d", "int", longs))
            Assert.Equal(2.5F, reader.TryReadSingleAttributeScalar("/g/d", "single"))
            ' The default when nothing is found is NaN.
            Assert.True(Single.IsNaN(reader.TryReadSingleAttributeScalar("/g/d", "none")))
            ' The third argument replaces the NaN default.
            Assert.Equal(-1.0F, reader.TryReadSingleAttributeScalar("/none", "single", -1.0F))
            Assert.Equal("hello", reader.TryReadStringAttributeScalar("/g/d", "text"))
            ' A missing string attribute gives "" by default.
            Assert.Equal("", reader.TryReadStringAttributeScalar("/g/d", "none"))
            Assert.Equal("default", reader.TryReadStringAttributeScalar("/none", "text", "default"))
            Assert.Equal({"ab", "c"}, reader.TryReadStringAttribute1D("/g", "texts"))
            ' A missing 1-D string attribute gives Nothing.
            Assert.Null(reader.TryReadStringAttribute1D("/g", "none"))
        End Using
    End Sub

    ''' <summary>A 4 x 3 Integer dataset whose cell (r, c) holds 10 * r + c, and string datasets, for R7 to R11.</summary>
    Private Function WriteTables() As String
        Dim file As String = PathOf("tables.h5")
        Dim table(3, 2) As Integer
        For r As Integer = 0 To 3
            For c As Integer = 0 To 2
                ' For example, the last cell (3, 2) holds 32.
                table(r, c) = 10 * r + c
            Next
        Next
        Using writer As New H5Writer(file)
            writer.WriteArray("/table", table)
            writer.WriteArray("/line", New Double() {0, 1, 2, 3, 4, 5})
            writer.WriteArray("/cube", New Long(,,) {{{1, 2}, {3, 4}}, {{5, 6}, {7, 8}}})
            writer.WriteArray("/words", New String() {"one", "two", "three"})
            ' The empty cell checks that empty strings survive in a 2-D string dataset.
            writer.WriteArray("/grid", New String(,) {{"a", "bb"}, {"ccc", ""}})
        End Using
        Return file
    End Function

    <Fact>
    Public Sub R7_ReadsWholeDatasets()
        Using reader As New H5Reader(WriteTables())
            ' line has ten slots and table has 1 x 1, but reading replaces them with arrays of the
            ' dataset's own shape.
            Dim line(9) As Double, table(0, 0) As Integer, cube(,,) As Long = Nothing
            reader.ReadDataset("/line", line)
            reader.ReadDataset("/table", table)
            reader.ReadDataset("/cube", cube)
            Assert.Equal(New Double() {0, 1, 2, 3, 4, 5}, line)
            ' table now has the dataset's 4 x 3 shape, not the 1 x 1 it was declared with.
            Assert.Equal(New Integer() {4, 3}, {table.GetLength(0), table.GetLength(1)})
            Assert.Equal(32, table(3, 2))
            Assert.Equal(New Long(,,) {{{1, 2}, {3, 4}}, {{5, 6}, {7, 8}}}, cube)
            Dim words() As String = Nothing, grid(,) As String = Nothing
            reader.ReadDataset("/words", words)
            reader.ReadDataset("/grid", grid)
            Assert.Equal({"one", "two", "three"}, words)
            Assert.Equal(New String(,) {{"a", "bb"}, {"ccc", ""}}, grid)
            Dim wrongType() As Single = Nothing
            ' A Double dataset read into Single() throws, and the message names the dataset.
            Assert.Equal("Incorrect Type in /line.", Assert.Throws(Of Exception)(Sub() reader.ReadDataset("/line", wrongType)).Message)
        End Using
    End Sub

    <Fact>
    Public Sub R8_ReadsRows()
        Using reader As New H5Reader(WriteTables())
            Dim rows(,) As Integer = Nothing
            ' With one row number, ReadRows returns that single row as a 1 x 3 array.
            reader.ReadRows("/table", 2, rows)
            Assert.Equal(New Integer(,) {{20, 21, 22}}, rows)
            ' The arguments are start row 1 and count 2.
            reader.ReadRows("/table", 1, 2, rows)
            Assert.Equal(New Integer(,) {{10, 11, 12}, {20, 21, 22}}, rows)
            Dim grid(,) As String = Nothing
            reader.ReadStringRows("/grid", 1, 1, grid)
            Assert.Equal(New String(,) {{"ccc", ""}}, grid)
            ' A start of 4 equals the row count, so it is already past the last row.
            Assert.Equal("Start row is beyond extent of dataset: /table", Assert.Throws(Of Exception)(Sub() reader.ReadRows("/table", 4, 1, rows)).Message)
            ' Here the start is valid but 3 + 2 = 5 passes the 4 rows.
            Assert.Equal("Start row + number of rows goes beyond extent of dataset: /table", Assert.Throws(Of Exception)(Sub() reader.ReadRows("/table", 3, 2, rows)).Message)
            ' A count of 0 is rejected even with a valid start.
            Assert.Equal("Must have a positive number for numRows for dataset: /table", Assert.Throws(Of Exception)(Sub() reader.ReadRows("/table", 0, 0, rows)).Message)
            Assert.Equal("Start row + number of rows goes beyond extent of dataset: /grid", Assert.Throws(Of Exception)(Sub() reader.ReadStringRows("/grid", 1, 2, grid)).Message)
        End Using
    End Sub

    <Fact>
    Public Sub R9_ReadsColumns()
        Using reader As New H5Reader(WriteTables())
            Dim columns(,) As Integer = Nothing
            ' A single column comes back as a 4 x 1 array.
            reader.ReadColumns("/table", 1, columns)
            Assert.Equal(New Integer(,) {{1}, {11}, {21}, {31}}, columns)
            ' The arguments are start column 1 and count 2.
            reader.ReadColumns("/table", 1, 2, columns)
            Assert.Equal(New Integer(,) {{1, 2}, {11, 12}, {21, 22}, {31, 32}}, columns)
            ' The list {2, 0} comes back in ascending column order, 0 then 2.
            reader.ReadColumns("/table", New List(Of Integer) From {2, 0}, columns)
            Assert.Equal(New Integer(,) {{0, 2}, {10, 12}, {20, 22}, {30, 32}}, columns)
            ' The two lists are merged into columns 0, 1 and 2, and column 2, named in both,
            ' appears once.
            reader.ReadColumns("/table", New List(Of Integer) From {2, 0}, New List(Of Integer) From {1, 2}, columns)
            Assert.Equal(New Integer(,) {{0, 1, 2}, {10, 11, 12}, {20, 21, 22}, {30, 31, 32}}, columns)
            ' 2 + 2 = 4 passes the three columns.
            Assert.Equal("Start column + number of cols goes beyond extent of dataset: /table", Assert.Throws(Of Exception)(Sub() reader.ReadColumns("/table", 2, 2, columns)).Message)
        End Using
    End Sub

    <Fact>
    Public Sub R10_ReadsElements()
        Using reader As New H5Reader(WriteTables())
            Dim values() As Double = Nothing
            ' The arguments are start 2 and count 3, giving items 2, 3 and 4.
            reader.ReadElements("/line", 2, 3, values)
            Assert.Equal(New Double() {2, 3, 4}, values)
            ' Starts {4, 0} with counts {2, 1} select items 4-5 and item 0, and the result is
            ' ordered by position: 0, 4, 5.
            reader.MultiReadElements("/line", {4, 0}, {2, 1}, values)
            Assert.Equal(New Double() {0, 4, 5}, values)
            Dim words() As String = Nothing
            reader.ReadStringElements("/words", 1, 2, words)
            Assert.Equal({"two", "three"}, words)
            ' Start 6 equals the length of /line.
            Assert.Equal("Start Element is beyond extent of dataset: /line", Assert.Throws(Of Exception)(Sub() reader.ReadElements("/line", 6, 1, values)).Message)
            ' The 2-D /table cannot be read as elements.
            Assert.Throws(Of Exception)(Sub() reader.ReadElements("/table", 0, 1, values))
        End Using
    End Sub

    <Fact>
    Public Sub R11_ReadsJaggedLines()
        Dim file As String = PathOf("jagged.h5")
        Using writer As New H5Writer(file)
            ' Each info row is (start, count): row 0 is start 1 and count 2, and row 1 is start 0
            ' and count 3.
            writer.WriteArray("/info", New Integer(,) {{1, 2}, {0, 3}})
            writer.WriteArray("/line", New Single() {0, 1, 2, 3})
            writer.WriteArray("/table", New Single(,) {{0, 1}, {10, 11}, {20, 21}})
        End Using
        Using reader As New H5Reader(file)
            Dim line() As Single = Nothing, rows(,) As Single = Nothing
            reader.ReadJaggedLine("/info", "/line", 0, line)
            Assert.Equal(New Single() {1, 2}, line)
            ' The same info row applied to the 2-D /table selects whole rows 1 and 2.
            reader.ReadJaggedLine("/info", "/table", 0, rows)
            Assert.Equal(New Single(,) {{10, 11}, {20, 21}}, rows)
            reader.ReadJaggedLine("/info", "/line", 1, line)
            Assert.Equal(New Single() {0, 1, 2}, line)
        End Using
    End Sub

    <Fact>
    Public Sub R12_SizesChunksForWriting()
        ' 1,000 rows of 4 bytes is 4,000 bytes a column: 10,000 bytes take Ceiling(2.5) = 3 columns.
        Assert.Equal(3, H5Reader.ColumnChunkSize(1000, 50, 10000, 4))
        ' 10,000,000 bytes would hold 2,500 columns, but the result is capped at the 50 columns
        ' there are.
        Assert.Equal(50, H5Reader.ColumnChunkSize(1000, 50, 10000000, 4))
        ' A 1-byte budget still gives at least one column.
        Assert.Equal(1, H5Reader.ColumnChunkSize(1000, 50, 1, 4))
        ' 500 columns of 8 bytes is 4,000 bytes a row: 1,000,000 bytes take 250 rows.
        Assert.Equal(250, H5Reader.RowChunkSize(1000, 500, 1000000, 8))
        ' The byte budget covers every row, so the result is capped at the 1,000 rows there are.
        Assert.Equal(1000, H5Reader.RowChunkSize(1000, 500, Integer.MaxValue, 8))
    End Sub

    <Fact>
    Public Sub R13_SwitchesLoggingAndSafetyChecks()
        Using reader As New H5Reader(WriteTables())
            Dim values() As Double = Nothing
            H5Reader.SetLogging(True)
            Try
                ' With logging on, a missing dataset is reported by the reader's own check.
                Assert.Equal("ERROR: dataset /none not found in GetDataset.", Assert.Throws(Of Exception)(Sub() reader.ReadDataset("/none", values)).Message)
                H5Reader.SetSafetyChecks(False)
                ' With safety checks off, the failure comes from the HDF5 library's H5Dopen2 call
                ' instead.
                Assert.StartsWith("H5Dopen2", Assert.Throws(Of Exception)(Sub() reader.ReadDataset("/none", values)).Message)
            Finally
                ' Both switches are Shared, so they are reset in Finally to keep later tests on
                ' the default settings.
                H5Reader.SetSafetyChecks(True)
                H5Reader.SetLogging(False)
            End Try
            ' With logging off again, the message is the same as with logging on.
            Assert.Equal("ERROR: dataset /none not found in GetDataset.", Assert.Throws(Of Exception)(Sub() reader.ReadDataset("/none", values)).Message)
        End Using
    End Sub

    <Fact>
    Public Sub R14_CopiesAnObjectIntoAnotherFile()
        Dim target As String = PathOf("target.h5")
        ' The target already holds its own /copy.
        Using writer As New H5Writer(target)
            writer.WriteArray("/copy", New Double() {9})
        End Using
        Using reader As New H5Reader(WriteTables()), writer As New H5Writer(target, True, False)
            ' After CopyTo, the target's /copy holds the contents of /table.
            reader.CopyTo(writer, "/table", "/copy")
            Dim original(,) As Integer = Nothing, copied(,) As Integer = Nothing
            reader.ReadDataset("/table", original)
            ' The copy is read back through the H5Writer's own ReadDataset.
            writer.ReadDataset("/copy", copied)
            Assert.Equal(original, copied)
        End Using
    End Sub

    <Fact>
    Public Sub R15_ComparesTwoFiles()
        Dim first As String = PathOf("first.h5"), second As String = PathOf("second.h5"), third As String = PathOf("third.h5")
        For Each file As String In {first, second, third}
            Using writer As New H5Writer(file)
                ' The third file differs from the others only in the last value of /g/values, 4
                ' instead of 3.
                writer.WriteArray("/g/values", New Double() {1, 2, If(file = third, 4, 3)})
                writer.WriteArray("/g/h/table", New Integer(,) {{1, 2}})
            End Using
        Next
        ' Identical files pass without an exception.
        H5Reader.TestDifferences(first, second)
        ' A single differing value makes TestDifferences throw with the message "err".
        Assert.Equal("err", Assert.Throws(Of Exception)(Sub() H5Reader.TestDifferences(first, third)).Message)
    End Sub
End Class
