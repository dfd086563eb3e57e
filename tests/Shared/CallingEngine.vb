''' <summary>
''' The calling engine, ticked in 16 ms frames like the boot engine; a plug-in's engine runs as
''' its thread action. Run returns the value of the script's Main.
''' </summary>
Friend Class CallingEngine
    Inherits Global.BWV1048.AppActionEngine

    Public Sub New(ByVal script As Global.GameEngine.ModuleInfo, ByVal ParamArray args As Global.GameEngine.ScriptValue())
        MyBase.New(Nothing, Nothing, script, args)
    End Sub

    Public Function Run(ByVal maxFrames As Integer) As Global.GameEngine.ScriptValue
        For i As Integer = 1 To maxFrames
            If Not HasProcess Then Return DirectCast(Me, Global.GameEngine.IActionResultSender).GetResult()
            TickAllProcess(TimeSpan.FromMilliseconds(16))
            MyBase.Tick(TimeSpan.FromMilliseconds(16))
            ' The area engine's block loader works on its own thread.
            System.Threading.Thread.Sleep(1)
        Next
        Throw New TimeoutException()
    End Function
End Class
