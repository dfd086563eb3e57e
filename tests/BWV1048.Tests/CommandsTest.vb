' The program's start, the current folder and the game's tables are process-wide, so the tests
' of this assembly run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Jobs 5 to 10, the script commands of the running program: each test runs the program's own
''' start (MyFire) in a copy of the sample game whose Boot/Boot.txt is a script of CommandScripts,
''' then ticks and renders the program frame by frame as its main loop does, pressing keys through
''' the window's key events. The scripts hand their results back with Trace. Needs an X display
''' (xvfb-run in CI).
''' </summary>
Public Class CommandsTest
    Implements IDisposable

    Private Const Flags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static
    ' One folder for every test: the plug-in loaded from its Plugin folder stays the same assembly.
    Private Shared ReadOnly GameDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CommandsGame")

    Private Class LogListener
        Inherits TraceListener
        Public ReadOnly Lines As New List(Of String)
        Public Overrides Sub Write(ByVal message As String)
        End Sub
        Public Overrides Sub WriteLine(ByVal message As String)
            SyncLock Lines
                Lines.Add(message)
            End SyncLock
        End Sub
    End Class

    Private ReadOnly myLog As New LogListener()
    Private ReadOnly myOldDir As String = Environment.CurrentDirectory
    Private myGame As Johan_Sebastian_Bach

    Public Sub New()
        Trace.Listeners.Add(myLog)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
        Trace.Listeners.Remove(myLog)
    End Sub

#Region "The program, ticked by the test"
    ''' <summary>
    ''' A fresh copy of the sample game with fixed heroes and gold, and StdUtilLib as its only
    ''' plug-in.
    ''' </summary>
    Private Shared Sub PrepareGame()
        If Directory.Exists(GameDir) Then Directory.Delete(GameDir, True)
        Dim sample As String = ProgramKernel.FindSampleGame()
        ProgramTest.CopyFolder(sample, GameDir)
        Directory.CreateDirectory(Path.Combine(GameDir, "Plugin"))
        File.Copy(Path.Combine(sample, "Plugin", "StdUtilLib.dll"), Path.Combine(GameDir, "Plugin", "StdUtilLib.dll"))
        File.WriteAllText(Path.Combine(GameDir, "Hero.ini"), String.Join(vbLf, "[Hero1]", "Name=Alice", "HP=30", "[Hero2]", "Name=Bob", "HP=25", "[Hero3]", "Name=Carol", "HP=20", ""))
        File.WriteAllText(Path.Combine(GameDir, "GameInfo.ini"), "[GameInfo]" & vbLf & "Gold=100" & vbLf)
    End Sub

    Private Function GameField(ByVal name As String) As Object
        Return GetType(Johan_Sebastian_Bach).GetField(name, Flags).GetValue(myGame)
    End Function

    ''' <summary>
    ''' Starts the program the way Main does, up to its main loop, with the script as Boot/Boot.txt.
    ''' </summary>
    Private Sub Start(ByVal script As String, Optional ByVal fresh As Boolean = True)
        If fresh Then PrepareGame()
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CommandScripts", script), Path.Combine(GameDir, "Boot", "Boot.txt"), True)
        Environment.CurrentDirectory = GameDir
        myGame = CType(Activator.CreateInstance(GetType(Johan_Sebastian_Bach), Flags, Nothing, New Object() {Nothing}, Nothing), Johan_Sebastian_Bach)
        GetType(Johan_Sebastian_Bach).GetField("globalInstance", Flags).SetValue(Nothing, myGame)
        GetType(Johan_Sebastian_Bach).GetMethod("MyFire", Flags).Invoke(myGame, Nothing)
    End Sub

    Private Sub [Stop]()
        If myGame IsNot Nothing Then
            GetType(Johan_Sebastian_Bach).GetMethod("MyExtinguisher", Flags).Invoke(myGame, Nothing)
            GetType(Johan_Sebastian_Bach).GetField("globalInstance", Flags).SetValue(Nothing, Nothing)
            myGame = Nothing
        End If
        Environment.CurrentDirectory = myOldDir
    End Sub

    ''' <summary>One frame of the main loop: a 16 ms tick and a render.</summary>
    Private Sub Frame(Optional ByVal count As Integer = 1)
        For i As Integer = 1 To count
            myGame.Tick(TimeSpan.FromMilliseconds(16))
            myGame.Render(Nothing)
            Thread.Sleep(1)
        Next
    End Sub

    Private Function LogLines() As String()
        SyncLock myLog.Lines
            Return myLog.Lines.ToArray()
        End SyncLock
    End Function

    ''' <summary>Runs frames until the scripts traces a line starting with text; returns it.</summary>
    Private Function RunUntil(ByVal text As String) As String
        Dim until As DateTime = DateTime.Now.AddSeconds(30)
        Do
            Dim line As String = LogLines().FirstOrDefault(Function(l) l.StartsWith(text))
            If line IsNot Nothing Then Return line
            Frame()
        Loop While DateTime.Now < until
        Throw New Xunit.Sdk.XunitException("No trace '" & text & "' in: " & String.Join(" | ", LogLines()))
    End Function

    Private Sub Key(ByVal down As Boolean, ByVal k As Keys)
        Dim window As Form = CType(GetType(Johan_Sebastian_Bach).GetProperty("myAppWindow", Flags).GetValue(myGame, Nothing), Form)
        GetType(Control).GetMethod(If(down, "OnKeyDown", "OnKeyUp"), Flags).Invoke(window, New Object() {New KeyEventArgs(k)})
    End Sub

    ''' <summary>Each key is held for three frames and released for three.</summary>
    Private Sub Press(ByVal ParamArray keys As Keys())
        For Each k As Keys In keys
            Key(True, k)
            Frame(3)
            Key(False, k)
            Frame(3)
        Next
    End Sub

    ''' <summary>A pixel of the last rendered frame (the renderer's back buffer).</summary>
    Private Function Pixel(ByVal x As Integer, ByVal y As Integer) As Color
        Dim target As Object = GetType(Renderer).GetField("backBuffer", Flags).GetValue(GameField("myRenderer"))
        Return CType(GetType(RenderTarget).GetField("Bitmap", Flags).GetValue(target), Bitmap).GetPixel(x, y)
    End Function

    ''' <summary>The running boot engine, the program's first action.</summary>
    Private Function BootEngine() As AppActionEngine
        Dim actions As GameEngine.Action() = CType(GetType(GameEngine.Action).GetMethod("GetRegisteredActions", Flags).Invoke(myGame, Nothing), GameEngine.Action())
        Return actions.OfType(Of AppActionEngine)().First()
    End Function

    ''' <summary>The lines shown by the message window the boot script waits on.</summary>
    Private Function MessageLines() As String
        Dim thread As Object = CType(GetType(ScriptEngine).GetMethod("GetAllThreads", Flags).Invoke(BootEngine(), Nothing), Array).GetValue(0)
        Dim window As Object = CType(thread.GetType().GetField("myAction", Flags).GetValue(thread), IEnumerable(Of GameEngine.Action)).First()
        Return String.Join("|", CType(GetType(ActionMessageWindow).GetField("myCurrent", Flags).GetValue(window), List(Of String)))
    End Function

    Private Shared Sub AssertNear(ByVal expected As Double, ByVal actual As Double, ByVal tolerance As Double)
        Assert.True(Math.Abs(expected - actual) <= tolerance, String.Format("expected {0} +- {1}, got {2}", expected, tolerance, actual))
    End Sub
#End Region

    <Fact>
    Public Sub Job5_TextWindowsAnswerTheKeysAndReturnTheChoice()
        Start("TextWindows.txt")
        Frame(5)
        Press(Keys.Return)
        ' The first page asked for a key; the second page is shown now.
        Assert.DoesNotContain("msg", LogLines())
        Press(Keys.Return)
        RunUntil("msg")
        ' The text after a new-page mark starts the next page; one character after a keep-page
        ' mark on the last line still waits for a key.
        Assert.Equal("left", MessageLines())
        Press(Keys.Return)
        Assert.Equal("right|end", MessageLines())
        Press(Keys.Return)
        Assert.Equal("right|end!", MessageLines())
        Press(Keys.Return)
        RunUntil("pages")
        ' MsgEx's callback runs after its last line, and its result is the window's.
        Assert.Equal("msgex 42", RunUntil("msgex"))
        Press(Keys.Down, Keys.Down, Keys.Up, Keys.Down, Keys.Return)
        Assert.Equal("picked 3 30 p", RunUntil("picked"))
        Assert.Equal("listbox 3", RunUntil("listbox"))
        Press(Keys.Escape, Keys.Down, Keys.Return)
        Assert.Equal("dialog 0 2", RunUntil("dialog"))
        ' The input box opens while Return is still held, which it does not take as OK.
        ' A, B, C allowed, three at most; Right repeats the character at the cursor: Down B,
        ' Right BB, Right BBB, Right (full), Up BBA.
        Press(Keys.Down, Keys.Right, Keys.Right, Keys.Right, Keys.Up, Keys.Return)
        Assert.Equal("input BBA", RunUntil("input"))
        RunUntil("info")
        Frame(2)
        ' Both windows are drawn in the window colour (0xC0000080 over black).
        For Each p As Color In {Pixel(280, 130), Pixel(280, 330)}
            AssertNear(96, p.B, 4)
        Next
        Press(Keys.Escape)
        RunUntil("closed")
        Frame(2)
        Assert.Equal(Color.Black.ToArgb(), Pixel(280, 130).ToArgb())
        Assert.Equal(Color.Black.ToArgb(), Pixel(280, 330).ToArgb())
    End Sub

    <Fact>
    Public Sub Job6_PicturesFadeInAndOutToTheirMaskAlphaAndTheLightReachesItsColour()
        Start("Pictures.txt")
        Dim tex As PropertyInfo = GetType(TextureInfo).GetProperty("RawTexture", Flags)
        Dim title As TextureInfo = ElementArray(Of TextureInfo).Global("Title")
        Dim source As Color
        Using bmp As New Bitmap(Path.Combine(GameDir, "Image", "Title.png"))
            source = bmp.GetPixel(61, 51)
        End Using

        RunUntil("shown")
        Frame()
        Assert.NotNull(tex.GetValue(title, Nothing))
        ' Mask alpha 0x80: the picture is drawn at half opacity over black.
        AssertNear(source.R * 128 / 255, Pixel(32, 32).R, 3)
        AssertNear(source.G * 128 / 255, Pixel(32, 32).G, 3)
        RunUntil("hidden")
        Frame()
        Assert.Equal(Color.Black.ToArgb(), Pixel(32, 32).ToArgb())

        RunUntil("label")
        Frame()
        Dim lit As Func(Of Boolean) = Function() Enumerable.Range(0, 100).Any(Function(x) Pixel(x, 110).R > 200)
        Assert.True(lit())
        RunUntil("label gone")
        Frame()
        Assert.False(lit())

        Dim light As FieldInfo = GetType(AppActionEngine).GetField("myLight", Flags)
        RunUntil("light")
        Assert.Equal(Color.FromArgb(128, 0, 0, 255).ToArgb(), CType(light.GetValue(BootEngine()), Color).ToArgb())
        RunUntil("reset")
        Assert.Equal(Color.Empty, CType(light.GetValue(BootEngine()), Color))

        RunUntil("unloaded")
        Assert.Null(tex.GetValue(title, Nothing))
    End Sub

    <Fact>
    Public Sub Job7_SoundsLoadAndMusicFadesThroughTheSilentAudio()
        Start("Sound.txt")
        Dim select1 As SoundInfo = ElementArray(Of SoundInfo).Global("Select")
        Dim bgm As FieldInfo = GetType(AppActionEngine).GetField("myBGMInstance", Flags)

        RunUntil("loaded")
        Assert.NotNull(select1.RawSound)
        RunUntil("unloaded")
        Assert.Null(select1.RawSound)

        RunUntil("half")
        Dim music As AudioObject = CType(bgm.GetValue(Nothing), AudioObject)
        AssertNear(0.5, music.GetVolume(), 0.1)
        RunUntil("full")
        Assert.Equal(1.0F, music.GetVolume())
        ' The same track again keeps playing at the volume set.
        RunUntil("volume")
        Assert.Same(music, bgm.GetValue(Nothing))
        AssertNear(0.3, music.GetVolume(), 0.001)
        RunUntil("stopping")
        Assert.Null(bgm.GetValue(Nothing))
        AssertNear(0.5, music.GetVolume(), 0.1)
        RunUntil("stopped")
        Assert.Equal(0.0F, music.GetVolume())
        ' New music while the old one still fades out ends the old one at once.
        RunUntil("again")
        music = CType(bgm.GetValue(Nothing), AudioObject)
        RunUntil("replaced")
        Assert.Equal(0.0F, music.GetVolume())
    End Sub

    <Fact>
    Public Sub Job8_DataChangedSavedAndLoadedFromTheSlotAfterARestart()
        Start("Data.txt")
        Assert.Equal("gold 100", RunUntil("gold"))
        Assert.Equal("data Zed Zed 99 250", RunUntil("data"))
        Assert.Equal("saved 3 Zed's game [a=b]", RunUntil("saved"))
        Dim slot As String = Path.Combine(GameDir, "Saved", "Slot3")
        Assert.Contains("Note=Zed's game [a=b]", File.ReadAllLines(Path.Combine(slot, "Header.ini")))
        Assert.Contains("Gold=250", File.ReadAllLines(Path.Combine(slot, "GameInfo.ini")))
        Dim heros As String() = File.ReadAllLines(Path.Combine(slot, "Hero.ini"))
        Assert.Contains("Name=Zed", heros)
        Assert.Contains("HP=25", heros)
        Assert.Contains("HP=99", heros)
        [Stop]()

        ' Tags match without regard to case, also between the slot's files and the data before.
        File.WriteAllText(Path.Combine(slot, "Hero.ini"), String.Join(vbLf, heros).Replace("[Hero2]", "[HERO2]"))
        Start("DataReload.txt", False)
        Assert.Equal("header Zed's game [a=b]", RunUntil("header"))
        Assert.Equal("slot0 100 Alice", RunUntil("slot0"))
        Assert.Equal("slot3 250 Zed 25 99", RunUntil("slot3"))
    End Sub

    <Fact>
    Public Sub Job9_PartyHeroesAddedReorderedAndRemovedTakeTheirPlaces()
        Start("Party.txt")
        Assert.Equal("added 123", RunUntil("added"))
        Assert.Equal("order 123 -1", RunUntil("order"))
        Assert.Equal("removed 202", RunUntil("removed"))
        ' Each new hero stood one step behind the last; Hero3 now leads in Hero1's place and
        ' Hero2 took the removed Hero1's second place.
        Assert.Equal(0, ElementArray(Of Hero).Global("Hero3").Bounds.Y.Source)
        Assert.Equal(-32, ElementArray(Of Hero).Global("Hero2").Bounds.Y.Source)
    End Sub

    <Fact>
    Public Sub Job10_InputStateFollowsTheMappedKeys()
        Start("Input.txt")
        RunUntil("mapped")
        Key(True, Keys.Space)
        Key(True, Keys.A)
        ' Inputs 1 and 3 (bits 0 and 2); Space down, B up; no joystick here.
        Assert.Equal("state 5 -1 0 0", RunUntil("state"))
        Key(False, Keys.Space)
        Key(False, Keys.A)
    End Sub

    <Fact>
    Public Sub Job11_TabDoublesSpeedAltEnterTogglesFullScreenAltF4Closes()
        Start("WindowKeys.txt")
        Dim window As Form = CType(GetType(Johan_Sebastian_Bach).GetProperty("myAppWindow", Flags).GetValue(myGame, Nothing), Form)
        window.Show()
        RunUntil("started")
        ' Sleep(1000) takes 63 frames of 16 ms, about half of that with Tab held.
        Key(True, Keys.Tab)
        Dim frames As Integer = 0
        Do Until LogLines().Contains("slept")
            Frame()
            frames += 1
        Loop
        Key(False, Keys.Tab)
        AssertNear(32, frames, 2)

        ' Alt+Enter recreates the renderer full screen with the loaded textures, and back.
        Dim tex As PropertyInfo = GetType(TextureInfo).GetProperty("RawTexture", Flags)
        Dim title As TextureInfo = ElementArray(Of TextureInfo).Global("Title")
        Dim oldTexture As Object = tex.GetValue(title, Nothing)
        Dim windowed As Object = GameField("myRenderer")
        Key(True, Keys.Alt Or Keys.Enter)
        Assert.True(CBool(GameField("myFullScreen")))
        Assert.NotSame(windowed, GameField("myRenderer"))
        Assert.NotNull(tex.GetValue(title, Nothing))
        Assert.NotSame(oldTexture, tex.GetValue(title, Nothing))
        Key(True, Keys.Alt Or Keys.Enter)
        Assert.False(CBool(GameField("myFullScreen")))
        Assert.NotNull(tex.GetValue(title, Nothing))
        Frame()

        ' Alt+F4 closes the window, which ends the main loop.
        Key(True, Keys.Alt Or Keys.F4)
        Assert.True(CBool(GetType(GameEngineKernel).GetField("myEndOfTheWorld", Flags).GetValue(myGame)))
    End Sub

    <Fact>
    Public Sub CommandErrorsReachTheScriptsHandler()
        Start("Errors.txt")
        RunUntil("end")
        Dim errors As String() = LogLines().Where(Function(l) l.StartsWith("error ")).ToArray()
        Assert.DoesNotContain(LogLines(), Function(l) l.StartsWith("no error"))
        Assert.Equal(4, errors.Length)
        ' SaveGame takes slots 1 to 10 only and writes nothing for others.
        Assert.Contains("スロット番号が不正です", errors(0))
        Assert.Contains("スロット番号が不正です", errors(1))
        Assert.Equal({"Header.ini"}, Directory.GetFiles(Path.Combine(GameDir, "Saved", "Slot0")).Select(Function(f) Path.GetFileName(f)).ToArray())
        Assert.False(Directory.Exists(Path.Combine(GameDir, "Saved", "Slot11")))
        ' An unknown texture tag, and GetInfo of an unknown tag.
        Assert.Contains("Nope", errors(2))
        Assert.StartsWith("error The given key", errors(3))
    End Sub
End Class
