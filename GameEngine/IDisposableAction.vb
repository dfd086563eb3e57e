''' <summary>
''' Declares its own Dispose without inheriting IDisposable, so Using cannot take it.
''' </summary>
Public Interface IDisposableAction
    Sub Dispose()
End Interface
