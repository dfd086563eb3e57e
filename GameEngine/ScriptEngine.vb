' Turns compiled script modules into tables of delegate-backed instructions and runs them as
' cooperative threads on a stack machine inside the game's action system. MapModuleToRuntimeSpace
' builds one instruction table per procedure. BeginProcess wraps a module in an ActionProcessInfo
' whose primary ActionThreadInfo starts in the global initializers and then Main. Each frame,
' TickAllProcess ticks every running thread; a ProcedureState on top of a thread's action stack
' drains instructions through ProcessScript until a non-procedure action such as an idle wait or a
' waiter takes the top. Commands, signals and events shared across processes live on the engine,
' and myTargetThread is set only while a thread is being ticked.
Imports System.Reflection

''' <summary>
''' スクリプト解釈の実装をします。
''' </summary>
Partial Public MustInherit Class ScriptEngine
  Inherits Action
  Implements IActionResultSender

  ''' <summary>
  ''' Shared signature of every nc handler: the thread to act on, an integer operand (jump target,
  ''' slot index, immediate bit mask or argument count), and an object operand (an immediate
  ''' ScriptValue or a {name, target} pair for calls).
  ''' </summary>
  Friend Delegate Sub NativeCommandImpl(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)

  Protected Sub New(ByVal unreg As UnregisterActionCallback, ByVal parent As ScriptEngine)
    MyBase.New(unreg)
    Me.myParent = parent
  End Sub

#Region "プロセス"

  Private myParent As ScriptEngine = Nothing
  ''' <summary>
  ''' Every live process of this engine; the engine's own action ends when this list becomes empty.
  ''' </summary>
  Private myProcesses As New List(Of ActionProcessInfo)(4)
  ''' <summary>
  ''' Signal names stored as the hash codes of their strings, each at most once; ActionWaiter polls
  ''' this list, and a signal stays set until ResetSignal removes it.
  ''' </summary>
  Private mySignals As New List(Of Integer)(64)

  ''' <summary>
  ''' 新たなスクリプトをインスタンス化します。
  ''' </summary>
  Protected Function BeginProcess(ByVal script As ModuleInfo, ByVal args() As ScriptValue) As ActionProcessInfo
    ' Building the ActionProcessInfo compiles the module and sets up its primary thread, but no
    ' script code runs until the next TickAllProcess.
    Dim api As New ActionProcessInfo(Me, script, args)
    myProcesses.Add(api)
    Return api
  End Function

  Private Function GetResult() As ScriptValue _
  Implements IActionResultSender.GetResult
    ' Hands back the result of the process that ended last; until then it is 0.
    Return myResult
  End Function

  Protected Overridable Sub EndProcess(ByVal api As ActionProcessInfo, ByVal result As ScriptValue)
    ' Only the last process to end sets the engine's result, so results of processes that end
    ' earlier are discarded.
    myProcesses.Remove(api)
    If myProcesses.Count = 0 Then
      myResult = result
      EndOfAction()
    End If
  End Sub

  Protected ReadOnly Property HasProcess() As Boolean
    Get
      Return myProcesses.Count > 0
    End Get
  End Property

  Protected Function CallEventHandler(ByVal eventName As String, ByVal ParamArray args() As ScriptValue) As Boolean
    Dim ret As Boolean = False

    ' Or rather than OrElse, so every process is offered the event even after one has already
    ' accepted it; the result is True if any had a handler list.
    For Each api As ActionProcessInfo In myProcesses
      ret = ret Or api.CallEventHandler(eventName, args)
    Next

    Return ret
  End Function

  ''' <summary>
  ''' Thread currently being ticked; commands and CallScript read it, and it is Nothing outside
  ''' TickAllProcess.
  ''' </summary>
  Private myTargetThread As ActionThreadInfo = Nothing

#End Region

#Region "コマンドマップ"

  Private Function cmdCall(ByVal params() As ScriptValue) As ScriptValue
    ' Enters the named procedure directly on the current thread, passing the remaining parameters
    ' as its arguments.
    CallScript(params(0).AsString, CollectionUtil.ToArray(params, 1))

    ' At this point the call stack ends with "Call" (pushed by ncCALLCmd) and the routine name
    ' (pushed by EnterProcedure); both go and the routine name is pushed back, so the trace shows
    ' the routine in place of "Call".
    CurrentThread.PopCallee()
    CurrentThread.PopCallee()
    CurrentThread.PushCallee(params(0).AsString)

    ' A new ProcedureState is now on top, so ncCALLCmd sees the action change and neither pushes
    ' this 0 nor pops the callee; the entry left on the call stack is removed when the procedure
    ' ends.
    Return 0
  End Function

  Private Function cmdRunThread(ByVal params() As ScriptValue) As ScriptValue
    ' The new thread shares this process's globals, and its hash code is returned as the handle
    ' that SuspendThread and ResumeThread look up.
    Return myTargetThread.Process.AddThread(myTargetThread, params(0).AsString, CollectionUtil.ToArray(params, 1)).GetHashCode
  End Function

  Private Function cmdSuspendThread(ByVal params() As ScriptValue) As ScriptValue
    ' Only threads of the current thread's own process are searched; a handle that matches none
    ' leaves everything unchanged, and a suspended thread is skipped by TickAllProcess but still
    ' rendered.
    Dim handle As Integer = params(0).AsInt32
    For Each ati As ActionThreadInfo In myTargetThread.Process.GetThreads
      If ati.GetHashCode = handle Then
        ati.Running = False
        Exit For
      End If
    Next
    Return String.Empty
  End Function

  Private Function cmdResumeThread(ByVal params() As ScriptValue) As ScriptValue
    Dim handle As Integer = params(0).AsInt32
    For Each ati As ActionThreadInfo In myTargetThread.Process.GetThreads
      If ati.GetHashCode = handle Then
        ati.Running = True
        Exit For
      End If
    Next
    Return String.Empty
  End Function

  Private Function cmdIdle(ByVal params() As ScriptValue) As ScriptValue
    If params.Length > 0 Then
      ' Without a parameter the idle action has no procedure to call on each tick and only waits
      ' for queued events.
      myTargetThread.Idle(params(0).AsString)
    Else
      myTargetThread.Idle(Nothing)
    End If
    Return String.Empty
  End Function

  Private Function cmdQuit(ByVal params() As ScriptValue) As ScriptValue
    ' A Nothing event name makes the process queue a quit request on its primary thread, which
    ' takes effect when that thread's idle action dequeues it.
    myTargetThread.Process.CallEventHandler(Nothing)
    Return String.Empty
  End Function

  Private Function cmdRegisterEventHandler(ByVal params() As ScriptValue) As ScriptValue
    ' Event and procedure names are matched case-insensitively, and registering the same pair
    ' twice makes the procedure run twice per event.
    myTargetThread.Process.RegisterEventHandler( _
      params(0).AsString, params(1).AsString)
    Return String.Empty
  End Function

  Private Function cmdUnregisterEventHandler(ByVal params() As ScriptValue) As ScriptValue
    myTargetThread.Process.UnregisterEventHandler( _
      params(0).AsString, params(1).AsString)
    Return String.Empty
  End Function

  Private Function cmdRaiseEvent(ByVal params() As ScriptValue) As ScriptValue
    ' The event goes to every process of this engine, not only the current one, and the script
    ' receives True if any process had handlers for that name.
    Return CallEventHandler(params(0).AsString, CollectionUtil.ToArray(params, 1))
  End Function

  Private Function cmdSendSignal(ByVal params() As ScriptValue) As ScriptValue
    ' Sending an already set signal changes nothing, because signals form a set of hash codes.
    Dim signal As Integer = params(0).AsString.GetHashCode
    If Not mySignals.Contains(signal) Then mySignals.Add(signal)

    Return String.Empty
  End Function

  Private Function cmdResetSignal(ByVal params() As ScriptValue) As ScriptValue
    Dim signal As Integer = params(0).AsString.GetHashCode
    If mySignals.Contains(signal) Then mySignals.Remove(signal)
    Return String.Empty
  End Function

  Private Function cmdFormat(ByVal params() As ScriptValue) As ScriptValue
    ' Parameter values keep their indices in objs, so placeholder {1} takes params(1); for example
    ' Format("{1}-{2}", 3, 4) yields "3-4", while {0} formats the empty string held in slot 0.
    Dim objs(params.Length - 1) As Object
    objs(0) = String.Empty
    For i As Integer = 1 To params.Length - 1
      objs(i) = params(i).Instance
    Next

    Return String.Format(params(0).AsString, objs)
  End Function

  Private Function cmdTrace(ByVal params() As ScriptValue) As ScriptValue
    ' All parameters are converted to strings and written to the log in one call.
    Util.AppendToLog(CollectionUtil.ToStringArray(params))
    Return String.Empty
  End Function

  Private Function cmdSetExceptionHandler(ByVal params() As ScriptValue) As ScriptValue
    ' The named procedure is entered by Terminate when a later exception stops this thread; the
    ' previous handler name is discarded here.
    CurrentThread.SetExceptionHandler(params(0).AsString)
    Return String.Empty
  End Function

  Friend Shared Sub AddCommandProcessor(ByVal asm As Assembly, ByVal command_set_list As IList(Of String))
    ' Each assembly can be registered once, since Dictionary.Add throws on a repeated key.
    myProcessors.Add(asm, command_set_list)
  End Sub

  ''' <summary>
  ''' Shared by every engine instance, so a processor registered once is seen by every command map
  ''' built afterwards.
  ''' </summary>
  Private Shared myProcessors As New Dictionary(Of Assembly, IList(Of String))

  Protected Overridable Function GetCommandMap() As IDictionary(Of String, CommandImpl)
    ' A fresh map, with fresh worker instances bound to this engine, is built on each call, which
    ' happens once per process in MapModuleToRuntimeSpace.
    Dim cmdmap As New Dictionary(Of String, CommandImpl)

    ' プラグインによるコマンドセットを挿入
    For Each asm As KeyValuePair(Of Assembly, IList(Of String)) In myProcessors
      For Each commandset As String In asm.Value
        ' Each listed type name is instantiated from its assembly by reflection and must implement
        ' IHasCommand.
        Dim worker As IHasCommand = _
          asm.Key.CreateInstance(commandset), _
          cmd As KeyValuePair(Of String, CommandImpl)
        worker.SetTarget(Me)
        For Each cmd In worker.GetCommandMap
          ' Plugin commands are qualified as assembly simple name, type name and command name
          ' joined by dots, for example "Asm.Worker.Draw"; a repeated full name throws from
          ' Dictionary.Add.
          cmdmap.Add(asm.Key.GetName.Name & "." & _
            worker.GetType.Name & "." & cmd.Key, cmd.Value)
        Next
      Next
    Next

    ' 基本処理
    cmdmap.Add("Call", AddressOf cmdCall)
    ' Built-in names are added after the plugin names, and adding a name that is already present
    ' throws.
    cmdmap.Add("RunThread", AddressOf cmdRunThread)
    cmdmap.Add("SuspendThread", AddressOf cmdSuspendThread)
    cmdmap.Add("ResumeThread", AddressOf cmdResumeThread)
    cmdmap.Add("Sleep", AddressOf cmdSleep)
    cmdmap.Add("Idle", AddressOf cmdIdle)
    cmdmap.Add("Quit", AddressOf cmdQuit)
    cmdmap.Add("RegisterEventHandler", AddressOf cmdRegisterEventHandler)
    cmdmap.Add("UnregisterEventHandler", AddressOf cmdUnregisterEventHandler)
    cmdmap.Add("RaiseEvent", AddressOf cmdRaiseEvent)
    cmdmap.Add("SendSignal", AddressOf cmdSendSignal)
    cmdmap.Add("ResetSignal", AddressOf cmdResetSignal)
    cmdmap.Add("WaitForSignal", AddressOf cmdWaitForSignal)
    cmdmap.Add("Format", AddressOf cmdFormat)
    cmdmap.Add("Trace", AddressOf cmdTrace)
    cmdmap.Add("SetExceptionHandler", AddressOf cmdSetExceptionHandler)

    Return cmdmap
  End Function

  Private Shared Sub ImmToMath(ByVal args As IList(Of Object))
    ' Converts the immediate just appended to args2 into a ScriptValue ahead of time, so the
    ' I-variant handlers cast it without converting on every run: Integer 3 and Double 2.5 keep
    ' their types, anything else becomes its string form.
    Dim obj As Object = args(args.Count - 1)
    If TypeOf obj Is Integer Then
      args(args.Count - 1) = New ScriptValue(DirectCast(obj, Integer))
    ElseIf TypeOf obj Is Double Then
      args(args.Count - 1) = New ScriptValue(DirectCast(obj, Double))
    Else
      args(args.Count - 1) = New ScriptValue(CStr(obj))
    End If
  End Sub

#End Region

#Region "実行ルーチン"

  ''' <summary>
  ''' Compiles a module into a name-to-procedure table whose entries hold delegate-based
  ''' instructions, resolving every CALL target once so execution never looks names up.
  ''' </summary>
  Private Function MapModuleToRuntimeSpace(ByVal script As ModuleInfo) _
  As Dictionary(Of String, RuntimeProcedureInfo)

    ' Copies the module's procedures so the generated initializer entries can be added without
    ' touching the module's own dictionary.
    Dim rps As New Dictionary(Of String, ProcedureInfo)(script.GetProcedures)

    Dim globals() As ProcedureInfo = script.GetGlobalInitializers()
    For gcnt As Integer = 0 To globals.Length - 1
      ' Initializers are keyed "!init0!", "!init1!" and so on, the same names the primary thread's
      ' constructor enters.
      rps.Add("!" & "init" & gcnt & "!", globals(gcnt))
    Next

    Dim ret As New Dictionary(Of String, RuntimeProcedureInfo)(rps.Count)
    ' All entries are created before any code is translated, so a CALL can target a procedure
    ' defined later in the module.
    For Each pi As KeyValuePair(Of String, ProcedureInfo) In rps
      ret.Add(pi.Key, New RuntimeProcedureInfo)
      ret(pi.Key).min_argc = pi.Value.GetArgumentNames.Length
    Next

    ' Names in this map are matched before procedure names, so a command hides a procedure of the
    ' same name.
    Dim cmds As IDictionary(Of String, CommandImpl) = GetCommandMap()

    ' Second pass: each procedure's lines become its instruction list, and local counts size the
    ' stack space reserved on entry.
    For Each script_info As KeyValuePair(Of String, ProcedureInfo) In rps
      Dim rpi As RuntimeProcedureInfo = ret(script_info.Key)
      rpi.local = script_info.Value.GetLocalDataNames.Length
      Dim natives As New List(Of NativeCommandImpl)(script_info.Value.Lines.Count)
      Dim args1 As New List(Of Integer)(natives.Capacity)
      Dim args2 As New List(Of Object)(natives.Capacity)
      Dim endsBatch As New List(Of Boolean)(natives.Capacity)
      ' natives, args1, args2 and endsBatch must each receive exactly one entry per line, because
      ' they are zipped by index below.
      For Each lc As ScriptCommand In script_info.Value.Lines
        ' Marks instructions that end a batch in GetNextCommand: returns, jumps and calls, whose
        ' next instruction depends on their outcome.
        Dim cp As Boolean = False
        If lc.Opcode <> Opcodes.CALL Then
          ' For non-call opcodes the first argument is the integer operand; CInt turns Nothing
          ' into 0.
          args1.Add(CInt(lc.Argument1))
          args2.Add(lc.Argument2)
          Select Case lc.Opcode
            Case Opcodes.RET
              If lc.Argument1 IsNot Nothing Then
                natives.Add(AddressOf ncRET)
              Else
                natives.Add(AddressOf ncRETNull)
              End If
              cp = True

            Case Opcodes.JMP
              natives.Add(AddressOf ncJMP)
              cp = True

            Case Opcodes.JZ
              natives.Add(AddressOf ncJZ)
              cp = True

            Case Opcodes.JNZ
              natives.Add(AddressOf ncJNZ)
              cp = True

            Case Opcodes.LDL
              natives.Add(AddressOf ncLDL)

            Case Opcodes.LDA
              natives.Add(AddressOf ncLDA)

            Case Opcodes.LDG
              natives.Add(AddressOf ncLDG)

            Case Opcodes.LDI
              natives.Add(AddressOf ncLDI)
              ImmToMath(args2)

            Case Opcodes.STL
              natives.Add(AddressOf ncSTL)

            Case Opcodes.STA
              natives.Add(AddressOf ncSTA)

            Case Opcodes.STG
              natives.Add(AddressOf ncSTG)

            Case Opcodes.NEG
              natives.Add(AddressOf ncNEG)

            Case Opcodes.ADD
              natives.Add(AddressOf ncADD)
            Case Opcodes.ADDL
              natives.Add(AddressOf ncADDL)
            Case Opcodes.ADDA
              natives.Add(AddressOf ncADDA)
            Case Opcodes.ADDG
              natives.Add(AddressOf ncADDG)
            Case Opcodes.ADDI
              natives.Add(AddressOf ncADDI)
              ImmToMath(args2)

            Case Opcodes.SUB
              natives.Add(AddressOf ncSUB)
            Case Opcodes.SUBL
              natives.Add(AddressOf ncSUBL)
            Case Opcodes.SUBA
              natives.Add(AddressOf ncSUBA)
            Case Opcodes.SUBG
              natives.Add(AddressOf ncSUBG)
            Case Opcodes.SUBI
              natives.Add(AddressOf ncSUBI)
              ImmToMath(args2)

            Case Opcodes.MUL
              natives.Add(AddressOf ncMUL)
            Case Opcodes.MULL
              natives.Add(AddressOf ncMULL)
            Case Opcodes.MULA
              natives.Add(AddressOf ncMULA)
            Case Opcodes.MULG
              natives.Add(AddressOf ncMULG)
            Case Opcodes.MULI
              natives.Add(AddressOf ncMULI)
              ImmToMath(args2)

            Case Opcodes.DIV
              natives.Add(AddressOf ncDIV)
            Case Opcodes.DIVL
              natives.Add(AddressOf ncDIVL)
            Case Opcodes.DIVA
              natives.Add(AddressOf ncDIVA)
            Case Opcodes.DIVG
              natives.Add(AddressOf ncDIVG)
            Case Opcodes.DIVI
              natives.Add(AddressOf ncDIVI)
              ImmToMath(args2)

            Case Opcodes.[REM]
              natives.Add(AddressOf ncREM)
            Case Opcodes.REML
              natives.Add(AddressOf ncREML)
            Case Opcodes.REMA
              natives.Add(AddressOf ncREMA)
            Case Opcodes.REMG
              natives.Add(AddressOf ncREMG)
            Case Opcodes.REMI
              natives.Add(AddressOf ncREMI)
              ImmToMath(args2)

            Case Opcodes.SAL
              natives.Add(AddressOf ncSAL)
            Case Opcodes.SALL
              natives.Add(AddressOf ncSALL)
            Case Opcodes.SALA
              natives.Add(AddressOf ncSALA)
            Case Opcodes.SALG
              natives.Add(AddressOf ncSALG)
            Case Opcodes.SALI
              natives.Add(AddressOf ncSALI)
              ImmToMath(args2)

            Case Opcodes.SAR
              natives.Add(AddressOf ncSAR)
            Case Opcodes.SARL
              natives.Add(AddressOf ncSARL)
            Case Opcodes.SARA
              natives.Add(AddressOf ncSARA)
            Case Opcodes.SARG
              natives.Add(AddressOf ncSARG)
            Case Opcodes.SARI
              natives.Add(AddressOf ncSARI)
              ImmToMath(args2)

            Case Opcodes.NOT
              natives.Add(AddressOf ncNOT)

            Case Opcodes.AND
              natives.Add(AddressOf ncAND)
            Case Opcodes.ANDL
              natives.Add(AddressOf ncANDL)
            Case Opcodes.ANDA
              natives.Add(AddressOf ncANDA)
            Case Opcodes.ANDG
              natives.Add(AddressOf ncANDG)
            Case Opcodes.ANDI
              natives.Add(AddressOf ncANDI)

            Case Opcodes.OR
              natives.Add(AddressOf ncOR)
            Case Opcodes.ORL
              natives.Add(AddressOf ncORL)
            Case Opcodes.ORA
              natives.Add(AddressOf ncORA)
            Case Opcodes.ORG
              natives.Add(AddressOf ncORG)
            Case Opcodes.ORI
              natives.Add(AddressOf ncORI)

            Case Opcodes.XOR
              natives.Add(AddressOf ncXOR)
            Case Opcodes.XORL
              natives.Add(AddressOf ncXORL)
            Case Opcodes.XORA
              natives.Add(AddressOf ncXORA)
            Case Opcodes.XORG
              natives.Add(AddressOf ncXORG)
            Case Opcodes.XORI
              natives.Add(AddressOf ncXORI)

            Case Opcodes.EQ
              natives.Add(AddressOf ncEQ)
            Case Opcodes.EQL
              natives.Add(AddressOf ncEQL)
            Case Opcodes.EQA
              natives.Add(AddressOf ncEQA)
            Case Opcodes.EQG
              natives.Add(AddressOf ncEQG)
            Case Opcodes.EQI
              natives.Add(AddressOf ncEQI)
              ImmToMath(args2)

            Case Opcodes.NE
              natives.Add(AddressOf ncNE)
            Case Opcodes.NEL
              natives.Add(AddressOf ncNEL)
            Case Opcodes.NEA
              natives.Add(AddressOf ncNEA)
            Case Opcodes.NEGC
              natives.Add(AddressOf ncNEGC)
            Case Opcodes.NEI
              natives.Add(AddressOf ncNEI)
              ImmToMath(args2)

            Case Opcodes.LT
              natives.Add(AddressOf ncLT)
            Case Opcodes.LTL
              natives.Add(AddressOf ncLTL)
            Case Opcodes.LTA
              natives.Add(AddressOf ncLTA)
            Case Opcodes.LTG
              natives.Add(AddressOf ncLTG)
            Case Opcodes.LTI
              natives.Add(AddressOf ncLTI)
              ImmToMath(args2)

            Case Opcodes.GT
              natives.Add(AddressOf ncGT)
            Case Opcodes.GTL
              natives.Add(AddressOf ncGTL)
            Case Opcodes.GTA
              natives.Add(AddressOf ncGTA)
            Case Opcodes.GTG
              natives.Add(AddressOf ncGTG)
            Case Opcodes.GTI
              natives.Add(AddressOf ncGTI)
              ImmToMath(args2)

            Case Opcodes.LE
              natives.Add(AddressOf ncLE)
            Case Opcodes.LEL
              natives.Add(AddressOf ncLEL)
            Case Opcodes.LEA
              natives.Add(AddressOf ncLEA)
            Case Opcodes.LEG
              natives.Add(AddressOf ncLEG)
            Case Opcodes.LEI
              natives.Add(AddressOf ncLEI)
              ImmToMath(args2)

            Case Opcodes.GE
              natives.Add(AddressOf ncGE)
            Case Opcodes.GEL
              natives.Add(AddressOf ncGEL)
            Case Opcodes.GEA
              natives.Add(AddressOf ncGEA)
            Case Opcodes.GEG
              natives.Add(AddressOf ncGEG)
            Case Opcodes.GEI
              natives.Add(AddressOf ncGEI)
              ImmToMath(args2)

            Case Opcodes.POP
              natives.Add(AddressOf ncPOP)

            Case Opcodes.NOP
              ' A Nothing entry keeps the line's index; GetNextCommand advances past it without
              ' invoking anything.
              natives.Add(Nothing)
          End Select
        Else
          Dim cmd As String = CStr(lc.Argument1)
          ' For CALL the second argument is the argument count and the first is the target name.
          args1.Add(CType(lc.Argument2, Integer))
          Dim cmdi As CommandImpl = Nothing
          ' The pair stored in args2 carries the name for the call stack and the resolved target.
          If cmds.TryGetValue(cmd, cmdi) Then
            natives.Add(AddressOf ncCALLCmd)

            args2.Add(New Object() {cmd, cmdi})
          Else
            natives.Add(AddressOf ncCALLProc)

            Dim callee As RuntimeProcedureInfo = Nothing
            ' A name that is neither a command nor a procedure of this module aborts compilation
            ' with the procedure's name in the message.
            If ret.TryGetValue(cmd, callee) Then
              args2.Add(New Object() {cmd, callee})
            Else
              Throw New Exception(String.Format( _
              "不明なコマンド {0} がプロシージャ {1} の中で使用されています。", _
              cmd, script_info.Key))
            End If
          End If
          cp = True
        End If

        endsBatch.Add(cp)
      Next
      ' Instruction i takes entry i from each list, so an instruction pointer value is an index
      ' into this list.
      rpi.info = New List(Of NativeCommandInfo)(natives.Count)
      For i As Integer = 0 To natives.Count - 1
        rpi.info.Add(New NativeCommandInfo)
        With rpi.info(i)
          .IMPL = natives(i)
          .ARG1 = args1(i)
          .ARG2 = args2(i)
          .CP = endsBatch(i)
        End With
      Next
    Next

    Return ret
  End Function

  Private Shared Sub ncRET(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ' The returned value is the top of the stack; ExitProcedure unwinds the frame and hands that
    ' value on.
    ati.ExitProcedure(ati.Pop)
  End Sub
  Private Shared Sub ncRETNull(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.ExitProcedure(Nothing)
  End Sub

  Private Shared Sub ncJMP(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ' Sets the index of the next instruction; the jump is marked as ending its batch, so the next
    ' fetch starts at the target.
    ati.GoNext(arg1)
  End Sub

  Private Shared Sub ncJZ(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ' Pops the condition and branches when it is 0; any nonzero value falls through.
    If ati.Pop.AsInt32 = 0 Then ati.GoNext(arg1)
  End Sub

  Private Shared Sub ncJNZ(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    If ati.Pop.AsInt32 <> 0 Then ati.GoNext(arg1)
  End Sub

  Private Shared Sub ncLDL(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(ati.FastGetLocalValue(arg1))
  End Sub
  Private Shared Sub ncLDA(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(ati.FastGetArgumentValue(arg1))
  End Sub
  Private Shared Sub ncLDG(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(ati.Process.FastGetValue(arg1))
  End Sub
  Private Shared Sub ncLDI(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ' The immediate was converted to a ScriptValue by ImmToMath at compile time.
    ati.Push(CType(arg2, ScriptValue))
  End Sub

  Private Shared Sub ncSTL(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ' Store instructions pop the value and write it into the slot named by the integer operand.
    ati.FastSetLocalValue(arg1, ati.Pop)
  End Sub
  Private Shared Sub ncSTA(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.FastSetArgumentValue(arg1, ati.Pop)
  End Sub
  Private Shared Sub ncSTG(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Process.FastSetValue(arg1, ati.Pop)
  End Sub

  Private Shared Sub ncNEG(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ' Arithmetic goes through IMath, so the popped value's Instance must implement it or the cast
    ' throws.
    ati.Push(New ScriptValue(DirectCast(ati.Pop.Instance, IMath).op_UnaryNegation))
  End Sub

  Private Shared Sub ncADD(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ' The right operand is on top, so it is popped first; for stack values 7 then 2, SUB gives 7 -
    ' 2 = 5.
    Dim v2 As IMath = DirectCast(ati.Pop.Instance, IMath)
    Dim v1 As IMath = DirectCast(ati.Pop.Instance, IMath)
    ati.Push(New ScriptValue(v1.op_Addition(v2)))
  End Sub
  Private Shared Sub ncADDL(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ' Fused variants pop only the left operand and take the right one from the slot or immediate
    ' in the operand.
    ati.Push(New ScriptValue( _
      DirectCast(ati.Pop.Instance, IMath).op_Addition( _
      DirectCast(ati.FastGetLocalValue(arg1).Instance, IMath))))
  End Sub
  Private Shared Sub ncADDA(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(New ScriptValue( _
      DirectCast(ati.Pop.Instance, IMath).op_Addition( _
      DirectCast(ati.FastGetArgumentValue(arg1).Instance, IMath))))
  End Sub
  Private Shared Sub ncADDG(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(New ScriptValue( _
      DirectCast(ati.Pop.Instance, IMath).op_Addition( _
      DirectCast(ati.Process.FastGetValue(arg1).Instance, IMath))))
  End Sub
  Private Shared Sub ncADDI(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(New ScriptValue( _
      DirectCast(ati.Pop.Instance, IMath).op_Addition( _
      DirectCast(DirectCast(arg2, ScriptValue).Instance, IMath))))
  End Sub

  Private Shared Sub ncSUB(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    Dim v2 As IMath = DirectCast(ati.Pop.Instance, IMath)
    Dim v1 As IMath = DirectCast(ati.Pop.Instance, IMath)
    ati.Push(New ScriptValue(v1.op_Subtraction(v2)))
  End Sub
  Private Shared Sub ncSUBL(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(New ScriptValue( _
      DirectCast(ati.Pop.Instance, IMath).op_Subtraction( _
      DirectCast(ati.FastGetLocalValue(arg1).Instance, IMath))))
  End Sub
  Private Shared Sub ncSUBA(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(New ScriptValue( _
      DirectCast(ati.Pop.Instance, IMath).op_Subtraction( _
      DirectCast(ati.FastGetArgumentValue(arg1).Instance, IMath))))
  End Sub
  Private Shared Sub ncSUBG(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(New ScriptValue( _
      DirectCast(ati.Pop.Instance, IMath).op_Subtraction( _
      DirectCast(ati.Process.FastGetValue(arg1).Instance, IMath))))
  End Sub
  Private Shared Sub ncSUBI(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(New ScriptValue( _
      DirectCast(ati.Pop.Instance, IMath).op_Subtraction( _
      DirectCast(DirectCast(arg2, ScriptValue).Instance, IMath))))
  End Sub

  Private Shared Sub ncMUL(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    Dim v2 As IMath = DirectCast(ati.Pop.Instance, IMath)
    Dim v1 As IMath = DirectCast(ati.Pop.Instance, IMath)
    ati.Push(New ScriptValue(v1.op_Multiply(v2)))
  End Sub
  Private Shared Sub ncMULL(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(New ScriptValue( _
      DirectCast(ati.Pop.Instance, IMath).op_Multiply( _
      DirectCast(ati.FastGetLocalValue(arg1).Instance, IMath))))
  End Sub
  Private Shared Sub ncMULA(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(New ScriptValue( _
      DirectCast(ati.Pop.Instance, IMath).op_Multiply( _
      DirectCast(ati.FastGetArgumentValue(arg1).Instance, IMath))))
  End Sub
  Private Shared Sub ncMULG(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(New ScriptValue( _
      DirectCast(ati.Pop.Instance, IMath).op_Multiply( _
      DirectCast(ati.Process.FastGetValue(arg1).Instance, IMath))))
  End Sub
  Private Shared Sub ncMULI(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(New ScriptValue( _
      DirectCast(ati.Pop.Instance, IMath).op_Multiply( _
      DirectCast(DirectCast(arg2, ScriptValue).Instance, IMath))))
  End Sub

  Private Shared Sub ncDIV(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    Dim v2 As IMath = DirectCast(ati.Pop.Instance, IMath)
    Dim v1 As IMath = DirectCast(ati.Pop.Instance, IMath)
    ati.Push(New ScriptValue(v1.op_Division(v2)))
  End Sub
  Private Shared Sub ncDIVL(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(New ScriptValue( _
      DirectCast(ati.Pop.Instance, IMath).op_Division( _
      DirectCast(ati.FastGetLocalValue(arg1).Instance, IMath))))
  End Sub
  Private Shared Sub ncDIVA(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(New ScriptValue( _
      DirectCast(ati.Pop.Instance, IMath).op_Division( _
      DirectCast(ati.FastGetArgumentValue(arg1).Instance, IMath))))
  End Sub
  Private Shared Sub ncDIVG(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(New ScriptValue( _
      DirectCast(ati.Pop.Instance, IMath).op_Division( _
      DirectCast(ati.Process.FastGetValue(arg1).Instance, IMath))))
  End Sub
  Private Shared Sub ncDIVI(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(New ScriptValue( _
      DirectCast(ati.Pop.Instance, IMath).op_Division( _
      DirectCast(DirectCast(arg2, ScriptValue).Instance, IMath))))
  End Sub

  Private Shared Sub ncREM(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    Dim v2 As IMath = DirectCast(ati.Pop.Instance, IMath)
    Dim v1 As IMath = DirectCast(ati.Pop.Instance, IMath)
    ati.Push(New ScriptValue(v1.op_Modulus(v2)))
  End Sub
  Private Shared Sub ncREML(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(New ScriptValue( _
      DirectCast(ati.Pop.Instance, IMath).op_Modulus( _
      DirectCast(ati.FastGetLocalValue(arg1).Instance, IMath))))
  End Sub
  Private Shared Sub ncREMA(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(New ScriptValue( _
      DirectCast(ati.Pop.Instance, IMath).op_Modulus( _
      DirectCast(ati.FastGetArgumentValue(arg1).Instance, IMath))))
  End Sub
  Private Shared Sub ncREMG(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(New ScriptValue( _
      DirectCast(ati.Pop.Instance, IMath).op_Modulus( _
      DirectCast(ati.Process.FastGetValue(arg1).Instance, IMath))))
  End Sub
  Private Shared Sub ncREMI(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(New ScriptValue( _
      DirectCast(ati.Pop.Instance, IMath).op_Modulus( _
      DirectCast(DirectCast(arg2, ScriptValue).Instance, IMath))))
  End Sub

  Private Shared Sub ncSAL(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    Dim v2 As IMath = DirectCast(ati.Pop.Instance, IMath)
    Dim v1 As IMath = DirectCast(ati.Pop.Instance, IMath)
    ' Both operands are truncated to Int32 first, and the shift count is masked to its low 5 bits,
    ' so 1 shifted left by 33 gives 2.
    ati.Push(New ScriptValue(v1.ToInt32 << v2.ToInt32))
  End Sub
  Private Shared Sub ncSALL(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ' Despite its name, v2 holds the popped left operand; the shift count comes from the local
    ' slot.
    Dim v2 As Integer = DirectCast(ati.Pop.Instance, IMath).ToInt32
    ati.Push(New ScriptValue(v2 << DirectCast(ati.FastGetLocalValue(arg1).Instance, IMath).ToInt32))
  End Sub
  Private Shared Sub ncSALA(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    Dim v2 As Integer = DirectCast(ati.Pop.Instance, IMath).ToInt32
    ati.Push(New ScriptValue(v2 << DirectCast(ati.FastGetArgumentValue(arg1).Instance, IMath).ToInt32))
  End Sub
  Private Shared Sub ncSALG(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    Dim v2 As Integer = DirectCast(ati.Pop.Instance, IMath).ToInt32
    ati.Push(New ScriptValue(v2 << DirectCast(ati.Process.FastGetValue(arg1).Instance, IMath).ToInt32))
  End Sub
  Private Shared Sub ncSALI(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    Dim v2 As Integer = DirectCast(ati.Pop.Instance, IMath).ToInt32
    ati.Push(New ScriptValue(v2 << DirectCast(DirectCast(arg2, ScriptValue).Instance, IMath).ToInt32))
  End Sub

  Private Shared Sub ncSAR(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    Dim v2 As IMath = DirectCast(ati.Pop.Instance, IMath)
    Dim v1 As IMath = DirectCast(ati.Pop.Instance, IMath)
    ' Right shift on Integer keeps the sign: -8 shifted right by 1 gives -4.
    ati.Push(New ScriptValue(v1.ToInt32 >> v2.ToInt32))
  End Sub
  Private Shared Sub ncSARL(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    Dim v2 As Integer = DirectCast(ati.Pop.Instance, IMath).ToInt32
    ati.Push(New ScriptValue(v2 >> DirectCast(ati.FastGetLocalValue(arg1).Instance, IMath).ToInt32))
  End Sub
  Private Shared Sub ncSARA(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    Dim v2 As Integer = DirectCast(ati.Pop.Instance, IMath).ToInt32
    ati.Push(New ScriptValue(v2 >> DirectCast(ati.FastGetArgumentValue(arg1).Instance, IMath).ToInt32))
  End Sub
  Private Shared Sub ncSARG(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    Dim v2 As Integer = DirectCast(ati.Pop.Instance, IMath).ToInt32
    ati.Push(New ScriptValue(v2 >> DirectCast(ati.Process.FastGetValue(arg1).Instance, IMath).ToInt32))
  End Sub
  Private Shared Sub ncSARI(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    Dim v2 As Integer = DirectCast(ati.Pop.Instance, IMath).ToInt32
    ati.Push(New ScriptValue(v2 >> DirectCast(DirectCast(arg2, ScriptValue).Instance, IMath).ToInt32))
  End Sub

  Private Shared Sub ncNOT(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ' Bitwise complement of the Int32 value: 0 becomes -1 and 1 becomes -2, both nonzero for JNZ.
    ati.Push(Not ati.Pop.AsInt32)
  End Sub
  Private Shared Sub ncAND(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    Dim v2 As Integer = ati.Pop.AsInt32
    Dim v1 As Integer = ati.Pop.AsInt32
    ati.Push(v1 And v2)
  End Sub
  Private Shared Sub ncANDL(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(ati.Pop.AsInt32 And ati.FastGetLocalValue(arg1).AsInt32)
  End Sub
  Private Shared Sub ncANDA(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(ati.Pop.AsInt32 And ati.FastGetArgumentValue(arg1).AsInt32)
  End Sub
  Private Shared Sub ncANDG(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(ati.Pop.AsInt32 And ati.Process.FastGetValue(arg1).AsInt32)
  End Sub
  Private Shared Sub ncANDI(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ' The mask is the integer operand itself, for example a value of 6 with operand 3 gives 2.
    ati.Push(ati.Pop.AsInt32 And arg1)
  End Sub

  Private Shared Sub ncOR(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    Dim v2 As Integer = ati.Pop.AsInt32
    Dim v1 As Integer = ati.Pop.AsInt32
    ati.Push(v1 Or v2)
  End Sub
  Private Shared Sub ncORL(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(ati.Pop.AsInt32 Or ati.FastGetLocalValue(arg1).AsInt32)
  End Sub
  Private Shared Sub ncORA(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(ati.Pop.AsInt32 Or ati.FastGetArgumentValue(arg1).AsInt32)
  End Sub
  Private Shared Sub ncORG(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(ati.Pop.AsInt32 Or ati.Process.FastGetValue(arg1).AsInt32)
  End Sub
  Private Shared Sub ncORI(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(ati.Pop.AsInt32 Or arg1)
  End Sub

  Private Shared Sub ncXOR(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    Dim v2 As Integer = ati.Pop.AsInt32
    Dim v1 As Integer = ati.Pop.AsInt32
    ati.Push(v1 Xor v2)
  End Sub
  Private Shared Sub ncXORL(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(ati.Pop.AsInt32 Xor ati.FastGetLocalValue(arg1).AsInt32)
  End Sub
  Private Shared Sub ncXORA(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(ati.Pop.AsInt32 Xor ati.FastGetArgumentValue(arg1).AsInt32)
  End Sub
  Private Shared Sub ncXORG(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(ati.Pop.AsInt32 Xor ati.Process.FastGetValue(arg1).AsInt32)
  End Sub
  Private Shared Sub ncXORI(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(ati.Pop.AsInt32 Xor arg1)
  End Sub

  Private Shared Function CompHelper(ByVal ati As ActionThreadInfo, ByVal v2 As ScriptValue) As Boolean
    ' Pops the left operand and compares it with the given right operand through
    ' ScriptValue.Equals.
    Return ati.Pop.Equals(v2)
  End Function
  Private Shared Sub ncEQ(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ' The argument ati.Pop runs before CompHelper's own pop, so the top of the stack becomes the
    ' right operand.
    ati.Push(CompHelper(ati, ati.Pop))
  End Sub
  Private Shared Sub ncEQL(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(CompHelper(ati, ati.FastGetLocalValue(arg1)))
  End Sub
  Private Shared Sub ncEQA(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(CompHelper(ati, ati.FastGetArgumentValue(arg1)))
  End Sub
  Private Shared Sub ncEQG(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(CompHelper(ati, ati.Process.FastGetValue(arg1)))
  End Sub
  Private Shared Sub ncEQI(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(CompHelper(ati, DirectCast(arg2, ScriptValue)))
  End Sub

  Private Shared Sub ncNE(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(Not CompHelper(ati, ati.Pop))
  End Sub
  Private Shared Sub ncNEL(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(Not CompHelper(ati, ati.FastGetLocalValue(arg1)))
  End Sub
  Private Shared Sub ncNEA(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(Not CompHelper(ati, ati.FastGetArgumentValue(arg1)))
  End Sub
  Private Shared Sub ncNEGC(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push(Not CompHelper(ati, ati.Process.FastGetValue(arg1)))
  End Sub
  Private Shared Sub ncNEI(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ' NE variants push the negation of the same equality test used by the EQ family.
    ati.Push(Not CompHelper(ati, CType(arg2, ScriptValue)))
  End Sub

  Private Shared Sub ncLT(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    Dim v2 As IMath = DirectCast(ati.Pop.Instance, IMath)
    Dim v1 As IMath = DirectCast(ati.Pop.Instance, IMath)
    ' Ordering comes from IMath.CompareTo; LT, GT, LE and GE push the Boolean outcome of its sign.
    ati.Push(v1.CompareTo(v2) < 0)
  End Sub
  Private Shared Sub ncLTL(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push( _
      DirectCast(ati.Pop.Instance, IMath).CompareTo( _
      DirectCast(ati.FastGetLocalValue(arg1).Instance, IMath)) < 0)
  End Sub
  Private Shared Sub ncLTA(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push( _
      DirectCast(ati.Pop.Instance, IMath).CompareTo( _
      DirectCast(ati.FastGetArgumentValue(arg1).Instance, IMath)) < 0)
  End Sub
  Private Shared Sub ncLTG(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push( _
      DirectCast(ati.Pop.Instance, IMath).CompareTo( _
      DirectCast(ati.Process.FastGetValue(arg1).Instance, IMath)) < 0)
  End Sub
  Private Shared Sub ncLTI(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push( _
      DirectCast(ati.Pop.Instance, IMath).CompareTo( _
      DirectCast(DirectCast(arg2, ScriptValue).Instance, IMath)) < 0)
  End Sub

  Private Shared Sub ncGT(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    Dim v2 As IMath = DirectCast(ati.Pop.Instance, IMath)
    Dim v1 As IMath = DirectCast(ati.Pop.Instance, IMath)
    ati.Push(v1.CompareTo(v2) > 0)
  End Sub
  Private Shared Sub ncGTL(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push( _
      DirectCast(ati.Pop.Instance, IMath).CompareTo( _
      DirectCast(ati.FastGetLocalValue(arg1).Instance, IMath)) > 0)
  End Sub
  Private Shared Sub ncGTA(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push( _
      DirectCast(ati.Pop.Instance, IMath).CompareTo( _
      DirectCast(ati.FastGetArgumentValue(arg1).Instance, IMath)) > 0)
  End Sub
  Private Shared Sub ncGTG(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push( _
      DirectCast(ati.Pop.Instance, IMath).CompareTo( _
      DirectCast(ati.Process.FastGetValue(arg1).Instance, IMath)) > 0)
  End Sub
  Private Shared Sub ncGTI(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push( _
      DirectCast(ati.Pop.Instance, IMath).CompareTo( _
      DirectCast(DirectCast(arg2, ScriptValue).Instance, IMath)) > 0)
  End Sub

  Private Shared Sub ncLE(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    Dim v2 As IMath = DirectCast(ati.Pop.Instance, IMath)
    Dim v1 As IMath = DirectCast(ati.Pop.Instance, IMath)
    ati.Push(v1.CompareTo(v2) <= 0)
  End Sub
  Private Shared Sub ncLEL(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push( _
      DirectCast(ati.Pop.Instance, IMath).CompareTo( _
      DirectCast(ati.FastGetLocalValue(arg1).Instance, IMath)) <= 0)
  End Sub
  Private Shared Sub ncLEA(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push( _
      DirectCast(ati.Pop.Instance, IMath).CompareTo( _
      DirectCast(ati.FastGetArgumentValue(arg1).Instance, IMath)) <= 0)
  End Sub
  Private Shared Sub ncLEG(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push( _
      DirectCast(ati.Pop.Instance, IMath).CompareTo( _
      DirectCast(ati.Process.FastGetValue(arg1).Instance, IMath)) <= 0)
  End Sub
  Private Shared Sub ncLEI(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push( _
      DirectCast(ati.Pop.Instance, IMath).CompareTo( _
      DirectCast(DirectCast(arg2, ScriptValue).Instance, IMath)) <= 0)
  End Sub

  Private Shared Sub ncGE(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    Dim v2 As IMath = DirectCast(ati.Pop.Instance, IMath)
    Dim v1 As IMath = DirectCast(ati.Pop.Instance, IMath)
    ati.Push(v1.CompareTo(v2) >= 0)
  End Sub
  Private Shared Sub ncGEL(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push( _
      DirectCast(ati.Pop.Instance, IMath).CompareTo( _
      DirectCast(ati.FastGetLocalValue(arg1).Instance, IMath)) >= 0)
  End Sub
  Private Shared Sub ncGEA(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push( _
      DirectCast(ati.Pop.Instance, IMath).CompareTo( _
      DirectCast(ati.FastGetArgumentValue(arg1).Instance, IMath)) >= 0)
  End Sub
  Private Shared Sub ncGEG(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push( _
      DirectCast(ati.Pop.Instance, IMath).CompareTo( _
      DirectCast(ati.Process.FastGetValue(arg1).Instance, IMath)) >= 0)
  End Sub
  Private Shared Sub ncGEI(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ati.Push( _
      DirectCast(ati.Pop.Instance, IMath).CompareTo( _
      DirectCast(DirectCast(arg2, ScriptValue).Instance, IMath)) >= 0)
  End Sub

  Private Shared Sub ncPOP(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ' Discards the top of the stack, typically an unused call result.
    ati.Pop()
  End Sub

  Private Shared Sub ncNOP(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
  End Sub

  Private Shared Sub ncCALLCmd(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    ' The pair holds the command name and its CommandImpl, resolved by MapModuleToRuntimeSpace.
    Dim pointer() As Object = CType(arg2, Object())

    ' With arg1 = 0 the array is empty; otherwise args(0) receives the value that was on top of
    ' the stack.
    Dim cmd As String, args(arg1 - 1) As ScriptValue
    For i As Integer = 0 To arg1 - 1
      args(i) = ati.Pop
    Next
    cmd = CStr(pointer(0))

    ati.PushCallee(cmd)
    ' Remembers the top action so that a command which registers a new action (Idle, Call, a
    ' waiter) can be detected.
    Dim action As Action = ati.CurrentAction
    Dim result As ScriptValue = DirectCast(pointer(1), CommandImpl).Invoke(args)
    ' When the top is unchanged the command finished at once, so its callee entry is dropped and
    ' its result pushed; otherwise both are left for UnregisterAction when the new action ends.
    If action Is ati.CurrentAction Then
      ati.PopCallee()
      ati.Push(result)
    End If
  End Sub

  Private Shared Sub ncCALLProc(ByVal ati As ActionThreadInfo, ByVal arg1 As Integer, ByVal arg2 As Object)
    Dim pointer As Object() = CType(arg2, Object())
    ' The script has already pushed arg1 arguments, so only the frame is built on entry.
    ati.EnterProcedureFromScript(CStr(pointer(0)), arg1, _
      CType(pointer(1), RuntimeProcedureInfo))
  End Sub

  Private Sub ProcessScript(ByVal ati As ActionThreadInfo)
    ' Runs batches from the thread until its top action stops being a procedure, so one call can
    ' cross many procedures and returns.
    Dim counter As Integer = 0

    Do
      ' Nothing means the top action is not a ProcedureState, such as an idle wait or a waiter, or
      ' the action stack is empty.
      Dim ncis() As NativeCommandInfo = ati.GetNextCommand
      If ncis Is Nothing Then Exit Do

      For Each nci As NativeCommandInfo In ncis
        ' The instruction pointer already points past each fetched instruction, so a jump or call
        ' inside the batch sees its successor as the return point.
        nci.IMPL.Invoke(ati, nci.ARG1, nci.ARG2)

        counter = counter + 1
      Next
    Loop While counter < &H40000000 ' 無限ループした時用
  End Sub

  ''' <summary>
  ''' 呼び出し中のスクリプトからスクリプトを呼び出します。
  ''' </summary>
  ''' <param name="routineName">呼び出すサブルーチンの名前。</param>
  ''' <param name="args">与える引数。</param>
  ''' <remarks>この操作を行ったスクリプトが終了すると（本来の）制御は戻りません。</remarks>
  Public Sub CallScript(ByVal routineName As String, ByVal ParamArray args() As ScriptValue)
    ' Usable only from code running inside TickAllProcess, because only there is a current thread
    ' set.
    If myTargetThread IsNot Nothing Then
      myTargetThread.EnterProcedure(routineName, args)
    Else
      Throw New InvalidOperationException("Must call ScriptEngine.CallScript on a thread.")
    End If
  End Sub

  ''' <summary>
  ''' 実行中のActionの制御権をObjectに移譲します。
  ''' </summary>
  ''' <param name="obj">移譲先のAction。</param>
  Public Sub RegisterThreadAction(ByVal obj As Action)
    If myTargetThread IsNot Nothing Then
      ' The new action goes on top of the current thread's action stack and stops script execution
      ' until it is unregistered.
      myTargetThread.RegisterAction(obj)
    Else
      Throw New InvalidOperationException("Must call ScriptEngine.RegisterThreadAction on a thread.")
    End If
  End Sub

  ''' <summary>
  ''' 実行中のActionの制御権を戻します。Actionは自発的に取り下げる必要があります。
  ''' </summary>
  ''' <param name="obj">取り下げたいAction。</param>
  Public Sub UnregisterThreadAction(ByVal obj As Action)
    If myTargetThread IsNot Nothing Then
      ' The action must be the top one, or ActionThreadInfo.UnregisterAction throws.
      myTargetThread.UnregisterAction(obj)
    Else
      Throw New InvalidOperationException("Must call ScriptEngine.UnregisterThreadAction on a thread.")
    End If
  End Sub

  Protected ReadOnly Property CurrentThread() As ActionThreadInfo
    Get
      Return myTargetThread
    End Get
  End Property

  Private Function GetAllThreads() As ActionThreadInfo()
    ' A flattened copy, so threads that are added or removed while ticking do not disturb the
    ' iteration.
    Dim threads As New List(Of ActionThreadInfo)
    For Each apinfo As ActionProcessInfo In myProcesses
      threads.AddRange(apinfo.GetThreads)
    Next

    Return threads.ToArray
  End Function

  ''' <summary>
  ''' Engine result exposed through IActionResultSender; EndProcess sets it when the last process
  ''' ends.
  ''' </summary>
  Private myResult As ScriptValue = 0

  Protected Sub TickAllProcess(ByVal delta As TimeSpan)
    ' Threads cleared from Running by SuspendThread or by termination are skipped.
    For Each ati As ActionThreadInfo In GetAllThreads()
      If ati.Running Then
        ' Set for the duration of this thread's tick so commands and CallScript act on it.
        myTargetThread = ati
        Try
          ati.Tick(delta)
        Catch ex As Exception
          ' With an exception handler set, Terminate enters that procedure and the thread keeps
          ' running; otherwise it stops the thread.
          ati.Terminate(ex)
          ' A stopped thread is removed, and removing the primary thread ends the whole process
          ' with the engine's current result.
          If Not ati.Running Then ati.Process.RemoveThread(ati, GetResult())
        Finally
          ' Cleared even after an exception so no command can reach a thread outside its tick.
          myTargetThread = Nothing
        End Try
      End If
    Next
  End Sub

  Protected Sub RenderAllProcess(ByVal r As IGraphicsDevice)
    For Each ati As ActionThreadInfo In GetAllThreads()
      ' Suspended threads are drawn as well, because Running is not checked here.
      ati.Render(r)
    Next
  End Sub

#Region "コンテナクラス"

  ''' <summary>
  ''' One running instance of a module: its global storage, its compiled procedures, its threads and
  ''' its event handler table.
  ''' </summary>
  Protected Friend NotInheritable Class ActionProcessInfo

    Friend Function FastGetValue(ByVal index As Integer) As ScriptValue
      ' Index order follows the module's global variable list; the G-variant instructions use
      ' these indices directly.
      Return myStorage(index)
    End Function

    Friend Sub FastSetValue(ByVal index As Integer, ByVal value As ScriptValue)
      myStorage(index) = value
    End Sub

    Friend ReadOnly Property ScriptInfo() As ModuleInfo
      Get
        Return myScriptInfo
      End Get
    End Property

    Private myRPIMap As Dictionary(Of String, ScriptEngine.RuntimeProcedureInfo) = Nothing
    ''' <summary>
    ''' Returned as Object so the private RuntimeProcedureInfo type stays hidden; an unknown name
    ''' throws KeyNotFoundException.
    ''' </summary>
    Friend Function GetRPI(ByVal name As String) As Object
      Return myRPIMap(name)
    End Function

#Region "ctor/dtor"
    ''' <summary>
    ''' Storage and compiled procedures must exist before the primary thread is created, since its
    ''' constructor enters Main and the initializers.
    ''' </summary>
    Friend Sub New(ByVal eng As ScriptEngine, ByVal script As ModuleInfo, ByVal ParamArray args() As ScriptValue)
      myEngine = eng
      myScriptInfo = script
      ' One slot per global variable, each starting as an empty string until an initializer stores
      ' into it.
      For Each nm As String In script.GetGlobalVariables
        myStorage.Add(String.Empty)
      Next
      ' Each process compiles its own copy, so plugin workers are bound per process.
      myRPIMap = eng.MapModuleToRuntimeSpace(script)
      ' The primary thread is always index 0, since no thread is added before it.
      AddThread(script, args)
    End Sub
#End Region

#Region "フィールド"
    Private myEngine As ScriptEngine = Nothing
    Private myScriptInfo As ModuleInfo = Nothing
    Private myThreads As New List(Of ScriptEngine.ActionThreadInfo)(4)
    ''' <summary>
    ''' Event names map to lists of procedure names, looked up without regard to case.
    ''' </summary>
    Private myEventHandlers As Dictionary(Of String, List(Of String)) = CollectionUtil.CreateCaseInsensitiveDictionary(Of List(Of String))(64)
    Private myStorage As New List(Of ScriptValue)

    Friend ReadOnly Property Storage() As Dictionary(Of String, ScriptValue)
      Get
        Return Nothing
      End Get
    End Property

    Public ReadOnly Property Engine() As ScriptEngine
      Get
        Return myEngine
      End Get
    End Property

    Friend Function GetThreads() As ScriptEngine.ActionThreadInfo()
      Return myThreads.ToArray
    End Function

    Friend ReadOnly Property HasThread() As Boolean
      Get
        Return myThreads.Count > 0
      End Get
    End Property

    Private ReadOnly Property PrimaryThread() As ScriptEngine.ActionThreadInfo
      Get
        ' The first thread ever added; its end ends the whole process.
        Return myThreads(0)
      End Get
    End Property

    Private Sub AddThread(ByVal script As ModuleInfo, ByVal ParamArray args() As ScriptValue)
      myThreads.Add(New ScriptEngine.ActionThreadInfo(Me, script, args))
    End Sub
#End Region

#Region "スレッドマネージ"
    Friend Function AddThread(ByVal parent As ScriptEngine.ActionThreadInfo, ByVal name As String, ByVal ParamArray args() As ScriptValue) As ScriptEngine.ActionThreadInfo
      ' Child threads share this process's globals and compiled procedures.
      Dim nati As New ScriptEngine.ActionThreadInfo(Me, parent, name, args)
      myThreads.Add(nati)

      Return nati
    End Function

    Friend Sub RemoveThread(ByVal ati As ScriptEngine.ActionThreadInfo, ByVal result As ScriptValue)
      ' Ending the primary thread terminates every thread, itself included, and reports the result
      ' to the engine; a secondary thread is only terminated and dropped.
      If ati Is PrimaryThread Then
        For Each ati2 As ScriptEngine.ActionThreadInfo In myThreads
          ati2.Terminate(Nothing)
        Next
        myThreads.Clear()
        myEngine.EndProcess(Me, result)
      Else
        ati.Terminate(Nothing)
        myThreads.Remove(ati)
      End If
    End Sub
#End Region

#Region "イベント処理マネージ"
    Friend Sub RegisterEventHandler(ByVal eventName As String, ByVal procedureName As String)
      Dim lst As List(Of String) = Nothing
      ' The first registration for an event creates its list.
      If Not myEventHandlers.TryGetValue(eventName, lst) Then
        lst = New List(Of String)(2)
        myEventHandlers.Add(eventName, lst)
      End If

      lst.Add(procedureName)
    End Sub

    Friend Sub UnregisterEventHandler(ByVal eventName As String, ByVal procedureName As String)
      Dim lst As List(Of String) = Nothing
      If myEventHandlers.TryGetValue(eventName, lst) Then
        ' Removes the first matching entry; unknown events or names change nothing.
        lst.Remove(procedureName)
      End If
    End Sub

    Friend Function CallEventHandler(ByVal eventName As String, ByVal ParamArray args() As ScriptValue) As Boolean
      ' Every event is queued on the primary thread only, once per registered procedure, in
      ' registration order.
      If eventName IsNot Nothing Then
        Dim lst As List(Of String) = Nothing
        If myEventHandlers.TryGetValue(eventName, lst) Then
          For Each nm As String In lst
            PrimaryThread.Raise(nm, args)
          Next
        Else
          ' False only when the event was never registered; a list emptied by unregistering still
          ' gives True.
          Return False
        End If
      Else
        PrimaryThread.Quit()
      End If

      Return True
    End Function
#End Region

  End Class

  ''' <summary>
  ''' One script thread: a 65536-slot stack machine, a stack of actions whose top decides what runs,
  ''' a call trace and a queue of pending events.
  ''' </summary>
  Protected Friend NotInheritable Class ActionThreadInfo

#Region "ctor"
    ''' <summary>
    ''' Main is entered first and the global initializers after it, last to first. The action
    ''' stack is last-in-first-out, so the initializers run before Main in declaration order: with
    ''' three of them, !init0! runs, then !init1!, then !init2!, then Main.
    ''' </summary>
    Friend Sub New(ByVal process As ActionProcessInfo, ByVal script As ModuleInfo, ByVal ParamArray args() As ScriptValue)
      myProcess = process
      myScriptInfo = script

      ' 全般の初期化
      EnterProcedure("Main", args)

      ' 初期化に必要な処理を追加
      Dim inits() As ProcedureInfo = script.GetGlobalInitializers()
      For gcnt As Integer = inits.Length - 1 To 0 Step -1
        EnterProcedure("!" & "init" & gcnt & "!", New ScriptValue() {})
      Next
    End Sub

    Friend Sub New(ByVal process As ActionProcessInfo, ByVal parent As ActionThreadInfo, ByVal name As String, ByVal ParamArray args() As ScriptValue)
      myProcess = process
      ' A child thread starts directly in the named procedure with no initializers.
      myScriptInfo = parent.myScriptInfo
      EnterProcedure(name, args)
    End Sub
#End Region

#Region "プロパティ"
    Public ReadOnly Property Process() As ActionProcessInfo
      <DebuggerStepThrough()> _
      Get
        Return myProcess
      End Get
    End Property
    Private myProcess As ActionProcessInfo = Nothing
    Private myScriptInfo As ModuleInfo = Nothing

    Friend Property Running() As Boolean
      Get
        Return myRunning
      End Get
      Set(ByVal value As Boolean)
        myRunning = value
      End Set
    End Property
    Private myRunning As Boolean = True

#End Region

#Region "スタックマシーン要素"
    ''' <summary>
    ''' Shared by operands and call frames; frames grow upward from slot 0.
    ''' </summary>
    Private myMemory(&HFFFF) As ScriptValue

    Friend Sub Push(ByVal value As ScriptValue)
      ' Writes first and then increments, so the stack pointer is always the next free slot.
      myMemory(myStackPointer) = value
      myStackPointer = myStackPointer + 1
    End Sub

    Friend Function Pop() As ScriptValue
      myStackPointer = myStackPointer - 1
      Return myMemory(myStackPointer)
    End Function

    Private myInstructionPointer As Integer = 0
    Private myStackPointer As Integer = 0
    Private myBasePointer As Integer = 0
#End Region

#Region "スタックトレース"
    ''' <summary>
    ''' Names of entered procedures and commands, passed to the exception handler as a trace.
    ''' </summary>
    Private myCallStack As New Stack(Of String)

    Friend Sub PushCallee(ByVal name As String)
      myCallStack.Push(name)
    End Sub

    Friend Function PopCallee() As String
      Return myCallStack.Pop()
    End Function

    Private myOnException As String = String.Empty

    Friend Function SetExceptionHandler(ByVal name As String) As String
      ' Returns the previous handler name, so a caller could restore it.
      Dim ret As String = myOnException
      myOnException = name

      Return ret
    End Function
#End Region

#Region "スレッド消去"
    Friend Sub Terminate(ByVal ex As Exception)
      ' Disposable actions are disposed, and every action and pending event is dropped, including
      ' any quit request.
      For Each act As Action In myAction
        If TypeOf act Is IDisposableAction Then DirectCast(act, IDisposableAction).Dispose()
      Next
      myAction.Clear()
      myRequestedEvent.Clear()
      ' Resetting the pointers empties the stack, so a handler procedure starts from a fresh frame
      ' at slot 0.
      myBasePointer = 0
      myStackPointer = 0
      myInstructionPointer = 0
      ' The call trace is kept on the handler path, so the handler's own name is pushed on top of
      ' it.
      If ex IsNot Nothing AndAlso myOnException <> String.Empty Then
        Dim callStack As New List(Of ScriptValue)(myCallStack.Count)
        For Each st As String In myCallStack
          callStack.Add(st)
        Next
        Dim messages As New Stack(Of ScriptValue)
        ' Outermost message first; the list built from this stack then runs from the innermost
        ' message to the outermost.
        messages.Push(ex.Message)
        Dim inner As Exception = ex.InnerException
        Do While inner IsNot Nothing
          messages.Push(inner.Message)
          inner = inner.InnerException
        Loop
        ' The handler receives two arguments: the list of messages and the call trace, most recent
        ' entry first.
        EnterProcedure(myOnException, New ScriptValue() {New ScriptValue(New List(Of ScriptValue)(messages)), New ScriptValue(callStack)})
      Else
        myCallStack.Clear()
        ' Without a handler, or for a termination without an exception, the thread stops and
        ' TickAllProcess will skip it.
        myRunning = False
      End If
    End Sub
#End Region

#Region "プロシージャ・スレッド処理"
    Friend ReadOnly Property CurrentAction() As Action
      <DebuggerStepThrough()> _
      Get
        ' Throws InvalidOperationException when the action stack is empty.
        Return myAction.Peek
      End Get
    End Property

    Private ReadOnly Property CurrentProcedure() As ProcedureState
      <DebuggerStepThrough()> _
      Get
        Return DirectCast(CurrentAction, ProcedureState)
      End Get
    End Property

    Private myAction As New Stack(Of Action)
    Private myRequestedEvent As New Queue(Of ScriptValue())

    ''' <summary>
    ''' プロシージャの中で稼働中だとTrueになります。
    ''' </summary>
    Friend ReadOnly Property IsInProcedure() As Boolean
      Get
        ' True whenever a procedure is the top action.
        If myAction.Count > 0 AndAlso TypeOf myAction.Peek Is ProcedureState Then Return True

        Return False
      End Get
    End Property

    ''' <summary>
    ''' 入力待ち状態だとTrueになります。
    ''' </summary>
    Friend ReadOnly Property IsInputIdle() As Boolean
      Get
        ' True only while waiting in an idle action with no event queued.
        If myAction.Count > 0 AndAlso _
           TypeOf myAction.Peek Is ActionEventProc AndAlso _
           myRequestedEvent.Count = 0 Then Return True

        Return False
      End Get
    End Property

    Friend Sub Render(ByVal r As IGraphicsDevice)
      Dim actions() As Action = myAction.ToArray
      ' Stack.ToArray lists the top first, so reversing draws the oldest action first and the
      ' newest over it.
      Array.Reverse(actions)
      For Each act As Action In actions
        act.Render(r)
      Next
    End Sub

    <DebuggerStepThrough()> _
    Friend Sub Tick(ByVal delta As TimeSpan)
      ' Repeats while a procedure is on top, so when a non-procedure action enters a procedure
      ' during its tick that code runs in the same frame.
      Do
        CurrentAction.Tick(delta)
      Loop While (myAction.Count > 0) AndAlso TypeOf myAction.Peek Is ProcedureState
    End Sub

    <DebuggerStepThrough()> _
    Friend Sub GoNext(ByVal jumpTo As Integer)
      myInstructionPointer = jumpTo
    End Sub

    Friend Function GetNextCommand() As NativeCommandInfo()
      ' A zero-delta tick lets an idle action dispatch an event queued by the code just run,
      ' without entering its idle procedure again.
      If (myAction.Count > 0) AndAlso TypeOf myAction.Peek Is ActionEventProc Then
        DirectCast(CurrentAction, ActionEventProc).Tick(TimeSpan.Zero)
      End If

      If (myAction.Count > 0) AndAlso TypeOf myAction.Peek Is ProcedureState Then
        Dim ret As New List(Of NativeCommandInfo)(16)
        Do
          Dim nci As NativeCommandInfo = Nothing
          ' Each fetch advances the instruction pointer even for NOP entries, which are not
          ' returned.
          CurrentProcedure.GetInstruction(myInstructionPointer, nci)
          myInstructionPointer = myInstructionPointer + 1
          ' A batch closes after a control-flow instruction or after 16 instructions, whichever
          ' comes first; NOP entries do not count.
          If nci.IMPL IsNot Nothing Then
            ret.Add(nci)
            If nci.CP Then Exit Do
          End If
        Loop While ret.Count < 16
        ' Can be empty only if 16 non-NOP instructions were never found, since at least one is
        ' needed to leave the loop otherwise.
        Return ret.ToArray
      End If

      Return Nothing
    End Function

    Friend Function FastGetLocalValue(ByVal index As Integer) As ScriptValue
      Return myMemory(myBasePointer + index)
    End Function

    Friend Function FastGetArgumentValue(ByVal index As Integer) As ScriptValue
      ' With the base at 15 and two arguments pushed at 10 and 11 below argc, return address and
      ' saved base at 12 to 14, index 0 maps to 15 - 0 - 4 = 11 and index 1 to 10.
      Return myMemory(myBasePointer - index - 4)
    End Function

    Friend Sub FastSetLocalValue(ByVal index As Integer, ByVal sv As ScriptValue)
      myMemory(myBasePointer + index) = sv
    End Sub

    Friend Sub FastSetArgumentValue(ByVal index As Integer, ByVal sv As ScriptValue)
      myMemory(myBasePointer - index - 4) = sv
    End Sub

    Friend Sub RegisterAction(ByVal obj As Action)
      myAction.Push(obj)
    End Sub

    Friend Sub UnregisterAction(ByVal obj As Action)
      ' The top action is popped before the comparison, so the given action must be the one on
      ' top.
      If obj IsNot myAction.Pop Then Throw New ArgumentException("obj is not last action.", "obj")
      ' Drops the call-stack entry pushed when this action's procedure or command began.
      PopCallee()
      Dim state As ScriptValue = Nothing
      ' A procedure's result is popped from the thread stack by its GetResult; other actions yield
      ' their own result or an empty string.
      If TypeOf obj Is IActionResultSender Then
        state = DirectCast(obj, IActionResultSender).GetResult
      Else
        state = String.Empty
      End If
      ' A receiving action below, such as a procedure, gets the result pushed back onto its stack;
      ' a non-receiving action below gets nothing.
      If myAction.Count > 0 Then
        If TypeOf myAction.Peek Is IActionResultReceiver Then
          DirectCast(myAction.Peek, IActionResultReceiver).SetResult(state)
        End If
      Else
        ' With no action left the value stays on the stack.
        Push(state)
      End If
    End Sub

    ''' <summary>
    ''' Builds a frame: with stack pointer 10 and two arguments already pushed (now 12), argc,
    ''' return address and old base go to 12 to 14, the base becomes 15, and locals occupy 15
    ''' upward.
    ''' </summary>
    Private Sub EnterProcedure(ByVal name As String, ByVal argc As Integer, _
    ByVal rpi As RuntimeProcedureInfo)
      ' EnterProcedure命令がやるべきことをシミュレート
      Push(argc) ' 引数の数
      Push(myInstructionPointer) ' 復帰アドレス
      Push(myBasePointer) ' ベースポインタ
      ' ジャンプ命令がやるべきことをシミュレート
      myBasePointer = myStackPointer
      ' Each procedure's instruction list starts at index 0; the return address saved above is
      ' restored by ExitProcedure.
      myInstructionPointer = 0
      ' INIT命令がやるべきことをシミュレート
      myStackPointer = myStackPointer + rpi.local
      ' Process.CallScript後の下準備
      PushCallee(name)
      ' プロシージャ作成
      RegisterAction(New ProcedureState(Me, rpi))
    End Sub

    Friend Sub EnterProcedure(ByVal name As String, ByVal args() As ScriptValue)
      ' Pushed last to first so the first argument is nearest the frame, at base - 4.
      For i As Integer = args.Length - 1 To 0 Step -1
        Push(args(i))
      Next

      ' Unknown names throw from the process's procedure lookup.
      EnterProcedure(name, args.Length, CType(myProcess.GetRPI(name), RuntimeProcedureInfo))
    End Sub

    Friend Sub EnterProcedureFromScript(ByVal name As String, ByVal argc As Integer, ByVal rpi As Object)
      EnterProcedure(name, argc, CType(rpi, RuntimeProcedureInfo))
    End Sub

    Friend Function ExitProcedure(ByVal retval As ScriptValue) As Boolean
      ' Continuing the frame example: the stack pointer drops to 15, the old base and return
      ' address come off 14 and 13, argc 2 comes off 12, and the pointer lands at 10.
      myStackPointer = myBasePointer
      myBasePointer = Pop.AsInt32
      myInstructionPointer = Pop.AsInt32
      Dim argc As Integer = Pop.AsInt32
      myStackPointer = myStackPointer - argc
      ' The return value replaces the arguments at slot 10, which is where the caller's stack
      ' expects it.
      Push(retval)

      ' プロシージャ終了通知
      Dim pr As ActionThreadInfo.ProcedureState = CurrentProcedure
      ' The procedure's GetResult pops this value off the stack when UnregisterAction runs for it.
      pr.EndOfAction()
      ' A RET without a value yields an empty instance. The extra pop removes that placeholder
      ' where the action below pushed it back; elsewhere it was already taken.
      If retval.Instance Is Nothing AndAlso myAction.Count > 0 AndAlso TypeOf myAction.Peek Is IActionResultReceiver Then
        Pop()
      End If

      If myAction.Count > 0 Then
        Return True
      Else
        ' The last action ended, so the thread's final value is taken as its result and the thread
        ' leaves its process.
        myProcess.RemoveThread(Me, pr.GetResult())
        Return False ' 最上位(Main)が終了したらEndOfAction!
      End If
    End Function
#End Region

#Region "イベント発信"
    Friend Sub Raise(ByVal eventProc As String, ByVal ParamArray args() As ScriptValue)
      ' Index 0 holds the procedure name and the arguments follow: Raise("OnKey", 5) queues
      ' {"OnKey", 5}.
      Dim a(args.Length) As ScriptValue
      a(0) = eventProc
      Array.Copy(args, 0, a, 1, args.Length)
      myRequestedEvent.Enqueue(a)
    End Sub
#End Region

#Region "入力待ち"
    ''' <summary>
    ''' 入力待ちをします。
    ''' </summary>
    ''' <param name="onIdle">入力があるまで呼ばれるプロシージャの名前。</param>
    Friend Sub Idle(ByVal onIdle As String)
      ' UnregisterAction is the callback, so when the idle action ends control returns to the
      ' procedure below with an empty-string result.
      RegisterAction(New ActionEventProc(AddressOf UnregisterAction, Me, onIdle))
    End Sub
#End Region

#Region "終了"
    ''' <summary>
    ''' メインスレッドを終了します。
    ''' </summary>
    Friend Sub Quit()
      ' A Nothing entry in the event queue is the quit request the idle action recognises.
      myRequestedEvent.Enqueue(Nothing)
    End Sub
#End Region

#Region "コンテナクラス"

    Partial Private NotInheritable Class ProcedureState
      Inherits Action
      Implements IActionResultReceiver
      Implements IActionResultSender

      Private myThread As ActionThreadInfo
      Private rpi As RuntimeProcedureInfo

      <DebuggerStepThrough()> _
      Public Sub GetInstruction(ByVal index As Integer, ByRef nci As NativeCommandInfo)
        ' The index is the thread's instruction pointer at fetch time.
        nci = rpi.info(index)
      End Sub

      <DebuggerStepThrough()> _
      Public Overrides Sub Tick(ByVal delta As TimeSpan)
        ' Runs script until something other than a procedure becomes the top action.
        myThread.Process.Engine.ProcessScript(myThread)
      End Sub

      Public Sub SetResult(ByVal state As ScriptValue) Implements IActionResultReceiver.SetResult
        ' Results of nested calls and actions arrive on the thread stack, as if a native call had
        ' pushed them.
        myThread.Push(state)
      End Sub

      Public Function GetResult() As ScriptValue Implements IActionResultSender.GetResult
        ' Pops the return value that ExitProcedure just pushed.
        Return myThread.Pop()
      End Function
    End Class

    Private Class ActionEventProc
      Inherits Action

      Public Sub New(ByVal unreg As UnregisterActionCallback, ByVal ati As ActionThreadInfo, ByVal onIdle As String)
        MyBase.New(unreg)
        myThread = ati
        myOnIdle = onIdle
      End Sub

      Private myThread As ActionThreadInfo = Nothing
      Private myOnIdle As String = Nothing

      ''' <summary>
      ''' Handles at most one queued event per tick. With no event pending and an idle procedure
      ''' set, that procedure is entered on every frame tick; the zero-delta tick from
      ''' GetNextCommand does not enter it again after it returns.
      ''' </summary>
      Public Overrides Sub Tick(ByVal delta As TimeSpan)
        If myThread.myRequestedEvent.Count > 0 Then
          Dim eventProc As ScriptValue() = myThread.myRequestedEvent.Dequeue()
          If eventProc IsNot Nothing Then
            myThread.EnterProcedure(eventProc(0).AsString, CollectionUtil.ToArray(eventProc, 1))
            ' On a frame tick the handler starts running at once; on the zero-delta tick it runs
            ' from the ProcessScript loop instead.
            If delta <> TimeSpan.Zero Then myThread.Tick(delta)
          Else
            ' A quit request ends the idle action, returning control to the procedure that called
            ' Idle.
            EndOfAction()
          End If
        ElseIf myOnIdle IsNot Nothing AndAlso delta <> TimeSpan.Zero Then
          myThread.EnterProcedure(myOnIdle, New ScriptValue() {})
        End If
      End Sub
    End Class

#End Region

  End Class

#End Region

#Region "NativeCommandInfoの定義"

  Friend Class NativeCommandInfo
    ''' <summary>
    ''' Handler delegate; Nothing for NOP lines, which GetNextCommand skips.
    ''' </summary>
    Public IMPL As NativeCommandImpl
    ''' <summary>
    ''' Integer operand: jump target, slot index, bit mask or argument count.
    ''' </summary>
    Public ARG1 As Integer
    ''' <summary>
    ''' Object operand: an immediate ScriptValue or a {name, target} array for calls.
    ''' </summary>
    Public ARG2 As Object
    ''' <summary>
    ''' コマンド化に際してジャンプ制御フロー（制御フローが変化するコマンドは後続する命令句に依存するため、そこで処理を中断し次回以降に伸ばす）
    ''' </summary>
    Public CP As Boolean
  End Class

#End Region

#Region "RPI定義"

  ''' <summary>
  ''' Compiled form of one procedure, shared by every thread of the process that enters it.
  ''' </summary>
  Private Class RuntimeProcedureInfo
    ''' <summary>
    ''' Number of stack slots reserved above the base pointer on entry.
    ''' </summary>
    Public local As Integer
    ''' <summary>
    ''' Number of declared arguments.
    ''' </summary>
    Public min_argc As Integer
    ''' <summary>
    ''' Instructions in line order, indexed by the instruction pointer.
    ''' </summary>
    Public info As List(Of NativeCommandInfo)
  End Class

#End Region

#Region "Waiter定義"

  ''' <summary>
  ''' Waits for a named signal, a timeout, or both; its result reports whether the signal arrived in
  ''' time.
  ''' </summary>
  Private Class ActionWaiter
    Inherits Action
    Implements IActionResultSender

    Private myEngine As ScriptEngine = Nothing
    Private mySignal As Integer? = Nothing
    Private myTimeout As TimeSpan = TimeSpan.Zero

    Public Sub New(ByVal unreg As UnregisterActionCallback, ByVal eng As ScriptEngine, ByVal signal As Integer?, ByVal timeout As TimeSpan)
      MyBase.New(unreg)
      myEngine = eng
      mySignal = signal
      myTimeout = timeout
    End Sub

    ''' <summary>
    ''' Starts True, so a plain timed wait without a signal always reports True.
    ''' </summary>
    Private mySignaled As Boolean = True
    Private myDuration As TimeSpan = TimeSpan.Zero

    Public Overrides Sub Tick(ByVal delta As TimeSpan)
      myDuration = myDuration + delta
      ' Elapsed time accumulates per tick: with a 2 s timeout and 0.5 s ticks the signal is
      ' checked at 0.5, 1.0 and 1.5 s, and at 2.0 s the wait times out; a zero timeout ends on the
      ' first tick.
      If myDuration < myTimeout Then
        If mySignal.HasValue AndAlso myEngine.mySignals.Contains(mySignal.Value) Then EndOfAction()
      Else
        ' Only a wait for a signal can report failure, and only by timing out.
        If mySignal.HasValue Then mySignaled = False
        EndOfAction()
      End If
    End Sub

    Public Function GetResult() As ScriptValue Implements IActionResultSender.GetResult
      ' The result becomes a Boolean ScriptValue, passed on by UnregisterAction to the waiting
      ' procedure.
      If mySignaled Then Return True
      Return False
    End Function
  End Class

#End Region

#End Region

End Class
