''' <summary>
''' The game program started the way a player starts it: BWV1048.exe run by mono in a copy of the
''' sample game folder whose boot script is replaced (needs an X display; xvfb-run in CI); and
''' SystemInfo read the way the program reads it.
''' </summary>
Public Class ProgramTest

    ''' <summary>
    ''' Copies the game folder without its Plugin folder, which is build output.
    ''' </summary>
    Friend Shared Sub CopyFolder(ByVal src As String, ByVal dest As String)
        Directory.CreateDirectory(dest)
        For Each f As String In Directory.GetFiles(src)
            File.Copy(f, Path.Combine(dest, Path.GetFileName(f)))
        Next
        For Each d As String In Directory.GetDirectories(src)
            If Path.GetFileName(d) <> "Plugin" Then CopyFolder(d, Path.Combine(dest, Path.GetFileName(d)))
        Next
    End Sub

    Private Shared Function NewTempDir() As String
        Return Path.Combine(Path.GetTempPath(), "BWV1048Tests" & Guid.NewGuid().ToString("N"))
    End Function

    ''' <summary>
    ''' Copies the sample game with its own hero (heroData added to Hero1), game info and boot
    ''' script, and starts the program in the copy.
    ''' </summary>
    Private Shared Function StartGame(ByVal gameDir As String, ByVal heroData As String, ByVal ParamArray bootScript As String()) As Process
        CopyFolder(ProgramKernel.FindSampleGame(), gameDir)
        ' Plugin is build output; the start needs the folder even when nothing is built into it.
        Directory.CreateDirectory(Path.Combine(gameDir, "Plugin"))
        File.WriteAllText(Path.Combine(gameDir, "Hero.ini"), "[Hero1]" & vbLf & "Name=Alice" & vbLf & "HP=30" & vbLf & heroData)
        File.WriteAllText(Path.Combine(gameDir, "GameInfo.ini"), "[GameInfo]" & vbLf & "Gold=100" & vbLf)
        File.WriteAllText(Path.Combine(gameDir, "Boot", "Boot.txt"), String.Join(vbLf, bootScript) & vbLf)
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BWV1048.exe") & """")
        psi.WorkingDirectory = gameDir
        psi.UseShellExecute = False
        Return Process.Start(psi)
    End Function

    ''' <summary>
    ''' Log.txt as far as written; the program keeps it open for writing while it runs.
    ''' </summary>
    Private Shared Function ReadLog(ByVal gameDir As String) As String()
        Using s As New FileStream(Path.Combine(gameDir, "Log.txt"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite), _
              r As New StreamReader(s)
            Return r.ReadToEnd().Split(New Char() {ControlChars.Lf}).Select(Function(l) l.TrimEnd(ControlChars.Cr)).ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Waits until the log holds the line, then ends the program, which may still be waiting
    ''' in the error message box.
    ''' </summary>
    Private Shared Function WaitForLogLine(ByVal p As Process, ByVal gameDir As String, ByVal line As String) As String()
        Dim log As String() = New String() {}
        Dim until As DateTime = DateTime.Now.AddSeconds(60)
        Do While DateTime.Now < until
            If File.Exists(Path.Combine(gameDir, "Log.txt")) Then
                log = ReadLog(gameDir)
                If log.Contains(line) Then Exit Do
            End If
            Threading.Thread.Sleep(200)
        Loop
        If Not p.HasExited Then p.Kill()
        Return log
    End Function

    <Fact>
    Public Sub Job2_TheBootScriptRunsOnTheLoadedDataAndItsEndEndsTheProgram()
        Dim dir As String = NewTempDir()
        Try
            Using p As Process = StartGame(dir, String.Empty, _
                "Sub Main()", _
                "    TheBeginning(0, """")", _
                "    Trace(""Hero "", GetInfo(""Hero1"", ""Name""), "" HP "", GetInfo(""Hero1"", ""HP"") * 2, "" gold "", GetGameInfo(""Gold""))", _
                "End Sub")
                Assert.True(p.WaitForExit(60000), "the program did not end with its boot script")
                Assert.Equal(0, p.ExitCode)
            End Using
            Dim log As String() = ReadLog(dir).Where(Function(l) l <> String.Empty).ToArray()
            Assert.StartsWith("Log started at ", log(0))
            Assert.Contains("Hero Alice HP 60 gold 100", log)
            Assert.DoesNotContain("Error Information-->", log)
            Assert.StartsWith("Log ended at ", log(log.Length - 1))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub ABootScriptThatDoesNotParseEndsInTheLogsErrorBlock()
        Dim dir As String = NewTempDir()
        Try
            Dim log As String()
            Using p As Process = StartGame(dir, String.Empty, "Sub Main()", "    Msg(""unclosed)", "End Sub")
                log = WaitForLogLine(p, dir, "<--Error Information")
            End Using
            Dim first As Integer = Array.IndexOf(log, "Error Information-->")
            Dim last As Integer = Array.IndexOf(log, "<--Error Information")
            Assert.True(first >= 0 AndAlso last > first, String.Join(vbLf, log))
            Assert.Contains(log.Skip(first).Take(last - first), Function(l) l.Contains("Boot.txt(2)"))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub AnErrorWhileTheBeginningLoadsReachesTheScriptsExceptionHandler()
        Dim dir As String = NewTempDir()
        Try
            Dim log As String()
            ' Level is not a declared key of Hero.
            Using p As Process = StartGame(dir, "Level=3" & vbLf, _
                "Sub Main()", _
                "    SetExceptionHandler(""OnError"")", _
                "    TheBeginning(0, """")", _
                "    Trace(""loaded"")", _
                "End Sub", _
                "Sub OnError(messages, calls)", _
                "    Trace(""handled"")", _
                "End Sub")
                log = WaitForLogLine(p, dir, "handled")
            End Using
            Assert.Contains("handled", log)
            Assert.DoesNotContain("loaded", log)
            Assert.DoesNotContain("Error Information-->", log)
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub SystemInfoFieldsComeFromTheFileAndFollowSetData()
        Dim dir As String = NewTempDir()
        Try
            Directory.CreateDirectory(Path.Combine(dir, "Plugin"))
            File.WriteAllText(Path.Combine(dir, "ElementTypeInfo.ini"), String.Join(vbLf, _
                "[SystemInfo]", "<System>=true", "<Encoding>=utf-16", "FontName={""""}", "MsgFontName={""""}", _
                "ScreenWidth=640", "ScreenHeight=480", "Transparent=0", "WindowBackground=0", "TextColor=0xFFFFFFFF", _
                "Cursor=0", "NextPage=0", "DataFileExt="".ini""", ""))
            ' Read in the encoding the type declares, since no SystemInfo is loaded yet.
            File.WriteAllText(Path.Combine(dir, "SystemInfo.ini"), String.Join(vbLf, _
                "[SystemInfo]", "FontName=Fäntasy", "FontName=DejaVu Sans", "ScreenWidth = 320 ", "ScreenHeight=200", _
                "Transparent=0xFFFF00FF", "WindowBackground=0x80000080", "Cursor=62", "NextPage=0x25BC", "DataFileExt=.dat", ""), _
                System.Text.Encoding.Unicode)
            Dim oldDir As String = Environment.CurrentDirectory
            Dim savedGlobal As SystemInfo = SystemInfo.Global
            Environment.CurrentDirectory = dir
            Try
                Dim k As New ProgramKernel()
                k.Start()
                k.Stop()
                Dim si As SystemInfo = SystemInfo.CreateInstance(Path.Combine(dir, "SystemInfo.ini"))
                Assert.Equal(New String() {"Fäntasy", "DejaVu Sans"}, si.GetFontNames())
                Assert.Empty(si.GetMsgFontNames())
                Assert.Equal(New Size(320, 200), si.ScreenSize)
                Assert.Equal(&HFFFF00FF, si.Transparent.ToArgb())
                Assert.Equal(&H80000080, si.WindowBackground.ToArgb())
                Assert.Equal(-1, si.TextColor.ToArgb())
                Assert.Equal(">"c, si.Cursor)
                Assert.Equal(ChrW(&H25BC), si.NextPage)
                Assert.Equal(".dat", si.DataFileExt)
                Assert.Equal("utf-16", si.TextFileEncoding.WebName)

                ' Later changes of the mirrored keys reach the typed fields.
                si.SetData("FontName", "Serif")
                si.SetData("TextColor", &HFF00FF00)
                Assert.Equal("Serif", si.GetFontNames()(0))
                Assert.Equal(Color.FromArgb(&HFF00FF00), si.TextColor)

                ' A reset gives back the default's names, whatever the game set since.
                SystemInfo.SetGlobalDefaultData(SystemInfo.CreateInstance(Path.Combine(dir, "SystemInfo.ini")))
                SystemInfo.SetGlobalData(si)
                SystemInfo.ResetToDefault()
                SystemInfo.Global.SetData("FontName", "Serif")
                SystemInfo.ResetToDefault()
                Assert.Equal(New String() {"Fäntasy", "DejaVu Sans"}, SystemInfo.Global.GetFontNames())
            Finally
                SystemInfo.SetGlobalData(savedGlobal)
                Environment.CurrentDirectory = oldDir
            End Try
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>
    ''' A save that fails part way puts back the files it was to replace.
    ''' </summary>
    <Fact>
    Public Sub AFailedSaveLeavesTheFormerFiles()
        Dim dir As String = NewTempDir()
        Directory.CreateDirectory(dir)
        Try
            Dim kept As String = Path.Combine(dir, "GameInfo.ini")
            File.WriteAllText(kept, "old")
            Assert.False(Johan_Sebastian_Bach.SafeWriteFiles({kept, Path.Combine(dir, "Missing", "Hero.ini")}, {New Byte() {1}, New Byte() {2}}, False))
            Assert.Equal(New String() {kept}, Directory.GetFiles(dir))
            Assert.Equal("old", File.ReadAllText(kept))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub
End Class
