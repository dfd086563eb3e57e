' Exposes hash maps to scripts as named commands whose keys and values are both ScriptValue
' objects. Each command except the two creators takes the map as its first argument, unwraps it
' from the ScriptValue's Instance and casts it to IDictionary, so scripts pass the map between
' calls as an ordinary value. Create uses ScriptValue's own equality, while CreateStringMap plugs
' in a nested comparer that matches keys by their text.
Option Strict On
Imports System.Collections.Generic
Imports GameEngine

Public Class DictionaryUtil : Implements IHasCommand

    ''' <summary>
    ''' The commands are shared functions that get everything from their arguments, so the engine
    ''' passed here is not kept.
    ''' </summary>
    Private Sub SetTarget(ByVal obj As ScriptEngine) Implements IHasCommand.SetTarget

    End Sub


    ' Dictionary Commands
    Private Shared Function cmdCreate(ByVal params() As ScriptValue) As ScriptValue
        Return New ScriptValue( _
            New System.Collections.Generic.Dictionary(Of ScriptValue, ScriptValue))
    End Function

    ''' <summary>
    ''' The first argument chooses case handling: True makes "Key" and "KEY" one entry, False keeps
    ''' them apart; both compare with invariant culture.
    ''' </summary>
    Private Shared Function cmdCreateStringMap(ByVal params() As ScriptValue) As ScriptValue
        Return New ScriptValue( _
            New System.Collections.Generic.Dictionary(Of ScriptValue, ScriptValue) _
                (New ScriptValueStringComparer(params(0).AsBoolean())))
    End Function

    Private Shared Function cmdGetCount(ByVal params() As ScriptValue) As ScriptValue
        Return DirectCast(params(0).Instance, IDictionary(Of ScriptValue, ScriptValue)).Count
    End Function

    Private Shared Function cmdGetItem(ByVal params() As ScriptValue) As ScriptValue
        ' For a map made by Create or CreateStringMap, an absent key throws KeyNotFoundException
        ' instead of returning a default, so scripts can test with Contains first.
        Return DirectCast(params(0).Instance, IDictionary(Of ScriptValue, ScriptValue))(params(1))
    End Function

    Private Shared Function cmdSetItem(ByVal params() As ScriptValue) As ScriptValue
        Dim m As IDictionary(Of ScriptValue, ScriptValue) = DirectCast(params(0).Instance, IDictionary(Of ScriptValue, ScriptValue))
        ' The indexer adds a new key or overwrites an existing value, unlike Add.
        m(params(1)) = params(2)
        Return New ScriptValue(m)
    End Function

    Private Shared Function cmdAdd(ByVal params() As ScriptValue) As ScriptValue
        Dim m As IDictionary(Of ScriptValue, ScriptValue) = DirectCast(params(0).Instance, IDictionary(Of ScriptValue, ScriptValue))
        ' Throws ArgumentException if the key is already present; otherwise returns the new count.
        m.Add(params(1), params(2))
        Return m.Count
    End Function

    Private Shared Function cmdRemove(ByVal params() As ScriptValue) As ScriptValue
        Return DirectCast(params(0).Instance, IDictionary(Of ScriptValue, ScriptValue)).Remove(params(1))
    End Function

    Private Shared Function cmdContains(ByVal params() As ScriptValue) As ScriptValue
        Return DirectCast(params(0).Instance, IDictionary(Of ScriptValue, ScriptValue)).ContainsKey(params(1))
    End Function

    Private Shared Function cmdClear(ByVal params() As ScriptValue) As ScriptValue
        DirectCast(params(0).Instance, IDictionary(Of ScriptValue, ScriptValue)).Clear()
        Return 0
    End Function

    ''' <summary>
    ''' Builds the name-to-function table the engine dispatches script calls through; Dictionary.Add
    ''' throws on a repeated name, so each name here must stay unique.
    ''' </summary>
    Public Function GetCommandMap() As System.Collections.Generic.IDictionary(Of String, CommandImpl) Implements IHasCommand.GetCommandMap
        ' Create Dictionary commands
        Dim commandMap As New Dictionary(Of String, CommandImpl)
        commandMap.Add("Create", New CommandImpl(AddressOf cmdCreate))
        commandMap.Add("CreateStringMap", New CommandImpl(AddressOf cmdCreateStringMap))
        commandMap.Add("GetCount", New CommandImpl(AddressOf cmdGetCount))
        commandMap.Add("GetItem", New CommandImpl(AddressOf cmdGetItem))
        commandMap.Add("SetItem", New CommandImpl(AddressOf cmdSetItem))
        commandMap.Add("Add", New CommandImpl(AddressOf cmdAdd))
        commandMap.Add("Remove", New CommandImpl(AddressOf cmdRemove))
        commandMap.Add("Contains", New CommandImpl(AddressOf cmdContains))
        commandMap.Add("Clear", New CommandImpl(AddressOf cmdClear))
        Return commandMap
    End Function

    Private Class ScriptValueStringComparer : Implements IEqualityComparer(Of ScriptValue)
        Private myComparer As StringComparer = Nothing

        Public Sub New(ByVal ignoreCase As Boolean)
            If Not ignoreCase Then
                myComparer = StringComparer.InvariantCulture
            Else
                myComparer = StringComparer.InvariantCultureIgnoreCase
            End If
        End Sub

        ''' <summary>
        ''' Both keys are reduced to their ToString text, so values of different kinds with matching
        ''' text count as one key.
        ''' </summary>
        Private Function Equals(ByVal x As ScriptValue, ByVal y As ScriptValue) As Boolean Implements IEqualityComparer(Of ScriptValue).Equals
            Return myComparer.Equals(x.ToString, y.ToString)
        End Function

        ''' <summary>
        ''' Hashes the same string with the same comparer as Equals, so keys that compare equal land
        ''' in the same bucket; changing one without the other makes lookups miss.
        ''' </summary>
        Private Function GetHashCode(ByVal obj As ScriptValue) As Integer Implements IEqualityComparer(Of ScriptValue).GetHashCode
            Return myComparer.GetHashCode(obj.ToString)
        End Function
    End Class
End Class
