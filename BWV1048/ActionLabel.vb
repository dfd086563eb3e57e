' Shows a line of colored text whose opacity follows a fade-in, hold and fade-out, then ends
' itself. Tick passes elapsed time to the fader, its FadingIn and FadingOut events refresh the
' alpha that RenderTex uses, and its completion callback calls EndOfAction.
Imports System.Drawing
Imports GameEngine
Imports System.Windows.Forms

Public Class ActionLabel
    Inherits ActionWithText

    Private WithEvents fader As ActionWithFading
    Private myText As String = String.Empty
    Private myColor As Color = Color.White
    Private myAlpha As Integer = 0

    Private Sub EndOfFading(ByVal obj As GameEngine.Action)
        MyBase.EndOfAction()
    End Sub
    Public Sub New(ByVal unreg As UnregisterActionCallback, ByVal bounds As Rectangle, ByVal text As String, ByVal c As Color, _
                   ByVal fadeInTime As TimeSpan, ByVal shownTime As TimeSpan, ByVal fadeOutTime As TimeSpan)
        MyBase.New(unreg, bounds, CreateMsgFont())
        Me.fader = New ActionWithFading(AddressOf EndOfFading, fadeInTime, shownTime, fadeOutTime)
        Me.myText = text
        Me.myColor = c
    End Sub

    Protected Overrides Sub RenderTex(ByVal r As Renderer)
        r.Render(Me.Bounds.X, Me.Bounds.Y, Me.Bounds.Width, Me.Bounds.Height, 0, 0, Me.myAlpha)
    End Sub

    Protected Overrides Sub TextOut()
        Me.DrawText(Me.myText, 0, 0, Me.Bounds.Width, Me.Bounds.Height, Me.myColor, TextFormatFlags.Default)
    End Sub

    'Fading
    Private Sub Fader_FadingIn(ByVal sender As Object, ByVal e As System.EventArgs) Handles fader.FadingIn
        ' Scales the fade power by 255; a power of 0.5 gives Math.Round(127.5), which is 128 under
        ' banker's rounding.
        Me.myAlpha = CInt(Math.Round(Me.fader.Power * 255))
    End Sub
    Private Sub Fader_FadingOut(ByVal sender As Object, ByVal e As System.EventArgs) Handles fader.FadingOut
        Me.myAlpha = CInt(Math.Round(Me.fader.Power * 255))
    End Sub
    ''' <summary>
    ''' Only the fader gets the elapsed time; the alpha changes through its events, not here.
    ''' </summary>
    Public Overrides Sub Tick(ByVal delta As System.TimeSpan)
        Me.fader.Tick(delta)
    End Sub

End Class
