' Implements the script commands that the area engine adds to its base command map, and loads area
' blocks in the background. Commands read positional params, mostly tile coordinates that are
' multiplied by 32. They act on the AreaInfo of the calling process (ActorInCurrentProcess) or on
' the AreaInfo of the primary actor's process (ActorInCurrentArea). Terop, Walk and Translate
' register thread actions, and the calling script waits until those actions end. LoadIt queues a
' view rectangle and releases a semaphore; BlockLoadingThreadProc then loads blocks on its own
' thread and queues geometry back. Tick rethrows any loader exception and otherwise applies that
' geometry on the engine thread.
Imports System.Drawing
Imports System.Threading
Imports BWV1048
Imports GameEngine

Partial Public Class AreaEngine

    ''' <summary>
    ''' Reads three params from start. X and Y are tile numbers; each becomes a 32-long span
    ''' starting at tile * 32. Z is used as given, with a span of 5. For example, params 3, 4, 10
    ''' give X 96 (length 32), Y 128 (length 32) and Z 10 (length 5).
    ''' </summary>
    Private Shared Function ParseCuboid(ByVal params As ScriptValue(), ByVal start As Integer) As Cuboid
        Return New Cuboid(New Vector(params(start).AsInt32() * 32, 32), _
                          New Vector(params(start + 1).AsInt32() * 32, 32), _
                          New Vector(params(start + 2).AsInt32(), 5))
    End Function

    ''' <summary>
    ''' Params are tag, X, Y and Z in tiles, then optional material and texture tag (both need six
    ''' params), then an optional direction. The actor is built in the calling process's area and
    ''' registered there; a tag already in that process makes AddActor throw.
    ''' </summary>
    Private Function cmdAddActor(ByVal params As ScriptValue()) As ScriptValue
        Dim bounds As Cuboid = ParseCuboid(params, 1)
        Dim theActor As Actor = New Actor(params(0).AsString(), ActorInCurrentProcess.Area, bounds)
        If params.Length >= 6 Then
            theActor.SetMaterial(params(4).AsInt32())
            theActor.TextureInfo = ElementArray(Of TextureInfo).Global(params(5).AsString())
        End If
        ' The direction is read only when exactly seven params are given.
        If params.Length = 7 Then
            theActor.Direction = CType(params(6).AsInt32(), Direction)
        End If
        AddActor(CurrentThread.Process, theActor)
        Return String.Empty
    End Function

    ''' <summary>
    ''' An unknown tag is ignored, and the value is an empty string either way.
    ''' </summary>
    Private Function cmdRemoveActor(ByVal params As ScriptValue()) As ScriptValue
        Dim theActor As IActor = Nothing
        If ActorInCurrentProcess.ActorDic.TryGetValue(params(0).AsString(), theActor) Then
            RemoveActor(CurrentThread.Process, theActor)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' With four params the zone is a single tile. Otherwise params 1–3 and 4–6 are two inclusive
    ''' corners: tiles (2,3,0) to (4,3,10) give X 64 with length 128 - 64 + 32 = 96, Y 96 with
    ''' length 32, and Z 0 with length 15.
    ''' </summary>
    Private Function cmdAddZone(ByVal params As ScriptValue()) As ScriptValue
        Dim zoneBounds As Cuboid
        If params.Length = 4 Then
            zoneBounds = ParseCuboid(params, 1)
        Else
            Dim x1 As Integer = params(1).AsInt32() * 32
            Dim y1 As Integer = params(2).AsInt32() * 32
            Dim z1 As Integer = params(3).AsInt32()

            Dim x2 As Integer = params(4).AsInt32() * 32
            Dim y2 As Integer = params(5).AsInt32() * 32
            Dim z2 As Integer = params(6).AsInt32()

            zoneBounds = New Cuboid(New Vector(x1, x2 - x1 + 32), _
                                    New Vector(y1, y2 - y1 + 32), _
                                    New Vector(z1, z2 - z1 + 5))
        End If
        ' The zone is also stored as a destination under its tag, so MoveHero can send the primary
        ' actor to it. Destinations.Add throws when an actor or zone already uses that tag in this
        ' process.
        ActorInCurrentProcess.Zones.Add(New Zone(params(0).AsString(), zoneBounds))
        ActorInCurrentProcess.Destinations.Add(params(0).AsString(), zoneBounds)
        Return String.Empty
    End Function

    ''' <summary>
    ''' The handlers are attached only the first time a vehicle is added, so a repeated AddVehicle
    ''' just moves the vehicle. The handlers route its moves to GlobalActor_Move and are detached in
    ''' EndOfAction.
    ''' </summary>
    Private Function cmdAddVehicle(ByVal params As ScriptValue()) As ScriptValue
        Dim vehicle As Vehicle = ElementArray(Of Vehicle).Global(params(0).AsString())
        If Not myVehicles.Contains(vehicle) Then
            AddHandler vehicle.LocationChanged, AddressOf GlobalActor_LocationChanged
            AddHandler vehicle.AreaChanged, AddressOf GlobalActor_AreaChanged
            myVehicles.Add(vehicle)
        End If
        With vehicle
            .Area = ElementArray(Of Area).Global(params(1).AsString())
            .SetLocation(ParseCuboid(params, 2))
        End With
        Return String.Empty
    End Function

    ''' <summary>
    ''' Param 0 is the area tag, and the remaining params go to the area's script. The value is the
    ''' process id from OpenArea: either an existing process for that area or a new one.
    ''' </summary>
    Private Function cmdOpenArea(ByVal params As ScriptValue()) As ScriptValue
        Return OpenArea(ElementArray(Of Area).Global(params(0).AsString()), CollectionUtil.ToArray(Of ScriptValue)(params, 1))
    End Function

    ''' <summary>
    ''' The param is a process id as returned by OpenArea; an id that matches no process does
    ''' nothing.
    ''' </summary>
    Private Function cmdTeleport(ByVal params As ScriptValue()) As ScriptValue
        Teleport(params(0).AsInt32())
        Return String.Empty
    End Function

    ''' <summary>
    ''' More than four params means tag, area, X, Y and Z. Otherwise the params are tag, X, Y and Z,
    ''' and the actor stays in its current area. The DirectCast throws when the actor found is not
    ''' an IGlobalActor.
    ''' </summary>
    Private Function cmdTranslocate(ByVal params As ScriptValue()) As ScriptValue
        Dim theActor As IGlobalActor = DirectCast(GetActor(params(0).AsString()), IGlobalActor)
        With theActor
            If params.Length > 4 Then
                .Area = ElementArray(Of Area).Global(params(1).AsString())
                .SetLocation(ParseCuboid(params, 2))
            Else
                .SetLocation(ParseCuboid(params, 1))
            End If
        End With
        Return String.Empty
    End Function

    ''' <summary>
    ''' Params are a destination tag (a zone or an actor's position when it was added) and a
    ''' direction. An unknown tag leaves the primary actor where it is, but it still turns. Collect
    ''' then gathers every hero instance onto it.
    ''' </summary>
    Private Function cmdMoveHero(ByVal params As ScriptValue()) As ScriptValue
        Dim dst As Cuboid = Cuboid.Empty
        If ActorInCurrentProcess.Destinations.TryGetValue(params(0).AsString(), dst) Then
            myPrimaryActor.SetLocation(dst)
        End If
        myPrimaryActor.Direction = CType(params(1).AsInt32(), Direction)

        Collect(myPrimaryActor)

        Return String.Empty
    End Function

    ''' <summary>
    ''' Lookup order: an empty name gives the primary actor; otherwise the calling process's actors,
    ''' then a global vehicle, then the party's own tag. Any other name throws.
    ''' </summary>
    Private Function GetActor(ByVal name As String) As IActor
        If name.Length > 0 Then
            Dim result As IActor = Nothing
            If Not ActorInCurrentProcess.ActorDic.TryGetValue(name, result) Then
                If ElementArray(Of Vehicle).Global.Contains(name) Then
                    result = ElementArray(Of Vehicle).Global(name)
                ElseIf Util.CaseInsensitiveEquals(name, Party.Global.Tag) Then
                    result = Party.Global
                Else
                    Throw New Exception(String.Format("{0} はアクターとして登録されていません。", name))
                End If
            End If
            Return result
        Else
            Return myPrimaryActor
        End If
    End Function

    ''' <summary>
    ''' Params: time per line in ms, then the lines. The script waits until the text has
    ''' scrolled out of the screen.
    ''' </summary>
    Private Function cmdTerop(ByVal params As ScriptValue()) As ScriptValue
        ' Params after the first are turned into strings, so each becomes one line of the
        ' scrolling text.
        RegisterThreadAction(New ActionTerop(AddressOf UnregisterThreadAction, TimeSpan.FromMilliseconds(params(0).AsInt32()), _
                                             CollectionUtil.ToStringArray(CollectionUtil.ToArray(Of ScriptValue)(params, 1))))
        Return String.Empty
    End Function

    ''' <summary>
    ''' Params: actor tag (empty for the primary actor) and direction. The actor turns that way
    ''' and, unless CheckCollision blocks it in its own area (a global actor's Area, otherwise
    ''' the calling process's), steps one tile while the script waits. The value is True after
    ''' the step and False at once when blocked.
    ''' </summary>
    Private Function cmdWalk(ByVal params As ScriptValue()) As ScriptValue
        Dim theActor As IActor = GetActor(params(0).AsString())
        Dim vec As Direction = CType(params(1).AsInt32(), Direction)
        ' Collisions are tested in the calling process's area, unless the actor is a global actor
        ' (party or vehicle); such an actor uses the area it is in.
        Dim theArea As Area = ActorInCurrentProcess.Area
        If TypeOf theActor Is IGlobalActor Then
            theArea = DirectCast(theActor, IGlobalActor).Area
        End If
        Dim thereActor As IActor = Nothing
        Dim thereZ As Integer = 0
        ' The actor turns even when the step is blocked.
        theActor.Direction = vec
        ' CheckCollision returns True when blocked. Otherwise thereZ is the height the actor ends
        ' on, which ActionStepping applies on its last tick.
        If Not CheckCollision(theArea, theActor, vec, thereActor, thereZ) Then
            Dim shift As Size
            ' Only the four listed directions shift the actor by one tile. Any other value leaves
            ' the shift at zero: the actor animates in place and still takes thereZ.
            Select Case vec
                Case Direction.Down : shift.Height = 32
                Case Direction.Up : shift.Height = -32
                Case Direction.Right : shift.Width = 32
                Case Direction.Left : shift.Width = -32
            End Select
            RegisterThreadAction(New ActionStepping(AddressOf UnregisterThreadAction, Me, theActor, shift, thereZ))
        End If
        Return False
    End Function

    ''' <summary>
    ''' Params: actor tag (empty for the primary actor), tiles X and Y, height, and time in ms.
    ''' The actor glides that far without collision checks while the script waits.
    ''' </summary>
    Private Function cmdTranslate(ByVal params As ScriptValue()) As ScriptValue
        ' X and Y are tiles scaled by 32, while the height is passed as given. No terrain or actor
        ' test is made along the way.
        RegisterThreadAction(New ActionTranslate(AddressOf UnregisterThreadAction, GetActor(params(0).AsString()), _
                                                 params(1).AsInt32() * 32, params(2).AsInt32() * 32, params(3).AsInt32(), _
                                                 TimeSpan.FromMilliseconds(params(4).AsInt32())))
        Return String.Empty
    End Function

    Private Function cmdRideOn(ByVal params As ScriptValue()) As ScriptValue
        ' From here the vehicle is the primary actor: CurrentArea, the view, block loading and the
        ' Move-driven region events all follow it, and ActionStepping carries the party along with
        ' it.
        myPrimaryActor = ElementArray(Of Vehicle).Global(params(0).AsString())
        DirectCast(myPrimaryActor, Vehicle).Link(theHero)
        Return String.Empty
    End Function

    Private Function cmdRideOff(ByVal params As ScriptValue()) As ScriptValue
        ' The DirectCast expects a vehicle to be primary and throws while the party itself is
        ' primary. After the vehicle is unlinked, every hero instance is gathered on the party's
        ' location.
        DirectCast(myPrimaryActor, Vehicle).Unlink()
        myPrimaryActor = theHero
        Collect(theHero)

        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the tags of the actors and zones the primary actor stands in. GlobalActor_Move fills
    ''' EnteringBounds only for the primary actor's process, and never while that process is the
    ''' first process.
    ''' </summary>
    Private Function cmdGetEnteredBoundsList(ByVal params As ScriptValue()) As ScriptValue
        Dim result As New List(Of ScriptValue)()
        Dim b As IBounds
        For Each b In ActorInCurrentProcess.EnteringBounds
            result.Add(DirectCast(b, Element).Tag)
        Next
        Return New ScriptValue(result)
    End Function

    Private Function cmdGetGroundMaterial(ByVal params As ScriptValue()) As ScriptValue
        Dim geo As GeometryData = Nothing
        ' With ignoreCollision set to True, only the highest terrain piece below the primary
        ' actor's lowest pieces is looked up. Its M value is returned, or 0 when no terrain lies
        ' below.
        CheckGroundCollision(ActorInCurrentArea.Area, myPrimaryActor, True, geo)
        If geo IsNot Nothing Then
            Return geo.M
        Else
            Return 0
        End If
    End Function

    Private Function cmdGetCurrentArea(ByVal params As ScriptValue()) As ScriptValue
        If CurrentArea IsNot Nothing Then
            Return CurrentArea.Tag
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' The value is a three-item list: the blocked flag, the tag of the actor met (empty if none)
    ''' and the landing height. The primary actor is tested in the calling process's area, and any
    ''' other actor in the primary actor's process area.
    ''' </summary>
    Private Function cmdCheckCollision(ByVal params As ScriptValue()) As ScriptValue
        Dim result As List(Of ScriptValue) = New List(Of ScriptValue)(3)
        Dim theActor As IActor = Nothing
        Dim thereActor As IActor = Nothing
        Dim thereZ As Integer = 0

        theActor = GetActor(params(0).AsString())
        If theActor Is myPrimaryActor Then
            result.Add(CheckCollision(ActorInCurrentProcess.Area, GetActor(params(0).AsString()), CType(params(1).AsInt32(), Direction), thereActor, thereZ))
        Else
            result.Add(CheckCollision(ActorInCurrentArea.Area, GetActor(params(0).AsString()), CType(params(1).AsInt32(), Direction), thereActor, thereZ))
        End If

        If thereActor Is Nothing Then
            result.Add(String.Empty)
        Else
            result.Add(DirectCast(thereActor, Element).Tag)
        End If
        result.Add(thereZ)

        Return New ScriptValue(result)
    End Function

    ''' <summary>
    ''' Tags of the calling process's actors that overlap the primary actor on its own tile or on
    ''' the tile it faces.
    ''' </summary>
    Private Function cmdGetAroundActors(ByVal params As ScriptValue()) As ScriptValue
        Dim result As New List(Of ScriptValue)()
        Dim actor As IActor
        For Each actor In GetAroundActors(myPrimaryActor)
            result.Add(DirectCast(actor, Element).Tag)
        Next
        Return New ScriptValue(result)
    End Function

    Private Function cmdGetActorDirection(ByVal params As ScriptValue()) As ScriptValue
        Return CInt(GetActor(params(0).AsString()).Direction)
    End Function

    Private Function cmdSetActorDirection(ByVal params As ScriptValue()) As ScriptValue
        GetActor(params(0).AsString()).Direction = CType(params(1).AsInt32(), Direction)
        Return String.Empty
    End Function

    Private Function cmdGetActorWalkingSpeed(ByVal params As ScriptValue()) As ScriptValue
        ' The speed is scaled by 100 to pass as an integer: 6.5 becomes 650. The setter below
        ' divides 650 back to 6.5.
        Return CInt(GetActor(params(0).AsString()).WalkingSpeed * 100.0F)
    End Function

    Private Function cmdSetActorWalkingSpeed(ByVal params As ScriptValue()) As ScriptValue
        GetActor(params(0).AsString()).WalkingSpeed = params(1).AsInt32() / 100.0F
        Return String.Empty
    End Function

    Private Function cmdSetActorDirectionFixed(ByVal params As ScriptValue()) As ScriptValue
        GetActor(params(0).AsString()).DirectionFixed = params(1).AsBoolean()
        Return String.Empty
    End Function

    Private Function cmdSetActorFrameFixed(ByVal params As ScriptValue()) As ScriptValue
        GetActor(params(0).AsString()).FrameFixed = params(1).AsBoolean()
        Return String.Empty
    End Function

    Private Function cmdSetActorVisible(ByVal params As ScriptValue()) As ScriptValue
        GetActor(params(0).AsString()).Visible = params(1).AsBoolean()
        Return String.Empty
    End Function

    Private Function cmdChangeMaterial(ByVal params As ScriptValue()) As ScriptValue
        GetActor(params(0).AsString()).SetMaterial(params(1).AsInt32())
        Return String.Empty
    End Function

    Private Function cmdAnimateActor(ByVal params As ScriptValue()) As ScriptValue
        ' The three integers are passed straight to the calling process's area.
        ActorInCurrentProcess.Area.SetActorMaterial(params(0).AsInt32(), params(1).AsInt32(), params(2).AsInt32())
        Return String.Empty
    End Function

    Private Function cmdAnimateArea(ByVal params As ScriptValue()) As ScriptValue
        ActorInCurrentProcess.Area.SetAreaMaterial(params(0).AsInt32(), params(1).AsInt32(), params(2).AsInt32())
        Return String.Empty
    End Function

    Protected Overrides Function GetCommandMap() As IDictionary(Of String, CommandImpl)
        ' Starts from a copy of the base map. Each Add throws if the base map already has that
        ' command name.
        Dim result As New Dictionary(Of String, CommandImpl)(MyBase.GetCommandMap())

        result.Add("Terop", New CommandImpl(AddressOf cmdTerop))
        result.Add("AddActor", New CommandImpl(AddressOf cmdAddActor))
        result.Add("RemoveActor", New CommandImpl(AddressOf cmdRemoveActor))
        result.Add("AddZone", New CommandImpl(AddressOf cmdAddZone))
        result.Add("AddVehicle", New CommandImpl(AddressOf cmdAddVehicle))
        result.Add("OpenArea", New CommandImpl(AddressOf cmdOpenArea))
        result.Add("Teleport", New CommandImpl(AddressOf cmdTeleport))
        result.Add("Translocate", New CommandImpl(AddressOf cmdTranslocate))
        result.Add("MoveHero", New CommandImpl(AddressOf cmdMoveHero))
        result.Add("Walk", New CommandImpl(AddressOf cmdWalk))
        result.Add("Translate", New CommandImpl(AddressOf cmdTranslate))

        result.Add("RideOn", New CommandImpl(AddressOf cmdRideOn))
        result.Add("RideOff", New CommandImpl(AddressOf cmdRideOff))

        result.Add("GetEnteredBoundsList", New CommandImpl(AddressOf cmdGetEnteredBoundsList))
        result.Add("GetGroundMaterial", New CommandImpl(AddressOf cmdGetGroundMaterial))
        result.Add("GetCurrentArea", New CommandImpl(AddressOf cmdGetCurrentArea))
        result.Add("CheckCollision", New CommandImpl(AddressOf cmdCheckCollision))
        result.Add("GetAroundActors", New CommandImpl(AddressOf cmdGetAroundActors))
        result.Add("GetActorDirection", New CommandImpl(AddressOf cmdGetActorDirection))
        result.Add("SetActorDirection", New CommandImpl(AddressOf cmdSetActorDirection))
        result.Add("GetActorWalkingSpeed", New CommandImpl(AddressOf cmdGetActorWalkingSpeed))
        result.Add("SetActorWalkingSpeed", New CommandImpl(AddressOf cmdSetActorWalkingSpeed))

        result.Add("SetActorDirectionFixed", New CommandImpl(AddressOf cmdSetActorDirectionFixed))
        result.Add("SetActorFrameFixed", New CommandImpl(AddressOf cmdSetActorFrameFixed))
        result.Add("SetActorVisible", New CommandImpl(AddressOf cmdSetActorVisible))
        result.Add("ChangeMaterial", New CommandImpl(AddressOf cmdChangeMaterial))
        result.Add("AnimateActor", New CommandImpl(AddressOf cmdAnimateActor))
        result.Add("AnimateArea", New CommandImpl(AddressOf cmdAnimateArea))

        Return result
    End Function

    ''' <summary>
    ''' Each semaphore release wakes the loop for one queued entry. An entry with an area switches
    ''' to that area; the previous area is first handed back with Nothing geometry. An entry with a
    ''' Nothing key keeps the current area and only supplies a new view rectangle. An empty queue,
    ''' as left by EndOfAction, ends the loop and the thread.
    ''' </summary>
    Private Sub BlockLoadingThreadProc()
        Dim preparing As Area = Nothing
        Try
            While True
                myLoadingSignal.WaitOne()

                Dim loc As Rectangle = Rectangle.Empty
                Dim prepareOther As Boolean = False
                SyncLock myLoadingTarget
                    If myLoadingTarget.Count > 0 Then
                        Dim entry As KeyValuePair(Of Area, Rectangle) = myLoadingTarget.Dequeue()
                        prepareOther = entry.Key IsNot Nothing
                        If prepareOther Then
                            If preparing IsNot Nothing Then
                                SyncLock myLoadedTarget
                                    myLoadedTarget.Enqueue(New KeyValuePair(Of Area, GeometryData()()())(preparing, Nothing))
                                End SyncLock
                            End If
                            preparing = entry.Key
                        End If
                        loc = entry.Value
                    Else
                        Exit While
                    End If
                End SyncLock

                Dim blockName As String
                ' Each block named by PreloadRegion is read from the stream that
                ' Johan_Sebastian_Bach.GetStream opens for the path built from "Area", the area
                ' tag, "Block" and the block name.
                For Each blockName In preparing.PreloadRegion(loc, prepareOther)
                    Try
                        preparing.LoadBlock(Johan_Sebastian_Bach.GetStream( _
                            Johan_Sebastian_Bach.MakeFilePath("Area", preparing.Tag, "Block", blockName)), _
                            blockName)
                    Catch e As Exception
                        ' The block name is added to the failure, which then reaches the outer
                        ' Catch and ends the thread.
                        Throw New Exception(String.Format("ブロック {0} の読み込みに失敗しました。", blockName), e)
                    End Try
                Next
                ' Geometry is only built on this thread. It is handed over under the lock, and
                ' SetGeometry is called later in Tick on the engine thread.
                Dim data As GeometryData()()() = preparing.MakeThem()

                SyncLock myLoadedTarget
                    myLoadedTarget.Enqueue(New KeyValuePair(Of Area, GeometryData()()())(preparing, data))
                End SyncLock
            End While
        Catch e As Exception
            ' The exception is stored for Tick to rethrow, wrapped with the area tag when an area
            ' was being prepared.
            If preparing IsNot Nothing Then
                Interlocked.Exchange(myBlockLoadingThreadException, New Exception( _
                        String.Format("エリア {0} を構築中に問題が発生しました。", preparing.Tag), e))
            Else
                Interlocked.Exchange(myBlockLoadingThreadException, e)
            End If
        End Try
    End Sub

    Private prevArea As Area = Nothing
    ''' <summary>
    ''' Centres a screen-sized rectangle on the primary actor's tile. For a 640×480 screen and an
    ''' actor at (320, 256): X = 320 + (32 - 640) \ 2 = 16 and Y = 256 + (32 - 480) \ 2 = 32. In the
    ''' same area the loader just gets the new rectangle. In a new area, geometry is also built here
    ''' at once with MakeThem, before the loader's blocks arrive.
    ''' </summary>
    Private Sub LoadIt()
        If CurrentArea IsNot Nothing Then
            Dim screenSize As Size = SystemInfo.Global.ScreenSize
            Dim ploc As Point = myPrimaryActor.Bounds.Location
            Dim loc As Rectangle = New Rectangle(ploc.X + (32 - screenSize.Width) \ 2, _
                                                 ploc.Y + (32 - screenSize.Height) \ 2, _
                                                 screenSize.Width, screenSize.Height)
            If prevArea Is CurrentArea Then
                SyncLock myLoadingTarget
                    myLoadingTarget.Enqueue(New KeyValuePair(Of Area, Rectangle)(Nothing, loc))
                End SyncLock
            Else
                SyncLock myLoadingTarget
                    myLoadingTarget.Enqueue(New KeyValuePair(Of Area, Rectangle)(CurrentArea, loc))
                End SyncLock

                Dim data As GeometryData()()() = CurrentArea.MakeThem()
                CurrentArea.SetGeometry(data)
            End If
            myLoadingSignal.Release()
        End If

        ' prevArea is updated even when there is no area, so entering an area after having none
        ' counts as a new area.
        prevArea = CurrentArea
    End Sub

    Public Overrides Sub Tick(ByVal delta As TimeSpan)
        Dim exception As Exception
        ' Exchange reads and clears the slot in one step, so each loader exception is rethrown
        ' once.
        exception = Interlocked.Exchange(myBlockLoadingThreadException, Nothing)
        If exception IsNot Nothing Then
            Throw New Exception("エリア ブロックの読み込みスレッドで問題が発生しました。", exception)
        End If

        ' Loaded geometry is applied in queue order under the lock, before any process ticks.
        SyncLock myLoadedTarget
            While myLoadedTarget.Count > 0
                Dim pair As KeyValuePair(Of Area, GeometryData()()()) = myLoadedTarget.Dequeue()
                pair.Key.SetGeometry(pair.Value)
            End While
        End SyncLock

        'すべてのプロセスのティックを行う
        TickAllProcess(delta)

        MyBase.Tick(delta)
    End Sub

End Class
