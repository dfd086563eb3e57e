' Exposes growable lists of ScriptValue to scripts as named commands, with positions counted from
' 1 rather than 0. Each command after Create receives the list as its first argument, takes it
' from the ScriptValue's Instance as an IList, and subtracts 1 from any script position before
' touching the list; IndexOf adds 1 back. Add, Insert and Remove return the new count so scripts
' can track size without a separate call.
Option Strict On
Imports GameEngine

Public Class ListUtil : Implements IHasCommand

    Private Sub SetTarget(ByVal obj As ScriptEngine) Implements IHasCommand.SetTarget

    End Sub


    ' List Commands
    Private Shared Function cmdCreate(ByVal params() As ScriptValue) As ScriptValue
        ' Every argument becomes an element in order; with no arguments the list starts empty.
        Dim accum As New List(Of ScriptValue)
        For Each p As ScriptValue In params
            accum.Add(p)
        Next
        Return New ScriptValue(accum)
    End Function

    Private Shared Function cmdGetCount(ByVal params() As ScriptValue) As ScriptValue
        Return DirectCast(params(0).Instance, IList(Of ScriptValue)).Count
    End Function

    Private Shared Function cmdGetItem(ByVal params() As ScriptValue) As ScriptValue
        ' Position 1 reads element 0; position 0, or one past the count, throws
        ' ArgumentOutOfRangeException.
        Return DirectCast(params(0).Instance, IList(Of ScriptValue))(params(1).AsInt32() - 1)
    End Function

    Private Shared Function cmdSetItem(ByVal params() As ScriptValue) As ScriptValue
        Dim l As IList(Of ScriptValue) = DirectCast(params(0).Instance, IList(Of ScriptValue))
        l(params(1).AsInt32() - 1) = params(2)
        Return New ScriptValue(l)
    End Function

    Private Shared Function cmdAdd(ByVal params() As ScriptValue) As ScriptValue
        Dim l As IList(Of ScriptValue) = DirectCast(params(0).Instance, IList(Of ScriptValue))
        ' Appends the values CollectionUtil.ToArray yields from position 1 of the arguments, that
        ' is, after the list itself.
        For Each p As ScriptValue In CollectionUtil.ToArray(params, 1)
            l.Add(p)
        Next
        Return l.Count
    End Function

    Private Shared Function cmdInsert(ByVal params() As ScriptValue) As ScriptValue
        Dim l As IList(Of ScriptValue) = DirectCast(params(0).Instance, IList(Of ScriptValue))
        Dim index As Integer = params(1).AsInt32() - 1
        For Each p As ScriptValue In CollectionUtil.ToArray(params, 2)
            l.Insert(index, p)
            ' Advancing the index keeps inserted values in argument order: inserting A and B at
            ' position 2 into [x, y] gives [x, A, B, y].
            index += 1
        Next
        Return l.Count
    End Function

    Private Shared Function cmdRemove(ByVal params() As ScriptValue) As ScriptValue
        Dim l As IList(Of ScriptValue) = DirectCast(params(0).Instance, IList(Of ScriptValue))
        If params.Length > 1 Then
            Dim indices() As Integer = New Integer(params.Length - 2) {}
            For i As Integer = 1 To params.Length - 1
                indices(i - 1) = params(i).AsInt32() - 1
            Next
            ' Sorting and then removing from the highest index down keeps earlier removals from
            ' shifting later positions: removing positions 4 and 2 from [a, b, c, d, e] sorts to
            ' [1, 3], drops d then b, and leaves [a, c, e].
            Array.Sort(Of Integer)(indices)

            For i As Integer = indices.Length - 1 To 0 Step -1
                l.RemoveAt(indices(i))
            Next
        Else
            ' With no positions given, the last element is removed; an empty list is left as it
            ' is.
            If l.Count > 0 Then l.RemoveAt(l.Count - 1)
        End If
        Return l.Count
    End Function

    Private Shared Function cmdIndexOf(ByVal params() As ScriptValue) As ScriptValue
        Dim l As IList(Of ScriptValue) = DirectCast(params(0).Instance, IList(Of ScriptValue))
        Dim p As ScriptValue = params(1)
        For i As Integer = 0 To l.Count - 1
            ' Compares with ScriptValue.Equals and returns the first match; 0 means not found,
            ' since positions start at 1.
            If l(i).Equals(p) Then Return i + 1
        Next
        Return 0
    End Function

    Private Shared Function cmdClear(ByVal params() As ScriptValue) As ScriptValue
        DirectCast(params(0).Instance, IList(Of ScriptValue)).Clear()
        Return 0
    End Function

    Public Function GetCommandMap() As System.Collections.Generic.IDictionary(Of String, CommandImpl) Implements IHasCommand.GetCommandMap
        ' Add List commands
        Dim commandMap As New Dictionary(Of String, CommandImpl)
        commandMap.Add("Create", New CommandImpl(AddressOf cmdCreate))
        commandMap.Add("GetCount", New CommandImpl(AddressOf cmdGetCount))
        commandMap.Add("GetItem", New CommandImpl(AddressOf cmdGetItem))
        commandMap.Add("SetItem", New CommandImpl(AddressOf cmdSetItem))
        commandMap.Add("Add", New CommandImpl(AddressOf cmdAdd))
        commandMap.Add("Insert", New CommandImpl(AddressOf cmdInsert))
        commandMap.Add("Remove", New CommandImpl(AddressOf cmdRemove))
        commandMap.Add("IndexOf", New CommandImpl(AddressOf cmdIndexOf))
        commandMap.Add("Clear", New CommandImpl(AddressOf cmdClear))
        Return commandMap
    End Function
End Class
