' Extends the script engine with the game's command set: script commands are looked up by name in
' GetCommandMap and each maps to one cmd function that reads its positional parameters. On-screen
' effects (images, labels, light fades, music fades, info windows) are kept in per-instance lists.
' Tick advances them every frame, and each one's unregister callback takes it out of its list when
' it ends, which is why the lists are walked over array copies. Fighters and the hero party live
' in shared tables keyed by the object's hash code, so they persist across engine instances until
' CleanUp. Info windows are also recorded against the script process that opened them, so
' EndProcess can close whatever that process left open.
#Region "Project References"
Imports GameEngine
Imports GameLib
#End Region

Partial Public MustInherit Class AppActionEngine
   Inherits ScriptEngine

#Region "ImageInfo"
   ''' <summary>
   ''' Describes one picture drawn by ActionImage: the texture, the part of it to copy, where to
   ''' draw it, and a mask whose alpha sets the fully faded-in opacity.
   ''' </summary>
   Private Class ImageInfo
      Public Texture As TextureInfo = Nothing
      Public SrcBounds As Rectangle = Rectangle.Empty
      Public DestBounds As Rectangle = Rectangle.Empty
      Public Mask As Color = Color.Empty
      Public Light As Color = Color.Empty
   End Class
#End Region

#Region "Temp. Screen Images"

   ''' <summary>
   ''' A color fade whose every step is written into the owning engine's light color, the one
   ''' ApplyLight paints over the whole screen.
   ''' </summary>
   Protected Class ActionLightFader
      Inherits ActionColorFader

      ''' <summary>
      ''' The engine whose light this fader drives; it is set in the constructor and must not be
      ''' Nothing when SetColor runs.
      ''' </summary>
      Private myEngine As AppActionEngine = Nothing

      ''' <summary>
      ''' Routes the faded color into the engine's light.
      ''' </summary>
      Protected Overrides Sub SetColor(ByVal c As System.Drawing.Color)
         myEngine.myLight = c
      End Sub

      ''' <summary>
      ''' The engine argument is kept so SetColor can reach the engine's private light field.
      ''' </summary>
      Public Sub New(ByVal unreg As UnregisterActionCallback, ByVal fadeFrom As System.Drawing.Color, ByVal fadeTo As System.Drawing.Color, ByVal t As System.TimeSpan, ByVal engine As AppActionEngine)

         MyBase.New(unreg, fadeFrom, fadeTo, t)
         myEngine = engine
      End Sub
   End Class

   ''' <summary>
   ''' Fades a music track in or out by ramping its volume over a fixed time. A fade-in only adjusts
   ''' volume, while a fade-out takes the track over and disposes it at the end.
   ''' </summary>
   Private class ActionBGMFader
      Inherits Action

      ''' <summary>
      ''' The track being faded.
      ''' </summary>
      Private myInstance As AudioObject = Nothing
      ''' <summary>
      ''' True for a fade-in, False for a fade-out.
      ''' </summary>
      Private myFadeIn As Boolean = False
      ''' <summary>
      ''' Total length of the fade.
      ''' </summary>
      Private myFadingTime As TimeSpan = TimeSpan.Zero
      ''' <summary>
      ''' Time elapsed since the fade began, summed from the Tick deltas.
      ''' </summary>
      Private myDuration As TimeSpan = TimeSpan.Zero

      Public sub New(unreg As UnregisterActionCallback, obj As AudioObject, play As Boolean, duration As TimeSpan)
         MyBase.New(unreg)

         myInstance = obj
         myFadeIn = play
         myFadingTime = duration

         ' A fade-in with a positive time starts silent and rises, and a zero-length fade-in
         ' starts at full volume. In both cases playback starts here.
         if (play) then
            if (duration.Ticks > 0) then
               myInstance.SetVolume(0.0F)
            else
               myInstance.SetVolume(1.0F)
            end if

            myInstance.Play()
         elseif (duration.Ticks = 0) then
            myInstance.SetVolume(0.0F)
            myInstance.Stop()
         end if
      end sub

      ''' <summary>
      ''' Volume is elapsed time divided by fade time, capped at 1. For example, 0.5 s into a 2 s
      ''' fade-in gives 0.25, and the same point in a fade-out gives 0.75.
      ''' </summary>
      Public Overrides Sub Tick(delta As TimeSpan)
         myDuration += delta

         if (myFadeIn) then
            if (myDuration < myFadingTime) then
               ' This branch runs only while elapsed time is below fade time, so fade time is
               ' positive here and the division is defined.
               myInstance.SetVolume(Math.Min(CSng(MyDuration.Ticks / myFadingTime.Ticks), 1.0F))
            else
               myInstance.SetVolume(1.0F)
               EndOfAction()
            end if
         else
            if (myDuration < myFadingTime) then
               ' A positive-length fade-out does not set an initial volume, so this first tick
               ' sets the first lowered level.
               myInstance.SetVolume(1.0F - Math.Min(CSng(MyDuration.Ticks / myFadingTime.Ticks), 1.0F))
            else
               ' The fade-out owns the audio object from here on. EndOfAction stops and disposes
               ' it, which is why cmdStopBGM drops its own reference as soon as it hands the
               ' object over.
               EndOfAction()
            end if
         end if
      End Sub

      ''' <summary>
      ''' A fade-out stops and disposes the track it owns, also when it is ended early, as
      ''' StopBGM does.
      ''' </summary>
      Public Overrides Sub EndOfAction()
         ' A fade-in leaves the track playing at whatever volume it reached, because the engine's
         ' current-music field still holds it.
         if (Not myFadeIn AndAlso myInstance IsNot Nothing) then
            myInstance.SetVolume(0.0F)
            myInstance.Stop()
            myInstance.Dispose()
            myInstance = nothing
         end if
         MyBase.EndOfAction()
      End Sub
   End Class

   ''' <summary>
   ''' Shows an image that fades in to the mask's alpha, stays, and fades out to zero when hidden,
   ''' then ends itself. Ending it runs the unregister callback given to the constructor.
   ''' </summary>
   Private Class ActionImage
      Inherits Action

      Private ii As ImageInfo
      ''' <summary>
      ''' Phase 0 is fading in, 1 is fully shown and waiting for Hide, and 2 is fading out. Tick
      ''' only changes alpha in phases 0 and 2.
      ''' </summary>
      Private phase As Integer = 0
      Private fadeInTime As TimeSpan = TimeSpan.Zero
      Private fadeOutTime As TimeSpan = TimeSpan.Zero
      Private myAlpha As Integer = 0
      Private myMaxAlpha As Integer = 0
      Private myDuration As TimeSpan = TimeSpan.Zero

      ''' <summary>
      ''' The image starts at alpha 0, which is invisible, unless the fade-in time is zero.
      ''' </summary>
      Public Sub New(ByVal unreg As UnregisterActionCallback, ByVal ii As ImageInfo, ByVal fadeInTime As TimeSpan)
         MyBase.New(unreg)
         Me.ii = ii
         Me.fadeInTime = fadeInTime
         ' The mask's alpha is the peak opacity, in the range 0 to 255.
         myMaxAlpha = ii.Mask.A

         ' With no fade-in the image appears at full opacity at once. This also keeps phase 0 from
         ' dividing by a zero fade-in time.
         If (fadeInTime.Ticks = 0) Then
            myAlpha = myMaxAlpha
            phase = 1
         End If
      End Sub

      ''' <summary>
      ''' A positive fade-out switches to phase 2 and Tick does the rest. A zero or negative time
      ''' ends the image immediately.
      ''' </summary>
      Public Sub Hide(ByVal fadeOutTime As TimeSpan)
         If (fadeOutTime.Ticks > 0) Then
            Me.fadeOutTime = fadeOutTime
            phase = 2
         Else
            EndOfAction()
         End If
      End Sub

      ''' <summary>
      ''' Alpha is computed from the total elapsed time, not stepped, so uneven frame deltas still
      ''' finish on time.
      ''' </summary>
      Public Overrides Sub Tick(ByVal delta As System.TimeSpan)
         If (phase = 0) Then
            myDuration += delta
            ' For example, with a peak of 200 and a 1000 ms fade-in, 250 ms in gives
            ' round(250*200/1000) = 50. The cap stops overshoot on the last frame. A peak of 0
            ' reaches the cap on the first tick.
            myAlpha = Math.Min(CInt(Math.Round((myDuration.Ticks * myMaxAlpha) / fadeInTime.Ticks)), myMaxAlpha)

            ' Elapsed time is reset on reaching the peak, so a later fade-out counts from zero.
            If (myAlpha = myMaxAlpha) Then
               phase = 1
               myDuration = TimeSpan.Zero
            End If
         ElseIf (phase = 2) Then
            myDuration += delta
            ' Mirrors the fade-in from the peak downward. For example, with a peak of 200 and a
            ' 500 ms fade-out, 250 ms in gives 200 - 100 = 100. Once alpha reaches 0 the image
            ' ends.
            myAlpha = myMaxAlpha - Math.Min(CInt(Math.Round((myDuration.Ticks * myMaxAlpha) / fadeOutTime.Ticks)), myMaxAlpha)

            If (myAlpha = 0) Then
               EndOfAction()
            End If
         End If
      End Sub

      ''' <summary>
      ''' The device must be a Renderer, or the CType fails. The current alpha is passed as the draw
      ''' opacity.
      ''' </summary>
      Public Overrides Sub Render(ByVal gd As IGraphicsDevice)
         Dim r As Renderer = CType(gd, Renderer)
         r.SetTexture(ii.Texture)

         Try
            r.Render(ii.DestBounds.X, ii.DestBounds.Y, ii.DestBounds.Width, ii.DestBounds.Height, ii.SrcBounds.X, ii.SrcBounds.Y, ii.SrcBounds.Width, ii.SrcBounds.Height, myAlpha)
         Finally
            ' The texture is reset in Finally, so it is unbound even when drawing throws.
            r.ResetTexture()
         End Try
      End Sub
   End Class

#End Region

#Region "Fighter Management"

   ''' <summary>
   ''' Every fighter known to scripts, keyed by the id AddFighter hands out. The table is shared by
   ''' all engine instances.
   ''' </summary>
   Private Shared myFighters As Dictionary(Of Integer, Fighter) = New Dictionary(Of Integer, Fighter)(16)

   Protected Shared Function GetFighter(ByVal id As Integer) As Fighter
      Return myFighters.Item(id)
   End Function

   ''' <summary>
   ''' The id is the fighter's hash code. Dictionary.Add throws if that key is already present.
   ''' </summary>
   Protected Shared Function AddFighter(ByVal who As Fighter) As Int32
      Dim id As Int32 = who.GetHashCode()
      myFighters.Add(id, who)

      Return id
   End Function

   Protected Shared Sub RemoveFighter(ByVal id As Int32)
      myFighters.Remove(id)
   End Sub

   ''' <summary>
   ''' Hero ids in party order. Index 0 is the leader, and every id here is also a key in the
   ''' fighter table.
   ''' </summary>
   Private Shared myHeroIds As List(Of Int32) = New List(Of Int32)(4)

   ''' <summary>
   ''' Resolves each party id to its Hero, in party order. An id missing from the fighter table
   ''' throws KeyNotFoundException.
   ''' </summary>
   Protected Shared Function GetHeroInstances() As Hero()
      Dim list As List(Of Hero) = New List(Of Hero)(myHeroIds.Count)

      For Each id As Integer In myHeroIds
         list.Add(CType(GetFighter(id), Hero))
      Next

      Return list.ToArray()
   End Function

   Protected Shared Function GetHeros() As Int32()
      Return myHeroIds.ToArray()
   End Function

   ''' <summary>
   ''' Registers the hero, appends it to the party and numbers it one after the previous last hero.
   ''' </summary>
   Protected Shared Function AddHero(ByVal who As Hero) As Integer
      Dim id As Integer = AddFighter(who)
      myHeroIds.Add(id)

      ' The hero just added is at Count - 1, so Count - 2 is the one before it. For example,
      ' adding a third hero after one with OrderInClass 2 gives it 3.
      If (myHeroIds.Count > 1) Then
         who.OrderInClass = CType(myFighters.Item(myHeroIds(myHeroIds.Count - 2)), Hero).OrderInClass + 1
      Else
         who.OrderInClass = 1
      End If

      Return id
   End Function

   ''' <summary>
   ''' Takes the hero out of the party order first, then out of the fighter table.
   ''' </summary>
   Protected Shared Sub RemoveHero(ByVal id As Integer)
      myHeroIds.Remove(id)
      RemoveFighter(id)
   End Sub

   ''' <summary>
   ''' Empties both shared tables. Ids handed out earlier then resolve to nothing.
   ''' </summary>
   Public Shared Sub CleanUp()
      myFighters.Clear()
      myHeroIds.Clear()
   End Sub

#End Region

#Region "Variables"
   ''' <summary>
   ''' Screen tint painted by ApplyLight. Color.Empty means no tint has been set, and cmdChangeLight
   ''' checks for that.
   ''' </summary>
   Private myLight As Color = Color.Empty
   Private myInfoWindows As List(Of ActionInfoWindow) = New List(Of ActionInfoWindow)(2)
   Private myLabels As List(Of ActionLabel) = New List(Of ActionLabel)(4)
   Private myImages As List(Of ActionImage) = New List(Of ActionImage)(4)
   Private myLightFaders As List(Of ActionLightFader) = New List(Of ActionLightFader)(1)
   Private myBGMFaders As List(Of ActionBGMFader) = New List(Of ActionBGMFader)(2)

   ''' <summary>
   ''' Name of the track this instance last asked to play. cmdPlayBGM compares against it so it does
   ''' not restart the same music.
   ''' </summary>
   Private myBGM As String = Nothing
   ''' <summary>
   ''' Shared between all instances, so music started by one engine can be stopped through another.
   ''' </summary>
   Private Shared myBGMName As String = Nothing
   Private Shared myBGMInstance As AudioObject = Nothing

   ''' <summary>
   ''' The actions each script process created and still owns. EndProcess ends them when that
   ''' process finishes.
   ''' </summary>
   Private myProcessData As Dictionary(Of ScriptEngine.ActionProcessInfo, List(Of Action)) = New Dictionary(Of ScriptEngine.ActionProcessInfo, List(Of Action))()

#End Region


   Private Sub RemoveInfoWindow(ByVal obj As Action)
      myInfoWindows.Remove(CType(obj, ActionInfoWindow))
   End Sub

   Private Sub RemoveImage(ByVal obj As Action)
      myImages.Remove(CType(obj, ActionImage))
   End Sub

   Private Sub RemoveLabel(ByVal obj As Action)
      myLabels.Remove(CType(obj, ActionLabel))
   End Sub

   ''' <summary>
   ''' Runs when a light fade ends. A fade that reached alpha 0 resets the light to Empty, so the
   ''' next ChangeLight starts from the target color at zero alpha.
   ''' </summary>
   Private Sub RemoveLightFader(ByVal obj As Action)
      If (myLight.A = 0) Then
         myLight = Color.Empty
      End If

      myLightFaders.Remove(CType(obj, ActionLightFader))
   End Sub

   Private Sub RemoveBGMFader(ByVal obj As Action)
      myBGMFaders.Remove(CType(obj, ActionBGMFader))
   End Sub

   ''' <summary>
   ''' The process started for the script passed to the constructor.
   ''' </summary>
   Private myFirstProcess As ScriptEngine.ActionProcessInfo = Nothing

   Protected ReadOnly Property FirstProcess() As ScriptEngine.ActionProcessInfo
      Get
         Return myFirstProcess
      End Get
   End Property

   ''' <summary>
   ''' Starts the script process as soon as the engine is built, with the given arguments.
   ''' </summary>
   Protected Sub New(ByVal unreg As Action.UnregisterActionCallback, ByVal parent As ScriptEngine, ByVal script As ModuleInfo, ByVal args As ScriptValue())
      MyBase.New(unreg, parent)

      myFirstProcess = BeginProcess(script, args)
   End Sub


   ''' <summary>
   ''' Covers the whole screen with the current light color. Its alpha decides how strongly the
   ''' scene is tinted.
   ''' </summary>
   Protected Sub ApplyLight(ByVal r As Renderer)
      r.Paint(New Rectangle(Point.Empty, SystemInfo.Global.ScreenSize), myLight)
   End Sub

   ''' <summary>
   ''' Images are drawn before labels, so labels appear on top.
   ''' </summary>
   Protected Sub RenderImages(ByVal r As Renderer)

      For Each info As ActionImage In myImages
         info.Render(r)
      Next

      For Each info As ActionLabel In myLabels
         info.Render(r)
      Next
   End Sub

   ''' <summary>
   ''' Moves every open info window by the given offset.
   ''' </summary>
   Protected Sub OffsetInfoWindows(ByVal pos As Point)
      For i As Integer = 0 To myInfoWindows.Count - 1
         myInfoWindows(i).Offset(pos)
      Next
   End Sub

   Protected Sub RenderInfoWindows(ByVal r As Renderer)
      For i As Integer = 0 To myInfoWindows.Count - 1
         myInfoWindows(i).Render(r)
      Next
   End Sub

   ''' <summary>
   ''' Ends labels and info windows. Their callbacks remove them from the lists, so the loops walk
   ''' over copies. Images and faders are left to their own timing.
   ''' </summary>
   Public Overrides Sub EndOfAction()

      For Each label As ActionLabel In myLabels.ToArray()
         label.EndOfAction()
      Next

      For Each info As ActionInfoWindow In myInfoWindows.ToArray()
         info.EndOfAction()
      Next

      MyBase.EndOfAction()
   End Sub

   ''' <summary>
   ''' After the base class finishes the process, any actions recorded for it are ended and its
   ''' entry is dropped. A process that created none has no entry.
   ''' </summary>
   Protected Overrides Sub EndProcess(api As ActionProcessInfo, result As ScriptValue)
      MyBase.EndProcess(api, result)

      if (myProcessData.ContainsKey(api)) = true then
         dim sources As Action() = myProcessData(api).ToArray()

         For Each info As Action In sources
            info.EndOfAction()
         Next

         myProcessData.Remove(api)
      end if
   End Sub

#Region "Command Implementation"

#Region "Game State"
   Private Shared Function ParseRectangle(ByVal [params] As ScriptValue()) As Rectangle
      Return ParseRectangle([params], 0)
   End Function

   ''' <summary>
   ''' Reads four consecutive integer parameters from start as x, y, width and height. For example,
   ''' start 5 reads parameters 5 through 8.
   ''' </summary>
   Private Shared Function ParseRectangle(ByVal [params] As ScriptValue(), ByVal start As Integer) As Rectangle
      Return New Rectangle([params](start).AsInt32, [params](start + 1).AsInt32, [params](start + 2).AsInt32, [params](start + 3).AsInt32)
   End Function

   ''' <summary>
   ''' Parameter 0 is the key into the global game data.
   ''' </summary>
   Private Function cmdGetGameInfo([params] As ScriptValue()) As ScriptValue
      Return GameInfo.Global.GetData([params](0).AsString())
   End Function

   Private Function cmdSetGameInfo([params] As ScriptValue()) As ScriptValue
      GameInfo.Global.SetData([params](0).AsString(), [params](1))
      Return String.Empty
   End Function

   ''' <summary>
   ''' Parameter 0 is a fighter id, as returned by AddHero, and parameter 1 is the data key.
   ''' </summary>
   Private Function cmdGetData([params] As ScriptValue()) As ScriptValue
      Return GetFighter([params](0).AsInt32()).GetData([params](1).AsString())
   End Function

   Private Function cmdSetData([params] As ScriptValue()) As ScriptValue
      GetFighter([params](0).AsInt32()).SetData([params](1).AsString(), [params](2))
      Return String.Empty
   End Function

   ''' <summary>
   ''' Parameter 0 names an element and parameter 1 is the key into that element's data.
   ''' </summary>
   Private Function cmdGetInfo([params] As ScriptValue()) As ScriptValue
      Return Johan_Sebastian_Bach.Global.GetElement([params](0).AsString()).GetData([params](1).AsString())
   End Function

   Private Function cmdSetInfo([params] As ScriptValue()) As ScriptValue
      Johan_Sebastian_Bach.Global.GetElement([params](0).AsString()).SetData([params](1).AsString(), [params](2))
      Return String.Empty
   End Function

   ''' <summary>
   ''' Returns the party's fighter ids in order, leader first.
   ''' </summary>
   Private Function cmdGetHeroList([params] As ScriptValue()) As ScriptValue
      Dim list As List(Of ScriptValue) = New List(Of ScriptValue)(myHeroIds.Count)

      For i As Integer = 0 To myHeroIds.Count - 1
         list.Add(myHeroIds(i))
      Next

      Return New ScriptValue(list)
   End Function

   ''' <summary>
   ''' Returns the 1-based party position of the id in the last parameter, or 0 when it is not in
   ''' the party. For example, ids [7, 9, 4] and id 4 give 3.
   ''' </summary>
   Private Function cmdGetHeroIndex([params] As ScriptValue()) As ScriptValue
      Dim result As Integer = 0,
          id As Integer = [params]([params].Length - 1).AsInt32()

      Dim heros As Integer() = GetHeros()

      For i As Integer = 0 To heros.Length - 1

         If (heros(i) = id) Then
            result = i + 1
            Exit For
         End If
      Next

      Return result
   End Function

   ''' <summary>
   ''' Takes the hero named by parameter 0 and, if a party exists, places it one cell behind the
   ''' current last member, facing the same way. Returns the new fighter id.
   ''' </summary>
   Private Function cmdAddHero([params] As ScriptValue()) As ScriptValue
      Dim newHero As Hero = ElementArray(Of Hero).Global.Item([params](0).AsString())

      If (myHeroIds.Count > 0) Then
         Dim last As Hero = CType(GetFighter(myHeroIds(myHeroIds.Count - 1)), Hero)
         Dim rect As Cuboid = last.Bounds

         ' The offset is the reverse of the last hero's facing. For example, with a cell height of
         ' 32, a last hero at y 64 facing Down puts the new hero at y 32.
         Select Case last.Direction
            Case Direction.Down
               rect.Offset(0, -Area.CellHeight, 0)
            Case Direction.Up
               rect.Offset(0, Area.CellHeight, 0)
            Case Direction.Right
               rect.Offset(-Area.CellWidth, 0, 0)
            Case Direction.Left
               rect.Offset(Area.CellWidth, 0, 0)
         End Select

         newHero.SetLocation(rect)
         newHero.Direction = last.Direction
      Else
         newHero.Direction = Direction.Down
      End If

      Return AddHero(newHero)
   End Function


   ''' <summary>
   ''' Closes the gap in the marching line: every hero behind the removed one moves into the place
   ''' of the hero ahead of it, and then the hero is removed.
   ''' </summary>
   Private Function cmdRemoveHero([params] As ScriptValue()) As ScriptValue
      Dim id As Integer = [params](0).AsInt32

      For i As Integer = 0 To myHeroIds.Count - 1

         If (myHeroIds(i) = id) Then

            ' This runs from the tail forward, so each hero copies the bounds of the one ahead
            ' before that one moves. For example, in party A, B, C, D with B removed, D takes C's
            ' place and then C takes B's place.
            For j As Integer = myHeroIds.Count - 2 To i Step -1
               Dim nextHero As Hero = CType(GetFighter(myHeroIds(j + 1)), Hero)
               Dim currHero As Hero = CType(GetFighter(myHeroIds(j)), Hero)
               nextHero.SetLocation(currHero.Bounds)
               nextHero.Direction = currHero.Direction

            Next

            RemoveHero(id)
            Exit For
         End If
      Next

      Return String.Empty
   End Function

   ''' <summary>
   ''' Parameter 0 is the new list of ids in order. Positions and facings stay with the slots while
   ''' the heroes change places, and OrderInClass is renumbered from 1.
   ''' </summary>
   Private Function cmdReorderHeros([params] As ScriptValue()) As ScriptValue

      If ([params].Length > 0) Then
         Dim order As Integer() = CollectionUtil.ToInt32Array([params](0).AsCollection())
         ' The slot positions are saved before the order list is replaced, because the new order
         ' would read the heroes in a different sequence.
         Dim pos As Cuboid() = New Cuboid(myHeroIds.Count - 1) {}
         Dim dirs As Direction() = New Direction(myHeroIds.Count - 1) {}

         For i As Integer = 0 To myHeroIds.Count - 1
            Dim hr As Hero = CType(GetFighter(myHeroIds(i)), Hero)
            pos(i) = hr.Bounds
            dirs(i) = hr.Direction
         Next

         myHeroIds = New List(Of Integer)(order)

         For i As Integer = 0 To myHeroIds.Count - 1
            Dim hr As Hero = CType(GetFighter(myHeroIds(i)), Hero)
            hr.SetLocation(pos(i))
            hr.Direction = dirs(i)
            hr.OrderInClass = i + 1
         Next

      End If

      ' The leader is set again even when no new order is given, and a party with no members gets
      ' no leader.
      If (myHeroIds.Count > 0) Then
         Party.Global.SetLeader(CType(GetFighter(myHeroIds(0)), Hero))
      Else
         Party.Global.SetLeader(Nothing)
      End If

      Return String.Empty
   End Function

#End Region

   ''' <summary>
   ''' Shows a message window on the current script thread. The lines come from parameter 0 when it
   ''' is a collection, or else from every parameter.
   ''' </summary>
   Private Function cmdMsg([params] As ScriptValue()) As ScriptValue
      Dim result As ScriptValue

      If (TypeOf [params](0).Instance Is ICollection(Of ScriptValue)) Then
         RegisterThreadAction(New ActionMessageWindow(AddressOf UnregisterThreadAction, Me, Nothing, result, CollectionUtil.ToStringArray([params](0).AsCollection())))
      Else
         RegisterThreadAction(New ActionMessageWindow(AddressOf UnregisterThreadAction, Me, Nothing, result, CollectionUtil.ToStringArray([params])))
      End If

      Return String.Empty
   End Function

   ''' <summary>
   ''' Parameters 0 and 1 go to the message window. The lines come from parameter 2 when it is a
   ''' collection, or else from parameter 2 onward.
   ''' </summary>
   Private Function cmdMsgEx([params] As ScriptValue()) As ScriptValue

      If (TypeOf [params](2).Instance Is ICollection(Of ScriptValue)) Then
         RegisterThreadAction(New ActionMessageWindow(AddressOf UnregisterThreadAction, Me, [params](0).AsString(), [params](1), CollectionUtil.ToStringArray([params](2).AsCollection())))
      Else
         RegisterThreadAction(New ActionMessageWindow(AddressOf UnregisterThreadAction, Me, [params](0).AsString(), [params](1), CollectionUtil.ToStringArray(CollectionUtil.ToArray(Of ScriptValue)([params], 2))))
      End If

      Return String.Empty
   End Function

   ''' <summary>
   ''' Parameters 0 to 3 are the area. Only 9 to 12 parameters create a menu; any other count
   ''' returns without showing one.
   ''' </summary>
   Private Function cmdListBox([params] As ScriptValue()) As ScriptValue
      Dim area As Rectangle = ParseRectangle([params])

      ' Twelve parameters give every field. Eleven omit the last list, which is passed as Nothing.
      If ([params].Length = 12) Then
         RegisterThreadAction(New ActionMenu(AddressOf UnregisterThreadAction, Me, area, [params](4).AsString(), [params](5), [params](6).AsString(), [params](7), [params](8).AsString(), CollectionUtil.ToArray(Of ScriptValue)([params](9).AsCollection()), CollectionUtil.ToStringArray([params](10).AsCollection()), CollectionUtil.ToStringArray([params](11).AsCollection())))
      ElseIf ([params].Length = 11) Then
         RegisterThreadAction(New ActionMenu(AddressOf UnregisterThreadAction, Me, area, [params](4).AsString(), [params](5), [params](6).AsString(), [params](7), [params](8).AsString(), CollectionUtil.ToArray(Of ScriptValue)([params](9).AsCollection()), CollectionUtil.ToStringArray([params](10).AsCollection()), Nothing))
      ElseIf ([params].Length = 10) Then
         ' Ten or nine parameters lack the two fields after parameter 5. They are passed as empty
         ' strings, so parameter 6 onward shifts two places left.
         RegisterThreadAction(New ActionMenu(AddressOf UnregisterThreadAction, Me, area, [params](4).AsString(), [params](5), String.Empty, String.Empty, [params](6).AsString(), CollectionUtil.ToArray(Of ScriptValue)([params](7).AsCollection()), CollectionUtil.ToStringArray([params](8).AsCollection()), CollectionUtil.ToStringArray([params](9).AsCollection())))
      ElseIf ([params].Length = 9) Then
         RegisterThreadAction(New ActionMenu(AddressOf UnregisterThreadAction, Me, area, [params](4).AsString(), [params](5), String.Empty, String.Empty, [params](6).AsString(), CollectionUtil.ToArray(Of ScriptValue)([params](7).AsCollection()), CollectionUtil.ToStringArray([params](8).AsCollection()), Nothing))
      End If

      Return String.Empty
   End Function

   ''' <summary>
   ''' Parameters 0 to 3 are the area, and every later parameter is one option.
   ''' </summary>
   Private Function cmdDialog([params] As ScriptValue()) As ScriptValue
      Dim area As Rectangle = ParseRectangle([params])

      RegisterThreadAction(New ActionSimpleMenu(AddressOf UnregisterThreadAction, area, CollectionUtil.ToStringArray(CollectionUtil.ToArray(Of ScriptValue)([params], 4))))
      Return String.Empty
   End Function

   ''' <summary>
   ''' Parameters are x, y, a name, a message and a maximum length. Each later parameter is a
   ''' character code the box accepts; for example, 8 parameters allow 3 characters.
   ''' </summary>
   Private Function cmdInputBox([params] As ScriptValue()) As ScriptValue
      Dim x As Integer = [params](0).AsInt32,
          y As Integer = [params](1).AsInt32,
          name As String = [params](2).AsString(),
          msg As String = [params](3).AsString(),
          max As Integer = [params](4).AsInt32()
      Dim valid As Char() = New Char(([params].Length - 1) - 5) {}

      For i As Integer = 0 To valid.Length - 1
         valid(i) = ChrW([params](5 + i).AsInt32())
      Next

      RegisterThreadAction(New ActionInputBox(AddressOf UnregisterThreadAction, New Point(x, y), name, msg, max, valid))
      Return String.Empty
   End Function


   ''' <summary>
   ''' Parameters 0 to 3 are the area and parameter 4 is the list of column widths. Returns a handle
   ''' for UpdateInfoWindow and CloseInfoWindow.
   ''' </summary>
   Private Function cmdCreateInfoWindow([params] As ScriptValue()) As ScriptValue

   Dim widths() As Integer = CollectionUtil.ToInt32Array([params](4).AsCollection())
   ' Builds a grid of params(5) columns by params(6) rows, each cell an empty string.
   ' UpdateInfoWindow fills the cells later.
   Dim texts(0 To [params](5).AsInt32 - 1)() As String

   For i As Integer = 0 To texts.Length - 1
      ReDim texts(i)(0 To [params](6).AsInt32 - 1)
      For j As Integer = 0 To texts(i).Length - 1
         texts(i)(j) = String.Empty
      Next
   Next

   ' The window's own callback only removes it from the engine's list, so process ownership is
   ' recorded separately below.
   myInfoWindows.Add(New ActionInfoWindow(AddressOf RemoveInfoWindow, ParseRectangle([params]), widths, texts))
   Dim actions As List(Of Action) = Nothing

   ' The window is filed under the process running this command, so EndProcess closes it if the
   ' script never does.
   If (myProcessData.TryGetValue(MyBase.CurrentThread.Process, actions) = False) Then
      actions = New List(Of Action)()
      myProcessData.Add(MyBase.CurrentThread.Process, actions)
   End If

   actions.Add(myInfoWindows(myInfoWindows.Count - 1))

   ' The handle is the window's hash code, and later commands find the window by comparing against
   ' it.
   Return myInfoWindows(myInfoWindows.Count - 1).GetHashCode()
   End Function

   ''' <summary>
   ''' Parameter 0 is the handle from CreateInfoWindow. An unknown handle does nothing, and the loop
   ''' stops at the first match.
   ''' </summary>
   Private Function cmdCloseInfoWindow([params] As ScriptValue()) As ScriptValue
   Dim id As Integer = [params](0).AsInt32

   For Each info As ActionInfoWindow In myInfoWindows

         If (info.GetHashCode() = id) Then
      info.EndOfAction()
      myInfoWindows.Remove(info)
      ' Any process may close it, so it is taken from the list of the one that opened it.
      For Each actions As List(Of Action) In myProcessData.Values
         actions.Remove(info)
      Next
      Exit For
         End If
   Next

      Return String.Empty
   End Function

   ''' <summary>
   ''' Parameters are the handle, a 1-based column, a 1-based row and the text.
   ''' </summary>
   Private Function cmdUpdateInfoWindow([params] As ScriptValue()) As ScriptValue
   Dim id As Integer = [params](0).AsInt32

   For Each info As ActionInfoWindow In myInfoWindows

      If (info.GetHashCode() = id) Then
         ' The 1-based positions from the script become 0-based indexes. For example, column 1,
         ' row 2 becomes cell (0, 1).
         info.Update([params](1).AsInt32 - 1, [params](2).AsInt32 - 1, [params](3).AsString())
         Exit For
      End If
   Next

      Return String.Empty
   End Function

   ''' <summary>
   ''' Parameters 0 to 3 are the area, 4 and 5 go to the window, 6 is a list of integer options, and
   ''' each parameter from 7 on is one text list.
   ''' </summary>
   Private Function cmdShowDetailInfoWindow([params] As ScriptValue()) As ScriptValue
   Dim opts() As Integer = CollectionUtil.ToInt32Array([params](6).AsCollection())
   ' The upper bound Length - 8 gives Length - 7 entries, one per parameter from 7 on. For
   ' example, 9 parameters give 2 text lists.
   Dim txts(0 To [params].Length - 8)() As String

   For i As Integer = 0 To txts.Length - 1
      txts(i) = CollectionUtil.ToStringArray([params](6 + 1 + i).AsCollection())
   Next

   RegisterThreadAction(New ActionDatilInfoWindow(AddressOf UnregisterThreadAction, Me, ParseRectangle([params]), [params](4).AsString(), [params](5), opts, txts))
   Return String.Empty
   End Function

   Private Function cmdLoadTexture([params] As ScriptValue()) As ScriptValue
   Johan_Sebastian_Bach.Global.LoadTexture([params](0).AsString())
      Return String.Empty
   End Function

   Private Function cmdUnloadTexture([params] As ScriptValue()) As ScriptValue
   Johan_Sebastian_Bach.Global.UnloadTexture([params](0).AsString())
      Return String.Empty
  End Function

   Private Function cmdLoadSound([params] As ScriptValue()) As ScriptValue
      Johan_Sebastian_Bach.Global.LoadSound([params](0).AsString())
      Return String.Empty
  End Function

   Private Function cmdUnloadSound([params] As ScriptValue()) As ScriptValue
      Johan_Sebastian_Bach.Global.UnloadSound([params](0).AsString())
      Return String.Empty
  End Function

   ''' <summary>
   ''' Params: texture tag, destination x, y, width, height, source x, y, width, height, mask ARGB
   ''' (its alpha is the final opacity) and fade-in time in ms. The result is the handle HideImage
   ''' takes.
   ''' </summary>
   Private Function cmdShowImage([params] As ScriptValue()) As ScriptValue
      Dim ii As ImageInfo = New ImageInfo()
      ii.Texture = ElementArray(Of TextureInfo).Global([params](0).AsString())
      ii.DestBounds = ParseRectangle([params], 1)
      ii.SrcBounds = ParseRectangle([params], 5)
      ii.Mask = Color.FromArgb([params](9).AsInt32)

      ' The fade-in time is taken as milliseconds. The image is rendered and ticked from the first
      ' frame after this.
      myImages.Add(New ActionImage(AddressOf RemoveImage, ii, TimeSpan.FromMilliseconds([params](10).AsInt32)))
      Return myImages(myImages.Count - 1).GetHashCode()
   End Function

   ''' <summary>
   ''' Parameter 1 is the fade-out time in milliseconds, and an unknown handle does nothing.
   ''' </summary>
   Private Function cmdHideImage([params] As ScriptValue()) As ScriptValue
   Dim id As Integer = [params](0).AsInt32

      For Each img As ActionImage In myImages
         If (img.GetHashCode() = id) Then
            img.Hide(TimeSpan.FromMilliseconds([params](1).AsInt32))
            Exit For
         End If
      Next

      Return String.Empty
   End Function

   Private Function cmdPutLabel([params] As ScriptValue()) As ScriptValue
   ' Parameters 0 to 3 are the area, 4 the text, 5 an ARGB color, and 6 to 8 three times in
   ' milliseconds.
   myLabels.Add(New ActionLabel(AddressOf RemoveLabel, ParseRectangle([params]), [params](4).AsString(), Color.FromArgb([params](5).AsInt32), TimeSpan.FromMilliseconds([params](6).AsInt32), TimeSpan.FromMilliseconds([params](7).AsInt32), TimeSpan.FromMilliseconds([params](8).AsInt32)))
      Return String.Empty
   End Function


   ''' <summary>
   ''' Parameter 0 is the fade time in milliseconds, parameter 1 the target alpha, and parameter 2 a
   ''' color whose RGB is used with that alpha.
   ''' </summary>
   Private Function cmdChangeLight([params] As ScriptValue()) As ScriptValue
   Dim src As Color = Color.FromArgb([params](1).AsInt32, Color.FromArgb([params](2).AsInt32)),
       from As Color

   ' With no tint yet, the fade starts from the target color at alpha 0, so only opacity changes.
   ' Otherwise it continues from the current light.
   If (myLight = Color.Empty) Then
      from = Color.FromArgb(0, src)
   Else
      from = myLight
   End If

   ' Faders added while another is still running also write to the same light field.
   myLightFaders.Add(New ActionLightFader(AddressOf RemoveLightFader, from, src, TimeSpan.FromMilliseconds([params](0).AsInt32), Me))
      Return String.Empty
   End Function

   Private Function cmdResetLight([params] As ScriptValue()) As ScriptValue
   ' Fades the current light to its own color at alpha 0. When it finishes, RemoveLightFader
   ' resets the light to Empty.
   myLightFaders.Add(New ActionLightFader(AddressOf RemoveLightFader, myLight, Color.FromArgb(0, myLight), TimeSpan.FromMilliseconds([params](0).AsInt32), Me))
      Return String.Empty
   End Function

   ''' <summary>
   ''' A name with no audio object is ignored.
   ''' </summary>
   Private Function cmdPlaySound([params] As ScriptValue()) As ScriptValue
      Dim audio As AudioObject = Johan_Sebastian_Bach.Global.GetAudioObject([params](0).AsString())

      If (audio IsNot Nothing) Then
         audio.Play()
      End If

      Return String.Empty
   End Function

   ''' <summary>
   ''' Ends every music fader first; an ending fade-out disposes its own track. It then stops and
   ''' disposes the shared current track.
   ''' </summary>
   Private Sub StopBGM()
      For Each info As ActionBGMFader In myBGMFaders.ToArray()
         info.EndOfAction()
      Next

      If (myBGMInstance IsNot Nothing) Then
         myBGMInstance.Stop()
         myBGMInstance.Dispose()

         myBGMInstance = Nothing
         myBGMName = Nothing
      End If
   End Sub

   Private Function cmdPlayBGM([params] As ScriptValue()) As ScriptValue

      ' The name compare ignores case, so asking for the music already requested keeps it playing
      ' without a restart.
      If (Util.CaseInsensitiveEquals(myBGM, [params](0).AsString()) = False) Then
         StopBGM()

         myBGMInstance = Johan_Sebastian_Bach.Global.GetAudioObject([params](0).AsString())
         myBGM = [params](0).AsString()

         ' With audio disabled there is no object to play.
         If (myBGMInstance IsNot Nothing) Then
            myBGMFaders.Add(New ActionBGMFader(AddressOf RemoveBGMFader, myBGMInstance, True, TimeSpan.FromMilliseconds([params](1).AsInt32)))
         End If
      End If

      Return String.Empty
   End Function

   ''' <summary>
   ''' Hands the current track to a fade-out lasting parameter 0 milliseconds and forgets it here,
   ''' so a later PlayBGM of the same name starts fresh.
   ''' </summary>
   Private Function cmdStopBGM([params] As ScriptValue()) As ScriptValue

      If (myBGMInstance IsNot Nothing) Then
         myBGMFaders.Add(New ActionBGMFader(AddressOf RemoveBGMFader, myBGMInstance, False, TimeSpan.FromMilliseconds([params](0).AsInt32)))
         myBGM = Nothing
         myBGMInstance = Nothing
      End If

      Return String.Empty
   End Function

   Private Function cmdSetBGMVolume([params] As ScriptValue()) As ScriptValue
      If (myBGMInstance IsNot Nothing) Then
         ' The script gives a percentage, so for example 50 becomes a volume of 0.5.
         myBGMInstance.SetVolume([params](0).AsInt32 / 100.0F)
      End If

      Return String.Empty
   End Function

   Private Function cmdGetSavedGameHeader([params] As ScriptValue()) As ScriptValue
      Return SystemInfo.Global.GetSavedGameInfo([params](0).AsInt32).GetData([params](1).AsString)
   End Function

   Private Function cmdSaveGame([params] As ScriptValue()) As ScriptValue
      ' Parameter 0 selects the save slot, and parameter 1 must hold a dictionary or the CType
      ' throws.
      Return SystemInfo.Global.SaveGame([params](0).AsInt32, CType([params](1).Instance, IDictionary(Of ScriptValue, ScriptValue)))
   End Function

   Private Function cmdGetInputState([params] As ScriptValue()) As ScriptValue
      Return Johan_Sebastian_Bach.Global.GetInputState()
   End Function

   Private Function cmdGetKeyState([params] As ScriptValue()) As ScriptValue
      Return Johan_Sebastian_Bach.Global.GetUnmappedKeyState(CType([params](0).AsInt32, Keys))
   End Function

   Private Function cmdGetJoyState([params] As ScriptValue()) As ScriptValue
      Return Johan_Sebastian_Bach.Global.GetUnmappedJoyState([params](0).AsInt32)
   End Function

   Private Function cmdMapKeyToInput([params] As ScriptValue()) As ScriptValue
      ' The script's input number is 1-based and is passed 0-based. For example, input 1 maps to
      ' index 0.
      Johan_Sebastian_Bach.Global.MapKeyToInput(CType([params](0).AsInt32, Keys), [params](1).AsInt32 - 1)
      Return String.Empty
   End Function

   Private Function cmdMapButtonToInput([params] As ScriptValue()) As ScriptValue
   Johan_Sebastian_Bach.Global.MapButtonToInput([params](0).AsInt32, [params](1).AsInt32 - 1)
      Return String.Empty
   End Function


   ''' <summary>
   ''' Starts from a copy of the base command map and adds this engine's commands. Dictionary.Add
   ''' throws if a name is already in the copy.
   ''' </summary>
   Protected Overrides Function GetCommandMap() As System.Collections.Generic.IDictionary(Of String, CommandImpl)
      Dim result As Dictionary(Of String, CommandImpl) = New Dictionary(Of String, CommandImpl)(MyBase.GetCommandMap())

      result.Add("GetGameInfo", New CommandImpl(AddressOf cmdGetGameInfo))
      result.Add("SetGameInfo", New CommandImpl(AddressOf cmdSetGameInfo))
      result.Add("GetData", New CommandImpl(AddressOf cmdGetData))
      result.Add("SetData", New CommandImpl(AddressOf cmdSetData))
      result.Add("GetInfo", New CommandImpl(AddressOf cmdGetInfo))
      result.Add("SetInfo", New CommandImpl(AddressOf cmdSetInfo))
      result.Add("GetHeroList", New CommandImpl(AddressOf cmdGetHeroList))
      result.Add("GetHeroIndex", New CommandImpl(AddressOf cmdGetHeroIndex))
      result.Add("AddHero", New CommandImpl(AddressOf cmdAddHero))
      result.Add("RemoveHero", New CommandImpl(AddressOf cmdRemoveHero))
      result.Add("ReorderHeros", New CommandImpl(AddressOf cmdReorderHeros))
      result.Add("Msg", New CommandImpl(AddressOf cmdMsg))
      result.Add("MsgEx", New CommandImpl(AddressOf cmdMsgEx))
      result.Add("ListBox", New CommandImpl(AddressOf cmdListBox))
      result.Add("Dialog", New CommandImpl(AddressOf cmdDialog))
      result.Add("InputBox", New CommandImpl(AddressOf cmdInputBox))
      result.Add("CreateInfoWindow", New CommandImpl(AddressOf cmdCreateInfoWindow))
      result.Add("CloseInfoWindow", New CommandImpl(AddressOf cmdCloseInfoWindow))
      result.Add("UpdateInfoWindow", New CommandImpl(AddressOf cmdUpdateInfoWindow))
      result.Add("ShowDetailInfoWindow", New CommandImpl(AddressOf cmdShowDetailInfoWindow))
      result.Add("LoadTexture", New CommandImpl(AddressOf cmdLoadTexture))
      result.Add("UnloadTexture", New CommandImpl(AddressOf cmdUnloadTexture))
      result.Add("LoadSound", New CommandImpl(AddressOf cmdLoadSound))
      result.Add("UnloadSound", New CommandImpl(AddressOf cmdUnloadSound))
      result.Add("ShowImage", New CommandImpl(AddressOf cmdShowImage))
      result.Add("HideImage", New CommandImpl(AddressOf cmdHideImage))
      result.Add("PutLabel", New CommandImpl(AddressOf cmdPutLabel))
      result.Add("ChangeLight", New CommandImpl(AddressOf cmdChangeLight))
      result.Add("ResetLight", New CommandImpl(AddressOf cmdResetLight))
      result.Add("PlaySound", New CommandImpl(AddressOf cmdPlaySound))
      result.Add("PlayBGM", New CommandImpl(AddressOf cmdPlayBGM))
      result.Add("StopBGM", New CommandImpl(AddressOf cmdStopBGM))
      result.Add("SetBGMVolume", New CommandImpl(AddressOf cmdSetBGMVolume))

      result.Add("GetSavedGameHeader", New CommandImpl(AddressOf cmdGetSavedGameHeader))
      result.Add("SaveGame", New CommandImpl(AddressOf cmdSaveGame))

      result.Add("GetInputState", New CommandImpl(AddressOf cmdGetInputState))
      result.Add("GetKeyState", New CommandImpl(AddressOf cmdGetKeyState))
      result.Add("GetJoyState", New CommandImpl(AddressOf cmdGetJoyState))
      result.Add("MapKeyToInput", New CommandImpl(AddressOf cmdMapKeyToInput))
      result.Add("MapButtonToInput", New CommandImpl(AddressOf cmdMapButtonToInput))
      Return result
   End Function

#End Region

   ''' <summary>
   ''' Each list is ticked over a copy because an action that ends during its tick removes itself
   ''' from the list. The base engine ticks last.
   ''' </summary>
   Public Overrides Sub Tick(delta As TimeSpan)

      For Each info As ActionImage In myImages.ToArray()
         info.Tick(delta)
      Next

      For Each info As ActionLabel In myLabels.ToArray()
         info.Tick(delta)
      Next

      For Each info As ActionLightFader In myLightFaders.ToArray()
         info.Tick(delta)
      Next

      For Each info As ActionBGMFader In myBGMFaders.ToArray()
         info.Tick(delta)
      Next

      MyBase.Tick(delta)
   End Sub

End Class
