Imports GameEngine

''' <summary>
''' Gives scripts the command StdAreaEngineActionInArea.AreaEngineStarter.Start(args...): it runs
''' Area/Area.txt in a new AreaEngine as a thread action of the calling engine, with args for its
''' Main. Data must be loaded first (TheBeginning).
''' </summary>
Public Class AreaEngineStarter
    Implements IHasCommand

    Private myTarget As ScriptEngine = Nothing
    Private Sub SetTarget(ByVal obj As ScriptEngine) Implements IHasCommand.SetTarget
        myTarget = obj
    End Sub

    Private Function cmdStart(ByVal params() As ScriptValue) As ScriptValue
        myTarget.RegisterThreadAction(New AreaEngine(AddressOf myTarget.UnregisterThreadAction, myTarget, params))
        Return String.Empty
    End Function

    Private Function GetCommandMap() As IDictionary(Of String, CommandImpl) Implements IHasCommand.GetCommandMap
        Dim result As New Dictionary(Of String, CommandImpl)
        result.Add("Start", AddressOf cmdStart)
        Return result
    End Function
End Class
