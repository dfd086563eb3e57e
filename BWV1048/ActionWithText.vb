' Base for actions that draw text onto a GDI surface. Paint hands its Graphics to the subclass's
' TextOut, which may use DrawText and Fill only during that call. RenderTex then places the
' surface at Bounds. The action owns its font and disposes of it when the action ends or is
' disposed. The font helpers pick the first installed family from a list of names, with sizes in
' points.
Imports System.Drawing.Text

Public MustInherit Class ActionWithText
	Inherits ActionWithGDI

	Private myFont As Font
	Private myBounds As Rectangle
	Private myBoundsOffset As Point
	Private myGraphics As Graphics

	Protected MustOverride Sub TextOut()

#Region "Font"
	Protected Shared ReadOnly Property NormalFontSize() As Single
		Get
			Return 12
		End Get
	End Property

	Protected Shared ReadOnly Property MsgFontSize() As Single
		Get
			Return 14
		End Get
	End Property
	Protected Shared ReadOnly Property SmallFontSize() As Single
		Get
			Return 10
		End Get
	End Property

	''' <summary>
	''' Names are tried in order, and one whose construction throws ArgumentException is skipped for
	''' the next. If none succeeds, the first name is used in bold whatever the style, and with no
	''' names at all the generic monospace family is used.
	''' </summary>
	Public Shared Function CreateFont(ByVal emSize As Single, ByVal style As FontStyle, ByVal ParamArray familyNames() As String) As Font
		Dim result As Font = Nothing
		Using fonts As New InstalledFontCollection
			For Each fontName As String In familyNames
				If Array.Exists(fonts.Families, Function(ff As FontFamily) ff.Name = fontName) Then
					Try
						Using family As New FontFamily(fontName, fonts)
							result = New Font(family, emSize, style, GraphicsUnit.Point)
							Exit For
						End Using
					Catch ex As ArgumentException
					End Try
				End If
			Next
		End Using
		If result Is Nothing Then
			If familyNames.Length > 0 Then
				result = New Font(familyNames(0), emSize, FontStyle.Bold, GraphicsUnit.Point)
			Else
				result = New Font(FontFamily.GenericMonospace, emSize, style, GraphicsUnit.Point)
			End If
		End If
		Return result
	End Function
	Protected Shared Function CreateNormalFont() As Font
		Return CreateFont(NormalFontSize, FontStyle.Bold, SystemInfo.Global.GetFontNames())
	End Function
	Protected Shared Function CreateMsgFont() As Font
		Return CreateFont(MsgFontSize, FontStyle.Bold, SystemInfo.Global.GetMsgFontNames())
	End Function
	Protected Shared Function CreateSmallFont() As Font
		Return CreateFont(SmallFontSize, FontStyle.Bold, SystemInfo.Global.GetFontNames())
	End Function

	Protected ReadOnly Property Bounds() As Rectangle
		Get
			' Offset replaces any earlier offset rather than adding to it: bounds (0,0,144,36)
			' after Offset((10,20)) gives (10,20,144,36).
			Dim rc As Rectangle = myBounds
			rc.Offset(myBoundsOffset)
			Return rc
		End Get
	End Property
	Public Sub Offset(ByVal pos As Point)
		myBoundsOffset = pos
	End Sub
#End Region

#Region "破壊"
	Protected Overrides Sub Dispose()
		MyBase.Dispose()
		If (myFont IsNot Nothing) Then
			myFont.Dispose()
			myFont = Nothing
		End If
	End Sub
#End Region

#Region "初期化"
	Sub New(ByVal unreg As UnregisterActionCallback, ByVal bounds As Rectangle)
		Me.New(unreg, bounds, CreateNormalFont)
	End Sub

	Sub New(ByVal unreg As UnregisterActionCallback, ByVal bounds As Rectangle, ByVal f As Font)
		' The GDI base gets only the size; the position is kept here and applied when rendering.
		MyBase.New(unreg, bounds.Size)
		myFont = f
		myBounds = bounds
	End Sub
#End Region

#Region "描画"
	Protected Overrides Sub RenderTex(ByVal r As Renderer)
		r.Render(Bounds.X, Bounds.Y, Bounds.Width, Bounds.Height, 0, 0)
	End Sub

	Protected Shared Function GetLineHeight(ByVal fontSize As Single) As Integer
		' Line height is 1.5 times the size, truncated: 12 gives 18, 14 gives 21 and 10 gives 15.
		Return CInt(Fix(fontSize * 1.5))
	End Function
	Protected ReadOnly Property LineHeight() As Integer
		Get
			Return GetLineHeight(FontSize)
		End Get
	End Property

	Protected ReadOnly Property FontSize() As Single
		Get
			Return myFont.Size
		End Get
	End Property

	Protected Sub Fill(ByVal c As Color)
		If myGraphics IsNot Nothing Then
			myGraphics.Clear(c)
		Else
			Throw New InvalidOperationException("Must call from overrided TextOut")
		End If
	End Sub

	Protected Sub DrawText(ByVal s As String, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer)
		' The shorter overloads fill in the system text colour and default format flags, and all
		' of them end in the last overload.
		DrawText(s, x, y, width, height, SystemInfo.Global.TextColor)
	End Sub

	Protected Sub DrawText(ByVal s As String, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal format As TextFormatFlags)
		DrawText(s, x, y, width, height, SystemInfo.Global.TextColor, format)
	End Sub

	Protected Sub DrawText(ByVal s As String, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal c As Color)
		DrawText(s, x, y, width, height, c, TextFormatFlags.Default)
	End Sub

	Protected Sub DrawText(ByVal s As String, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal c As Color, ByVal format As TextFormatFlags)
		If myGraphics IsNot Nothing Then
			TextRenderer.DrawText(myGraphics, _
				s, myFont, New Rectangle(x, y, width, height), c, format)
		Else
			Throw New InvalidOperationException("Must call from overrided TextOut")
		End If
	End Sub

	Public Overrides Sub EndOfAction()
		If myFont IsNot Nothing Then
			myFont.Dispose()
			myFont = Nothing
		End If
		MyBase.EndOfAction()
	End Sub

	Protected Overrides Sub Paint(ByVal g As Graphics)
		' The Graphics is held only while TextOut runs. Finally clears it even if TextOut throws,
		' so later DrawText or Fill calls throw instead of drawing.
		myGraphics = g
		Try
			TextOut()
		Finally
			myGraphics = Nothing
		End Try
	End Sub
#End Region
End Class
