' A plain vertical menu with one row per label and no caption or paging. Up and Down move the
' cursor without wrapping. OK chooses, but is ignored when there are no labels, and Cancel sets
' the index to -1. A choice ends the action on the following Tick. GetResult gives the 1-based
' index, or 0 after Cancel.
Imports GameEngine

Public Class ActionSimpleMenu
	Inherits ActionWithTextWindow
	Implements IActionResultSender

#Region "メニュー制御"
	Private myLabels As String()
	Private myIndex As Integer
	Private myLabelWidth As Integer
	Private done As Boolean

	Public ReadOnly Property SelectedIndex() As Integer
		Get
			Return myIndex
		End Get
	End Property


	Sub New(ByVal unreg As UnregisterActionCallback, ByVal bounds As Rectangle, ByVal labels As String())
		MyBase.New(unreg, bounds)
		myLabels = labels
		myIndex = 0
		myLabelWidth = ClientBounds.Width - LineHeight
	End Sub
#End Region

	Private myPrevState As Integer = -1

#Region "操作"
	Protected Overrides Sub TextOut()
		For i As Integer = 0 To myLabels.Length - 1
			' Rows start at the client top, and labels are indented one line height to leave a
			' column for the cursor.
			DrawText(myLabels(i), LineHeight, LineHeight * i, myLabelWidth, LineHeight)
		Next

		DrawText(CStr(SystemInfo.Global.Cursor), 0, LineHeight * myIndex, LineHeight, LineHeight)
	End Sub

	Private Sub ProcessInput()
		Dim newState As Integer = Johan_Sebastian_Bach.Global.GetInputState()
		Dim pressed As Integer = (myPrevState Xor newState) And newState
		myPrevState = newState

		If Johan_Sebastian_Bach.CheckInputUp(pressed) Then
			If myIndex > 0 Then
				myIndex -= 1
				Invalidate()
			End If
		ElseIf Johan_Sebastian_Bach.CheckInputDown(pressed) Then
			If myIndex < myLabels.Length - 1 Then
				myIndex += 1
				Invalidate()
			End If
		ElseIf Johan_Sebastian_Bach.CheckInputOK(pressed) Then
			If myLabels.Length > 0 Then
				done = True
			End If
		ElseIf Johan_Sebastian_Bach.CheckInputCancel(pressed) Then
			myIndex = -1
			done = True
		End If
	End Sub
#End Region

	Public Overrides Sub Tick(ByVal delta As System.TimeSpan)
		MyBase.Tick(delta)
		If done Then
			EndOfAction()
		Else
			ProcessInput()
		End If
	End Sub

	Public Function GetResult() As ScriptValue Implements IActionResultSender.GetResult
		Return myIndex + 1
	End Function

End Class
