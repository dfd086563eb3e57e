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

    ''' <summary>
    ''' The sample game folder, found upwards from the test's output folder.
    ''' </summary>
    Public Shared Function FindSampleGame() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until System.IO.Directory.Exists(System.IO.Path.Combine(dir, "SampleGame"))
            dir = System.IO.Path.GetDirectoryName(dir.TrimEnd(System.IO.Path.DirectorySeparatorChar))
        Loop
        Return System.IO.Path.Combine(dir, "SampleGame")
    End Function
End Class
