' Provides numeric script commands: bit tests and edits on 32-bit integers with bit positions
' counted from 1, random numbers from one shared generator, and conversions or parses to integer
' and real. GetCommandMap ties each name to a shared function that reads its arguments by
' position.
Imports System
Imports System.Collections.Generic
Imports GameEngine

Public Class StdScriptMath : Implements IHasCommand

    ''' <summary>
    ''' Created once and shared by every MakeRandom call.
    ''' </summary>
    Private Shared myRandomizer As Random = New Random

    Private Shared Function cmdBitTest(ByVal params() As ScriptValue) As ScriptValue
        ' Bit positions start at 1: BitTest(5, 3) shifts 1 left by 2 to get 4, and 5 And 4 is 4,
        ' so the result is True.
        Return (params(0).AsInt32() And (1 << (params(1).AsInt32() - 1))) <> 0
    End Function

    Private Shared Function cmdBitSet(ByVal params() As ScriptValue) As ScriptValue
        ' BitSet(1, 2) ORs in 2 and gives 3; setting a bit that is already set leaves the value
        ' unchanged.
        Return params(0).AsInt32() Or (1 << (params(1).AsInt32() - 1))
    End Function

    Private Shared Function cmdBitReset(ByVal params() As ScriptValue) As ScriptValue
        ' BitReset(7, 2) ANDs with Not 2 and gives 5; clearing a bit that is already clear changes
        ' nothing.
        Return params(0).AsInt32() And (Not (1 << (params(1).AsInt32() - 1)))
    End Function

    Private Shared Function cmdMakeRandom(ByVal params() As ScriptValue) As ScriptValue
        ' Random.Next excludes the upper bound: MakeRandom(1, 7) yields 1 to 6, and MakeRandom(6)
        ' yields 0 to 5.
        If params.Length = 2 Then
            Return myRandomizer.Next(params(0).AsInt32(), params(1).AsInt32())
        Else
            Return myRandomizer.Next(0, params(0).AsInt32())
        End If
    End Function

    Private Shared Function cmdToInt(ByVal params() As ScriptValue) As ScriptValue
        Return params(0).AsInt32()
    End Function

    Private Shared Function cmdToReal(ByVal params() As ScriptValue) As ScriptValue
        Return params(0).AsDouble()
    End Function

    Private Shared Function cmdParseInt(ByVal params() As ScriptValue) As ScriptValue
        Return GameEngine.Util.ParseInt32(params(0).AsString())
    End Function

    Private Shared Function cmdParseReal(ByVal params() As ScriptValue) As ScriptValue
        ' Double.Parse follows the current culture's number format and throws FormatException on
        ' text it cannot read.
        Return Double.Parse(params(0).AsString())
    End Function

    Private Function GetCommandMap() As System.Collections.Generic.IDictionary(Of System.String, GameEngine.CommandImpl) Implements GameEngine.IHasCommand.GetCommandMap
        ' Create Math commands
        Dim commandMap As New System.Collections.Generic.Dictionary(Of System.String, GameEngine.CommandImpl)

        commandMap.Add("BitTest", New CommandImpl(AddressOf cmdBitTest))
        commandMap.Add("BitSet", New CommandImpl(AddressOf cmdBitSet))
        commandMap.Add("BitReset", New CommandImpl(AddressOf cmdBitReset))
        commandMap.Add("MakeRandom", New CommandImpl(AddressOf cmdMakeRandom))
        commandMap.Add("ToInt", New CommandImpl(AddressOf cmdToInt))
        commandMap.Add("ToReal", New CommandImpl(AddressOf cmdToReal))
        commandMap.Add("ParseInt", New CommandImpl(AddressOf cmdParseInt))
        commandMap.Add("ParseReal", New CommandImpl(AddressOf cmdParseReal))
        Return commandMap
    End Function

    Private Sub SetTarget(ByVal obj As GameEngine.ScriptEngine) Implements GameEngine.IHasCommand.SetTarget

    End Sub
End Class
