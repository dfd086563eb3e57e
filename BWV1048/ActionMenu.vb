' A paged list menu whose choices can run script procedures through the ScriptEngine. Moving the
' selection queues the selection callback, and OK queues the main callback. A queued call is made
' on the next Tick instead of reading input. The main callback's result comes back through
' SetResult and decides whether the menu stays open. Cancel, OK with no main callback, or a false
' result ends the action, and GetResult then gives the 1-based choice, or 0 after Cancel.
Imports GameEngine

Public Class ActionMenu
	Inherits ActionWithTextWindow
	Implements IActionResultReceiver, IActionResultSender

	Private myEngine As ScriptEngine
	Private myCallback As String
	Private myCallbackParam As ScriptValue
	Private mySelectedCallback As String
	Private mySelectedCallbackParam As ScriptValue
	Private myFirstSelect As Boolean = True
	Private myCaption As String
	Private myItems As ScriptValue()
	Private myLabels As String()
	Private myValues As String()
	Private myIndex As Integer
	Private myLabelWidth As Integer
	Private myMaxItemInPage As Integer
	''' <summary>
	''' Name of the script call waiting for the next Tick. It is set at construction when there are
	''' items and a selection callback, so the first item is announced.
	''' </summary>
	Private myMustCallback As String
	Private done As Boolean
	Private cbnow As Boolean

	Public ReadOnly Property SelectedIndex() As Integer
		Get
			Return myIndex
		End Get
	End Property

	Public ReadOnly Property SelectedItem() As Object
		Get
			If (0 <= myIndex) AndAlso (myIndex <= myItems.Length - 1) Then
				Return myItems(myIndex)
			Else
				Return Nothing
			End If
		End Get
	End Property


	Sub New(ByVal unreg As UnregisterActionCallback, ByVal eng As ScriptEngine, ByVal bounds As Rectangle, ByVal callback As String, ByVal param As ScriptValue, ByVal selectedCallback As String, ByVal selectedCallbackParam As ScriptValue, ByVal caption As String, ByVal items() As ScriptValue, ByVal labels() As String, ByVal values() As String)
		MyBase.New(unreg, bounds)
		myEngine = eng
		myCallback = callback
		myCallbackParam = param
		mySelectedCallback = selectedCallback
		mySelectedCallbackParam = selectedCallbackParam
		myCaption = caption
		myItems = items
		myLabels = labels
		If values IsNot Nothing Then
			myValues = values
		Else
			' Without values, each label gets an empty right-aligned value.
			ReDim myValues(labels.Length - 1)
			For i As Integer = 0 To myValues.Length - 1
				myValues(i) = String.Empty
			Next
		End If
		myIndex = 0
		myLabelWidth = ClientBounds.Width - LineHeight
		' One client row is kept for the caption: a 114-pixel-high client with 18-pixel rows holds
		' 114 \ 18 - 1 = 5 items per page.
		myMaxItemInPage = ClientBounds.Height \ LineHeight - 1
		If (myItems.Length > 0) AndAlso (mySelectedCallback IsNot Nothing) AndAlso (mySelectedCallback <> String.Empty) Then
			myMustCallback = mySelectedCallback
		End If
	End Sub

	Protected Overrides Sub PreRenderTex(ByVal r As Renderer)
		MyBase.PreRenderTex(r)
		' Repaints the caption row over the client background, with the same colour forced fully
		' opaque.
		r.Paint(New Rectangle(ClientBounds.X, ClientBounds.Y, ClientBounds.Width, LineHeight), Color.FromArgb(255, SystemInfo.Global.WindowBackground))
	End Sub

	Protected Overrides Sub TextOut()
		' The page start is the index rounded down to a whole page. With 5 per page, index 7 and
		' 12 labels, s = 5 and e = 9, the cursor goes on row 7 - 5 + 1 = 3, and the counter reads
		' 8/12.
		Dim s As Integer = (myIndex \ myMaxItemInPage) * myMaxItemInPage
		Dim e As Integer = Math.Min(s + myMaxItemInPage, myLabels.Length) - 1
		Const FlagsLeft As TextFormatFlags = TextFormatFlags.VerticalCenter
		Const FlagsRight As TextFormatFlags = TextFormatFlags.Right Or TextFormatFlags.VerticalCenter
		DrawText(myCaption, 0, 0, myLabelWidth, LineHeight, FlagsLeft)

		If myMaxItemInPage < myLabels.Length Then
			DrawText(String.Format("{0}/{1}", myIndex + 1, myLabels.Length), 0, 0, myLabelWidth, LineHeight, FlagsRight)
		End If

		Dim i As Integer
		Dim x As Integer = LineHeight
		Dim y As Integer
		For i = s To e
			y = LineHeight * (i - s + 1)
			DrawText(myLabels(i), x, y, myLabelWidth, LineHeight, FlagsLeft)
			DrawText(myValues(i), x, y, myLabelWidth, LineHeight, FlagsRight)
		Next

		DrawText(CStr(SystemInfo.Global.Cursor), 0, LineHeight * (myIndex - s + 1), LineHeight, LineHeight, FlagsLeft)
	End Sub


	Private myPrevState As Integer = -1

	Private Sub ProcessInput()
		Dim newState As Integer = Johan_Sebastian_Bach.Global.GetInputState()
		Dim pressed As Integer = (myPrevState Xor newState) And newState
		myPrevState = newState

		If Johan_Sebastian_Bach.CheckInputUp(pressed) Then
			If myIndex > 0 Then
				myIndex -= 1
				Invalidate()
				If Not String.IsNullOrEmpty(mySelectedCallback) Then
					myMustCallback = mySelectedCallback
				End If
			End If
		ElseIf Johan_Sebastian_Bach.CheckInputDown(pressed) Then
			If myIndex < myItems.Length - 1 Then
				myIndex += 1
				Invalidate()
				If Not String.IsNullOrEmpty(mySelectedCallback) Then
					myMustCallback = mySelectedCallback
				End If
			End If
		ElseIf Johan_Sebastian_Bach.CheckInputOK(pressed) Then
			If (myItems.Length > 0) Then
				If Not String.IsNullOrEmpty(myCallback) Then
					myMustCallback = myCallback
				Else
					done = True
				End If
			End If
		ElseIf Johan_Sebastian_Bach.CheckInputCancel(pressed) Then
			' Index -1 makes GetResult return 0 and SelectedItem return Nothing.
			myIndex = -1
			done = True
		End If
	End Sub

	Public Overrides Sub Tick(ByVal delta As System.TimeSpan)
		MyBase.Tick(delta)

		If (Not done) Then
			If (myMustCallback IsNot Nothing) Then
				' Both calls pass the 1-based index, the chosen item and the stored parameter.
				' Only the main callback sets cbnow, so SetResult acts only on its result.
				If myMustCallback = myCallback Then
					myEngine.CallScript(myCallback, myIndex + 1, myItems(myIndex), myCallbackParam)
					cbnow = True
				Else
					myEngine.CallScript(mySelectedCallback, myIndex + 1, myItems(myIndex), mySelectedCallbackParam)
				End If
				myMustCallback = Nothing
				' With -1 as the previous state, the pressed mask works out to 0 on the next read,
				' so keys held through the script call must be released before they count.
				myPrevState = -1
			Else
				ProcessInput()
			End If
		Else
			EndOfAction()
		End If
	End Sub

	Public Sub SetResult(ByVal state As ScriptValue) Implements IActionResultReceiver.SetResult
		If cbnow Then
			' A true result keeps the menu open for another choice, and false ends it on the next
			' Tick.
			done = Not state.AsBoolean()
			cbnow = False
		End If
	End Sub

	Public Function GetResult() As ScriptValue Implements IActionResultSender.GetResult
		Return myIndex + 1
	End Function
End Class
