''' <summary>
''' Contract for an object that accepts a ScriptValue through SetResult.
''' </summary>
Public Interface IActionResultReceiver
    Sub SetResult(ByVal state As ScriptValue)
End Interface
