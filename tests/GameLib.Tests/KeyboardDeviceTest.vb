''' <summary>
''' The keys the program reads (Tab for double speed, mapped keys for input) are those held in
''' its window: KeyDown/KeyUp of the window, all released when the window loses focus.
''' </summary>
Public Class KeyboardDeviceTest

	Private Class Window
		Inherits Form
		Public Sub Press(ByVal key As Keys)
			OnKeyDown(New KeyEventArgs(key))
		End Sub
		Public Sub Release(ByVal key As Keys)
			OnKeyUp(New KeyEventArgs(key))
		End Sub
		Public Sub LoseFocus()
			OnDeactivate(EventArgs.Empty)
		End Sub
	End Class

	<Fact>
	Public Sub HeldKeysFollowTheWindowAndModifiers()
		Using w As New Window()
			' The program's own KeyDown handler comes first and handles Alt+Enter.
			AddHandler w.KeyDown, Sub(sender, e) e.Handled = e.Alt AndAlso e.KeyCode = Keys.Enter
			Dim k As New KeyboardDevice(w)
			w.Press(Keys.Return)
			Assert.True(k.IsDown(Keys.Return, False))
			w.Release(Keys.Return)
			' Alt+Enter toggles full screen and is no Enter for the inputs, even when Alt is
			' released first; Tab with Alt is still Tab, but no Tab for the inputs.
			w.Press(Keys.Menu Or Keys.Alt)
			w.Press(Keys.Return Or Keys.Alt)
			w.Press(Keys.Tab Or Keys.Alt)
			Assert.True(k.IsDown(Keys.Tab))
			Assert.False(k.IsDown(Keys.Tab, False))
			Assert.True(k.IsDown(Keys.Tab Or Keys.Alt, False))
			w.Release(Keys.Menu)
			Assert.False(k.IsDown(Keys.Return, False))
			Assert.True(k.IsDown(Keys.Tab, False))
			' Leaving the window (e.g. by Alt+Tab) releases keys whose KeyUp goes elsewhere.
			w.LoseFocus()
			Assert.False(k.IsDown(Keys.Tab))
		End Using
	End Sub
End Class
