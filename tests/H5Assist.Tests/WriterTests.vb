''' <summary>
''' W1 to W8: each job of H5Writer, checked by reading back what it wrote.
''' </summary>
Public Class WriterTests
    Inherits TempFolder

    <Fact>
    Public Sub W1_CreatesOrOpensForWriting()
        Dim file As String = PathOf("w1.h5")
        Using writer As New H5Writer(file)
            writer.WriteArray("/first", New Integer() {1})
        End Using
        ' With False as the third argument the file written above is kept rather than replaced, so
        ' /first is still found.
        Using writer As New H5Writer(file, True, False)
            Assert.True(writer.ExistsAsDataset("/first"))
        End Using
        ' The one-argument constructor starts the file afresh, so /first written earlier is gone;
        ' W4 shows the second argument switches compression.
        Using writer As New H5Writer(file)
            Assert.False(writer.ExistsAsDataset("/first"))
            writer.WriteArray("/second", New Integer() {2})
        End Using
        ' A second argument of False opens the file without write access. /second survives the
        ' open, and the write below must throw.
        Using writer As H5Writer = H5Writer.OpenWithPermissions(file, False)
            Assert.True(writer.ExistsAsDataset("/second"))
            Assert.Throws(Of Exception)(Sub() writer.WriteArray("/third", New Integer() {3}))
        End Using
        ' Write access plus DeleteExistingFile:=False lets /third be added while /second stays.
        Using writer As H5Writer = H5Writer.OpenWithPermissions(file, True, DeleteExistingFile:=False)
            writer.WriteArray("/third", New Integer() {3})
            Assert.True(writer.ExistsAsDataset("/second"))
        End Using
        ' Opening a path that was never created fails, and the message names that path.
        Dim missing As String = PathOf("missing.h5")
        Assert.Equal("Operation failed, does " & missing & " exist?", Assert.Throws(Of Exception)(Function() H5Writer.OpenWithPermissions(missing, False)).Message)
    End Sub

    <Fact>
    Public Sub W2_MakesAndRemovesObjects()
        Using writer As New H5Writer(PathOf("w2.h5"))
            ' One call creates every missing level, so /a and /a/b exist along with /a/b/c.
            writer.CreateGroup("/a/b/c")
            Assert.True(writer.ExistsAsGroup("/a"))
            Assert.True(writer.ExistsAsGroup("/a/b"))
            Assert.True(writer.ExistsAsGroup("/a/b/c"))
            writer.CreateGroup("/a/b/d")
            writer.WriteArray("/a/values", New Double() {1})
            ' Deleting /a/b takes out a group that holds child group d. Deleting /a/none and
            ' /nowhere/child, where the parent itself is missing, must not throw, or the test
            ' fails.
            writer.Delete("/a/values")
            writer.Delete("/a/b")
            writer.Delete("/a/none")
            writer.Delete("/nowhere/child")
            Assert.False(writer.ExistsAsDataset("/a/values"))
            Assert.False(writer.ExistsAsGroup("/a/b"))
            Assert.True(writer.ExistsAsGroup("/a"))
        End Using
    End Sub

    ''' <summary>Writes four values of T as a scalar and 1-D to 3-D attributes, then reads each back.</summary>
    Private Shared Sub AttributesRoundTrip(Of T)(writer As H5Writer, path As String, values As T())
        ' The four values fill a 2x2 array row by row, e.g. {1, -2, 3, MaxValue} becomes {{1, -2},
        ' {3, MaxValue}}; three holds the same values as 2x2x1.
        Dim two(,) As T = {{values(0), values(1)}, {values(2), values(3)}}
        Dim three(,,) As T = {{{values(0)}, {values(1)}}, {{values(2)}, {values(3)}}}
        ' values(3) is the extreme value in every caller (MaxValue or 255), so the scalar checks
        ' the top of each type's range.
        writer.WriteAttribute(path, "scalar", values(3))
        writer.WriteAttribute(path, "one", values)
        writer.WriteAttribute(path, "two", two)
        writer.WriteAttribute(path, "three", three)
        ' The reads fill these variables through ByRef parameters, so they start as Nothing or the
        ' default value.
        Dim scalar As T, one() As T = Nothing, readTwo(,) As T = Nothing, readThree(,,) As T = Nothing
        writer.ReadAttributeScalar(path, "scalar", scalar)
        writer.ReadAttribute(path, "one", one)
        writer.ReadAttribute(path, "two", readTwo)
        writer.ReadAttribute(path, "three", readThree)
        Assert.Equal(values(3), scalar)
        Assert.Equal(values, one)
        Assert.Equal(two, readTwo)
        Assert.Equal(three, readThree)
    End Sub

    <Fact>
    Public Sub W3_WritesAttributes()
        Using writer As New H5Writer(PathOf("w3.h5"))
            ' Writing /g/d also creates group /g, so attributes can be tested on a dataset, a
            ' group and the root "/".
            writer.WriteArray("/g/d", New Double() {0})
            AttributesRoundTrip(writer, "/g/d", New Integer() {1, -2, 3, Integer.MaxValue})
            AttributesRoundTrip(writer, "/g", New Long() {1, -2, 3, Long.MaxValue})
            AttributesRoundTrip(writer, "/", New Single() {1.5F, -2, 3, Single.MaxValue})
            AttributesRoundTrip(writer, "/g/d", New Double() {1.5, -2, 3, Double.MaxValue})
            AttributesRoundTrip(writer, "/g", New Byte() {1, 2, 3, 255})
            ' A second write to the same attribute name replaces the first, so "second" is read
            ' back.
            writer.WriteAttribute("/g/d", "text", "first")
            writer.WriteAttribute("/g/d", "text", "second")
            writer.WriteAttribute("/g", "texts", New String() {"a", "bcd"})
            ' The empty string in the 2-D table must round-trip as "" too.
            writer.WriteAttribute("/", "table", New String(,) {{"a", "bcd"}, {"ef", ""}})
            Assert.Equal("second", writer.TryReadStringAttributeScalar("/g/d", "text"))
            Assert.Equal({"a", "bcd"}, writer.TryReadStringAttribute1D("/g", "texts"))
            Dim table(,) As String = Nothing
            writer.ReadAttribute("/", "table", table)
            Assert.Equal(New String(,) {{"a", "bcd"}, {"ef", ""}}, table)
            ' An attribute on an object that does not exist is an error, not an implicit creation.
            Assert.Throws(Of Exception)(Sub() writer.WriteAttribute("/none", "text", "value"))
        End Using
    End Sub

    ''' <summary>Writes four values of T as 1-D to 3-D datasets under a new group, then reads each back.</summary>
    Private Shared Sub ArraysRoundTrip(Of T)(writer As H5Writer, values As T())
        ' Each element type gets its own group from its .NET name, e.g. "/Single/" or "/Int32/",
        ' so calls for different types never collide.
        Dim group As String = "/" & GetType(T).Name & "/"
        Dim two(,) As T = {{values(0), values(1)}, {values(2), values(3)}}
        Dim three(,,) As T = {{{values(0)}, {values(1)}}, {{values(2)}, {values(3)}}}
        writer.WriteArray(group & "one", values)
        writer.WriteArray(group & "two", two)
        writer.WriteArray(group & "three", three)
        Dim one() As T = Nothing, readTwo(,) As T = Nothing, readThree(,,) As T = Nothing
        writer.ReadDataset(group & "one", one)
        writer.ReadDataset(group & "two", readTwo)
        writer.ReadDataset(group & "three", readThree)
        Assert.Equal(values, one)
        Assert.Equal(two, readTwo)
        Assert.Equal(three, readThree)
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub W4_WritesWholeArrays(compress As Boolean)
        ' The same checks run with compression on and off.
        Using writer As New H5Writer(PathOf("w4.h5"), compress)
            ArraysRoundTrip(writer, New Single() {1.5F, -2, 3, Single.MaxValue})
            ArraysRoundTrip(writer, New Double() {1.5, -2, 3, Double.MaxValue})
            ArraysRoundTrip(writer, New Integer() {1, -2, 3, Integer.MaxValue})
            ArraysRoundTrip(writer, New Long() {1, -2, 3, Long.MaxValue})
            ArraysRoundTrip(writer, New Byte() {1, 2, 3, 255})
            writer.WriteArray("/words", New String() {"a", "bcd", ""})
            writer.WriteArray("/grid", New String(,) {{"a", "bcd"}, {"ef", ""}})
            ' This rewrites the 4-element /Int32/one from the Integer round trip with 2 elements,
            ' and reading back {7, 8} shows the old dataset was replaced.
            writer.WriteArray("/Int32/one", New Integer() {7, 8})
            Dim words() As String = Nothing, grid(,) As String = Nothing, ints() As Integer = Nothing
            writer.ReadDataset("/words", words)
            writer.ReadDataset("/grid", grid)
            writer.ReadDataset("/Int32/one", ints)
            Assert.Equal({"a", "bcd", ""}, words)
            Assert.Equal(New String(,) {{"a", "bcd"}, {"ef", ""}}, grid)
            Assert.Equal(New Integer() {7, 8}, ints)
            ' A compressed 1-D dataset reports one chunk dimension, and an uncompressed one
            ' reports none.
            Assert.Equal(If(compress, 1, 0), writer.GetChunkSize("/words").Length)
            Assert.Equal("Type not supported.", Assert.Throws(Of Exception)(Sub() writer.WriteArray("/flags", New Boolean() {True})).Message)
            ' A failed 3-D string write leaves the existing /words in place, as the next assertion
            ' checks.
            Assert.Equal("3D strings not supported", Assert.Throws(Of Exception)(Sub() writer.WriteArray("/words", New String(,,) {{{"a"}}})).Message)
            Assert.True(writer.ExistsAsDataset("/words"))
        End Using
    End Sub

    <Fact>
    Public Sub W5_W6_CreatesAndAppendsToExtendibleDatasets()
        Using writer As New H5Writer(PathOf("w5.h5"))
            writer.Create2dExtendibleDataset("/g/rows", GetType(Single), 2, 3)
            ' Rows are appended after whatever the dataset already holds; only the array's two
            ' rows end up in the dataset.
            writer.AddRows("/g/rows", New Single(,) {{1, 2, 3}, {4, 5, 6}}, 5)
            ' The count 1 appends only the first row. That row has two values for a three-column
            ' dataset, so its third cell keeps the Single fill, NaN.
            writer.AddRows("/g/rows", New Single(,) {{7, 8}, {0, 0}}, 1)
            Dim rows(,) As Single = Nothing
            writer.ReadDataset("/g/rows", rows)
            Assert.Equal(New Single(,) {{1, 2, 3}, {4, 5, 6}, {7, 8, Single.NaN}}, rows)
            ' The last argument picks the starting row. Writing two rows at row 2 replaces {7, 8,
            ' NaN} and adds a fourth row.
            writer.AddRows("/g/rows", New Single(,) {{9, 9, 9}, {10, 10, 10}}, 2, 2)
            writer.ReadDataset("/g/rows", rows)
            Assert.Equal(New Single(,) {{1, 2, 3}, {4, 5, 6}, {9, 9, 9}, {10, 10, 10}}, rows)
            ' Asking for 3 rows from a one-row array throws, and the reread below shows the
            ' dataset unchanged.
            Assert.Equal("Err: You're trying to write more rows than your array contains.", Assert.Throws(Of Exception)(Sub() writer.AddRows("/g/rows", New Single(,) {{0, 0, 0}}, 3, 0)).Message)
            writer.ReadDataset("/g/rows", rows)
            Assert.Equal(New Single(,) {{1, 2, 3}, {4, 5, 6}, {9, 9, 9}, {10, 10, 10}}, rows)

            writer.Create2dExtendibleDataset("/columns", GetType(Integer), 2, 2)
            ' Columns are appended. The second call brings three rows, which grows the dataset to
            ' 3 rows, and the first column's new cell gets Integer.MinValue.
            writer.AddColumns("/columns", New Integer(,) {{1}, {2}})
            writer.AddColumns("/columns", New Integer(,) {{3}, {4}, {5}})
            Dim columns(,) As Integer = Nothing
            writer.ReadDataset("/columns", columns)
            Assert.Equal(New Integer(,) {{1, 3}, {2, 4}, {Integer.MinValue, 5}}, columns)

            writer.Create2dExtendibleDataset("/bytes", GetType(Byte), 1, 2)
            ' The one-value row leaves its second cell at 0, the fill for Byte.
            writer.AddRows("/bytes", New Byte(,) {{1, 2}})
            writer.AddRows("/bytes", New Byte(,) {{3}})
            Dim bytes(,) As Byte = Nothing
            writer.ReadDataset("/bytes", bytes)
            Assert.Equal(New Byte(,) {{1, 2}, {3, 0}}, bytes)

            writer.Create1dExtendibleDataset("/elements", GetType(Long), 2)
            writer.AddElements("/elements", New Long() {1, 2, 3})
            ' The count 1 appends only 4 of {4, 5}, giving {1, 2, 3, 4}.
            writer.AddElements("/elements", New Long() {4, 5}, 1)
            Dim elements() As Long = Nothing
            writer.ReadDataset("/elements", elements)
            Assert.Equal(New Long() {1, 2, 3, 4}, elements)
            writer.Create2dExtendibleDataset("/doubles", GetType(Double), 1, 2)
            ' The second column has two rows, so the first column's second cell is NaN for Double.
            writer.AddColumns("/doubles", New Double(,) {{1}})
            writer.AddColumns("/doubles", New Double(,) {{2}, {3}})
            Dim doubles(,) As Double = Nothing
            writer.ReadDataset("/doubles", doubles)
            Assert.Equal(New Double(,) {{1, 2}, {Double.NaN, 3}}, doubles)

            writer.Create1dExtendibleStringDataset("/words", 2, 5)
            writer.AddStringElements("/words", {"ab", "cde"})
            ' Only "f" is appended from {"f", "g", "h"}, and "i" follows it.
            writer.AddStringElements("/words", {"f", "g", "h"}, 1)
            writer.AddStringElements("/words", {"i"}, 2)
            Dim words() As String = Nothing
            writer.ReadDataset("/words", words)
            Assert.Equal({"ab", "cde", "f", "i"}, words)
            writer.Create2dExtendibleStringDataset("/grid", 1, 2, 4)
            ' Here the count is 3, yet only the array's one row is added. The next call's count of
            ' 1 appends {"cc", "dd"} but not {"x", "y"}.
            writer.AddStringRows("/grid", New String(,) {{"a", "b"}}, 3)
            writer.AddStringRows("/grid", New String(,) {{"cc", "dd"}, {"x", "y"}}, 1)
            Dim grid(,) As String = Nothing
            writer.ReadDataset("/grid", grid)
            Assert.Equal(New String(,) {{"a", "b"}, {"cc", "dd"}}, grid)

            ' Appending Double rows to a Single dataset is refused by name. The next lines check
            ' the same for Integer into Long and Long into Integer, and a missing path in AddRows.
            Assert.Equal("Incorrect Type in /g/rows.", Assert.Throws(Of Exception)(Sub() writer.AddRows("/g/rows", New Double(,) {{1}})).Message)
            Assert.Equal("Incorrect Type in /elements.", Assert.Throws(Of Exception)(Sub() writer.AddElements("/elements", New Integer() {1})).Message)
            Assert.Equal("/none not found in AddRows", Assert.Throws(Of Exception)(Sub() writer.AddRows("/none", New Single(,) {{1}})).Message)
            Assert.Equal("Incorrect Type in /columns.", Assert.Throws(Of Exception)(Sub() writer.AddColumns("/columns", New Long(,) {{1}})).Message)
        End Using
    End Sub

    <Fact>
    Public Sub W7_Flushes()
        Dim file As String = PathOf("w7.h5"), copy As String = PathOf("copy.h5")
        Using writer As New H5Writer(file)
            writer.WriteArray("/values", New Double() {1, 2, 3})
            ' Flushing while the writer is still open must put the data on disk for the copy below
            ' to contain it.
            writer.Flush()
            ' HDF5 locks the file while it is open, which .NET's own copy respects, so another process copies it.
            Process.Start("cp", {file, copy}).WaitForExit()
        End Using
        ' Reading {1, 2, 3} from the copy proves the flushed data had reached the file before it
        ' was closed.
        Using reader As New H5Reader(copy)
            Dim values() As Double = Nothing
            reader.ReadDataset("/values", values)
            Assert.Equal(New Double() {1, 2, 3}, values)
        End Using
    End Sub

    <Fact>
    Public Sub W8_SqueezesAFile()
        Dim source As String = PathOf("source.h5"), squeezed As String = PathOf("squeezed.h5")
        Using writer As New H5Writer(source)
            writer.WriteArray("/g/h/values", New Double() {1, 2})
            writer.WriteArray("/kept", New Integer() {3})
            writer.WriteArray("/deleted", New Integer() {4})
            writer.WriteAttribute("/", "title", "squeeze")
            writer.WriteAttribute("/", "sizes", New Long(,) {{1, 2}})
            ' A deleted dataset is present in the source history, so the squeezed file shows
            ' whether it is carried over.
            writer.Delete("/deleted")
        End Using
        ' Squeeze writes a second file from the closed source. TestDifferences must return without
        ' throwing for the test to pass.
        H5Writer.Squeeze(source, squeezed)
        H5Reader.TestDifferences(source, squeezed)
        Using reader As New H5Reader(squeezed)
            ' Only /kept remains at the root, /deleted is not carried over, and group g is kept.
            Assert.Equal({"kept"}, reader.GetDatasetNames("/"))
            Assert.Equal({"g"}, reader.GetGroupNames("/"))
            Assert.Equal("squeeze", reader.TryReadStringAttributeScalar("/", "title"))
            Dim sizes(,) As Long = Nothing, kept() As Integer = Nothing
            ' The 2-D Long attribute on the root survives the squeeze with its 1x2 shape.
            reader.ReadAttribute("/", "sizes", sizes)
            reader.ReadDataset("/kept", kept)
            Assert.Equal(New Long(,) {{1, 2}}, sizes)
            Assert.Equal(New Integer() {3}, kept)
        End Using
    End Sub
End Class
