''' <summary>
''' Puts a bevelled frame around ActionWithText's area. The client area is the bounds inset by
''' FrameWidth on every side. PreRenderTex fills the client area with the window background,
''' RenderTex places the text surface there, and PostRenderTex paints the frame lines over the
''' border.
''' </summary>
Public MustInherit Class ActionWithTextWindow
	Inherits ActionWithText

	Protected Const FrameWidth As Integer = 4

	Protected ReadOnly Property ClientBounds() As Rectangle
		Get
			Return New Rectangle( _
				Bounds.X + FrameWidth, Bounds.Y + FrameWidth, _
				Bounds.Width - FrameWidth * 2, Bounds.Height - FrameWidth * 2)
		End Get
	End Property

	Sub New(ByVal unreg As UnregisterActionCallback, ByVal windowBounds As Rectangle)
		MyBase.New(unreg, windowBounds)
	End Sub

	Sub New(ByVal unreg As UnregisterActionCallback, ByVal windowBounds As Rectangle, ByVal f As Font)
		MyBase.New(unreg, windowBounds, f)
	End Sub

#Region "描画"
	Protected Overrides Sub PreRenderTex(ByVal r As Renderer)

		With Bounds
			r.Paint( _
				New Rectangle( _
				.X + FrameWidth, .Y + FrameWidth, _
				.Width - FrameWidth * 2, .Height - FrameWidth * 2), _
				SystemInfo.Global.WindowBackground)
		End With
	End Sub

	Protected Overrides Sub RenderTex(ByVal r As Renderer)
		' Shifted by the frame so TextOut coordinate (0,0) lands on the client area's top-left, and
		' cut to the client area's size.
		r.Render(Bounds.X + FrameWidth, Bounds.Y + FrameWidth, Bounds.Width - FrameWidth * 2, Bounds.Height - FrameWidth * 2, 0, 0)
	End Sub

	Protected Overrides Sub PostRenderTex(ByVal r As Renderer)
		With Bounds
			' Inner highlight: white top and left lines one pixel in, with dark grey bottom and
			' right lines.
			r.Paint(New Rectangle( _
				.X + 1, .Y + 1, _
				.Width - 3, 1), Color.White)
			r.Paint(New Rectangle( _
				.X + 1, .Y + 1, _
				1, .Height - 3), Color.White)
			r.Paint(New Rectangle( _
				.X + 1, .Bottom - 2, _
				.Width - 2, 1), Color.DarkGray)
			r.Paint(New Rectangle( _
				.Right - 2, .Y + 1, _
				1, .Height - 2), Color.DarkGray)

			' Outer edge: grey top and left lines, black bottom and right lines.
			r.Paint(New Rectangle( _
				.X, .Y, _
				.Width - 1, 1), Color.Gray)
			r.Paint(New Rectangle( _
				.X, .Y, _
				1, .Height - 1), Color.Gray)
			r.Paint(New Rectangle( _
				.X, .Bottom - 1, _
				.Width, 1), Color.Black)
			r.Paint(New Rectangle( _
				.Right - 1, .Y, _
				1, .Height), Color.Black)

			' A 2-pixel grey band covers the rest of the 4-pixel frame on all four sides.
			r.Paint(New Rectangle( _
				.X + 2, .Y + 2, _
				.Width - 4, 2), Color.Gray)
			r.Paint(New Rectangle( _
				.X + 2, .Y + 2, _
				2, .Height - 4), Color.Gray)
			r.Paint(New Rectangle( _
				.Right - 4, .Y + 2, _
				2, .Height - 4), Color.Gray)
			r.Paint(New Rectangle( _
				.X + 2, .Bottom - 4, _
				.Width - 4, 2), Color.Gray)
		End With
	End Sub
#End Region

	''' <summary>
	''' Empty default, so a subclass need not supply any text drawing.
	''' </summary>
	Protected Overrides Sub TextOut()
	End Sub
End Class
