''' <summary>
''' Contract for an object that hands back a ScriptValue on request.
''' </summary>
Public Interface IActionResultSender
    Function GetResult() As ScriptValue
End Interface
