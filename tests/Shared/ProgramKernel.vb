''' <summary>
''' The program's kernel without its window: Start loads the plug-ins in Plugin/ and
''' ElementTypeInfo.ini of the current folder, as the program's start does first, and starts the
''' frame timer; Stop ends the timer.
''' </summary>
Friend Class ProgramKernel
    Inherits Global.GameEngine.GameEngineKernel

    Public Sub New()
        MyBase.New(Nothing)
    End Sub

    Public Sub Start()
        Fire()
    End Sub

    Public Sub [Stop]()
        Extinguish()
    End Sub
End Class
