Imports System.Globalization
Imports System.Threading

''' <summary>
''' Drives scripts the way the program does: a ScriptEngine subclass starts a process with
''' BeginProcess and is ticked; the script hands values back through a Report command.
''' </summary>
Public Class ScriptEngineTest
    ''' <summary>
    ''' Starts its process as soon as it is built and records the process's result once it ends.
    ''' Scripts pass values out through the added Report command, and tests read them with Values.
    ''' </summary>
    Private Class TestEngine
        Inherits ScriptEngine

        ''' <summary>
        ''' Keyed by Report's first argument. A second Report under the same name replaces the
        ''' earlier values, and Values throws for a name that was never reported.
        ''' </summary>
        Public Reports As New Dictionary(Of String, ScriptValue())
        Public Result As ScriptValue
        Public Ended As Boolean

        Public Sub New(ByVal script As ModuleInfo)
            ' BeginProcess runs with no arguments, so the script's Main takes none. A call to a
            ' name that is neither a command nor a procedure throws here, in the constructor, not
            ' at parse time.
            MyBase.New(Nothing, Nothing)
            BeginProcess(script, New ScriptValue() {})
        End Sub

        Protected Overrides Function GetCommandMap() As IDictionary(Of String, CommandImpl)
            Dim map As IDictionary(Of String, CommandImpl) = MyBase.GetCommandMap()
            ' Report is added to the base engine's map, so scripts can use it alongside the
            ' built-in commands.
            map.Add("Report", AddressOf cmdReport)
            Return map
        End Function

        Private Function cmdReport(ByVal params() As ScriptValue) As ScriptValue
            ' For example, Report("add", 10, 9) stores {10, 9} under "add", and Values("add") then
            ' gives "10,9". The script sees an empty string as the command's value.
            Reports(params(0).AsString()) = params.Skip(1).ToArray()
            Return String.Empty
        End Function

        Protected Overrides Sub EndProcess(ByVal api As ActionProcessInfo, ByVal result As ScriptValue)
            ' The base ends the process first; only then are Result and Ended set, which Run
            ' checks before each tick.
            MyBase.EndProcess(api, result)
            Me.Result = result
            Ended = True
        End Sub

        Public Overrides Sub Tick(ByVal delta As TimeSpan)
            TickAllProcess(delta)
        End Sub

        ''' <summary>Ticks 16 ms frames until the process ends (at most 1000).</summary>
        Public Function Run() As TestEngine
            ' At most 1000 frames of 16 ms, or 16 seconds of script time. A process still running
            ' after that leaves Ended False, which the tests assert against.
            For i As Integer = 1 To 1000
                If Ended Then Exit For
                Tick(TimeSpan.FromMilliseconds(16))
            Next
            Return Me
        End Function

        Public Function Values(ByVal name As String) As String
            Return String.Join(",", Reports(name).Select(Function(v) v.AsString()))
        End Function
    End Class

    Public Sub New()
        ' Load's relative "Scripts" path resolves against the current directory. It is set here so
        ' each test that builds this class finds the scripts beside the test binaries.
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
    End Sub

    Private Shared Function Load(ByVal name As String) As ModuleInfo
        Return ModuleInfo.Parse(AddressOf File.OpenRead, Path.Combine("Scripts", name), Text.Encoding.UTF8)
    End Function

    ''' <summary>Parses module text written to a temporary file.</summary>
    Private Shared Function Compile(ByVal source As String) As ModuleInfo
        ' The temporary file's name ends in .tmp, which is why compile errors are matched as
        ' ".tmp(line): ". The file is deleted even when Parse throws.
        Dim filePath As String = Path.GetTempFileName()
        Try
            File.WriteAllText(filePath, source)
            Return ModuleInfo.Parse(AddressOf File.OpenRead, filePath, Text.Encoding.UTF8)
        Finally
            File.Delete(filePath)
        End Try
    End Function

    <Fact>
    Public Sub Job3_ScriptLanguageAndBuiltInCommands()
        Dim eng As TestEngine = New TestEngine(Load("Language.txt")).Run()

        Assert.True(eng.Ended)
        Assert.Equal(99, eng.Result.AsInt32())
        Assert.Equal("10,9", eng.Values("add"))
        Assert.Equal("10,Hi,20", eng.Values("init"))
        Assert.Equal("neg,zero,pos", eng.Values("classify"))
        Assert.Equal("22", eng.Values("for"))
        Assert.Equal("11,25", eng.Values("do"))
        Assert.Equal("5", eng.Values("goto"))
        Assert.Equal("2,7,4,-1,-1,0", eng.Values("logic"))
        Assert.Equal("5,4", eng.Values("fold"))
        Assert.Equal("255,-16,4,3,16", eng.Values("num"))
        Assert.Equal("Hi--7", eng.Values("fmt"))
        Assert.Equal("-1,42,0", eng.Values("wait"))
        Assert.Equal("5", eng.Values("ping"))
        Assert.Equal("2", eng.Values("idle"))
        Assert.Equal("1", eng.Values("end"))
    End Sub

    <Fact>
    Public Sub Job4_PluginCommandsFromScript()
        Dim k As New ProgramKernel()
        k.Start()
        k.Stop()

        Dim eng As TestEngine = New TestEngine(Load("Plugin.txt")).Run()

        Assert.True(eng.Ended)
        Assert.Equal("4,7,3", eng.Values("list"))
        Assert.Equal("10,0", eng.Values("dict"))
        Assert.Equal("1,real,-1", eng.Values("keys"))
        Assert.Equal("2", eng.Values("search"))
        Assert.Equal("5,-1,16", eng.Values("math"))
    End Sub

    <Fact>
    Public Sub CompileErrorsNameFileLineAndCause()
        ' A store to an undeclared name, and a statement ParseStatement cannot read.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() Compile("Sub Main()" & vbLf & "    y = 5" & vbLf & "End Sub"))
        Assert.Contains(".tmp(2): ", ex.Message)
        ex = Assert.Throws(Of Exception)(Function() Compile("Sub Main()" & vbLf & vbLf & "    If 1 Else 2" & vbLf & "End Sub"))
        Assert.Contains(".tmp(3): 構文エラー", ex.Message)
        ' A call to a name that is neither a command nor a procedure fails when the process starts.
        Dim unknown As ModuleInfo = Compile("Sub Main()" & vbLf & "    Foo(1)" & vbLf & "End Sub")
        ex = Assert.Throws(Of Exception)(Function() New TestEngine(unknown))
        Assert.Contains("Foo", ex.Message)
    End Sub

    <Fact>
    Public Sub ExceptionHandlerReceivesMessagesAndCallStack()
        Dim eng As TestEngine = New TestEngine(Compile(
            "Sub OnError(messages, calls)" & vbLf &
            "    Report(""handled"", messages, calls)" & vbLf &
            "End Sub" & vbLf &
            "Sub Main()" & vbLf &
            "    Dim zero = 0" & vbLf &
            "    SetExceptionHandler(""OnError"")" & vbLf &
            "    Report(""before"", 1)" & vbLf &
            "    Report(""never"", 1 / zero)" & vbLf &
            "End Sub")).Run()

        Assert.True(eng.Ended)
        Assert.True(eng.Reports.ContainsKey("before"))
        Assert.False(eng.Reports.ContainsKey("never"))
        Dim handled() As ScriptValue = eng.Reports("handled")
        ' The messages argument is a collection with one entry. It is compared with a fresh
        ' DivideByZeroException's message, so the check holds in any UI language.
        Assert.Equal(New DivideByZeroException().Message, handled(0).AsCollection().Single().AsString())
        ' The call stack argument holds at least the procedure that was running, Main.
        Assert.Contains("Main", handled(1).AsCollection().Select(Function(v) v.AsString()))

        ' Main returning a local that was never set ends the process without an error.
        eng = New TestEngine(Compile(
            "Sub OnError(messages, calls)" & vbLf &
            "    Report(""handled"", messages)" & vbLf &
            "End Sub" & vbLf &
            "Sub Main()" & vbLf &
            "    SetExceptionHandler(""OnError"")" & vbLf &
            "    Dim unset" & vbLf &
            "    Return unset" & vbLf &
            "End Sub")).Run()
        Assert.True(eng.Ended)
        Assert.False(eng.Reports.ContainsKey("handled"))
        ' The unset local reaches EndProcess as a value with no instance rather than raising an
        ' error, so the handler is never called.
        Assert.Null(eng.Result.Instance)
    End Sub

    <Fact>
    Public Sub UtilParsesHexAndInvariantNumbers()
        Dim saved As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' Under de-DE the comma is the decimal separator. Reading "1.5" as 1.5 and rejecting "1,5"
        ' shows the parser uses invariant rules, not the thread's culture.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Try
            ' Hex text is read as 32 bits, so 0xFFFFFFFF wraps to -1. A leading minus applies to
            ' the hex value, so -0x10 gives -16.
            Assert.Equal(-1, Util.ParseInt32("0xFFFFFFFF"))
            Assert.Equal(-16, Util.ParseInt32("-0x10"))
            Assert.Equal(1234, Util.ParseInt32("1234"))
            Assert.Equal(1.5, Util.ParseDouble("1.5"))
            Dim i As Integer, d As Double
            ' TryParseInt32Hex takes bare hex digits only: "1F" gives 31, while "0x1F" with its
            ' prefix is rejected.
            Assert.True(Util.TryParseInt32Hex("1F", i))
            Assert.Equal(31, i)
            Assert.False(Util.TryParseInt32Hex("0x1F", i))
            Assert.False(Util.TryParseInt32Dec("1.5", i))
            Assert.False(Util.TryParseDouble("1,5", d))
            Assert.True(Util.CaseInsensitiveEquals("Main", "MAIN"))
            ' Two Nothing values count as equal; Nothing against a string does not.
            Assert.True(Util.CaseInsensitiveEquals(Nothing, Nothing))
            Assert.False(Util.CaseInsensitiveEquals("a", Nothing))
        Finally
            Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub
End Class
