''' <summary>
''' Exposes an interface of information to any H5Cache class.
''' </summary>
Public Interface IH5Cache
    ''' <summary>
    ''' Non-generic, so callers can use any cache without knowing its element type.
    ''' </summary>
    Sub VerifyFileDate()
    Sub Clear()
End Interface
