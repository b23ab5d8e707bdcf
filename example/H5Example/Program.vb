''' <summary>
''' Writes a small HDF5 file with H5Writer, then reads it back with H5Reader and the row and column
''' caches, printing what it read.
''' </summary>
Module Program
    Private Const Group As String = "/measurements/daily"

    Function Main(args As String()) As Integer
        ' Exactly one argument is taken, the path of the file that is written and then read back;
        ' any other count prints the usage line and ends with exit code 2.
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: dotnet run --project example/H5Example -- FILE.h5")
            Return 2
        End If
        Dim file As String = args(0)

        ' The writer's Using block ends before any reader opens the same file, so the writer is
        ' disposed before reading starts.
        Using writer As New H5Writer(file)
            writer.CreateGroup(Group)
            writer.WriteArray(Group & "/temperatures", New Double(,) {{20.5, 21, 22.25}, {19.75, 20, 21.5}})
            writer.Create2dExtendibleDataset(Group & "/samples", GetType(Single), 2, 2)
            ' The two AddRows calls pass three rows of three values in all: 1 to 3, 4 to 6 and 7
            ' to 9.
            writer.AddRows(Group & "/samples", New Single(,) {{1, 2, 3}, {4, 5, 6}})
            writer.AddRows(Group & "/samples", New Single(,) {{7, 8, 9}})
            writer.WriteArray("/names", New String() {"north", "south", "east"})
            writer.WriteAttribute("/", "title", "H5Assist example")
            writer.WriteAttribute(Group & "/temperatures", "scale", 0.5)
        End Using

        Using reader As New H5Reader(file)
            For Each path As String In {"/", "/measurements", Group}
                Console.WriteLine("group " & path & ": subgroups [" & String.Join(", ", reader.GetGroupNames(path)) & "]")
                For Each name As String In reader.GetDatasetNames(path)
                    ' TrimEnd keeps the root from doubling its slash: for path "/" and name
                    ' "names" the result is "/names", not "//names", while "/measurements/daily"
                    ' and "samples" give "/measurements/daily/samples".
                    Dim dataset As String = path.TrimEnd("/"c) & "/" & name
                    Console.WriteLine("  dataset " & dataset & ": " & String.Join(" x ", reader.GetDatasetDimensions(dataset)) &
                                      " " & reader.GetDatasetType(dataset).Name)
                Next
            Next
            Dim temperatures(,) As Double = Nothing, names() As String = Nothing
            reader.ReadDataset(Group & "/temperatures", temperatures)
            reader.ReadDataset("/names", names)
            ' Cast flattens the 2 x 3 array row by row, so this prints 20.5, 21, 22.25, 19.75, 20,
            ' 21.5.
            Console.WriteLine(Group & "/temperatures: " & String.Join(", ", temperatures.Cast(Of Double)))
            Console.WriteLine("/names: " & String.Join(", ", names))
            Dim title As String = Nothing, scale As Double
            reader.ReadAttributeScalar("/", "title", title)
            reader.ReadAttributeScalar(Group & "/temperatures", "scale", scale)
            Console.WriteLine("attribute title of /: " & title)
            Console.WriteLine("attribute scale of " & Group & "/temperatures: " & scale)
        End Using

        ' The caches are given the file name, not the reader, which is already disposed at this
        ' point.
        Dim rows As New H5RowCache(Of Single)(file)
        Dim columns As New H5ColumnCache(Of Single)(file)
        Console.WriteLine("row 2 of " & Group & "/samples: " & String.Join(", ", rows.EnsureGetRow(Group & "/samples", 2)))
        Console.WriteLine("column 1 of " & Group & "/samples: " & String.Join(", ", columns.EnsureGetColumn(Group & "/samples", 1)))
        Return 0
    End Function
End Module
