Public Class SingleString
    Dim _dictionary As New Dictionary(Of String, String)

    Public Function GetFirstInstance(s As String) As String
        'This particular function is for use when we can't control the type of the range name on the worksheet/layer tag in the h5 file
        Dim LoadHeader = s
        ' TryGetValue replaces s with the stored instance, so equal strings always come back as
        ' one shared reference.
        If _dictionary.TryGetValue(LoadHeader, s) Then
            'If the return value is true, then return s, which contains the first instance of the load header
            Return s
        Else
            ' On first sight the string is stored as both key and value and becomes the shared
            ' instance.
            _dictionary.Add(LoadHeader, LoadHeader)
            Return LoadHeader
        End If

    End Function

End Class
