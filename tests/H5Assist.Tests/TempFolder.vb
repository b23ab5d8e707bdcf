' HDF5's serial library is not thread-safe, so test classes run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Base of the test classes: a temporary folder of its own for each test, deleted afterwards.
''' </summary>
Public MustInherit Class TempFolder
    Implements IDisposable

    Private ReadOnly _folder As String = Directory.CreateTempSubdirectory("h5assist").FullName

    Protected Function PathOf(name As String) As String
        Return Path.Combine(_folder, name)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_folder, True)
    End Sub
End Class
