' Holds the area engine's shared state and a map from each script process to its AreaInfo. It also
' raises movement events, renders the view and tests collisions. OpenArea gives each area its own
' process; the primary actor (the party, or a vehicle being ridden) and its process decide what is
' shown. Moves of the party and vehicles go through GlobalActor_Move, which raises Move, Enter,
' Leave and RideOn events and calls LoadIt. Render draws terrain layers and actor pieces batched
' by texture. CheckCollision and CheckGroundCollision build an actor's pieces with
' GetActorGeometry and test them against terrain and, via CheckCollisionWithActor, other actors.
Imports System.Drawing
Imports System.Threading
Imports GameEngine
Imports GameEngine.Action
Imports GameEngine.ScriptEngine
Imports BWV1048

Partial Public Class AreaEngine
    Inherits AppActionEngine

    ''' <summary>
    ''' The global party; it is the primary actor unless a vehicle is ridden.
    ''' </summary>
    Private theHero As Party = Nothing
    ''' <summary>
    ''' Vehicles added by AddVehicle; each has its move handlers attached once.
    ''' </summary>
    Private myVehicles As List(Of Vehicle) = New List(Of Vehicle)(4)

    ''' <summary>
    ''' The actor whose location centres the view and whose Area is CurrentArea.
    ''' </summary>
    Private myPrimaryActor As IGlobalActor = Nothing
    ''' <summary>
    ''' The process whose AreaInfo is shown (ActorInCurrentArea); it is changed only by Teleport.
    ''' </summary>
    Private myPrimaryActorProcess As ActionProcessInfo = Nothing

    Private myLoadingThread As Thread = Nothing
    ''' <summary>
    ''' Starts at 0 with a maximum of 100, and is released once per queued loading entry and once by
    ''' EndOfAction. A Release past the maximum throws SemaphoreFullException.
    ''' </summary>
    Private myLoadingSignal As Semaphore = New Semaphore(0, 100)
    ''' <summary>
    ''' View rectangles for the loader thread; a Nothing key means the same area as before. Both
    ''' threads use it only inside SyncLock on the queue itself.
    ''' </summary>
    Private myLoadingTarget As Queue(Of KeyValuePair(Of Area, Rectangle)) = New Queue(Of KeyValuePair(Of Area, Rectangle))()
    ''' <summary>
    ''' Area and geometry pairs produced by the loader thread and drained by Tick under a lock on
    ''' this queue.
    ''' </summary>
    Private myLoadedTarget As Queue(Of KeyValuePair(Of Area, GeometryData()()())) = New Queue(Of KeyValuePair(Of Area, GeometryData()()()))()
    ''' <summary>
    ''' The first process's entry is added in the constructor and has no Area. Entries for other
    ''' processes are added by OpenArea and dropped by EndProcess.
    ''' </summary>
    Private myAreaInfoMap As Dictionary(Of ActionProcessInfo, AreaInfo) = New Dictionary(Of ActionProcessInfo, AreaInfo)()
    ''' <summary>
    ''' Written by the loader thread and read and cleared by Tick, each side through
    ''' Interlocked.Exchange.
    ''' </summary>
    Private myBlockLoadingThreadException As Exception = Nothing

    Private Sub AddActor(ByVal api As ActionProcessInfo, ByVal theActor As IActor)
        Dim info As AreaInfo = myAreaInfoMap(api)
        ' A duplicate tag throws here, before the list or destinations change.
        info.ActorDic.Add(DirectCast(theActor, Element).Tag, theActor)
        info.Actors.Add(theActor)
        ' OrderInClass is one more than that of the actor last in the list, starting at 1. If
        ' actors hold 1, 2 and 3, removing 2 and adding one gives it 4.
        If info.Actors.Count > 1 Then
            theActor.OrderInClass = info.Actors(info.Actors.Count - 2).OrderInClass + 1
        Else
            theActor.OrderInClass = 1
        End If
        ' The destination keeps the bounds the actor had when added; later moves do not update it.
        info.Destinations.Add(DirectCast(theActor, Element).Tag, theActor.Bounds)
    End Sub

    Private Sub RemoveActor(ByVal api As ActionProcessInfo, ByVal theActor As IActor)
        Dim info As AreaInfo = myAreaInfoMap(api)
        info.Destinations.Remove(DirectCast(theActor, Element).Tag)
        info.Actors.Remove(theActor)
        info.ActorDic.Remove(DirectCast(theActor, Element).Tag)
    End Sub

    Private ReadOnly Property ActorInCurrentArea() As AreaInfo
        Get
            ' Throws KeyNotFoundException once the primary actor's process has ended; Render and
            ' GlobalActor_Move check ContainsKey before using it.
            Return myAreaInfoMap(myPrimaryActorProcess)
        End Get
    End Property

    Private ReadOnly Property ActorInCurrentProcess() As AreaInfo
        Get
            Return myAreaInfoMap(CurrentThread.Process)
        End Get
    End Property

    Public Overrides Sub EndOfAction()
        ' Clearing the queue before the release makes the woken loader find it empty and leave its
        ' loop.
        SyncLock myLoadingTarget
            myLoadingTarget.Clear()
            myLoadingSignal.Release()
        End SyncLock

        RemoveHandler theHero.AreaChanged, AddressOf GlobalActor_AreaChanged
        RemoveHandler theHero.LocationChanged, AddressOf GlobalActor_LocationChanged

        Dim vehicle As Vehicle
        For Each vehicle In myVehicles
            RemoveHandler vehicle.AreaChanged, AddressOf GlobalActor_AreaChanged
            RemoveHandler vehicle.LocationChanged, AddressOf GlobalActor_LocationChanged
        Next

        MyBase.EndOfAction()
    End Sub

    '-----------------------------------------------------------------------------
    'コンストラクタ
    '-----------------------------------------------------------------------------
    Public Sub New(ByVal unreg As UnregisterActionCallback, _
                   ByVal parent As ScriptEngine, _
                   ByVal args As ScriptValue())
        ' The base engine starts the first process from Area.GlobalScriptInfo. That process gets
        ' an AreaInfo with no Area, and the party is registered as its first actor.
        MyBase.New(unreg, parent, Area.GlobalScriptInfo, args)

        theHero = Party.Global
        AddHandler theHero.LocationChanged, AddressOf GlobalActor_LocationChanged
        AddHandler theHero.AreaChanged, AddressOf GlobalActor_AreaChanged
        myPrimaryActor = theHero
        myPrimaryActorProcess = FirstProcess

        'FirstProcess の情報をつくる
        myAreaInfoMap.Add(FirstProcess, New AreaInfo())

        ' AddActor looks up the map entry created just above, so this order is required.
        AddActor(FirstProcess, theHero)

        myLoadingThread = New Thread(AddressOf BlockLoadingThreadProc)
        ' A background thread does not keep the application running after the main threads end.
        myLoadingThread.IsBackground = True
        myLoadingThread.Name = "Block Loading Thread"
        myLoadingThread.Start()
    End Sub

    Private Sub GlobalActor_Move(ByVal theActor As IGlobalActor)
        Dim loc As Cuboid = theActor.Bounds
        ' Events fire only when X and Y are both multiples of 32, so the partial positions
        ' ActionStepping sets mid-step raise nothing. Z is rounded down to a multiple of 5: bounds
        ' (96, 64, 12) raise tag & "Move" with the area tag, 3, 2 and 10.
        If loc.X.Source Mod 32 = 0 AndAlso loc.Y.Source Mod 32 = 0 Then
            Dim areaTag As String = String.Empty
            If theActor.Area IsNot Nothing Then
                areaTag = theActor.Area.Tag
            End If
            Dim x As Integer = loc.X.Source \ 32
            Dim y As Integer = loc.Y.Source \ 32
            Dim z As Integer = (loc.Z.Source \ 5) * 5
            CallEventHandler(DirectCast(theActor, Element).Tag & "Move", New ScriptValue() {areaTag, x, y, z})

            ' Only the primary actor goes on to loading and region events.
            If theActor IsNot myPrimaryActor Then
                Return
            End If

            LoadIt()

            ' Enter and Leave run only while the primary actor's process is not the first process.
            ' The primary actor's process may also already have ended.
            If myPrimaryActorProcess IsNot FirstProcess Then
                If Not myAreaInfoMap.ContainsKey(myPrimaryActorProcess) Then
                    Return
                End If

                Dim actorBounds As Cuboid = theActor.Bounds
                Dim boundsList As New List(Of IBounds)(256)
                ' The lists are copied first, so the loop is not affected if they change while it
                ' runs.
                boundsList.AddRange(ActorInCurrentArea.Actors.ToArray())
                boundsList.AddRange(ActorInCurrentArea.Zones.ToArray())

                Dim target As IBounds
                For Each target In boundsList
                    Dim targetTag As String = DirectCast(target, Element).Tag
                    ' Enter needs the bounds to contain the actor entirely, while Leave needs no
                    ' overlap at all. An actor partly inside keeps whichever state it had.
                    If Not ActorInCurrentArea.EnteringBounds.Contains(target) Then
                        If target.Bounds.Contains(actorBounds) Then
                            ActorInCurrentArea.EnteringBounds.Add(target)
                            CallEventHandler(targetTag & "Enter", New ScriptValue() {targetTag})
                        End If
                    ElseIf Not target.Bounds.IntersectsWith(actorBounds) Then
                        ActorInCurrentArea.EnteringBounds.Remove(target)
                        CallEventHandler(targetTag & "Leave", New ScriptValue() {targetTag})
                    End If
                Next

                ' Auto-ride is tested only while the party is primary. The first overlapping
                ' auto-ride vehicle in the current area raises "RideOn" & its tag, and the method
                ' stops there.
                If myPrimaryActor Is theHero Then
                    Dim vehicle As Vehicle
                    For Each vehicle In myVehicles
                        If vehicle.Area Is CurrentArea AndAlso vehicle.AutoRide Then
                            If vehicle.Bounds.IntersectsWith(theHero.Bounds) Then
                                CallEventHandler("RideOn" & vehicle.Tag, New ScriptValue() {})
                                Return
                            End If
                        End If
                    Next
                End If
            End If
        End If
    End Sub

    Private Sub GlobalActor_LocationChanged(ByVal sender As Object, ByVal e As EventArgs)
        GlobalActor_Move(DirectCast(sender, IGlobalActor))
    End Sub

    Private Sub GlobalActor_AreaChanged(ByVal sender As Object, ByVal e As EventArgs)
        GlobalActor_Move(DirectCast(sender, IGlobalActor))
    End Sub

    '-----------------------------------------------------------------------------
    '現在のエリア
    '-----------------------------------------------------------------------------
    Private ReadOnly Property CurrentArea() As Area
        Get
            ' Nothing when the primary actor is in no area.
            Return myPrimaryActor.Area
        End Get
    End Property

    Protected Overrides Sub EndProcess(ByVal api As ActionProcessInfo, ByVal result As ScriptValue)
        MyBase.EndProcess(api, result)

        ' Once the process ends its AreaInfo is dropped, so a later OpenArea for that area starts
        ' a new process.
        myAreaInfoMap.Remove(api)
    End Sub

    ''' <summary>
    ''' Puts every hero instance on the target's bounds with its facing and frame 0.
    ''' </summary>
    Public Shared Sub Collect(ByVal target As IActor)
        Dim hero As Hero
        For Each hero In AppActionEngine.GetHeroInstances()
            hero.SetLocation(target.Bounds)
            hero.Direction = target.Direction
            hero.Frame = 0
        Next
    End Sub

    Private Function OpenArea(ByVal theArea As Area, ByVal args As ScriptValue()) As Integer
        Dim entry As KeyValuePair(Of ActionProcessInfo, AreaInfo)
        ' If a process already holds this area, that process's id is returned and no new process
        ' starts.
        For Each entry In myAreaInfoMap
            If entry.Value.Area Is theArea Then
                ' The process id is the ActionProcessInfo hash code; Teleport matches processes by
                ' the same value.
                Return entry.Key.GetHashCode()
            End If
        Next

        Dim api As ActionProcessInfo = BeginProcess(theArea.ScriptInfo, args)

        Dim info As AreaInfo = New AreaInfo()
        myAreaInfoMap.Add(api, info)
        info.Area = theArea

        '新しい API ID を返す
        Return api.GetHashCode()
    End Function

    ''' <summary>
    ''' The process switches before the area is set, so work started by the area change already sees
    ''' the new process. An id matching no process leaves everything unchanged.
    ''' </summary>
    Private Sub Teleport(ByVal targetProcessId As Integer)
        Dim api As ActionProcessInfo
        For Each api In myAreaInfoMap.Keys
            If api.GetHashCode() = targetProcessId Then
                myPrimaryActorProcess = api
                myPrimaryActor.Area = myAreaInfoMap(api).Area
                Collect(myPrimaryActor)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sorting by texture id puts the pieces with the same id next to each other in a layer, so
    ''' Render can batch them.
    ''' </summary>
    Private Shared Function TextureOrdering(ByVal g1 As GeometryData, ByVal g2 As GeometryData) As Integer
        Return g1.T.Tex - g2.T.Tex
    End Function

    Public Overrides Sub Render(ByVal gd As IGraphicsDevice)
        Dim r As Renderer = DirectCast(gd, Renderer)

        Dim screenSize As Size = SystemInfo.Global.ScreenSize

        Dim thereList As List(Of GeometryData)
        Dim actorList As List(Of IActor)

        '描画するエリアの地形
        Dim layers()() As GeometryData

        '地形各層をスクロール量に応じ補正したリスト
        Dim layerList As List(Of List(Of GeometryData))

        '現在表示中のエリアがある場合
        If CurrentArea IsNot Nothing AndAlso myAreaInfoMap.ContainsKey(myPrimaryActorProcess) Then
            Dim actorLoc As Point = myPrimaryActor.Bounds.Location
            ' The view is the same rectangle LoadIt requests. Shift maps world to screen so the
            ' actor's tile sits in the centre: for 640×480 and an actor at (320, 256), shift is
            ' (304 - 320, 224 - 256) = (-16, -32).
            Dim viewBounds As Rectangle = New Rectangle(actorLoc.X + (32 - screenSize.Width) \ 2, _
                                                        actorLoc.Y + (32 - screenSize.Height) \ 2, _
                                                        screenSize.Width, screenSize.Height)
            Dim shift As Point = New Point((screenSize.Width - 32) \ 2 - actorLoc.X, _
                                           (screenSize.Height - 32) \ 2 - actorLoc.Y)

            'その層を取得
            Dim emptyZone() As Point = Nothing
            ' GetVisible also fills emptyZone with positions that get the background tile.
            layers = CurrentArea.GetVisible(viewBounds, emptyZone)
            For Each layer As GeometryData() In layers
                Array.Sort(Of GeometryData)(layer, AddressOf TextureOrdering)
            Next

            '画面に表示されているアクター
            actorList = New List(Of IActor)(ActorInCurrentArea.Actors)

            '乗り物
            Dim vehicle As Vehicle
            For Each vehicle In myVehicles
                If vehicle.Area Is CurrentArea AndAlso vehicle.Visible Then
                    actorList.Add(vehicle)

                    '陰影がある場合
                    If vehicle.ShadeMaterial <> 0 Then
                        ' The shade is a throwaway actor used only for this frame. It sits at the
                        ' vehicle's X and Y, one unit above the ground level under it, with a
                        ' height of 1.
                        Dim shade As Actor = New Actor("Shade", Nothing, New Cuboid(vehicle.Bounds.X, vehicle.Bounds.Y, _
                                                                         New Vector(GetGroundLevel(ActorInCurrentArea.Area, vehicle) + 1, 1)))
                        shade.TextureInfo = vehicle.TextureInfo
                        shade.SetMaterial(vehicle.ShadeMaterial)
                        actorList.Add(shade)
                    End If
                End If
            Next

            'プレイヤー
            If myPrimaryActor Is theHero AndAlso theHero.Area Is CurrentArea AndAlso theHero.Visible Then
                ' Hero instances are drawn only while the party itself is primary, so not while a
                ' vehicle is ridden.
                actorList.AddRange(AppActionEngine.GetHeroInstances())
            End If

            'アクターを配置する
            thereList = New List(Of GeometryData)(actorList.Count * 4)
            Dim actor As IActor
            ' Each material piece is copied to the actor's position plus the piece offset in tiles
            ' plus actor.Offset, and inherits the capsule's M.
            For Each actor In actorList
                If actor.Visible Then
                    Dim capsule As GeometryData = actor.GetGeometry()
                    Dim geo As GeometryData
                    For Each geo In actor.GetMaterial()
                        Dim copy As GeometryData = New GeometryData(capsule.R)
                        With copy
                            .X = capsule.X + geo.X * 32 + actor.Offset.X
                            .Y = capsule.Y + geo.Y * 32 + actor.Offset.Y
                            .Z = capsule.Z + geo.Z
                            .M = capsule.M
                            .T = geo.T
                        End With
                        thereList.Add(copy)
                    Next
                End If
            Next

            'アクター全体をユークリッド順にソート
            thereList.Sort(AddressOf Area.EuclidOrdering)

            '地形の各層をスクロール量に応じ補正したリストをつくる
            layerList = New List(Of List(Of GeometryData))(layers.Length)
            Dim z As Integer
            For z = 0 To layers.Length - 1
                layerList.Add(New List(Of GeometryData)(layers(z)))
            Next z

            'その層に配置する
            For z = 0 To thereList.Count - 1
                ' A piece's Z is used directly as a layer index, so it must lie within 0 to
                ' layers.Length - 1.
                layerList(thereList(z).Z).Add(thereList(z))
            Next

            Dim texId As Integer = 0
            Dim texXList As New List(Of Single)()
            Dim texYList As New List(Of Single)()
            Dim texInfo As TextureInfo = CurrentArea.TextureInfo
            ' tw is the number of 32-pixel tiles per texture row. A tile id t maps to source X
            ' ((|t| - 1) Mod tw) * 32 and Y ((|t| - 1) \ tw) * 32: for tw 8 and t 11 that is (64,
            ' 32). The width passed is Sign(t) * 32, so a negative id passes -32.
            Dim tw As Integer = texInfo.Size.Width \ 32
            r.SetTexture(texInfo)

            '背景の地形に陰影がある場合
            Dim geoBG As GeometryData = CurrentArea.GetBGGeometry()
            ' The background tile is drawn at each position in emptyZone before any layer.
            If geoBG.T.Tex <> 0 Then
                texId = geoBG.T.Tex
                For z = 0 To emptyZone.Length - 1
                    texXList.Add(emptyZone(z).X + shift.X)
                    texYList.Add(emptyZone(z).Y + shift.Y)
                Next
                r.RenderBatch(texXList.ToArray(), texYList.ToArray(), _
                              Math.Sign(texId) * 32, 32, _
                              ((Math.Abs(texId) - 1) Mod tw) * 32, _
                              ((Math.Abs(texId) - 1) \ tw) * 32)
                texId = 0
                texXList.Clear()
                texYList.Clear()
            End If

            'レイヤーの数ぶん逐次
            Dim ly, i As Integer
            Dim v As GeometryData
            ' Positions build up while the texture sheet and id stay the same. A change flushes
            ' them, with RenderBatch for several or Render for one; id 0 is never drawn, and
            ' pieces without a TextureInfo are skipped.
            For ly = 0 To layerList.Count - 1
                'ひとつの層に含まれる板ポリゴンを描画する
                For i = 0 To layerList(ly).Count - 1
                    v = layerList(ly)(i)
                    If v.R.TextureInfo Is Nothing Then
                        Continue For
                    ElseIf texInfo IsNot v.R.TextureInfo Then
                        If texId <> 0 Then
                            If texXList.Count > 1 Then
                                r.RenderBatch(texXList.ToArray(), texYList.ToArray(), _
                                        Math.Sign(texId) * 32, 32, _
                                        ((Math.Abs(texId) - 1) Mod tw) * 32, _
                                        ((Math.Abs(texId) - 1) \ tw) * 32)
                            Else
                                r.Render(texXList(0), texYList(0), _
                                        Math.Sign(texId) * 32, 32, _
                                        ((Math.Abs(texId) - 1) Mod tw) * 32, _
                                        ((Math.Abs(texId) - 1) \ tw) * 32)
                            End If
                        End If
                        texXList.Clear()
                        texYList.Clear()
                        texId = v.T.Tex
                        r.ResetTexture()
                        texInfo = v.R.TextureInfo
                        tw = texInfo.Size.Width \ 32
                        r.SetTexture(texInfo)
                    End If
                    If v.T.Tex <> texId Then
                        If texId <> 0 Then
                            If texXList.Count > 1 Then
                                r.RenderBatch(texXList.ToArray(), texYList.ToArray(), _
                                        Math.Sign(texId) * 32, 32, _
                                        ((Math.Abs(texId) - 1) Mod tw) * 32, _
                                        ((Math.Abs(texId) - 1) \ tw) * 32)
                            Else
                                r.Render(texXList(0), texYList(0), _
                                        Math.Sign(texId) * 32, 32, _
                                        ((Math.Abs(texId) - 1) Mod tw) * 32, _
                                        ((Math.Abs(texId) - 1) \ tw) * 32)
                            End If
                        End If
                        texXList.Clear()
                        texYList.Clear()
                        texId = v.T.Tex
                    End If
                    texXList.Add(v.X + shift.X)
                    ' Each height step of 5 lifts the piece half a tile: Z 10 gives 32 * 2 \ 2 =
                    ' 32 pixels up.
                    texYList.Add(v.Y - 32 * (v.Z \ 5) \ 2 + shift.Y)
                Next i
                ' The last run of each layer is flushed, and texId resets so the next layer starts
                ' a fresh run while keeping the current sheet.
                If texXList.Count > 0 Then
                    If texId <> 0 Then
                        If texXList.Count > 1 Then
                            r.RenderBatch(texXList.ToArray(), texYList.ToArray(), _
                                    Math.Sign(texId) * 32, 32, _
                                    ((Math.Abs(texId) - 1) Mod tw) * 32, _
                                    ((Math.Abs(texId) - 1) \ tw) * 32)
                        Else
                            r.Render(texXList(0), texYList(0), _
                                    Math.Sign(texId) * 32, 32, _
                                    ((Math.Abs(texId) - 1) Mod tw) * 32, _
                                    ((Math.Abs(texId) - 1) \ tw) * 32)
                        End If
                    End If
                    texXList.Clear()
                    texYList.Clear()
                    texId = 0
                End If
            Next ly
            r.ResetTexture()
            texInfo = Nothing
        End If

        ' Lights, images, info windows, the base engine and all processes are drawn even when no
        ' area is shown.
        ApplyLight(r)

        RenderImages(r)

        RenderInfoWindows(r)

        '情報表示のためのウィンドウを表示
        MyBase.Render(r)

        'すべてのプロセスのレンダリングをおこなう
        RenderAllProcess(r)
    End Sub

    ''' <summary>
    ''' Copies each material piece to the actor's position plus shift, with Z snapped down to a
    ''' multiple of 5 and M set to the actor's hash code. moverFloor and moverCeiling return the
    ''' lowest and highest snapped Z; they start at 99 and 0, so an actor with no pieces leaves the
    ''' floor at 99.
    ''' </summary>
    Private Shared Function GetActorGeometry(ByVal theActor As IActor, ByVal shift As Size, _
                                             ByRef moverFloor As Integer, ByRef moverCeiling As Integer) As IList(Of GeometryData)
        moverCeiling = 0
        moverFloor = 99

        Dim actorList As New List(Of GeometryData)(4)
        Dim capsule As GeometryData = theActor.GetGeometry()
        For Each geo As GeometryData In theActor.GetMaterial()
            Dim copy As GeometryData = New GeometryData(capsule.R)
            With copy
                .X = capsule.X + geo.X * 32 + shift.Width
                .Y = capsule.Y + geo.Y * 32 + shift.Height
                .Z = ((capsule.Z + geo.Z) \ 5) * 5
                .M = DirectCast(theActor, Element).GetHashCode()
                .T = geo.T
            End With
            moverCeiling = Math.Max(copy.Z, moverCeiling)
            moverFloor = Math.Min(copy.Z, moverFloor)
            actorList.Add(copy)
        Next
        Return actorList
    End Function

    ''' <summary>
    ''' Shifts the pieces one tile in the given direction: Down adds 32 to Y and Up subtracts it.
    ''' Any other direction gives no shift.
    ''' </summary>
    Private Shared Function GetActorGeometry(ByVal theActor As IActor, ByVal vec As Direction, _
                                             ByRef moverFloor As Integer, ByRef moverCeiling As Integer) As IList(Of GeometryData)
        ' Right and Left shift X by 32 in the same way.
        Dim moved As Size
        Select Case vec
            Case Direction.Down : moved.Height = 32
            Case Direction.Up : moved.Height = -32
            Case Direction.Right : moved.Width = 32
            Case Direction.Left : moved.Width = -32
        End Select

        Return GetActorGeometry(theActor, moved, moverFloor, moverCeiling)
    End Function

    Private Function GetAroundActors(ByVal center As IActor) As IActor()
        ' movedArray(0) is the tile faced. movedArray(1) stays zero and so tests the actor's own
        ' tile.
        Dim movedArray() As Size = New Size(1) {}
        Select Case center.Direction
            Case Direction.Down : movedArray(0).Height = 32
            Case Direction.Up : movedArray(0).Height = -32
            Case Direction.Right : movedArray(0).Width = 32
            Case Direction.Left : movedArray(0).Width = -32
        End Select
        Dim result As List(Of IActor) = New List(Of IActor)(4)
        Dim i As Integer
        For i = 0 To 1
            Dim floor As Integer = 0
            Dim ceiling As Integer = 0
            Dim centerList As IList(Of GeometryData) = _
                    GetActorGeometry(center, movedArray(i), floor, ceiling)
            Dim actor As IActor
            For Each actor In ActorInCurrentProcess.Actors
                If actor IsNot center Then
                    Dim actorGeo As GeometryData
                    For Each actorGeo In GetActorGeometry(actor, Size.Empty, floor, ceiling)
                        Dim geo As GeometryData
                        For Each geo In centerList
                            ' GoTo leaves both inner loops at the first overlapping piece, so an
                            ' actor is added at most once per pass.
                            If New Cuboid(geo).IntersectsWith(New Cuboid(actorGeo)) Then
                                result.Add(actor)
                                GoTo NEXT_ACTOR
                            End If
                        Next geo
                    Next actorGeo
                End If

NEXT_ACTOR:
            Next actor
        Next i
        Return result.ToArray()
    End Function

    ''' <summary>
    ''' From each of the actor's lowest pieces, scans down in steps of 5 and returns the first
    ''' height with terrain. A floor of 15 checks 15, 10, 5 and 0; the result is 0 when nothing is
    ''' found.
    ''' </summary>
    Private Function GetGroundLevel(ByVal theArea As Area, ByVal theActor As IActor) As Integer
        Dim moverCeiling As Integer = 0
        Dim moverFloor As Integer = 99
        Dim moverGeo As GeometryData
        For Each moverGeo In GetActorGeometry(theActor, Size.Empty, moverFloor, moverCeiling)
            If moverGeo.Z = moverFloor Then
                Dim z As Integer
                For z = moverFloor To 0 Step -5
                    If theArea.GetThere(moverGeo.X, moverGeo.Y, z) IsNot Nothing Then
                        Return z
                    End If
                Next z
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Returns True when an actor piece with overlapping collision bits sits at a piece's place,
    ''' False when actors are met but none block, and Nothing when no actor is there. The party,
    ''' every vehicle and the calling process's actors are tested, minus the mover itself.
    ''' </summary>
    Private Function CheckCollisionWithActor(ByVal theActor As IActor, ByVal moverGeo As IList(Of GeometryData), _
                                             ByRef thereActor As IActor) As Boolean?
        thereActor = Nothing

        Dim actors As New List(Of IActor)(100)
        actors.Add(theHero)
        actors.AddRange(myVehicles.ToArray())
        actors.AddRange(ActorInCurrentProcess.Actors)
        actors.Remove(theActor)
        Dim g As GeometryData
        Dim actor As IActor
        Dim x, y, z, t As Integer
        Dim thereGeo As GeometryData
        For Each g In moverGeo
            x = g.X
            y = g.Y
            z = g.Z
            t = g.T.C
            For Each actor In actors
                thereGeo = actor.GetGeometry()
                Dim localGeo As GeometryData
                For Each localGeo In actor.GetMaterial()
                    Dim localX As Integer = thereGeo.X + localGeo.X * 32
                    ' Two pieces meet when their X and Y are each less than 32 apart and their
                    ' snapped heights are equal.
                    If localX < x + 32 AndAlso x < localX + 32 Then
                        Dim localY As Integer = thereGeo.Y + localGeo.Y * 32
                        If localY < y + 32 AndAlso y < localY + 32 Then
                            Dim localZ As Integer = ((thereGeo.Z + localGeo.Z) \ 5) * 5
                            If localZ = z Then
                                thereActor = actor
                                ' Bits 3 and 4 share nothing, so the mover moves on to the next
                                ' actor; bits 3 and 2 share bit 2, so the mover is blocked.
                                If (t And localGeo.T.C) = 0 Then
                                    Exit For
                                Else
                                    Return True
                                End If
                            End If
                        End If
                    End If
                Next localGeo
            Next actor
        Next g
        If thereActor IsNot Nothing Then
            Return False
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns True when blocked. Each lowest piece scans down to the highest ground found so far;
    ''' the ground found there sets groundLevel, thereGeo and whether its bits let the piece
    ''' through. No ground at all means blocked; with ignoreCollision set, any ground means not
    ''' blocked.
    ''' </summary>
    Private Function CheckGroundCollision(ByVal theArea As Area, ByVal theActor As IActor, _
                         ByVal ignoreCollision As Boolean, ByRef thereGeo As GeometryData) As Boolean
        Dim moverCeiling As Integer = 0
        Dim moverFloor As Integer = 99
        Dim moverGeo As IList(Of GeometryData) = GetActorGeometry(theActor, Size.Empty, moverFloor, moverCeiling)
        '地面の高さを求める
        Dim groundLevel As Integer = 0
        Dim result As Boolean = False
        Dim moverGeo1 As GeometryData
        Dim z As Integer
        For Each moverGeo1 In moverGeo
            If moverGeo1.Z = moverFloor Then
                For z = moverFloor To 0 Step -5
                    If z >= groundLevel Then
                        Dim geo As GeometryData = theArea.GetThere(moverGeo1.X, moverGeo1.Y, z)
                        If geo IsNot Nothing Then
                            thereGeo = geo
                            groundLevel = z
                            result = ignoreCollision Or (geo.T.C And moverGeo1.T.C) = 0
                            Exit For
                        End If
                    End If
                Next z
            End If
        Next
        If Not ignoreCollision Then
            For Each moverGeo1 In moverGeo
                ' GeometryData is a reference type, so this lowers the listed pieces themselves to
                ' ground level before the actor test.
                moverGeo1.Z += (groundLevel - moverFloor)
            Next

            Dim theRecentCollidedActor As IActor = Nothing
            Dim actorResult As Boolean? = CheckCollisionWithActor(theActor, moverGeo, theRecentCollidedActor)
            ' An actor verdict overrides the terrain verdict; terrain decides only when no actor
            ' is met.
            If actorResult.HasValue Then
                Return actorResult.Value
            Else
                Return Not result
            End If
        Else
            Return Not result
        End If
    End Function

    ''' <summary>
    ''' Returns True when the step in direction vec is blocked, setting thereZ to the height the
    ''' actor would stand at. Every piece needs terrain at height 0 on the target tile. Ground is
    ''' then sought one unit up, level or one unit down, followed by a headroom test and an actor
    ''' test at the landing height.
    ''' </summary>
    Private Function CheckCollision(ByVal theArea As Area, ByVal theActor As IActor, ByVal vec As Direction, _
                    ByRef thereActor As IActor, ByRef thereZ As Integer) As Boolean
        Dim moverCeiling As Integer = 0
        Dim moverFloor As Integer = 99
        Dim moverGeo As IList(Of GeometryData) = GetActorGeometry(theActor, vec, moverFloor, moverCeiling)
        Dim result As Boolean
        thereActor = Nothing
        thereZ = 0

        '空気の中には行けない
        Dim moverGeo1 As GeometryData
        Dim geo As GeometryData
        For Each moverGeo1 In moverGeo
            geo = theArea.GetThere(moverGeo1.X, moverGeo1.Y, 0)
            If geo Is Nothing Then
                ' A target without terrain at height 0 blocks the step.
                Return True
            End If
        Next

        '行ける
        result = False

        '浮遊型の乗り物でない場合
        If Not TypeOf (theActor) Is Vehicle OrElse Not DirectCast(theActor, Vehicle).IsHover Then
            '足場探し
            For Each moverGeo1 In moverGeo
                ' Only the lowest pieces look for footing. The first of floor + 5, floor and floor
                ' - 5 with terrain is taken, and the highest over all pieces wins: a floor of 10
                ' with terrain at 15 gives thereZ 15. Without any footing the result stays False,
                ' so the step is blocked.
                If moverGeo1.Z = moverFloor Then
                    '地面の高さを求める
                    For Each z As Integer In New Integer() {moverGeo1.Z + 5, _
                            moverGeo1.Z, moverGeo1.Z - 5}
                        If z >= thereZ Then
                            geo = theArea.GetThere(moverGeo1.X, moverGeo1.Y, z)
                            If geo IsNot Nothing Then
                                thereZ = Math.Max(thereZ, z)
                                result = True
                                Exit For
                            End If
                        End If
                    Next z
                End If
            Next
        Else
            ' A hovering vehicle keeps its current floor and needs no footing.
            thereZ = moverFloor
            result = True
        End If

        '空きスペースの天井があった場合だめなので再チェック
        If result Then
            ' Terrain in the five heights starting at the piece's height above the actor's floor
            ' plus thereZ blocks the step when its collision bits overlap the piece's.
            For Each moverGeo1 In moverGeo
                Dim z As Integer
                For z = moverGeo1.Z - moverFloor + thereZ To moverGeo1.Z - moverFloor + thereZ + 4
                    geo = theArea.GetThere(moverGeo1.X, moverGeo1.Y, z)
                    If geo IsNot Nothing Then
                        If (geo.T.C And moverGeo1.T.C) <> 0 Then
                            result = False
                            Exit For
                        End If
                    End If
                Next z
            Next
        End If

        ' The pieces are moved to the landing height so the actor test compares at the height the
        ' actor would end on.
        For Each moverGeo1 In moverGeo
            moverGeo1.Z += (thereZ - moverFloor)
        Next

        Dim actorResult As Boolean? = CheckCollisionWithActor(theActor, moverGeo, thereActor)
        If actorResult.HasValue Then
            Return actorResult.Value
        Else
            Return Not result
        End If
    End Function
End Class
