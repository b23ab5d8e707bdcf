''' <summary>
''' Shape of one cached dataset. A class, so that ValidateDatasetDimensions can change the object
''' that it is given.
''' </summary>
Public Class DatasetParameters
    Public Name As String
    Public Dimensions As Long()
    Public ChunkDimensions As Long()
    Public BytesPerChunk As Integer
End Class
