' Callback that returns a Stream for the given file path.
Imports System.IO
Public Delegate Function GetStreamCallback(ByVal filePath As String) As Stream
