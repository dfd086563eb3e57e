''' <summary>
''' The program's Renderer drawing through GameLib's GraphicDevice: textures with a mask alpha,
''' mirrored sprites, text through a GDI texture, Fill and Paint. The game data come the way
''' the program loads them (GameEngineKernel.Fire reads ElementTypeInfo.ini, then SystemInfo and
''' TextureInfo), from a folder made here. Needs an X display (xvfb-run in CI).
''' </summary>
Public Class RendererTest
	Implements IClassFixture(Of RendererTest.GameFolder)

	''' <summary>The game folder: 64x48 screen, key colour magenta, one 4x2 texture whose
	''' columns are red, green, blue and the key colour.</summary>
	Public Class GameFolder
		Implements IDisposable
		Private ReadOnly myKernel As New ProgramKernel()
		Private ReadOnly myOldDir As String = Environment.CurrentDirectory

		Public Sub New()
			Dim dir As String = Path.Combine(Path.GetTempPath(), "GameLibTests" & Guid.NewGuid().ToString("N"))
			Directory.CreateDirectory(Path.Combine(dir, "Plugin"))
			File.WriteAllText(Path.Combine(dir, "ElementTypeInfo.ini"), String.Join(vbLf, _
				"[SystemInfo]", "<Encoding>=utf-8", "FontName={""""}", "MsgFontName={""""}", "ScreenWidth=0", "ScreenHeight=0", _
				"Transparent=0", "WindowBackground=0", "TextColor=0", "Cursor=0", "NextPage=0", "DataFileExt="".ini""", _
				"[TextureInfo]", "Path=""""", ""))
			File.WriteAllText(Path.Combine(dir, "SystemInfo.ini"), String.Join(vbLf, _
				"[SystemInfo]", "FontName=DejaVu Sans", "ScreenWidth=64", "ScreenHeight=48", "Transparent=0xFFFF00FF", "TextColor=0xFFFFFFFF", ""))
			File.WriteAllText(Path.Combine(dir, "TextureInfo.ini"), String.Join(vbLf, "[Stripes]", "Path=Stripes.png", ""))
			Using bmp As New Bitmap(4, 2)
				For y As Integer = 0 To 1
					bmp.SetPixel(0, y, Color.Red)
					bmp.SetPixel(1, y, Color.Lime)
					bmp.SetPixel(2, y, Color.Blue)
					bmp.SetPixel(3, y, Color.Magenta)
				Next
				bmp.Save(Path.Combine(dir, "Stripes.png"), Imaging.ImageFormat.Png)
			End Using
			Environment.CurrentDirectory = dir
			myKernel.Start()
			SystemInfo.SetGlobalData(SystemInfo.CreateInstance(Path.Combine(dir, "SystemInfo.ini")))
			ElementArray(Of TextureInfo).SetGlobalData(ElementArray(Of TextureInfo).Load(Of TextureArray)( _
				File.OpenRead("TextureInfo.ini"), SystemInfo.Global.TextFileEncoding, "TextureInfo"))
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			myKernel.Stop()
			Environment.CurrentDirectory = myOldDir
		End Sub

	End Class

	Public Sub New(ByVal folder As GameFolder)
	End Sub

	''' <summary>Runs steps on a new windowed Renderer and returns a copy of its back buffer.</summary>
	Private Shared Function Draw(ByVal steps As Action(Of Renderer)) As Bitmap
		Using window As New Form()
			Dim r As New Renderer(window, False)
			Try
				steps(r)
				' The back buffer is the Renderer's own RenderTarget; its pixels are GameLib's.
				Dim target As Object = GetType(Renderer).GetField("backBuffer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(r)
				Dim bmp As Bitmap = CType(GetType(RenderTarget).GetField("Bitmap", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(target), Bitmap)
				Return New Bitmap(bmp)
			Finally
				r.Dispose()
			End Try
		End Using
	End Function

	Private Shared Sub AssertColor(ByVal expected As Color, ByVal actual As Color)
		Dim near As Boolean = Math.Abs(CInt(expected.R) - actual.R) <= 1 AndAlso Math.Abs(CInt(expected.G) - actual.G) <= 1 AndAlso Math.Abs(CInt(expected.B) - actual.B) <= 1
		Assert.True(near, String.Format("expected {0}, got {1}", expected, actual))
	End Sub

	<Fact>
	Public Sub TextureDrawnWithMaskAlphaLandsBlendedAtItsPlace()
		Dim b As Bitmap = Draw(Sub(r)
								   r.Fill(Color.Black)
								   r.BeginScene()
								   r.Load(ElementArray(Of TextureInfo).Global("Stripes"))
								   r.SetTexture(ElementArray(Of TextureInfo).Global("Stripes"))
								   r.Render(10, 20, 4, 2, 0, 0, 128)
								   r.ResetTexture()
								   r.EndScene()
							   End Sub)
		AssertColor(Color.FromArgb(128, 0, 0), b.GetPixel(10, 20))
		AssertColor(Color.FromArgb(0, 128, 0), b.GetPixel(11, 21))
		AssertColor(Color.FromArgb(0, 0, 128), b.GetPixel(12, 20))
		' The key colour is transparent; nothing lands outside the 4x2 quad.
		AssertColor(Color.Black, b.GetPixel(13, 20))
		AssertColor(Color.Black, b.GetPixel(9, 20))
		AssertColor(Color.Black, b.GetPixel(10, 22))
		AssertColor(Color.Black, b.GetPixel(10, 19))
	End Sub

	''' <summary>Loading a texture leaves its file closed, so it can be written again.</summary>
	<Fact>
	Public Sub ALoadedTextureLeavesItsFileClosed()
		Draw(Sub(r) r.Load(ElementArray(Of TextureInfo).Global("Stripes")))
		File.Open("Stripes.png", FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()
	End Sub

	<Fact>
	Public Sub NegativeSizeMirrorsTheSprite()
		' Width -4 reads columns 3 to 0, as AreaEngine draws a tile with a negative ID; the
		' batch puts one sprite at each position.
		Dim b As Bitmap = Draw(Sub(r)
								   r.Fill(Color.Black)
								   r.BeginScene()
								   r.Load(ElementArray(Of TextureInfo).Global("Stripes"))
								   r.SetTexture(ElementArray(Of TextureInfo).Global("Stripes"))
								   r.Render(10, 20, -4, 2, 0, 0)
								   r.RenderBatch(New Single() {30, 40}, New Single() {5, 6}, -3, 2, 0, 0)
								   r.ResetTexture()
								   r.EndScene()
							   End Sub)
		AssertColor(Color.Black, b.GetPixel(10, 20))
		AssertColor(Color.Blue, b.GetPixel(11, 20))
		AssertColor(Color.Lime, b.GetPixel(12, 21))
		AssertColor(Color.Red, b.GetPixel(13, 20))
		AssertColor(Color.Black, b.GetPixel(14, 20))
		For Each p As Point In {New Point(30, 5), New Point(40, 6)}
			AssertColor(Color.Blue, b.GetPixel(p.X, p.Y))
			AssertColor(Color.Lime, b.GetPixel(p.X + 1, p.Y + 1))
			AssertColor(Color.Red, b.GetPixel(p.X + 2, p.Y))
			AssertColor(Color.Black, b.GetPixel(p.X + 3, p.Y))
		Next
	End Sub

	Private Class Label
		Inherits ActionWithText
		Public Sub New(ByVal bounds As Rectangle)
			MyBase.New(Nothing, bounds)
		End Sub
		Protected Overrides Sub TextOut()
			DrawText("HH", 0, 0, Bounds.Width, Bounds.Height, Color.White)
		End Sub
	End Class

	<Fact>
	Public Sub TextDrawnThroughAGdiTextureAppearsInItsBounds()
		Dim b As Bitmap = Draw(Sub(r)
								   r.Fill(Color.Blue)
								   r.BeginScene()
								   Dim label As New Label(New Rectangle(8, 10, 40, 20))
								   label.Render(r)
								   label.EndOfAction()
								   r.EndScene()
							   End Sub)
		Dim inside As Integer = 0
		For x As Integer = 0 To b.Width - 1
			For y As Integer = 0 To b.Height - 1
				If b.GetPixel(x, y).R > 128 Then
					Assert.InRange(x, 8, 47)
					Assert.InRange(y, 10, 29)
					inside += 1
				End If
			Next
		Next
		Assert.True(inside > 10, "text pixels: " & inside)
		' The texture was cleared to transparent: its blank part shows the fill.
		AssertColor(Color.Blue, b.GetPixel(46, 28))
	End Sub

	<Fact>
	Public Sub FillAndPaintColourTheBuffer()
		Dim b As Bitmap = Draw(Sub(r)
								   r.Fill(Color.Blue)
								   r.BeginScene()
								   r.Paint(New Rectangle(5, 6, 10, 4), Color.FromArgb(128, Color.Red))
								   ' No light: ApplyLight paints Color.Empty over the screen.
								   r.Paint(New Rectangle(0, 0, 64, 48), Color.Empty)
								   r.EndScene()
							   End Sub)
		AssertColor(Color.FromArgb(128, 0, 127), b.GetPixel(5, 6))
		AssertColor(Color.FromArgb(128, 0, 127), b.GetPixel(14, 9))
		AssertColor(Color.Blue, b.GetPixel(4, 6))
		AssertColor(Color.Blue, b.GetPixel(15, 9))
		AssertColor(Color.Blue, b.GetPixel(5, 10))
		AssertColor(Color.Blue, b.GetPixel(63, 47))
	End Sub
End Class
