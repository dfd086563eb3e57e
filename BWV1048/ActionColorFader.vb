''' <summary>
''' Animates a colour from a start to an end value over a set time and passes each step to the
''' subclass's SetColor. It drives a private ActionWithFading from its own Tick. Each FadingIn event
''' adds the per-channel differences, scaled by the fader's power, to the start colour. FadingOut is
''' not handled, so the last colour set is exactly fadeTo, at power 1.
''' </summary>
Public MustInherit Class ActionColorFader
	Inherits GameEngine.Action

	Private WithEvents fader As ActionWithFading
	Private fadeFrom As Color
	Private dA, dR, dG, dB As Integer

	Protected MustOverride Sub SetColor(ByVal c As Color)

	Private Sub EndOfFading(ByVal obj As GameEngine.Action)
		EndOfAction()
	End Sub

	Protected Sub New(ByVal unreg As UnregisterActionCallback, ByVal fadeFrom As Color, ByVal fadeTo As Color, ByVal t As TimeSpan)
		MyBase.New(unreg)
		' EndOfFading is passed as the fader's unregister callback, so when the fader ends, this
		' action ends too.
		fader = New ActionWithFading(AddressOf Me.EndOfFading, t, TimeSpan.Zero, TimeSpan.Zero)
		With Me
			' A fully transparent start takes fadeTo's RGB, so only alpha changes: fading to
			' (255,10,20,30) starts from (0,10,20,30) with dA 255, and power 0.5 gives alpha
			' Round(127.5) = 128.
			If (fadeFrom.A = 0) Then
				.fadeFrom = Color.FromArgb(0, fadeTo)
			Else
				.fadeFrom = fadeFrom
			End If
			dA = CInt(fadeTo.A) - .fadeFrom.A
			dR = CInt(fadeTo.R) - .fadeFrom.R
			dG = CInt(fadeTo.G) - .fadeFrom.G
			dB = CInt(fadeTo.B) - .fadeFrom.B
		End With
	End Sub

	Private Sub Fader_FadingIn(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles fader.FadingIn
		Dim A, R, G, B As Integer
		Dim power As Double = fader.Power
		A = fadeFrom.A + CInt(Math.Round(dA * power))
		R = fadeFrom.R + CInt(Math.Round(dR * power))
		G = fadeFrom.G + CInt(Math.Round(dG * power))
		B = fadeFrom.B + CInt(Math.Round(dB * power))
		SetColor(Color.FromArgb(A, R, G, B))
	End Sub

	Public Overrides Sub Tick(ByVal delta As System.TimeSpan)
		MyBase.Tick(delta)
		fader.Tick(delta)
	End Sub
End Class
