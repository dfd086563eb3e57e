Partial Public MustInherit Class ScriptEngine

  ''' <summary>
  ''' Sleep(milliseconds): the calling thread waits; the call's value is True.
  ''' </summary>
  Private Function cmdSleep(ByVal params() As ScriptValue) As ScriptValue
    RegisterThreadAction(New ActionWaiter(AddressOf myTargetThread.UnregisterAction, Me, Nothing, _
      TimeSpan.FromMilliseconds(params(0).AsInt32)))
    Return String.Empty
  End Function

  ''' <summary>
  ''' WaitForSignal(name[, timeout in milliseconds]): True when the signal is set, False when the
  ''' timeout passes first. Without a timeout the wait has no end but the signal.
  ''' </summary>
  Private Function cmdWaitForSignal(ByVal params() As ScriptValue) As ScriptValue
    Dim timeout As TimeSpan = TimeSpan.MaxValue
    If params.Length > 1 Then timeout = TimeSpan.FromMilliseconds(params(1).AsInt32)
    RegisterThreadAction(New ActionWaiter(AddressOf myTargetThread.UnregisterAction, Me, _
      params(0).AsString.GetHashCode, timeout))
    Return String.Empty
  End Function

  Partial Protected Friend NotInheritable Class ActionThreadInfo
    Partial Private NotInheritable Class ProcedureState
      Public Sub New(ByVal ati As ActionThreadInfo, ByVal rpi As RuntimeProcedureInfo)
        MyBase.New(AddressOf ati.UnregisterAction)
        myThread = ati
        Me.rpi = rpi
      End Sub
    End Class
  End Class

End Class
