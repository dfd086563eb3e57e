'フェイディング（背景色の変化）処理を担当するアクション
Public Class ActionWithFading
	Inherits GameEngine.Action

#Region "フェイド制御"
	Private myDuration As TimeSpan

	Private myFadeInDuration As TimeSpan
	Private myFullDuration As TimeSpan
	Private myFadeOutDuration As TimeSpan
	Private myFullEnd As TimeSpan
	Private myFadeOutEnd As TimeSpan

	''' <summary>
	''' Fade progress from 0 to 1, read by FadingIn and FadingOut handlers through Power.
	''' </summary>
	Private myPower As Double
	' True until the tick that first gives full power, so a fade-in always ends at 1.
	Private myRaising As Boolean = True
#End Region

#Region "フェイド状態"
	Public Event FadingIn As EventHandler
	Public Event FadingOut As EventHandler

	Public ReadOnly Property Power() As Double
		Get
			Return myPower
		End Get
	End Property
#End Region

#Region "処理"
	Public Overrides Sub Tick(ByVal delta As System.TimeSpan)
		MyBase.Tick(delta)

		'フェイド時間を更新
		myDuration += delta

		If myDuration < myFadeInDuration Then
			'フェードイン中
			myPower = myDuration.Ticks / myFadeInDuration.Ticks
			' Power here is the elapsed share of the fade-in: 0.5 s into a 2 s fade gives 0.25. A
			' zero-length fade-in never reaches this branch, so there is no division by zero.
			OnFadingIn(EventArgs.Empty)
		ElseIf myRaising OrElse myDuration < myFullEnd Then
			myRaising = False
			myPower = 1.0
			OnFadingIn(EventArgs.Empty)
		ElseIf myDuration < myFullEnd Then
			'フェード表示中なら何もしない
			Return
		ElseIf myDuration < myFadeOutEnd Then
			'フェードアウト中
			myPower = 1.0 - (myDuration - myFullEnd).Ticks / myFadeOutDuration.Ticks
			' With the full phase ending at 2 s and a 1 s fade-out, 2.25 s gives power 1 - 0.25 =
			' 0.75.
			OnFadingOut(EventArgs.Empty)
		ElseIf myPower > 0 Then
			' Past the fade-out end, one tick forces power to 0 and reports it, and the next tick
			' ends the action.
			myPower = 0
			OnFadingOut(EventArgs.Empty)
		Else
			'フェード終了
			EndOfAction()
		End If
	End Sub

	Protected Overridable Sub OnFadingIn(ByVal e As EventArgs)
		RaiseEvent FadingIn(Me, e)
	End Sub

	Protected Overridable Sub OnFadingOut(ByVal e As EventArgs)
		RaiseEvent FadingOut(Me, e)
	End Sub
#End Region

#Region "生成と破棄"
	Sub New(ByVal unreg As UnregisterActionCallback, ByVal fadeInTime As TimeSpan, ByVal fullTime As TimeSpan, ByVal fadeOutTime As TimeSpan)
		MyBase.New(unreg)
		myDuration = TimeSpan.Zero
		myFadeInDuration = fadeInTime
		myFullDuration = fullTime
		myFadeOutDuration = fadeOutTime
		' Phase boundaries are cumulative times from the start of the action.
		myFullEnd = myFadeInDuration + myFullDuration
		myFadeOutEnd = myFullEnd + myFadeOutDuration
	End Sub
#End Region
End Class
