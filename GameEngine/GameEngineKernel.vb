' Runs a fixed-rate game loop on the Windows multimedia timer and the performance counter, and
' loads plugins and element data at start-up. The timer callback runs on its own thread, counts
' due frames by the performance counter and releases a semaphore once per frame. Wheel waits on
' that semaphore, drops any backlog, runs several Tick calls and one Render per frame, and
' measures the frame rate. The pending-frame count and the semaphore are the state the two threads
' share. Fire must run before Wheel, Goodbye ends the loop and Extinguish stops the timer.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Reflection
Imports System.Threading

Public MustInherit Class GameEngineKernel
    Inherits Action

#Region "Constructor"

    Protected Sub New(ByVal unreg As Action.UnregisterActionCallback)
        MyBase.New(unreg)

        myEndOfTheWorld = False
    End Sub

#End Region

#Region "Fields"

    ''' <summary>
    ''' Set only by Goodbye. Wheel tests it once per pass, so the loop ends only after the next
    ''' semaphore release wakes it.
    ''' </summary>
    Private myEndOfTheWorld As Boolean

#End Region

#Region "Internal Methods"

    Protected Sub Goodbye()
        myEndOfTheWorld = True
    End Sub

#End Region

#Region "Performance Properties"

    Private myCurrentFps As Double = 0

    Public Function GetCurrentFps() As Double
        Return myCurrentFps
    End Function

    Private Sub SetCurrentFps(ByVal value As Double)
        myCurrentFps = value
    End Sub

    Private myTargetFps As Integer = 60

    Public Function GetTargetFps() As Integer
        Return myTargetFps
    End Function

    Public Sub SetTargetFps(ByVal value As Integer)
        If 1 <= value Then
            myTargetFps = value
            ' Any running timer is killed first, so only one periodic timer feeds the semaphore.
            If 0 <> timerId Then timeKillEvent(timerId) : timerId = 0
            ' The timer period is the frame time rounded up to whole milliseconds, at 1 ms
            ' resolution: 60 fps gives Ceiling(16.67) = 17 ms. The fps value is also passed as the
            ' callback's user data, and FrameTimerTP uses it to work out the exact frame length.
            timerId = timeSetEventCB(Math.Ceiling(1000 / myTargetFps),
                                     1, timerCallbackInstance, myTargetFps, TimeEventType.Periodic)
        Else
            Throw New ArgumentOutOfRangeException("value", value, "Must be greater than 0.")
        End If
    End Sub

    Private myTicksPerRender As Integer = 2

    Public Function GetTicksPerRender() As Integer
        Return myTicksPerRender
    End Function

    Public Sub SetTicksPerRender(ByVal value As Integer)
        If 1 <= value Then
            myTicksPerRender = value
        Else
            Throw New ArgumentOutOfRangeException("value", value, "Must be greater than 0.")
        End If
    End Sub

#End Region

#Region "Asset"

    Private Function GetTextReader(ByVal filePath As String) As IO.TextReader
        Return New StreamReader(filePath, System.Text.Encoding.ASCII)
    End Function

    Protected Sub Fire()
        GetPerformanceFrequency()
        SetTargetFps(60)

        ' Each DLL in the Plugin folder, relative to the current directory, is tried on its own. A
        ' failure in one is traced and the rest still load.
        For Each filePath In Directory.GetFiles("Plugin", "*.dll")
            Try
                Dim commandLibrary = Assembly.LoadFile(Path.GetFullPath(filePath))
                If commandLibrary Is Nothing Then Continue For

                Dim types As New List(Of String)
                For Each type In commandLibrary.GetExportedTypes
                    ' Only public, concrete classes that implement an interface named IHasCommand
                    ' are collected. A library with none of them is not registered.
                    If Not (type.IsPublic AndAlso
                          type.IsClass AndAlso Not type.IsAbstract AndAlso
                          type.GetInterface("IHasCommand") IsNot Nothing) Then Continue For

                    types.Add(type.FullName)
                Next
                If 0 < types.Count Then ScriptEngine.AddCommandProcessor(commandLibrary, types)
            Catch
                Trace.WriteLine(String.Format("{0} might be a plugin library, but failed to get the interface.",
                    Path.GetFileNameWithoutExtension(filePath)))
            End Try
        Next

        Dim elementTypeInfoArray = _
            ElementArray(Of ElementTypeInfo).Load(Of ElementTypeInfoArray)(File.OpenRead("ElementTypeInfo.ini"), _
            System.Text.Encoding.ASCII, Nothing)
        ElementArray(Of ElementTypeInfo).SetGlobalData(elementTypeInfoArray)
    End Sub

    Protected Sub Extinguish()
        If 0 <> timerId Then timeKillEvent(timerId) : timerId = 0
    End Sub

#End Region

#Region "API Declarations"

    <DllImport("Kernel32", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function QueryPerformanceCounter(ByRef lpPerformanceCount As Int64) As Boolean

    End Function

    <DllImport("Kernel32", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function QueryPerformanceFrequency(ByRef lpFrequency As Int64) As Boolean

    End Function

#End Region

#Region "Globals"

    Public Shared Function GetPerformanceFrequency() As Long
        Dim freq As Long = 0
        QueryPerformanceFrequency(freq)
        Return freq
    End Function

    Public Shared Function GetPerformanceCounter() As Long
        Dim counter As Long = 0
        QueryPerformanceCounter(counter)
        Return counter
    End Function

    Private Shared Function GetTimeSpan(ByVal p0 As Long) As TimeSpan
        Return GetTimeSpan(p0, GetPerformanceCounter)
    End Function

    ''' <summary>
    ''' Converts counter ticks between p0 and p1 to seconds: 5,000,000 counts at a frequency of
    ''' 10,000,000 is 0.5 s.
    ''' </summary>
    Private Shared Function GetTimeSpan(ByVal p0 As Long, ByVal p1 As Long) As TimeSpan
        Return TimeSpan.FromSeconds((p1 - p0) / GetPerformanceFrequency)
    End Function

#End Region

#Region "Multimedia Timer API Declarations"

    <Flags> _
    Private Enum TimeEventType
        Oneshot = 0
        Periodic = 1
        CallbackFunction = 0
        CallbackEventSet = &H10
        CallbackEventPulse = &H20
    End Enum

    Private Delegate Sub TimerProc(ByVal uTimerID As UInt32, ByVal uMsg As UInt32, ByVal dwUser As UInt32, ByVal dw1 As UInt32, ByVal dw2 As UInt32)

    <DllImport("winmm", EntryPoint:="timeSetEvent", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function timeSetEventCB(ByVal uDelay As UInt32, ByVal uResolution As UInt32, _
        ByVal lpTimeProc As TimerProc, ByVal dwUser As UInt32, ByVal fuEvent As TimeEventType) As UInt32

    End Function

    <DllImport("winmm", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function timeKillEvent(ByVal uTimerID As UInt32) As UInt32

    End Function

#End Region

#Region "Timer"

    ''' <summary>
    ''' The delegate is kept in a field so the garbage collector does not reclaim it while native
    ''' code still calls it.
    ''' </summary>
    Private timerCallbackInstance As New TimerProc(AddressOf FrameTimerTP)
    Private timerId As UInt32 = 0
    Private canGoNextFrame As New Semaphore(0, 10)
    Private mustSkipFrames As Integer = 0

    Private Sub FrameTimerTP(ByVal uTimerID As UInt32, ByVal uMsg As UInt32, ByVal dwUser As UInt32, ByVal dw1 As UInt32, ByVal dw2 As UInt32)
        ' Static, so the last frame boundary survives between callbacks. It is set on the first
        ' call.
        Static lastTime As Long = GetPerformanceCounter()

        Dim skip = Thread.VolatileRead(mustSkipFrames)

        Dim perfCounter = GetPerformanceCounter()
        ' dwUser carries the target fps, so at a frequency of 10,000,000 and 60 fps one frame is
        ' 166,666 counts.
        Dim countsPerFrame = GetPerformanceFrequency() \ dwUser
        ' Releases one frame for each whole frame length that has passed and advances lastTime by
        ' exact frame steps, so rounding does not drift. A callback three frame lengths late
        ' releases three frames at once. The loop stops once the pending count reaches 10.
        While 10 > skip AndAlso perfCounter - lastTime >= countsPerFrame
            lastTime += countsPerFrame
            skip = Interlocked.Increment(mustSkipFrames)
            canGoNextFrame.Release()
        End While
    End Sub

    Protected Overridable Sub FrameDone()

    End Sub

#End Region

#Region "Engine Wheel"

    Protected Sub Wheel()
        Dim t0 = GetPerformanceCounter()
        Dim lastFpsCheckpoint = t0
        Dim frames = 0
        While Not myEndOfTheWorld
            ' Each wake consumes one pending frame, and a frame runs only when the count falls to
            ' zero. With three pending, the first two wakes only drain the count and the third
            ' runs the frame, so a backlog collapses into one frame.
            If canGoNextFrame.WaitOne() AndAlso Interlocked.Decrement(mustSkipFrames) = 0 Then
                Dim ticksPerRender = GetTicksPerRender()
                Dim t1 = GetPerformanceCounter()
                ' The real time since the last run frame is split evenly over the ticks: 34 ms
                ' with 2 ticks per render gives two Tick calls of 17 ms.
                Dim dt As New TimeSpan(GetTimeSpan(t0, t1).Ticks \ ticksPerRender)
                t0 = t1
                For i As Integer = 0 To ticksPerRender - 1
                    Tick(dt)
                Next
                Render(Nothing)
                frames += 1
            End If

            ' Once at least a second has passed, the rate is frames divided by the measured
            ' seconds: 61 frames in 1.01 s gives about 60.4.
            Dim ts = GetTimeSpan(lastFpsCheckpoint)
            If ts.Ticks >= TimeSpan.TicksPerSecond Then
                SetCurrentFps(frames / ts.TotalSeconds)
                lastFpsCheckpoint = GetPerformanceCounter()
                frames = 0
            End If

            FrameDone()
        End While
    End Sub

#End Region
End Class
