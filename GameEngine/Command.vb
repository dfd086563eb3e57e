''' <summary>
''' Command signature: takes ScriptValue arguments as an array and returns one ScriptValue.
''' </summary>
Public Delegate Function CommandImpl(ByVal [params] As ScriptValue()) As ScriptValue
