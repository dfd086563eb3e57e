''' <summary>
''' Base for actions that own an ordered list of child actions. Tick and Render forward to every
''' registered child, and subclasses add or remove children through the protected register methods.
''' EndOfAction passes the action to the callback given at construction, if there is one.
''' </summary>
<System.Diagnostics.DebuggerStepThrough()> _
Public MustInherit Class Action
	Delegate Sub UnregisterActionCallback(ByVal obj As Action)
	Private unreg As UnregisterActionCallback = Nothing

	Private registeredAction As New List(Of Action)(2)

	Protected Sub New(ByVal unreg As UnregisterActionCallback)
		Me.unreg = unreg
	End Sub

	Protected ReadOnly Property HasRegisteredAction() As Boolean
		Get
			Return registeredAction.Count > 0
		End Get
	End Property

	Protected Function GetRegisteredActions() As Action()
		Return registeredAction.ToArray()
	End Function

	Protected Sub RegisterAction(ByVal obj As Action)
		If Not (obj Is Nothing) Then
			registeredAction.Add(obj)
		Else
			Throw New System.ArgumentNullException("obj")
		End If
	End Sub

	Protected Sub UnregisterAction(ByVal obj As Action)
		If Not (obj Is Nothing) Then
			registeredAction.Remove(obj)
		Else
			Throw New System.ArgumentNullException("obj")
		End If
	End Sub

	Public Overridable Sub EndOfAction()
		If Not (unreg Is Nothing) Then
			unreg(Me)
		End If
	End Sub

	Public Overridable Sub Render(ByVal r As IGraphicsDevice)
		For i As Integer = 0 To registeredAction.Count - 1
			registeredAction(i).Render(r)
		Next i
	End Sub

	Public Overridable Sub Tick(ByVal delta As System.TimeSpan)
		If (HasRegisteredAction) Then
			' Looping over a copy lets a child register or unregister actions, or end itself,
			' during its Tick without breaking the loop. Render walks the live list instead.
			For Each th As Action In registeredAction.ToArray()
				th.Tick(delta)
			Next th
		End If
	End Sub
End Class
