''' <summary>
''' Binds a ScriptEngine through SetTarget and exposes commands by name as CommandImpl delegates.
''' </summary>
Public Interface IHasCommand
    Sub SetTarget(ByVal obj As ScriptEngine)
    Function GetCommandMap() As IDictionary(Of String, CommandImpl)
End Interface
