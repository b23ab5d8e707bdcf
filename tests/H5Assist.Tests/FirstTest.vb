''' <summary>
''' Writes a 2 x 3 Double dataset under /data/values with a scalar Double attribute, then reopens
''' the file and checks that both read back equal.
''' </summary>
Public Class FirstTest
    Inherits TempFolder

    <Fact>
    Public Sub WritesA2DDatasetAndAnAttributeAndReadsThemBack()
        Dim file As String = PathOf("first.h5")
        Dim written(,) As Double = {{1.5, 2.5, 3.5}, {4.5, 5.5, 6.5}}
        Using writer As New H5Writer(file)
            writer.WriteArray("/data/values", written)
            writer.WriteAttribute("/data/values", "scale", 0.25)
        End Using

        Using reader As New H5Reader(file)
            Dim values(,) As Double = Nothing
            reader.ReadDataset("/data/values", values)
            Assert.Equal(written, values)
            Dim scale As Double
            ' The attribute value comes back through the ByRef scale argument.
            reader.ReadAttributeScalar("/data/values", "scale", scale)
            Assert.Equal(0.25, scale)
        End Using
    End Sub
End Class
