Imports System.Threading

''' <summary>
''' Job 12 through the plug-in as the program loads it: GameEngineKernel.Fire loads
''' Plugin/StdAreaEngineActionInArea.dll, a calling script runs
''' StdAreaEngineActionInArea.AreaEngineStarter.Start, and Area/Area.txt runs in the area engine.
''' The type files are the sample game's; the areas and scripts are the test's own: one 8x5 map
''' written as a text block (Room), as a binary block (Vault), and with an unknown material
''' (Broken).
''' </summary>
Public Class AreaEngineTest

	' Area materials: 1 floor, 2 wall, 3 step (ground at 0 and 5), 4 a tile two levels up over
	' the ground, 6 ground with a wall at height 5, 7 water. Collision bits: the party has 1.
	Private Const AreaMaterial As String =
"1,0,0,0,2,1
2,0,0,0,3,2
3,0,0,0,2,1
3,0,0,5,2,1
4,0,0,0,2,1
4,0,0,10,2,1
6,0,0,0,2,1
6,0,0,5,3,2
7,0,0,0,1,4
"

	' Rows of the map; 0 is a hole with no tile.
	Private Shared ReadOnly Map As Integer()() = {
		New Integer() {2, 2, 2, 2, 2, 2, 2, 2},
		New Integer() {2, 1, 1, 1, 3, 6, 0, 2},
		New Integer() {2, 1, 1, 7, 3, 4, 1, 2},
		New Integer() {2, 1, 1, 1, 1, 1, 1, 2},
		New Integer() {2, 2, 2, 2, 2, 2, 2, 2}}

	Private Const GlobalScript As String =
"Sub Main(area, mode)
	Teleport(OpenArea(area, mode))
	Translocate("""", 1, 1, 0)
End Sub
"

	' Every test area runs this: Main waits for the block loader, then calls the procedure named
	' by mode.
	Private Const AreaScript As String =
"Dim log = """"

Sub Main(mode)
	Do While GetGroundMaterial() = 0
		Sleep(10)
	Loop
	Return Call(mode)
End Sub

Function At(x, y, z, dir)
	Translocate("""", x, y, z)
	Return CheckCollision("""", dir)
End Function

Function Job()
	AddZone(""Spot"", 2, 1, 0)
	RegisterEventHandler(""HeroMove"", ""OnMove"")
	RegisterEventHandler(""SpotEnter"", ""OnEnter"")
	RegisterEventHandler(""SpotLeave"", ""OnLeave"")
	Dim free = Walk("""", 2)
	Dim wall = Walk("""", 1)
	Dim back = Walk("""", 0)
	Quit()
	Idle()
	Return Format(""{1} {2} {3} {4}"", free, wall, back, log)
End Function

Sub OnMove(area, x, y, z)
	log = Format(""{1}{2}@{3},{4},{5};"", log, area, x, y, z)
End Sub

Sub OnEnter(zone)
	log = Format(""{1}Enter {2};"", log, zone)
End Sub

Sub OnLeave(zone)
	log = Format(""{1}Leave {2};"", log, zone)
End Sub

Function Heights()
	Return StdUtilLib.ListUtil.Create(At(3, 1, 0, 2), At(4, 1, 5, 2), At(4, 1, 5, 3), At(5, 3, 0, 1), At(6, 2, 0, 1), At(2, 2, 0, 2))
End Function

Function Actors()
	AddActor(""Crate"", 1, 3, 0, 100, ""Blank"")
	AddActor(""Ghost"", 3, 2, 0, 110, ""Blank"")
	AddActor(""Bird"", 2, 3, 5, 100, ""Blank"")
	Return StdUtilLib.ListUtil.Create(At(1, 2, 0, 0), At(2, 2, 0, 2), At(2, 2, 0, 0))
End Function

' An info window opened here is closed by the Vault's process.
Function Window()
	RegisterEventHandler(""Closed"", ""OnClosed"")
	OpenArea(""Vault"", ""Closer"")
	Sleep(100)
	RaiseEvent(""Close"", CreateInfoWindow(0, 0, 100, 40, StdUtilLib.ListUtil.Create(100), 1, 1))
	Idle()
	Return log
End Function

Sub OnClosed()
	log = ""closed""
	Quit()
End Sub

Function Closer()
	RegisterEventHandler(""Close"", ""OnClose"")
	Idle()
End Function

Sub OnClose(w)
	CloseInfoWindow(w)
	RaiseEvent(""Closed"")
	Quit()
End Sub

Function Ground()
	Dim result = StdUtilLib.ListUtil.Create()
	Translocate("""", 1, 1, 0)
	StdUtilLib.ListUtil.Add(result, GetGroundMaterial())
	Translocate("""", 4, 1, 5)
	StdUtilLib.ListUtil.Add(result, GetGroundMaterial())
	Translocate("""", 5, 2, 0)
	StdUtilLib.ListUtil.Add(result, GetGroundMaterial())
	Translocate("""", 3, 2, 0)
	StdUtilLib.ListUtil.Add(result, GetGroundMaterial())
	Return result
End Function
"

	Private Const CallerScript As String =
"Sub Main(area, mode)
	SetExceptionHandler(""OnError"")
	Return StdAreaEngineActionInArea.AreaEngineStarter.Start(area, mode)
End Sub

Sub OnError(messages, calls)
	Return messages
End Sub
"

	Private Shared ReadOnly GameDir As String = SetUpGame()

	Private Shared Sub WriteArea(ByVal dir As String, ByVal tag As String, ByVal binary As Boolean, ByVal broken As Boolean)
		Dim areaDir As String = Path.Combine(dir, "Area", tag)
		Directory.CreateDirectory(Path.Combine(areaDir, "Block"))
		File.WriteAllText(Path.Combine(areaDir, "AreaMaterial.ini"), AreaMaterial)
		' 100 blocks the party (bits 1), 110 lets it through (bits 2).
		File.WriteAllText(Path.Combine(areaDir, "ActorMaterial.ini"),
			"100,0,0,0,1,1" & vbLf & "110,0,0,0,2,1" & vbLf)
		File.WriteAllText(Path.Combine(areaDir, "Animation.ini"), "")
		File.WriteAllText(Path.Combine(areaDir, "Script.txt"), AreaScript)
		File.WriteAllText(Path.Combine(areaDir, "Block.ini"), "0,0,7,4,0" & vbLf)
		Using strm As New FileStream(Path.Combine(areaDir, "Block", "0.ini"), FileMode.Create)
			Dim bw As New BinaryWriter(strm)
			Dim tw As New StreamWriter(strm)
			For y As Integer = 0 To Map.Length - 1
				For x As Integer = 0 To Map(y).Length - 1
					Dim m As Integer = Map(y)(x)
					If broken AndAlso m = 7 Then m = 99
					If m = 0 Then Continue For
					If binary Then
						bw.Write(x) : bw.Write(y) : bw.Write(0) : bw.Write(m)
					Else
						tw.WriteLine("{0},{1},0,{2}", x, y, m)
					End If
				Next
			Next
			bw.Flush()
			tw.Flush()
		End Using
	End Sub

	Private Shared Function SetUpGame() As String
		Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
		Dim sample As String = ProgramKernel.FindSampleGame()
		Dim dir As String = Path.Combine(Path.GetTempPath(), "AreaEngineTest" & Guid.NewGuid().ToString("N"))
		Directory.CreateDirectory(Path.Combine(dir, "Plugin"))
		For Each name As String In {"ElementTypeInfo.ini", "SystemInfo.ini", "TextureInfo.ini"}
			File.Copy(Path.Combine(sample, name), Path.Combine(dir, name))
		Next
		For Each name As String In {"StdAreaEngineActionInArea.dll", "StdUtilLib.dll"}
			File.Copy(Path.Combine(bin, name), Path.Combine(dir, "Plugin", name))
		Next
		File.WriteAllText(Path.Combine(dir, "Caller.txt"), CallerScript)
		File.WriteAllText(Path.Combine(dir, "Area.ini"), "[Room]" & vbLf & "[Vault]" & vbLf & "BinaryFormat=true" & vbLf & "[Broken]" & vbLf)
		Directory.CreateDirectory(Path.Combine(dir, "Area"))
		File.WriteAllText(Path.Combine(dir, "Area", "Area.txt"), GlobalScript)
		' The party's material, one frame per direction.
		File.WriteAllText(Path.Combine(dir, "Area", "ActorMaterial.ini"),
			"1000,0,0,0,1,1" & vbLf & "1001,0,0,0,1,1" & vbLf & "1002,0,0,0,1,1" & vbLf & "1003,0,0,0,1,1" & vbLf)
		File.WriteAllText(Path.Combine(dir, "Area", "Animation.ini"), "1000,1" & vbLf)
		WriteArea(dir, "Room", False, False)
		WriteArea(dir, "Vault", True, False)
		WriteArea(dir, "Broken", False, True)
		Environment.CurrentDirectory = dir

		Dim k As New ProgramKernel()
		k.Start()
		k.Stop()
		SystemInfo.SetGlobalData(SystemInfo.CreateInstance(Path.Combine(dir, "SystemInfo.ini")))
		Dim enc As Text.Encoding = SystemInfo.Global.TextFileEncoding
		ElementArray(Of TextureInfo).SetGlobalData(ElementArray(Of TextureInfo).Load(Of TextureArray)(File.OpenRead("TextureInfo.ini"), enc, "TextureInfo"))
		' The area files as the program's data loader reads them.
		ElementArray(Of Area).SetGlobalData(ElementArray(Of Area).Load(Of AreaArray)(File.OpenRead("Area.ini"), enc, "Area"))
		Area.LoadGlobalActorMaterial(Johan_Sebastian_Bach.GetStream(Johan_Sebastian_Bach.MakeFilePath("Area", "ActorMaterial")))
		Area.LoadGlobalAnimation(Johan_Sebastian_Bach.GetStream(Johan_Sebastian_Bach.MakeFilePath("Area", "Animation")))
		Area.SetGlobalScript(Johan_Sebastian_Bach.ParseModule(Path.Combine("Area", "Area")))
		For Each a As Area In ElementArray(Of Area).Global
			a.LoadMaterial(Johan_Sebastian_Bach.GetStream(Johan_Sebastian_Bach.MakeFilePath("Area", a.Tag, "AreaMaterial")))
			a.LoadActorMaterial(Johan_Sebastian_Bach.GetStream(Johan_Sebastian_Bach.MakeFilePath("Area", a.Tag, "ActorMaterial")))
			a.LoadAnimation(Johan_Sebastian_Bach.GetStream(Johan_Sebastian_Bach.MakeFilePath("Area", a.Tag, "Animation")))
			a.LoadBlockName(Johan_Sebastian_Bach.GetStream(Johan_Sebastian_Bach.MakeFilePath("Area", a.Tag, "Block")))
			a.SetScript(Johan_Sebastian_Bach.ParseModule(Path.Combine("Area", a.Tag, "Script")))
		Next
		ElementArray(Of Vehicle).SetGlobalData(New VehicleArray())
		Return dir
	End Function

	''' <summary>
	''' Starts the area engine from the calling script with a fresh party and returns the value
	''' the calling script gets back.
	''' </summary>
	Private Shared Function Explore(ByVal area As String, ByVal mode As String) As ScriptValue
		Assert.NotNull(GameDir)
		Party.Reset()
		Return New CallingEngine(Johan_Sebastian_Bach.ParseModule("Caller"), area, mode).Run(3000)
	End Function

	''' <summary>
	''' A collision result [blocked, actor, height] as "[-1,Crate,0]"; nested lists alike.
	''' </summary>
	Private Shared Function Show(ByVal v As ScriptValue) As String
		If TypeOf v.Instance Is ICollection(Of ScriptValue) Then
			Return "[" & String.Join(",", v.AsCollection().Select(AddressOf Show)) & "]"
		End If
		Return v.AsString()
	End Function

	''' <summary>
	''' A free step ends on the tile with Move and the zone's Enter; the wall leaves the party
	''' where it is; stepping out of the zone gives Leave.
	''' </summary>
	<Fact>
	Public Sub StartedFromAScriptTheAreaWalksAndRaisesMoveAndZoneEvents()
		Assert.Equal("-1 0 -1 Room@2,1,0;Enter Spot;Room@2,2,0;Leave Spot;", Explore("Room", "Job").AsString())
	End Sub

	''' <summary>
	''' One level up onto the step; from the step a wall at its own height blocks; one level down
	''' is free; a tile two levels up is passed under; a hole and water block.
	''' </summary>
	<Fact>
	Public Sub StepsClimbOneLevelAndWallsBlockAtTheLevelStoodOn()
		Assert.Equal("[[0,,5],[-1,,5],[0,,0],[0,,0],[-1,,0],[-1,,0]]", Show(Explore("Room", "Heights")))
	End Sub

	''' <summary>
	''' An actor with the party's bits blocks; one without lets the party onto water it stands on;
	''' one at another height is not met.
	''' </summary>
	<Fact>
	Public Sub ActorsAtTheSameHeightDecideBeforeTheGround()
		Assert.Equal("[[-1,Crate,0],[0,Ghost,0],[0,,0]]", Show(Explore("Room", "Actors")))
	End Sub

	''' <summary>
	''' The loader thread reads text and binary block files to the same ground; the material under
	''' the party is that of the highest ground at or below it.
	''' </summary>
	<Fact>
	Public Sub TextAndBinaryBlockFilesLoadTheSameGround()
		Assert.Equal("[1,3,4,7]", Show(Explore("Room", "Ground")))
		Assert.Equal("[1,3,4,7]", Show(Explore("Vault", "Ground")))
	End Sub

	''' <summary>
	''' An info window may be closed by another area's process than the one that opened it.
	''' </summary>
	<Fact>
	Public Sub AnInfoWindowIsClosedFromAnotherProcess()
		Assert.Equal("closed", Explore("Room", "Window").AsString())
	End Sub

	''' <summary>
	''' An area whose geometry was dropped, as when the party leaves it, has no tiles until its
	''' blocks load again.
	''' </summary>
	<Fact>
	Public Sub AnAreaWithItsGeometryDroppedHasNoTiles()
		Dim dropped As New Area("Dropped")
		dropped.SetGeometry(Nothing)
		Assert.Null(dropped.GetThere(0, 0, 0))
		Dim emptyZone() As Drawing.Point = Nothing
		Assert.All(dropped.GetVisible(New Drawing.Rectangle(0, 0, 64, 64), emptyZone), Sub(layer) Assert.Empty(layer))
		Assert.Equal(4, emptyZone.Length)
	End Sub

	''' <summary>
	''' A block naming an unknown material kills the loader; the failure reaches the calling
	''' script's exception handler on the game thread, naming the area.
	''' </summary>
	<Fact>
	Public Sub ABrokenBlockFileFailsTheCallingScript()
		Dim messages As ScriptValue = Explore("Broken", "Ground")
		Assert.Contains(messages.AsCollection(), Function(m) m.AsString().Contains("Broken"))
	End Sub
End Class
