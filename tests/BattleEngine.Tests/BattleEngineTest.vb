Imports System.Reflection

''' <summary>
''' Job 13 through the plug-in as the program loads it: GameEngineKernel.Fire loads
''' Plugin/StdBattleEngine.dll, a calling script runs StdBattleEngine.BattleEngineStarter.Battle,
''' and Battle/Battle.txt runs in the battle engine. The game data (types, system info, texture
''' table, Enemy.ini) are the sample game's; the scripts are the test's own.
''' </summary>
Public Class BattleEngineTest

	' One battle script for all tests: Main calls the procedure named by its first argument.
	Private Const BattleScript As String =
"Sub Main(mode, tag)
	Return Call(mode, tag)
End Sub
Sub Job(tag)
	Dim a = AddEnemy(tag)
	Dim b = AddEnemy(tag)
	Return Format(""{1}/{2}/{3}"", tag, GetEnemyIndex(a), GetEnemyIndex(b))
End Sub
Sub Placement(tag)
	Dim a = AddEnemy(tag)
	Dim b = AddEnemy(tag)
	Dim c = AddEnemy(tag)
	Dim full = AddEnemy(tag)
	Dim again = AllocateSpace(a)
	FreeSpace(b)
	Dim gap = AllocateSpace(b)
	FreeSpace(b)
	Relocate()
	Dim packed = AllocateSpace(b)
	Return Format(""{1} {2} {3} {4}"", full, again, gap, packed)
End Sub
Sub EmptyLog(tag)
	SetExceptionHandler(""OnError"")
	AddInfo(""one"")
	PopInfo()
	PopInfo()
	Return ""popped""
End Sub
Sub OnError(messages, callStack)
	Return ""error""
End Sub
"

	Private Const CallerScript As String =
"Sub Main(mode, reload)
	If reload Then
		StdBattleEngine.BattleEngineStarter.ReloadScript()
	End If
	Return StdBattleEngine.BattleEngineStarter.Battle(mode, ""Slime"")
End Sub
"

	Private Shared ReadOnly GameDir As String = SetUpGame()

	Private Shared Function SetUpGame() As String
		Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
		Dim sample As String = ProgramKernel.FindSampleGame()
		Dim dir As String = Path.Combine(Path.GetTempPath(), "BattleEngineTest" & Guid.NewGuid().ToString("N"))
		Directory.CreateDirectory(Path.Combine(dir, "Plugin"))
		Directory.CreateDirectory(Path.Combine(dir, "Battle"))
		For Each name As String In {"ElementTypeInfo.ini", "SystemInfo.ini", "TextureInfo.ini", "Enemy.ini"}
			File.Copy(Path.Combine(sample, name), Path.Combine(dir, name))
		Next
		File.Copy(Path.Combine(bin, "StdBattleEngine.dll"), Path.Combine(dir, "Plugin", "StdBattleEngine.dll"))
		File.WriteAllText(Path.Combine(dir, "Battle", "Battle.txt"), BattleScript)
		File.WriteAllText(Path.Combine(dir, "Caller.txt"), CallerScript)
		Environment.CurrentDirectory = dir
		Dim k As New ProgramKernel()
		k.Start()
		k.Stop()
		SystemInfo.SetGlobalData(SystemInfo.CreateInstance(Path.Combine(dir, "SystemInfo.ini")))
		Dim enc As Text.Encoding = SystemInfo.Global.TextFileEncoding
		ElementArray(Of TextureInfo).SetGlobalData(ElementArray(Of TextureInfo).Load(Of TextureArray)(File.OpenRead("TextureInfo.ini"), enc, "TextureInfo"))
		ElementArray(Of Enemy).SetGlobalData(ElementArray(Of Enemy).Load(Of EnemyArray)(File.OpenRead("Enemy.ini"), enc, "Enemy"))
		' No renderer here: the enemy's picture gets a texture whose width lets exactly three
		' enemies stand in a row at 16-pixel steps.
		Dim w As Integer = ((SystemInfo.Global.ScreenSize.Width \ 3) \ 16) * 16
		Dim tex As Object = Activator.CreateInstance(GetType(GameLib.Texture), BindingFlags.Instance Or BindingFlags.NonPublic,
			Nothing, New Object() {New Bitmap(w, 64)}, Nothing)
		ElementArray(Of Enemy).Global("Slime").TextureInfo.Texture = DirectCast(tex, GameLib.Texture)
		Return dir
	End Function

	Private Shared Function RunBattle(ByVal mode As String, Optional ByVal reload As Boolean = False) As ScriptValue
		Dim c As New CallingEngine(Johan_Sebastian_Bach.ParseModule("Caller"), mode, reload)
		Return c.Run(1000)
	End Function

	<Fact>
	Public Sub Job13_TheBattleScriptAddsEnemiesAndItsResultReachesTheCaller()
		Assert.Equal("Slime/1/2", RunBattle("Job").AsString)
	End Sub

	''' <summary>
	''' The fourth enemy finds no room (0), nor does an enemy that has its space; a freed middle
	''' space is found again (True is -1), but not once Relocate has packed and centred the other two.
	''' </summary>
	<Fact>
	Public Sub EnemiesArePlacedInFreeSpaceAndRelocatedToTheCentre()
		Assert.Equal("0 0 -1 0", RunBattle("Placement").AsString)
	End Sub

	<Fact>
	Public Sub PopOnAnEmptyLogIsAScriptError()
		Assert.Equal("error", RunBattle("EmptyLog").AsString)
	End Sub

	<Fact>
	Public Sub ReloadScriptPicksUpAChangedScript()
		Dim file As String = Path.Combine(GameDir, "Battle", "Battle.txt")
		RunBattle("Job", True)
		Try
			System.IO.File.WriteAllText(file, BattleScript.Replace("Return Format(""{1}/{2}/{3}""", "Return Format(""new {1}/{2}/{3}"""))
			Assert.Equal("Slime/1/2", RunBattle("Job").AsString)
			Assert.Equal("new Slime/1/2", RunBattle("Job", True).AsString)
		Finally
			System.IO.File.WriteAllText(file, BattleScript)
			RunBattle("Job", True)
		End Try
	End Sub
End Class
