' Single-line text entry driven by buttons, where the last character of the text is the one being
' edited. Up and Down step it through a given character set with wrap-around. Right keeps it and
' appends a copy as the next editable character, Left or Cancel deletes back, and OK ends the
' action. Each Tick reads input, and changes redraw through Invalidate. GetResult returns the
' current text.
Imports System.Text
Imports GameEngine

Public Class ActionInputBox
	Inherits ActionWithTextWindow
	Implements IActionResultSender

	''' <summary>
	''' One row per character, sized by the normal font's line height: 12-point text gives 18-pixel
	''' rows, so 8 characters make 144 by 18, or 144 by 36 when a caption takes the first row.
	''' </summary>
	Private Shared Function GetWindowSize(ByVal caption As String, ByVal maxChars As Integer) As Size
		Dim rowHeight As Integer = GetLineHeight(NormalFontSize)
		If caption = String.Empty Then
			Return New Size(rowHeight * maxChars, rowHeight)
		Else
			Return New Size(rowHeight * maxChars, rowHeight * 2)
		End If
	End Function

	Private myMaxChars As Integer
	Private myCaption As String
	Private myCharSet() As Char
	Private myCurrentIndex As Integer
	Private myCurrentText As StringBuilder
	Private myUseDefault As Boolean

#Region "文字入力"
	Private Sub AddChar()
		myCurrentText.Append(myCharSet(myCurrentIndex))
		Invalidate()
	End Sub

	Private Sub ChangeCurrentChar()
		myCurrentText(myCurrentText.Length - 1) = myCharSet(myCurrentIndex)
		Invalidate()
	End Sub

	Private Sub Backspace()
		' Callers only allow this while the text has more than one character, so reading the new
		' last character stays in range. If that character is not in the set, the index keeps its
		' old value.
		myCurrentText.Remove(myCurrentText.Length - 1, 1)
		Dim c As Char = myCurrentText(myCurrentText.Length - 1)
		For i As Integer = 0 To myCharSet.Length - 1
			If myCharSet(i) = c Then
				myCurrentIndex = i
				Exit For
			End If
		Next
		Invalidate()
	End Sub
#End Region

	Private myPrevState As Integer = -1

	Private Sub ProcessInput()
		Dim state As Integer = Johan_Sebastian_Bach.Global.GetInputState()
		' Bits set now but not last tick count as presses. myPrevState starts at -1, so a key
		' already held when the box opens must be released before it counts.
		Dim pressed As Integer = (myPrevState Xor state) And state
		myPrevState = state

		If Johan_Sebastian_Bach.CheckInputUp(pressed) Then
			' Up from index 0 wraps to the set's last character, and Down from the last wraps to
			' 0.
			If myCurrentIndex > 0 Then
				myCurrentIndex -= 1
			Else
				myCurrentIndex = myCharSet.Length - 1
			End If
			ChangeCurrentChar()
		ElseIf Johan_Sebastian_Bach.CheckInputDown(pressed) Then
			If myCurrentIndex < myCharSet.Length - 1 Then
				myCurrentIndex += 1
			Else
				myCurrentIndex = 0
			End If
			ChangeCurrentChar()
		ElseIf Johan_Sebastian_Bach.CheckInputRight(pressed) Then
			' The appended character repeats the current one, so the index still matches the new
			' last character.
			If myCurrentText.Length < myMaxChars Then
				AddChar()
			End If
		ElseIf Johan_Sebastian_Bach.CheckInputOK(pressed) Then
			EndOfAction()
		ElseIf Johan_Sebastian_Bach.CheckInputCancel(pressed) OrElse Johan_Sebastian_Bach.CheckInputLeft(pressed) Then
			If myCurrentText.Length > 1 Then
				Backspace()
			End If
		End If
	End Sub

	Public Overrides Sub Tick(ByVal delta As System.TimeSpan)
		MyBase.Tick(delta)
		ProcessInput()
	End Sub

#Region "描画"
	Protected Overrides Sub TextOut()
		Dim y As Integer = 0
		If myCaption <> String.Empty Then
			DrawText(myCaption, 0, 0, Bounds.Width, LineHeight)
			y = LineHeight
		End If
		DrawText(myCurrentText.ToString, 0, y, Bounds.Width, LineHeight)
	End Sub
#End Region

#Region "生成"
	Sub New( _
	 ByVal unreg As UnregisterActionCallback, _
	 ByVal maxChars As Integer, _
	 ByVal caption As String, _
	 ByVal charSet() As Char)
		MyBase.New(unreg, _
		 New Rectangle( _
		  System.Drawing.Point.Empty, _
		  GetWindowSize(caption, maxChars)))
		myMaxChars = maxChars
		myCaption = caption
		myCharSet = charSet
		myCurrentIndex = 0
		myCurrentText = New StringBuilder(myCharSet(0))
	End Sub

	''' <summary>
	''' Placed at location; a non-empty defaultText is the starting text.
	''' </summary>
	Sub New( _
	 ByVal unreg As UnregisterActionCallback, _
	 ByVal location As Point, _
	 ByVal defaultText As String, _
	 ByVal caption As String, _
	 ByVal maxChars As Integer, _
	 ByVal charSet() As Char)
		Me.New(unreg, maxChars, caption, charSet)
		Offset(location)
		If defaultText <> String.Empty Then
			' The index stays at 0, so the first Up or Down replaces the default's last character
			' with a character from the set.
			myCurrentText = New StringBuilder(defaultText)
		End If
	End Sub
#End Region

	Public Function GetResult() As ScriptValue Implements IActionResultSender.GetResult
		Return myCurrentText.ToString()
	End Function

End Class
