' Provides script commands that start a battle and, inside it, place enemy sprites in a row on
' screen, keep a battle log window and shake the display. BattleEngineStarter gives a host script
' engine the Battle and ReloadScript commands. Battle parses the battle module into a shared field
' if none is loaded, then registers a new BattleEngine as a thread action of that host. The
' BattleEngine gives the battle script its own command map to add fighters, reserve and free
' screen slots, relocate them and drive the log. The order of myEnemyIds sets draw order,
' relocation order and the index that GetEnemyIndex reports. ActionShake writes the shake offset
' that Render applies to the info windows each frame.
Imports System.Runtime.InteropServices
Imports GameEngine
Imports BWV1048
Imports System.Drawing
Public Class BattleEngineStarter
    Implements IHasCommand

    ''' <summary>
    ''' Set through SetTarget; cmdBattle uses it as both the parent engine and the owner of the
    ''' unregister callback, so Battle fails while it is still Nothing.
    ''' </summary>
    Private myTarget As ScriptEngine = Nothing
    Private Sub SetTarget(ByVal obj As GameEngine.ScriptEngine) Implements GameEngine.IHasCommand.SetTarget
        myTarget = obj
    End Sub

    Private Function cmdReloadScript(ByVal params() As ScriptValue) As ScriptValue
        ' Re-parses and replaces the shared module every time it is called. A BattleEngine that is
        ' already running took the old module in its constructor and keeps using it.
        ActionInBattle.BattleEngine.SetScript(ParseModule(CombinePath("Battle", "Battle")))
        Return String.Empty
    End Function

    ''' <summary>
    ''' Loads the battle script on first use and runs it as a thread action of the calling engine,
    ''' so the calling script receives the battle script's Main result.
    ''' </summary>
    Private Function cmdBattle(ByVal params() As ScriptValue) As ScriptValue
        If Not ActionInBattle.BattleEngine.HasScript Then
            ActionInBattle.BattleEngine.SetScript(ParseModule(CombinePath("Battle", "Battle")))
        End If
        ' The Battle command's params become the battle engine's arguments.
        myTarget.RegisterThreadAction(New ActionInBattle.BattleEngine(AddressOf myTarget.UnregisterThreadAction, myTarget, params))
        Return String.Empty
    End Function

    Private Function GetCommandMap() As System.Collections.Generic.IDictionary(Of String, CommandImpl) Implements GameEngine.IHasCommand.GetCommandMap
        Dim result As New Dictionary(Of String, CommandImpl)
        result.Add("Battle", AddressOf cmdBattle)
        result.Add("ReloadScript", AddressOf Me.cmdReloadScript)
        Return result
    End Function
End Class
Namespace ActionInBattle
Public Class BattleEngine
    Inherits AppActionEngine
    ''' <summary>
    ''' Screen slot for one enemy: Bounds is both where its texture is drawn and the box that
    ''' placement checks for overlap. Visible hides only the texture, not the slot.
    ''' </summary>
    Private Class RenderingInfo
        Public TextureInfo As TextureInfo
        Public Visible As Boolean = True
        Public Bounds As Rectangle = Rectangle.Empty
    End Class

    ''' <summary>
    ''' Shared by every BattleEngine and read once in each constructor, so it must be set before an
    ''' instance is built.
    ''' </summary>
    Private Shared myScriptInfo As ModuleInfo = Nothing

    Public Shared Sub SetScript(ByVal info As ModuleInfo)
        myScriptInfo = info
    End Sub

    Public Shared Function HasScript() As Boolean
        Return Not myScriptInfo Is Nothing
    End Function

    Public Sub New(ByVal unreg As UnregisterActionCallback, ByVal parent As ScriptEngine, ByVal ParamArray args As ScriptValue())
        MyBase.New(unreg, parent, myScriptInfo, args)
        myEnemyIds = New List(Of Integer)
        myEnemyRenderingInfo = New Dictionary(Of Integer, RenderingInfo)
        ' Four log lines across the top of the screen.
        battleInfo = New ActionLogInfoWindow(New Rectangle(16, 16, SystemInfo.Global.ScreenSize.Width - 32, 80), 4)
    End Sub

    ''' <summary>
    ''' Enemy ids in battle order. Rendering info is kept apart, keyed by id, so an enemy can stay a
    ''' fighter with no slot (after FreeSpace); GetRis then skips it.
    ''' </summary>
    Private myEnemyIds As List(Of Integer)
    Private myEnemyRenderingInfo As Dictionary(Of Integer, RenderingInfo)
    ''' <summary>
    ''' False until ShowInfo is called; Render draws the log only while this is True.
    ''' </summary>
    Private battleInfoVisible As Boolean
    ''' <summary>
    ''' Registers the fighter with the base engine and records its id as an enemy; heroes are listed
    ''' through GetHeros instead.
    ''' </summary>
    Private Function AddEnemy(ByVal who As Enemy) As Integer
        Dim result As Integer = AddFighter(who)
        myEnemyIds.Add(result)
        Return result
    End Function

    ''' <summary>
    ''' Drops the id from the enemy list and the base engine; its rendering entry is left and only
    ''' FreeSpace removes it.
    ''' </summary>
    Private Sub RemoveEnemy(ByVal id As Integer)
        myEnemyIds.Remove(id)
        RemoveFighter(id)
    End Sub

    ''' <summary>
    ''' Collects rendering info in myEnemyIds order and skips ids with no entry. The stored objects
    ''' are returned, so setting Bounds on them changes the dictionary entries.
    ''' </summary>
    Private Function GetRis() As RenderingInfo()
        Dim result As New List(Of RenderingInfo)(myEnemyRenderingInfo.Count)
        Dim id As Integer
        Dim ri As RenderingInfo
        For Each id In myEnemyIds
            ri = Nothing
            If myEnemyRenderingInfo.TryGetValue(id, ri) Then
                result.Add(ri)
            End If
        Next
        Return result.ToArray
    End Function
    Private myShake As Size
    Public Overrides Sub EndOfAction()
        ' Ends the log window's action before the base engine ends its own.
        If Not battleInfo Is Nothing Then
            battleInfo.EndOfAction()
        End If
        MyBase.EndOfAction()
    End Sub

    Public Overrides Sub Render(ByVal gd As GameEngine.IGraphicsDevice)
        ' Implicit narrowing conversion: the device passed in must be a Renderer or the conversion
        ' throws.
        Dim sgd As Renderer = gd
        ApplyLight(sgd)
        For Each ri In GetRis()
            Dim rect As Rectangle = ri.Bounds
            ' The translucent box is painted even for hidden enemies, so their reserved slot still
            ' shows.
            sgd.Paint(rect, Color.FromArgb(64, Color.White))
            If ri.Visible Then
                sgd.SetTexture(ri.TextureInfo)
                ' Finally resets the texture even if drawing throws, so later draws do not inherit
                ' the enemy texture.
                Try
                    sgd.Render(rect.X, rect.Y, rect.Width, rect.Height, 0, 0)
                Finally
                    sgd.ResetTexture()
                End Try
            End If
        Next
        ' Applied every frame; once ActionShake sets Size.Empty the windows get a zero offset.
        OffsetInfoWindows(New Point(myShake.Width, myShake.Height))
        RenderImages(sgd)
        RenderInfoWindows(sgd)
        If battleInfoVisible Then
            battleInfo.Offset(New Point(myShake.Width, myShake.Height))
            battleInfo.Render(sgd)
        End If
        MyBase.Render(sgd)
        RenderAllProcess(sgd)
    End Sub

    ''' <summary>
    ''' Packs slots left to right with no gaps in list order, then centres the row; Y is untouched.
    ''' Example on an 800 wide screen with widths 100 and 150: slots become 0–100 and 100–250, the
    ''' spare width is 550, half is 275, so the row spans 275–525.
    ''' </summary>
    Private Sub RelocateEnemies()
        Dim r() As RenderingInfo = GetRis()
        If r.Length > 0 Then
            Dim rect As Rectangle = r(0).Bounds
            rect.X = 0
            r(0).Bounds = rect
            Dim i As Integer
            For i = 0 To r.Length - 2
                Dim prevRect As Rectangle = r(i).Bounds
                Dim nextRect As Rectangle = r(i + 1).Bounds
                nextRect.X = prevRect.Right
                r(i + 1).Bounds = nextRect
            Next
            Dim width As Integer = SystemInfo.Global.ScreenSize.Width - r(r.Length - 1).Bounds.Right
            ' Integer division leaves any odd pixel on the right side.
            Dim w As Integer = width \ 2
            For Each ri In r
                Dim bounds As Rectangle = ri.Bounds
                bounds.Offset(w, 0)
                ri.Bounds = bounds
            Next
        End If
    End Sub

    ''' <summary>
    ''' Tries boxes of size s from x 0 in 16 pixel steps and returns the first one that overlaps no
    ''' placed slot. The bottom sits at two thirds of the screen height: with height 600 and s
    ''' height 120, Y is 400 - 120 = 280. Returns Rectangle.Empty when the box would cross the right
    ''' edge; callers treat that as no room.
    ''' </summary>
    Private Function GetNewEnemyBounds(ByVal s As Size) As Rectangle
        Dim r() As RenderingInfo = GetRis()
        Dim result As New Rectangle(Point.Empty, s)
        result.Y = SystemInfo.Global.ScreenSize.Height * 2 \ 3 - s.Height
        Dim rs As New List(Of Rectangle)(r.Length)
        For Each ri In r
            rs.Add(ri.Bounds)
        Next
        Const OFFSET As Integer = 16
        ' The whole box must fit, so a texture wider than the screen never gets a spot.
        While result.Right <= SystemInfo.Global.ScreenSize.Width
            ' This flag stays True only when no placed enemy overlaps the
            ' candidate box. A True result is what makes the spot usable.
            Dim isFree As Boolean = True
            For Each rc In rs
                If rc.IntersectsWith(result) Then
                    isFree = False
                    Exit For
                End If
            Next
            If isFree Then
                Return result
            Else
                result.Offset(OFFSET, 0)
            End If
        End While
        Return Rectangle.Empty
    End Function
    Private Function cmdAddEnemy(ByVal params() As ScriptValue) As ScriptValue
        ' The template is looked up by name; the fighter that is registered is what Duplicate
        ' returns, while the texture for sizing and drawing comes from the template.
        Dim enemy As Enemy = ElementArray(Of Enemy).Global(params(0).AsString)
        Dim r As Rectangle = GetNewEnemyBounds(enemy.TextureInfo.Size)
        ' Space is searched before the fighter is added, so when no spot fits, nothing is added
        ' and 0 is returned.
        If r <> Rectangle.Empty Then
            Dim ri As New RenderingInfo
            ri.TextureInfo = enemy.TextureInfo
            ri.Bounds = r
            ri.Visible = True
            Dim result As Integer = AddEnemy(enemy.Duplicate(enemy.Tag))
            myEnemyRenderingInfo.Add(result, ri)
            Return result
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Gives a slot to an existing fighter id that has none yet. Returns False both when the id
    ''' already has a slot and when no spot fits.
    ''' </summary>
    Private Function cmdAllocateSpace(ByVal params() As ScriptValue) As ScriptValue
        Dim id As Integer = params(0).AsInt32
        If Not myEnemyRenderingInfo.ContainsKey(id) Then
            Dim enemy As Fighter = GetFighter(id)
            Dim r As Rectangle = GetNewEnemyBounds(enemy.TextureInfo.Size)
            If r <> Rectangle.Empty Then
                Dim ri As New RenderingInfo
                ri.TextureInfo = enemy.TextureInfo
                ri.Bounds = r
                ri.Visible = True
                myEnemyRenderingInfo.Add(id, ri)
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Private Function cmdFreeSpace(ByVal params() As ScriptValue) As ScriptValue
        ' Drops only the slot; the id stays in the enemy lists but is no longer drawn or placed.
        ' An unknown id is ignored.
        myEnemyRenderingInfo.Remove(params(0).AsInt32)
        Return String.Empty
    End Function

    Private Function cmdGetAllList(ByVal params() As ScriptValue) As ScriptValue
        ' Heroes first, then enemies in battle order; 16 is only the starting capacity.
        Dim result As New List(Of ScriptValue)(16)
        Dim hero As Integer
        For Each hero In GetHeros()
            result.Add(hero)
        Next
        Dim mon As Integer
        For Each mon In myEnemyIds
            result.Add(mon)
        Next
        Return New ScriptValue(result)
    End Function

    Private Function cmdGetEnemyList(ByVal params() As ScriptValue) As ScriptValue
        Dim result As New List(Of ScriptValue)(myEnemyIds.Count)
        Dim index As Integer
        For index = 0 To myEnemyIds.Count - 1
            result.Add(myEnemyIds(index))
        Next
        Return New ScriptValue(result)
    End Function

    ''' <summary>
    ''' Returns the 1-based position of the last argument in the enemy list, or 0 if it is not
    ''' found. Example: enemies [7, 9] and argument 9 give 2.
    ''' </summary>
    Private Function cmdGetEnemyIndex(ByVal params() As ScriptValue) As ScriptValue
        Dim result As Integer = 0
        Dim find As Integer = params(params.Length - 1).AsInt32
        Dim index As Integer
        For index = 0 To myEnemyIds.Count - 1
            If myEnemyIds(index) = find Then
                result = index + 1
                Exit For
            End If
        Next
        Return result
    End Function

    Private Function cmdRelocate(ByVal params() As ScriptValue) As ScriptValue
        RelocateEnemies()
        Return String.Empty
    End Function
    Private Function cmdShowInfo(ByVal params() As ScriptValue) As ScriptValue
        battleInfoVisible = True
        Return String.Empty
    End Function

    Private Function cmdHideInfo(ByVal params() As ScriptValue) As ScriptValue
        battleInfoVisible = False
        Return String.Empty
    End Function
    Private Function cmdAddInfo(ByVal params() As ScriptValue) As ScriptValue
        battleInfo.Append(params(0).AsString)
        Return String.Empty
    End Function
    Private Function cmdClearInfo(ByVal params() As ScriptValue) As ScriptValue
        battleInfo.Clear()
        Return String.Empty
    End Function
    Private Function cmdPopInfo(ByVal params() As ScriptValue) As ScriptValue
        battleInfo.Pop()
        Return String.Empty
    End Function
    Private Function cmdShowEnemy(ByVal params() As ScriptValue) As ScriptValue
        ' The dictionary indexer throws KeyNotFoundException for an id with no slot, such as after
        ' FreeSpace; HideEnemy behaves the same.
        myEnemyRenderingInfo(params(0).AsInt32).Visible = True
        Return String.Empty
    End Function
    Private Function cmdHideEnemy(ByVal params() As ScriptValue) As ScriptValue
        myEnemyRenderingInfo(params(0).AsInt32).Visible = False
        Return String.Empty
    End Function
    Private battleInfo As ActionLogInfoWindow

    ''' <summary>
    ''' Holds the script thread while the windows are offset by the given size, flipping the
    ''' direction every 50 ms, then puts them back.
    ''' </summary>
    Private Class ActionShake
        Inherits Action
        ''' <summary>
        ''' Writes the outer engine's private myShake directly, which a nested class may do.
        ''' </summary>
        Private myEngine As BattleEngine
        Private mySize As Size
        Private myDuration As TimeSpan
        Private myElapsed As TimeSpan = TimeSpan.Zero
        Public Sub New(ByVal unreg As UnregisterActionCallback, ByVal engine As BattleEngine, ByVal s As Size, ByVal t As TimeSpan)
            MyBase.New(unreg)
            myEngine = engine
            mySize = s
            myDuration = t
        End Sub
        Public Overrides Sub Tick(ByVal delta As System.TimeSpan)
            myElapsed += delta
            If myElapsed < myDuration Then
                ' CLng rounds elapsed milliseconds; then 0–49 ms gives the plus offset, 50–99 the
                ' minus offset, 100–149 plus again.
                If (CLng(myElapsed.TotalMilliseconds) \ 50) Mod 2 = 0 Then
                    myEngine.myShake = mySize
                Else
                    myEngine.myShake = New Size(-mySize.Width, -mySize.Height)
                End If
            Else
                ' The offset is reset before ending so the last frame does not stay shifted; a
                ' zero duration ends on the first tick.
                myEngine.myShake = Size.Empty
                EndOfAction()
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Shake(x, y, milliseconds)
    ''' </summary>
    Private Function cmdShake(ByVal params() As ScriptValue) As ScriptValue
        ' Arguments are read as integers: x and y offsets, then duration in milliseconds.
        RegisterThreadAction(New ActionShake(AddressOf UnregisterThreadAction, Me, New Size(params(0).AsInt32, params(1).AsInt32), TimeSpan.FromMilliseconds(params(2).AsInt32)))
        Return String.Empty
    End Function

    Protected Overrides Function GetCommandMap() As System.Collections.Generic.IDictionary(Of String, CommandImpl)
        ' Copies the base commands first; Dictionary.Add throws if the base map already has one of
        ' these names.
        Dim result As New Dictionary(Of String, CommandImpl)(MyBase.GetCommandMap)
        result.Add("AddEnemy", AddressOf cmdAddEnemy)
        result.Add("AllocateSpace", AddressOf cmdAllocateSpace)
        result.Add("FreeSpace", AddressOf cmdFreeSpace)
        result.Add("GetAllList", AddressOf cmdGetAllList)
        result.Add("GetEnemyList", AddressOf cmdGetEnemyList)
        result.Add("GetEnemyIndex", AddressOf cmdGetEnemyIndex)
        result.Add("Relocate", AddressOf cmdRelocate)
        result.Add("ShowInfo", AddressOf cmdShowInfo)
        result.Add("HideInfo", AddressOf cmdHideInfo)
        result.Add("AddInfo", AddressOf cmdAddInfo)
        result.Add("ClearInfo", AddressOf cmdClearInfo)
        result.Add("PopInfo", AddressOf cmdPopInfo)
        result.Add("ShowEnemy", AddressOf cmdShowEnemy)
        result.Add("HideEnemy", AddressOf cmdHideEnemy)
        result.Add("Shake", AddressOf cmdShake)
        Return result
    End Function

    Public Overrides Sub Tick(ByVal delta As System.TimeSpan)
        ' Advances the processes that RenderAllProcess draws, then the base engine.
        TickAllProcess(delta)
        MyBase.Tick(delta)
    End Sub
End Class
End Namespace
