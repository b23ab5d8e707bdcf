''' <summary>
''' Base of a cached block of a dataset. Every read of the block renews its access date, and
''' CleanIfNeeded evicts the blocks with the oldest dates first.
''' </summary>
Public MustInherit Class Chunk(Of T)
    Private _lastAccessed As Date = Date.Now

    Public Function GetLastAccessedDate() As Date
        Return _lastAccessed
    End Function

    Protected Sub Touch()
        _lastAccessed = Date.Now
    End Sub
End Class
