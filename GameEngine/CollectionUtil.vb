' Builds string-keyed dictionaries that match keys ignoring case under the invariant culture, and
' copies collections into arrays, either whole or as a slice. The ScriptValue converters first
' copy the whole collection through ToArray, then convert each element with its matching As
' method, keeping the original order.
Imports System.Collections.Generic
Public Module CollectionUtil
    Function CreateCaseInsensitiveDictionary(Of T)() As Dictionary(Of String, T)
        Return New Dictionary(Of String, T)(StringComparer.InvariantCultureIgnoreCase)
    End Function
    Function CreateCaseInsensitiveDictionary(Of T)(ByVal capacity As Integer) As Dictionary(Of String, T)
        Return New Dictionary(Of String, T)(capacity, StringComparer.InvariantCultureIgnoreCase)
    End Function
    Function CreateCaseInsensitiveDictionary(Of T)(ByVal dictionary As IDictionary(Of String, T)) As Dictionary(Of String, T)
        Return New Dictionary(Of String, T)(dictionary, StringComparer.InvariantCultureIgnoreCase)
    End Function

    ''' <summary>
    ''' Copies every element. The two shorter overloads forward to the three-argument one, with
    ''' index defaulting to 0 and count defaulting to everything after index.
    ''' </summary>
    Function ToArray(Of T)(ByVal source As ICollection(Of T)) As T()
        Return ToArray(source, 0, source.Count)
    End Function
    Function ToArray(Of T)(ByVal source As ICollection(Of T), ByVal index As Integer) As T()
        ' Count is whatever remains after index: 5 elements with index 2 give a count of 3, which
        ' copies elements 2, 3 and 4.
        Return ToArray(source, index, source.Count - index)
    End Function
    Function ToArray(Of T)(ByVal source As ICollection(Of T), ByVal index As Integer, ByVal count As Integer) As T()
        Dim array(count - 1) As T
        ' Lists are read by position directly. Other collections have no indexer, so they are
        ' first copied whole into a temporary array and then sliced from there.
        If TypeOf source Is IList(Of T) Then
            Dim list As IList(Of T) = DirectCast(source, IList(Of T))
            For i = 0 To array.Length - 1
                array(i) = list(index + i)
            Next
        Else
            Dim copy(source.Count - 1) As T
            source.CopyTo(copy, 0)
            For i = 0 To array.Length - 1
                array(i) = copy(index + i)
            Next
        End If
        Return array
    End Function

    Function ToInt32Array(ByVal source As ICollection(Of ScriptValue)) As Integer()
        ' An empty collection yields an empty array, because the bound is -1.
        Dim args = ToArray(source)
        Dim params(args.Length - 1) As Integer
        For i = 0 To args.Length - 1
            params(i) = args(i).AsInt32()
        Next
        Return params
    End Function
    Function ToDoubleArray(ByVal source As ICollection(Of ScriptValue)) As Double()
        Dim args = ToArray(source)
        Dim params(args.Length - 1) As Double
        For i = 0 To args.Length - 1
            params(i) = args(i).AsDouble()
        Next
        Return params
    End Function
    Function ToBooleanArray(ByVal source As ICollection(Of ScriptValue)) As Boolean()
        Dim args = ToArray(source)
        Dim params(args.Length - 1) As Boolean
        For i = 0 To args.Length - 1
            params(i) = args(i).AsBoolean()
        Next
        Return params
    End Function
    Function ToStringArray(ByVal source As ICollection(Of ScriptValue)) As String()
        Dim args = ToArray(source)
        Dim params(args.Length - 1) As String
        For i = 0 To args.Length - 1
            params(i) = args(i).AsString()
        Next
        Return params
    End Function

End Module
