Imports System.Text.RegularExpressions

''' <summary>
''' A record named by its tag, whose keys, kinds and defaults come from the ElementTypeInfo given to
''' SetTypeInfo. All key lookups ignore case.
''' </summary>
Public MustInherit Class Element
	Private myTag As String = String.Empty
	Private myTypeInfo As ElementTypeInfo = Nothing
	''' <summary>
	''' Stays empty until SetTypeInfo runs, so until then SetData throws and GetData answers only
	''' "Tag".
	''' </summary>
	Private myData As Dictionary(Of String, ScriptValue) = CollectionUtil.CreateCaseInsensitiveDictionary(Of ScriptValue)()

	Protected Sub New(ByVal tagName As String)
		myTag = tagName
	End Sub

	Public ReadOnly Property Tag() As String
		Get
			Return myTag
		End Get
	End Property

	Friend ReadOnly Property TypeInfo() As ElementTypeInfo
		Get
			Return myTypeInfo
		End Get
	End Property

	Friend Sub SetTypeInfo(ByVal info As ElementTypeInfo)
		myTypeInfo = info

		' Each list key gets a fresh empty list, so no two elements share a collection that
		' SetData appends to.
		myData = CollectionUtil.CreateCaseInsensitiveDictionary(Of ScriptValue)()
		For Each key As String In info.GetAllKeys()
			Dim value As ScriptValue = info.GetDefaultValue(key)
			If TypeOf value.Instance IsNot IList(Of ScriptValue) Then
				myData.Add(key, value)
			Else
				myData.Add(key, New ScriptValue(New System.Collections.Generic.List(Of ScriptValue)))
			End If
		Next key
	End Sub

	''' <summary>
	''' Scalars are added as they are, but each list is copied into a new List, so appending to one
	''' element's list leaves the other unchanged. This element needs a type info.
	''' </summary>
	Protected Overridable Sub CopyTo(ByVal dest As Element)
		With dest
			.myTypeInfo = Me.myTypeInfo

			.myData = CollectionUtil.CreateCaseInsensitiveDictionary(Of ScriptValue)()
			For Each key As String In myTypeInfo.GetAllKeys()
				Dim value As ScriptValue = myData(key)
				If TypeOf value.Instance IsNot IList(Of ScriptValue) Then
					.myData.Add(key, value)
				Else
					.myData.Add(key, New ScriptValue(New System.Collections.Generic.List(Of ScriptValue)(value.AsCollection())))
				End If
			Next key
		End With
	End Sub

	''' <summary>
	''' Hook that Load runs on every element once the whole stream has been read.
	''' </summary>
	Protected Overridable Sub RestoreState()
	End Sub
	Friend Sub InternalRestoreState()
		RestoreState()
	End Sub

	''' <summary>
	''' The first parser that accepts the text decides the kind: decimal integer, then hex after
	''' "0x", then real, then Boolean, and Str otherwise. Text accepted as both an integer and a
	''' real is typed Int.
	''' </summary>
	Friend Shared Function ParseScriptValue(ByVal v As String, ByRef t As KeyType) As ScriptValue
		Dim i As Integer = 0
		Dim f As Double = 0.0
		Dim b As Boolean = False
		If TryParseInt32Dec(v, i) Then
			t = KeyType.Int
			Return i
		ElseIf v.StartsWith("0x") AndAlso TryParseInt32Hex(v.Substring(2), i) Then
			t = KeyType.Hex
			Return i
		ElseIf TryParseDouble(v, f) Then
			t = KeyType.Real
			Return f
		ElseIf System.Boolean.TryParse(v, b) Then
			t = KeyType.Bool
			Return b
		Else
			t = KeyType.Str
			Return v
		End If
	End Function

	''' <summary>
	''' Declared keys are checked before "Tag", so a declared key named Tag hides the element's own
	''' tag.
	''' </summary>
	Public Overridable Function GetData(ByVal name As String) As ScriptValue
		If (myData.ContainsKey(name)) Then Return myData(name)
		If (CaseInsensitiveEquals(name, "Tag")) Then Return Tag
		Throw New System.Exception(String.Format("プロパティ {0} は宣言されていません。", name))
	End Function

	Friend Sub SetData(ByVal name As String, ByVal s As String)
		If (myData.ContainsKey(name)) Then
			' For a list key this is the item kind taken from the braces. With a default "{0}",
			' the lines v=1 and v=2 each parse as Int and append 1 and then 2.
			Select Case TypeInfo.GetKeyType(name)
				Case KeyType.Int, KeyType.Hex
					SetData(name, CType(ParseInt32(s), ScriptValue))
					Return
				Case KeyType.Real
					SetData(name, CType(ParseDouble(s), ScriptValue))
					Return
				Case KeyType.Bool
					' Boolean.Parse throws on any text other than true or false, ignoring case.
					SetData(name, CType(System.Boolean.Parse(s), ScriptValue))
					Return
				Case KeyType.Str
					SetData(name, New ScriptValue(s))
					Return
			End Select
			Return
		End If
		Throw New System.Exception(String.Format("プロパティ {0} は宣言されていません。", name))
	End Sub

	''' <summary>
	''' A scalar key is replaced by the value converted to its declared kind. A list key keeps its
	''' collection and gets the value appended unconverted.
	''' </summary>
	Public Overridable Sub SetData(ByVal name As String, ByVal value As ScriptValue)
		Dim currentValue As New ScriptValue()
		If (myData.TryGetValue(name, currentValue)) Then
			If TypeOf currentValue.Instance IsNot IList(Of ScriptValue) Then
				Select Case TypeInfo.GetKeyType(name)
					Case KeyType.Int, KeyType.Hex
						myData(name) = value.AsInt32()
						Return
					Case KeyType.Real
						myData(name) = value.AsDouble()
						Return
					Case KeyType.Bool
						myData(name) = value.AsBoolean()
						Return
					Case KeyType.Str
						myData(name) = value.AsString()
						Return
				End Select
				Return
			Else
				currentValue.AsCollection.Add(value)
			End If
		Else
			Throw New System.Exception(String.Format("プロパティ {0} は宣言されていません。", name))
		End If
	End Sub

	''' <summary>
	''' These getters index myData directly, so an undeclared name throws KeyNotFoundException and
	''' "Tag" is not available.
	''' </summary>
	Public Function GetInt32(ByVal name As String) As Integer
		Return myData(name).AsInt32()
	End Function

	Public Function GetDouble(ByVal name As String) As Double
		Return myData(name).AsDouble()
	End Function

	Public Function GetBoolean(ByVal name As String) As Boolean
		Return myData(name).AsBoolean()
	End Function

	Public Function GetString(ByVal name As String) As String
		Return myData(name).AsString()
	End Function

	Public Function GetInt32Array(ByVal name As String) As Integer()
		Return CollectionUtil.ToInt32Array(myData(name).AsCollection())
	End Function

	Public Function GetDoubleArray(ByVal name As String) As Double()
		Return CollectionUtil.ToDoubleArray(myData(name).AsCollection())
	End Function

	Public Function GetBooleanArray(ByVal name As String) As Boolean()
		Return CollectionUtil.ToBooleanArray(myData(name).AsCollection())
	End Function

	Public Function GetStringArray(ByVal name As String) As String()
		Return CollectionUtil.ToStringArray(myData(name).AsCollection())
	End Function

	''' <summary>
	''' Reads a &lt;name&gt; entry from the type block typeName and returns defaultValue if the
	''' block lacks it. An unknown typeName throws from the indexer.
	''' </summary>
	Public Shared Function GetMetaData(ByVal typeName As String, _
									   ByVal name As String, _
									   ByVal defaultValue As ScriptValue) As ScriptValue
		Dim result As New ScriptValue()

		If (ElementArray(Of ElementTypeInfo).Global(typeName).TryGetMetaData(name, result)) Then
			Return result
		Else
			Return defaultValue
		End If
	End Function
	Public Shared Function GetDefinedTypeNames() As String()
		Dim result As New List(Of String)(ElementArray(Of ElementTypeInfo).Global.Count)

		For Each info As ElementTypeInfo In ElementArray(Of ElementTypeInfo).Global
			result.Add(info.Tag)
		Next info

		Return result.ToArray
	End Function
End Class

''' <summary>
''' A read-only list plus a case-insensitive tag index, which Load and InterpolateMissingElement
''' keep in step by adding to both. Each T has its own shared Global.
''' </summary>
Public MustInherit Class ElementArray(Of T As Element)
	Inherits System.Collections.ObjectModel.ReadOnlyCollection(Of T)

	Private hash As Dictionary(Of String, T)

	Protected MustOverride Function CreateElement(ByVal tagName As String) As T

	Private Shared globalInstance As ElementArray(Of T) = Nothing
	Public Shared ReadOnly Property [Global]() As ElementArray(Of T)
		Get
			Return globalInstance
		End Get
	End Property
	''' <summary>
	''' Appends the elements of ref whose tags this array lacks. For example, old A, B and new B, C
	''' give B, C, A, keeping the new B.
	''' </summary>
	Private Sub InterpolateMissingElement(ByVal ref As ElementArray(Of T))
		Dim currentHash As Dictionary(Of String, T) = CollectionUtil.CreateCaseInsensitiveDictionary(Of T)(Count)
		For Each e1 As T In Me
			currentHash.Add(e1.Tag, e1)
		Next e1

		For Each e2 As T In ref
			If Not currentHash.ContainsKey(e2.Tag) Then
				Items.Add(e2)
				hash.Add(e2.Tag, e2)
			End If
		Next e2
	End Sub
	''' <summary>
	''' Modifies data in place before it replaces the previous global instance.
	''' </summary>
	Public Shared Sub SetGlobalData(ByVal data As ElementArray(Of T))
		If (globalInstance IsNot Nothing) Then
			data.InterpolateMissingElement(globalInstance)
		End If
		globalInstance = data
	End Sub

	''' <summary>
	''' A tag repeated in data, even with different case, makes hash.Add throw.
	''' </summary>
	Protected Sub New(ByVal data As IList(Of T))
		MyBase.New(New List(Of T)(data))
		hash = CollectionUtil.CreateCaseInsensitiveDictionary(Of T)()
		For Each e As T In data
			hash.Add(e.Tag, e)
		Next e
	End Sub

	Protected Sub New()
		MyBase.New(New List(Of T)())
		hash = CollectionUtil.CreateCaseInsensitiveDictionary(Of T)()
	End Sub

	Default Public Overloads ReadOnly Property Item(ByVal tagName As String) As T
		Get
			Dim result As T = Nothing
			If (hash.TryGetValue(tagName, result)) Then
				Return result
			Else
				Throw New System.Exception(String.Format("{0} は {1} のデータとして登録されていません。", tagName, GetType(T).Name))
			End If
		End Get
	End Property

	Public Function Contains(ByVal tagName As String) As Boolean
		Return hash.ContainsKey(tagName)
	End Function

	''' <summary>
	''' With typeName, key lines go through Element.SetData, so undeclared keys throw. With Nothing,
	''' T must be ElementTypeInfo and key lines go to AddMember. A repeated tag throws.
	''' </summary>
	Public Shared Function Load(Of TArray As {ElementArray(Of T), New})(ByVal strm As System.IO.Stream, ByVal encoding As System.Text.Encoding, ByVal typeName As String) As ElementArray(Of T)
		Dim result As New TArray()
		Dim current As T = Nothing
		Dim typeInfo As ElementTypeInfo = Nothing
		If (typeName IsNot Nothing) Then
			' Looked up once, so every element in the stream shares one type block. An unknown
			' name throws before any line is read.
			typeInfo = ElementArray(Of ElementTypeInfo).Global(typeName)
		End If

		' Disposing the reader also closes strm.
		Using reader As New IO.StreamReader(strm, encoding)
			Dim line As String = reader.ReadLine()
			While (line IsNot Nothing)
				' A line of only spaces is not skipped here, and it throws below because it
				' contains no "=".
				If (line.Length > 0) AndAlso Not (line.StartsWith(";")) Then
					' The pattern spans the whole line and is tried before the key=value
					' pattern, so only a line that is a bracketed name starts a new element.
					Dim tagMatch As Match = Regex.Match(line, "^\s*\[\s*(.+?)\s*\]\s*$", RegexOptions.Compiled)
					If Not tagMatch.Success Then
						' The key group is lazy, so the split falls at the first "=": "a=b=c"
						' gives key "a" and value "b=c". Spaces around key and value are dropped.
						Dim dataMatch As Match = Regex.Match(line, "^\s*(.+?)\s*=\s*(.*?)\s*$", RegexOptions.Compiled)
						If (dataMatch.Success) Then
							Dim key As String = dataMatch.Groups(1).Value
							Dim value As String = dataMatch.Groups(2).Value
							If (typeInfo IsNot Nothing) Then
								current.SetData(key, value)
							Else
								TryCast(current, ElementTypeInfo).AddMember(key, value)
							End If
						Else
							Throw New System.Exception("設定ファイルに不正な行があります。")
						End If
						dataMatch = Nothing
					Else
						Dim tag As String = tagMatch.Groups(1).Value
						' The index ignores case, so [Foo] and [foo] count as the same tag.
						If Not result.hash.ContainsKey(tag) Then
							current = result.CreateElement(tag)

							result.Items.Add(current)
							result.hash.Add(tag, current)

							' Setting the type before the element's key lines are read puts
							' declared keys and defaults in place for SetData.
							If (typeInfo IsNot Nothing) Then
								current.SetTypeInfo(typeInfo)
							End If
						Else
							Throw New System.Exception(String.Format("タグ {0} は既に使用されています。", tag))
						End If
					End If
					tagMatch = Nothing
				End If
				line = reader.ReadLine()
			End While
		End Using
		' Because this runs after the loop, each hook sees all of its element's lines.
		For Each item As T In result
			item.InternalRestoreState()
		Next item

		Return result
	End Function

	''' <summary>
	''' Each element is written as its bracketed tag, one line per scalar or per list item, and a
	''' blank line. Hex writes "0x" plus eight uppercase digits, so 255 becomes 0x000000FF. Elements
	''' need a TypeInfo.
	''' </summary>
	Public Sub Write(ByVal strm As System.IO.Stream, ByVal encoding As System.Text.Encoding)
		Using writer As New System.IO.StreamWriter(strm, encoding)
			For Each elem As Element In Me
				writer.Write("["c)
				writer.Write(elem.Tag)
				writer.WriteLine("]"c)

				For Each key As String In elem.TypeInfo.GetAllKeys()
					Dim kind As KeyType = elem.TypeInfo.GetKeyType(key)
					Dim value As ScriptValue = elem.GetData(key)

					Dim values As IList(Of ScriptValue) = Nothing
					' Wrapping a scalar in a one-item array lets one loop per kind handle both
					' scalars and lists.
					If Not (TypeOf value.Instance Is IList(Of ScriptValue)) Then
						values = New ScriptValue() {value}
					Else
						values = CType(value.Instance, IList(Of ScriptValue))
					End If

					Select Case kind
						Case KeyType.Int
							For Each item As Integer In values
								writer.Write(key)
								writer.Write("="c)
								writer.WriteLine(item.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
							Next item
						Case KeyType.Hex
							For Each item As Integer In values
								writer.Write(key)
								writer.Write("="c)
								writer.Write("0x")
								writer.WriteLine(item.ToString("X8", System.Globalization.NumberFormatInfo.InvariantInfo))
							Next item
						Case KeyType.Real
							For Each item As Double In values
								writer.Write(key)
								writer.Write("="c)
								writer.WriteLine(item.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
							Next item
						Case KeyType.Bool
							For Each item As Boolean In values
								writer.Write(key)
								writer.Write("="c)
								' Boolean.ToString gives "True" or "False", which Boolean.Parse
								' reads back.
								writer.WriteLine(item.ToString())
							Next item
						Case KeyType.Str
							For Each item As String In values
								writer.Write(key)
								writer.Write("="c)
								' Load trims spaces around values, so leading or trailing spaces
								' in a string are lost on reload.
								writer.WriteLine(item)
							Next item
					End Select
				Next key
				writer.WriteLine(String.Empty)
			Next elem
		End Using
	End Sub

	''' <summary>
	''' MemoryStream.ToArray still works after the writer has closed the stream.
	''' </summary>
	Public Function GetBytes(ByVal encoding As System.Text.Encoding) As Byte()
		Using s As New IO.MemoryStream()
			Write(s, encoding)
			Return s.ToArray()
		End Using
	End Function
End Class

''' <summary>
''' A type block whose key lines declare members in order, while keys in angle brackets declare
''' metadata instead.
''' </summary>
Friend Class ElementTypeInfo
	Inherits Element

	Private myMetaData As Dictionary(Of String, ScriptValue) = CollectionUtil.CreateCaseInsensitiveDictionary(Of ScriptValue)()
	Private myKeyOrder As New List(Of String)()
	Private myKeyType As Dictionary(Of String, KeyType) = CollectionUtil.CreateCaseInsensitiveDictionary(Of KeyType)()
	Private myDefaultValue As Dictionary(Of String, ScriptValue) = CollectionUtil.CreateCaseInsensitiveDictionary(Of ScriptValue)()

	Public Sub New(ByVal tagName As String)
		MyBase.New(tagName)
	End Sub

	Public Function TryGetMetaData(ByVal key As String, ByRef result As ScriptValue) As Boolean
		Return myMetaData.TryGetValue(key, result)
	End Function

	''' <summary>
	''' Each key may be declared only once, ignoring case. A value in braces declares a list, a
	''' value in double quotes declares a Str default, and anything else is typed by
	''' ParseScriptValue.
	''' </summary>
	Public Sub AddMember(ByVal key As String, ByVal s As String)
		If (key.StartsWith("<")) AndAlso (key.EndsWith(">")) Then
			' The angle brackets are stripped, so <Size> is looked up as "Size". The parsed kind
			' is discarded.
			Dim metaKey As String = key.Substring(1, key.Length - 2)
			If Not myMetaData.ContainsKey(metaKey) Then
				Dim t As KeyType = Nothing
				Dim value As ScriptValue = ParseScriptValue(s, t)
				myMetaData.Add(metaKey, value)
			Else
				Throw New System.Exception(String.Format("メタデータ {0} は既に設定されています。", metaKey))
			End If

			Return
		End If

		If Not (myDefaultValue.ContainsKey(key)) Then
			myKeyOrder.Add(key)

			If Not (s.StartsWith("{")) OrElse Not (s.EndsWith("}")) Then
				Dim t As KeyType = Nothing
				Dim value As ScriptValue = Nothing
				If (s.Length < 2) OrElse Not (s.StartsWith("""")) Then
					value = ParseScriptValue(s, t)
					myKeyType.Add(key, t)
					myDefaultValue.Add(key, value)
					Return
				End If
				' Reached only when s starts with a quote and has at least two characters. The
				' first and last characters are dropped.
				If (s.StartsWith("""")) Then
					myKeyType.Add(key, KeyType.Str)
					myDefaultValue.Add(key, s.Substring(1, s.Length - 2))
					Return
				End If
			Else
				Dim t As KeyType = Nothing
				' Only the kind of the text inside the braces is kept, and the default is an empty
				' list.
				ParseScriptValue(s.Substring(1, s.Length - 2), t)
				myKeyType(key) = t
				myDefaultValue(key) = New ScriptValue(New List(Of ScriptValue)())
				Return
			End If
		Else
			Throw New System.Exception(String.Format("キー {0} は既に含まれています。", key))
		End If
	End Sub

	''' <summary>
	''' Declaration order, which Write follows. Metadata keys are not included.
	''' </summary>
	Public Function GetAllKeys() As String()
		Return myKeyOrder.ToArray()
	End Function
	Public Function GetKeyType(ByVal name As String) As KeyType
		Return myKeyType(name)
	End Function
	Public Function GetDefaultValue(ByVal name As String) As ScriptValue
		Return myDefaultValue(name)
	End Function
End Class

''' <summary>
''' The array type to load type blocks with, using typeName Nothing, before passing the result to
''' SetGlobalData.
''' </summary>
Friend Class ElementTypeInfoArray
	Inherits ElementArray(Of ElementTypeInfo)

	Public Sub New()
		MyBase.New()
	End Sub

	Protected Overrides Function CreateElement(ByVal tagName As String) As ElementTypeInfo
		Return New ElementTypeInfo(tagName)
	End Function
End Class
