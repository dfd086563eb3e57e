' Hosts the game on top of the engine kernel. Main creates the one shared instance that other code
' reaches through Global, runs its main loop, and then releases devices, writing any error to
' Log.txt. A boot script engine offers a TheBeginning command that starts a background loader. The
' loader reads each defined element type from a save slot folder, falling back to the working
' directory, installs the results as global data and rebuilds the case-insensitive tag dictionary
' that GetElement reads. Input is gathered into an Integer where each bit is a slot mapped to a
' key and a joystick code. The class also wraps texture and sound loading, a multi-file save that
' moves old files aside and restores them on failure, and recovery from display adapter errors.
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Threading

Imports GameEngine
Imports GameLib

''' エントリークラスです。
Partial Public NotInheritable Class Johan_Sebastian_Bach
    Inherits GameEngineKernel
    ''' <summary>
    ''' Maps each element's Tag to the element across all element types, ignoring case;
    ''' ResetGlobalRef replaces it as a whole after a load.
    ''' </summary>
    Private myElmDic As Dictionary(Of String, Element) = CollectionUtil.CreateCaseInsensitiveDictionary(Of Element)()
    Private myRenderer As Renderer = Nothing
    Private myFullScreen As Boolean = False
    Private myGalaxy As Galaxy = Nothing
    Private myKeyboard As KeyboardDevice = Nothing
    Private myJoystick As JoystickDevice = Nothing
    Private myAudioEnabled As Boolean = True
    Private myJoyCaps As JoyCaps = Nothing
    ''' <summary>
    ''' One entry per bit of the Integer input state, so slots run 0 to 31; entries never mapped
    ''' hold the Keys value zero.
    ''' </summary>
    Private myKeyStateMapper As Keys() = New Keys(31) {}
    ''' <summary>
    ''' Joystick code per slot; the default 0 never reads as pressed, because GetUnmappedJoyState
    ''' only recognizes codes 1 to 52.
    ''' </summary>
    Private myJoyStateMapper As Integer() = New Integer(31) {}
    Private myRandomizer As New Random()
    ''' <summary>
    ''' Set by Main before the game starts and cleared after shutdown, so Global returns Nothing
    ''' outside that span.
    ''' </summary>
    Private Shared globalInstance As Johan_Sebastian_Bach = Nothing

    Private Sub New(ByVal unreg As UnregisterActionCallback)
        MyBase.New(unreg)
    End Sub

#Region "Global アクセスポイント"
    Public Shared ReadOnly Property [Global]() As Johan_Sebastian_Bach
        Get
            Return globalInstance
        End Get
    End Property
#End Region

#Region "データの操作"
    ''' <summary>
    ''' Builds an absolute path under the working directory and appends the data file extension;
    ''' e.g. ("Area", "Animation") gives the working directory, then Area\Animation, then
    ''' DataFileExt. GetStream builds a Uri from the path, so it needs this absolute form.
    ''' </summary>
    Public Shared Function MakeFilePath(ByVal ParamArray element As String()) As String
        Return Util.CombinePath(System.Environment.CurrentDirectory, Util.CombinePath(element)) & SystemInfo.[Global].DataFileExt
    End Function
    Public Function GetElement(ByVal tagName As String) As Element
        ' The dictionary indexer throws KeyNotFoundException when no element has this tag.
        Return myElmDic(tagName)
    End Function
    ''' <summary>
    ''' Fills the dictionary from Area, Vehicle, Enemy and Hero, then from user-defined types not
    ''' flagged System in their metadata. Add throws if two elements share a tag, even across types
    ''' or when the tags differ only in case, so tags must be unique over all these collections.
    ''' </summary>
    Private Sub ResetGlobalRef()
        myElmDic = CollectionUtil.CreateCaseInsensitiveDictionary(Of Element)()
        For Each obj As Element In ElementArray(Of Area).[Global]
            myElmDic.Add(obj.Tag, obj)
        Next
        For Each obj As Element In ElementArray(Of Vehicle).[Global]
            myElmDic.Add(obj.Tag, obj)
        Next
        For Each obj As Element In ElementArray(Of Enemy).[Global]
            myElmDic.Add(obj.Tag, obj)
        Next
        For Each obj As Element In ElementArray(Of Hero).[Global]
            myElmDic.Add(obj.Tag, obj)
        Next
        For Each name As String In Element.GetDefinedTypeNames()
            If Not Element.GetMetaData(name, "System", False).AsBoolean() Then
                For Each obj As Element In UserDefinedElementArray.GetData(name)
                    myElmDic.Add(obj.Tag, obj)
                Next
            End If
        Next
    End Sub
#End Region

#Region "データの読み込み"
    ''' <summary>
    ''' アクティブなファイル群から指定された型のデータをロードし、配列に格納します。
    ''' </summary>
    ''' <param name="type">型名を指定します。</param>
    ''' <returns>読み込んだ要素を返します。</returns>
    Friend Function LoadElement(ByVal type As String) As IList(Of Element)
        Return LoadElement(type, System.Environment.CurrentDirectory)
    End Function
    ''' <summary>
    ''' Looks in dir first, then in the working directory, so a save slot folder needs only the
    ''' files it overrides. SystemInfo and GameInfo give a one-element list, the four built-in types
    ''' use their own array loaders, and any other name is read as user-defined elements.
    ''' File.OpenRead throws if the file is in neither place.
    ''' </summary>
    Friend Function LoadElement(ByVal type As String, ByVal dir As String) As IList(Of Element)
        Dim path As String = Util.CombinePath(dir, type & SystemInfo.[Global].DataFileExt)
        If Not File.Exists(path) Then
            path = Util.CombinePath(System.Environment.CurrentDirectory, type & SystemInfo.[Global].DataFileExt)
        End If
        Select Case type
            Case "SystemInfo"
                Return New SystemInfo() {SystemInfo.CreateInstance(path)}
            Case "GameInfo"
                Return New GameInfo() {GameInfo.CreateInstance(path)}
            Case "Area"
                Return CollectionUtil.ToArray(ElementArray(Of Area).Load(Of AreaArray)(File.OpenRead(path), GetEncoding(), type))
            Case "Vehicle"
                Return CollectionUtil.ToArray(ElementArray(Of Vehicle).Load(Of VehicleArray)(File.OpenRead(path), GetEncoding(), type))
            Case "Hero"
                Return CollectionUtil.ToArray(ElementArray(Of Hero).Load(Of HeroArray)(File.OpenRead(path), GetEncoding(), type))
            Case "Enemy"
                Return CollectionUtil.ToArray(ElementArray(Of Enemy).Load(Of EnemyArray)(File.OpenRead(path), GetEncoding(), type))
            Case Else
                Return CollectionUtil.ToArray(ElementArray(Of UserDefinedElement).Load(Of UserDefinedElementArray)(File.OpenRead(path), GetEncoding(), type))
        End Select
    End Function

    ''' <summary>
    ''' Reads the boot script Boot\Boot.txt into BootEngine's shared field, which each BootEngine
    ''' reads when it is built, so this must run first. The window title comes from the SystemInfo
    ''' "Name" value, or "Game" when that is missing or empty.
    ''' </summary>
    Private Sub LoadGameData()
        ' プロジェクトの読み込み
        BootEngine.SetScript(ParseModule(Util.CombinePath("Boot", "Boot")))
        Dim name As String = SystemInfo.[Global].GetString("Name")
        If name IsNot Nothing AndAlso name <> String.Empty Then
            ' とりあえず起動時のウィンドウ タイトルをシステム情報から取得...
            [Global].SetWindowText(name)
        Else
            [Global].SetWindowText("Game")
        End If
    End Sub

    ''' エンコーディング
    Public Shared Function GetEncoding() As System.Text.Encoding
        ' Before SystemInfo is loaded, uses the encoding named by the SystemInfo type metadata
        ' "Encoding", or "utf-8" when that is not set.
        If SystemInfo.[Global] IsNot Nothing Then
            Return SystemInfo.[Global].TextFileEncoding
        Else
            ' システム情報が読み込まれる前に呼ばれた場合は、主に事前読み込みの処理フェーズ用
            Return System.Text.Encoding.GetEncoding(Element.GetMetaData("SystemInfo", "Encoding", "utf-8").AsString())
        End If
    End Function

    ''' TextReader オブジェクトを生成します。
    ''' ファイルのエンコーディングを省略するために使用します。
    Public Shared Function GetTextReader(ByVal filePath As String) As System.IO.TextReader
        ' Chooses the encoding the same way as GetEncoding; the caller owns and must dispose the
        ' returned reader.
        If SystemInfo.[Global] IsNot Nothing Then
            Return New StreamReader(filePath, SystemInfo.[Global].TextFileEncoding)
        Else
            Return New StreamReader(filePath, System.Text.Encoding.GetEncoding(Element.GetMetaData("SystemInfo", "Encoding", "utf-8").AsString()))
        End If
    End Function

    ''' モジュールを解析します。
    Public Shared Function ParseModule(ByVal key As String) As ModuleInfo
        ' Appends ".txt" to key and lets ModuleInfo read the text through GetStream with the
        ' current encoding.
        Return ModuleInfo.Parse(AddressOf Johan_Sebastian_Bach.GetStream, key + ".txt", GetEncoding())
    End Function
#End Region

#Region "Unified Resource Management"
    ''' <summary>
    ''' オブジェクト(Action) を UpdateList から外します。
    ''' </summary>
    Private Sub EndOfTheGame(ByVal obj As Action)
        ' Ends every registered action except obj, then unregisters obj and calls Goodbye.
        For Each e As Action In GetRegisteredActions()
            If e IsNot obj Then
                e.EndOfAction()
            End If
        Next
        UnregisterAction(obj)
        Goodbye()
    End Sub

    ''' テクスチャーのロードを行います。
    Public Sub LoadTexture(ByVal tagName As String)
        ' Looks up the tag in the global TextureInfo collection and passes the entry to the
        ' renderer.
        myRenderer.Load(ElementArray(Of TextureInfo).[Global](tagName))
    End Sub
    Public Sub UnloadTexture(ByVal tagName As String)
        myRenderer.Unload(ElementArray(Of TextureInfo).[Global](tagName))
    End Sub

    ''' オーディオ オブジェクトを取得します。
    Public Function GetAudioObject(ByVal tagName As String) As AudioObject
        ' With audio disabled this returns Nothing instead of throwing, so callers must accept
        ' Nothing; with audio enabled an unknown tag raises an exception.
        If AudioEnabled = True Then
            Dim audio As AudioObject = myGalaxy.GetAudioObject(tagName)
            If audio IsNot Nothing Then
                Return audio
            Else
                Throw New Exception(String.Format("{0} は登録されていません。", tagName))
            End If
        Else
            Return Nothing
        End If
    End Function
    ''' サウンドのロードを行います。
    Public Sub LoadSound(ByVal name As String)
        ' LoadSound and UnloadSound do nothing while audio is disabled.
        If AudioEnabled = True Then
            myGalaxy.Load(ElementArray(Of SoundInfo).[Global](name))
        End If
    End Sub
    Public Sub UnloadSound(ByVal name As String)
        If AudioEnabled = True Then
            myGalaxy.Unload(ElementArray(Of SoundInfo).[Global](name))
        End If
    End Sub
    ''' 効果音を利用できる場合は true を返します。
    Public ReadOnly Property AudioEnabled() As Boolean
        Get
            Return myAudioEnabled
        End Get
    End Property

    ''' 入力にキーやボタンをマッピングする
    Public Sub MapKeyToInput(ByVal key As Keys, ByVal index As Integer)
        ' index is the bit position used by GetInputState and must be 0 to 31, otherwise the array
        ' throws IndexOutOfRangeException.
        myKeyStateMapper(index) = key
    End Sub
    Public Sub MapButtonToInput(ByVal button As Integer, ByVal index As Integer)
        myJoyStateMapper(index) = button
    End Sub
    Public Function GetUnmappedKeyState(ByVal key As Keys) As Boolean
        ' Reads the key directly and skips the slot mapping.
        Return myKeyboard.IsDown(key, False)
    End Function
    Public Function GetUnmappedJoyState(ByVal button As Integer) As Boolean
        ' Codes 1 to 32 are buttons, 33 to 40 are POV readings and 41 to 52 are axis halves; with
        ' no joystick, or with any other code, the result is False.
        If myJoystick IsNot Nothing Then
            Dim joyState As JoyInfo = myJoystick.GetPos()
            ' ジョイスティックのボタン
            If 0 < button AndAlso button < 33 Then
                ' Button n tests bit n - 1 of Buttons; e.g. button 3 tests mask 4.
                Return CBool(joyState.Buttons And 1 << button - 1)
            End If
            ' ジョイスティックのPOV
            Select Case button
                Case 33
                    ' Each POV code matches one exact reading: 33 matches 0 and each later code
                    ' matches a value 4500 higher, up to 40 at 31500. A device without POV never
                    ' matches.
                    Return myJoyCaps.HasPOV AndAlso joyState.POV = 0
                Case 34
                    Return myJoyCaps.HasPOV AndAlso joyState.POV = 4500
                Case 35
                    Return myJoyCaps.HasPOV AndAlso joyState.POV = 9000
                Case 36
                    Return myJoyCaps.HasPOV AndAlso joyState.POV = 13500
                Case 37
                    Return myJoyCaps.HasPOV AndAlso joyState.POV = 18000
                Case 38
                    Return myJoyCaps.HasPOV AndAlso joyState.POV = 22500
                Case 39
                    Return myJoyCaps.HasPOV AndAlso joyState.POV = 27000
                Case 40
                    Return myJoyCaps.HasPOV AndAlso joyState.POV = 31500
            End Select
            ' ジョイスティックの座標
            Select Case button
                Case 41
                    ' An axis code is true when the position lies in the outer two-fifths of its
                    ' range. E.g. Xmin 0 and Xmax 65535 give a span of 65536, so code 41 holds at
                    ' Xpos <= 26214 and code 42 at Xpos >= 39321, and the middle fifth reads as
                    ' neither. Odd codes test the low side and even codes the high side. The Z, R,
                    ' U and V codes also require the device to report that axis.
                    Return joyState.Xpos <= (myJoyCaps.Xmax - myJoyCaps.Xmin + 1) * 2 \ 5 + myJoyCaps.Xmin
                Case 42
                    Return joyState.Xpos >= (myJoyCaps.Xmax - myJoyCaps.Xmin + 1) * 3 \ 5 + myJoyCaps.Xmin
                Case 43
                    Return joyState.Ypos <= (myJoyCaps.Ymax - myJoyCaps.Ymin + 1) * 2 \ 5 + myJoyCaps.Ymin
                Case 44
                    Return joyState.Ypos >= (myJoyCaps.Ymax - myJoyCaps.Ymin + 1) * 3 \ 5 + myJoyCaps.Ymin
                Case 45
                    Return myJoyCaps.HasZ AndAlso joyState.Zpos <= (myJoyCaps.Zmax - myJoyCaps.Zmin + 1) * 2 \ 5 + myJoyCaps.Zmin
                Case 46
                    Return myJoyCaps.HasZ AndAlso joyState.Zpos >= (myJoyCaps.Zmax - myJoyCaps.Zmin + 1) * 3 \ 5 + myJoyCaps.Zmin
                Case 47
                    Return myJoyCaps.HasR AndAlso joyState.Rpos <= (myJoyCaps.Rmax - myJoyCaps.Rmin + 1) * 2 \ 5 + myJoyCaps.Rmin
                Case 48
                    Return myJoyCaps.HasR AndAlso joyState.Rpos >= (myJoyCaps.Rmax - myJoyCaps.Rmin + 1) * 3 \ 5 + myJoyCaps.Rmin
                Case 49
                    Return myJoyCaps.HasU AndAlso joyState.Upos <= (myJoyCaps.Umax - myJoyCaps.Umin + 1) * 2 \ 5 + myJoyCaps.Umin
                Case 50
                    Return myJoyCaps.HasU AndAlso joyState.Upos >= (myJoyCaps.Umax - myJoyCaps.Umin + 1) * 3 \ 5 + myJoyCaps.Umin
                Case 51
                    Return myJoyCaps.HasV AndAlso joyState.Vpos <= (myJoyCaps.Vmax - myJoyCaps.Vmin + 1) * 2 \ 5 + myJoyCaps.Vmin
                Case 52
                    Return myJoyCaps.HasV AndAlso joyState.Vpos >= (myJoyCaps.Vmax - myJoyCaps.Vmin + 1) * 3 \ 5 + myJoyCaps.Vmin
            End Select
        End If
        Return False
    End Function
    Public Function GetInputState() As Integer
        ' Slot i becomes bit i and is set when either its key or its joystick code is down, so a
        ' key and a button can share a slot.
        Dim state As Integer = 0
        For i As Integer = 0 To myKeyStateMapper.Length - 1
            If GetUnmappedKeyState(myKeyStateMapper(i)) Then
                state = state Or 1 << i
            End If
        Next
        For i As Integer = 0 To myJoyStateMapper.Length - 1
            If GetUnmappedJoyState(myJoyStateMapper(i)) Then
                state = state Or 1 << i
            End If
        Next
        Return state
    End Function
    Public Shared Function CheckInput(ByVal state As Integer, ByVal index As Integer) As Boolean
        ' index counts from one, so CheckInput(state, 1) tests bit 0. The helpers below therefore
        ' read slot 0 as Down, 1 as Up, 2 as Right, 3 as Left, 4 as OK and 5 as Cancel.
        Return (state And (1 << index - 1)) <> 0
    End Function
    Public Shared Function CheckInputDown(ByVal state As Integer) As Boolean
        Return CheckInput(state, 1)
    End Function
    Public Shared Function CheckInputUp(ByVal state As Integer) As Boolean
        Return CheckInput(state, 2)
    End Function
    Public Shared Function CheckInputRight(ByVal state As Integer) As Boolean
        Return CheckInput(state, 3)
    End Function
    Public Shared Function CheckInputLeft(ByVal state As Integer) As Boolean
        Return CheckInput(state, 4)
    End Function
    Public Shared Function CheckInputOK(ByVal state As Integer) As Boolean
        Return CheckInput(state, 5)
    End Function
    Public Shared Function CheckInputCancel(ByVal state As Integer) As Boolean
        Return CheckInput(state, 6)
    End Function

    Public Function GetRandom(ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        ' Random.Next excludes maxValue; GetRandom(1, 7) returns 1 to 6.
        Return myRandomizer.Next(minValue, maxValue)
    End Function
    Public Sub ResetRandomizer(ByVal seed As Integer)
        ' Reusing a seed replays the same sequence of values.
        myRandomizer = New Random(seed)
    End Sub

    ''' <summary>
    ''' Picks a random name in the same folder as the original and retries until no file has that
    ''' name.
    ''' </summary>
    Private Shared Function GetTempFilePath(ByVal original As String) As String
        Dim dir As String = Path.GetDirectoryName(original)
        Dim result As String = Path.Combine(dir, Path.GetRandomFileName())
        While File.Exists(result)
            result = Path.Combine(dir, Path.GetRandomFileName())
        End While
        Return result
    End Function
    ''' <summary>
    ''' Works in three phases: it moves each existing target to a temp name, writes every file, then
    ''' deletes the temp files. If the first or second phase fails, the moved files are put back and
    ''' the exception is rethrown, or False is returned when throwIfFailed is False.
    ''' </summary>
    Public Shared Function SafeWriteFiles(ByVal path As String(), ByVal data As Byte()(), ByVal throwIfFailed As Boolean) As Boolean
        ' path and data are paired by index.
        If path.Length <> data.Length Then
            Throw New ArgumentException("path と data の要素数が一致しません。")
        End If

        Dim tmp As Dictionary(Of String, String) = New Dictionary(Of String, String)(path.Length)

        ' ファイルの先行コピー処理
        Try
            For Each p As String In path
                ' When a path appears twice, its second occurrence is skipped here because the
                ' first one already moved the file away; both entries are still written below, and
                ' the later data wins.
                If File.Exists(p) Then
                    tmp.Add(p, GetTempFilePath(p))
                    File.Move(p, tmp(p))
                End If
            Next
        Catch
            ' 復元
            Try
                ' Errors while restoring are swallowed, so the first exception is the one
                ' rethrown.
                For Each key As String In tmp.Keys
                    File.Move(tmp(key), key)
                Next
            Catch
            End Try
            If throwIfFailed Then
                Throw
            Else
                Return False
            End If
        End Try

        ' ファイルの保存処理
        Try
            ' If any write throws, every path in the list is deleted, including ones not yet
            ' written, and the renamed files are moved back; errors there are ignored.
            For i As Integer = 0 To path.Length - 1
                File.WriteAllBytes(path(i), data(i))
            Next
        Catch
            ' 復元
            Try
                For i As Integer = 0 To path.Length - 1
                    File.Delete(path(i))
                Next
                For Each key As String In tmp.Keys
                    File.Move(tmp(key), key)
                Next
            Catch
            End Try
            If throwIfFailed Then
                Throw
            Else
                Return False
            End If
        End Try

        ' 後始末
        Try
            ' Errors while deleting temp files are ignored and True is still returned, so a temp
            ' file can remain on disk.
            For Each key As String In tmp.Keys
                File.Delete(tmp(key))
            Next
        Catch
        End Try

        Return True
    End Function

    Public Shared Function GetStream(ByVal filePath As String) As System.IO.Stream
        ' filePath must be a form Uri accepts, such as an absolute local path, which becomes a
        ' file URI. The caller owns the returned stream.
        Dim req As WebRequest = WebRequest.Create(New Uri(filePath))
        Return req.GetResponse().GetResponseStream()
    End Function
#End Region

    ''' <summary>
    ''' WithEvents is what lets the Handles clauses below bind the form's Closed and KeyDown events.
    ''' </summary>
    Private WithEvents myAppWindow As Form = Nothing
    Private Sub appForm_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles myAppWindow.Closed
        ' Closing the window, including through Alt+F4 below, ends the game through Goodbye.
        Goodbye()
    End Sub
    Private Sub appForm_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles myAppWindow.KeyDown
        If e.Alt AndAlso e.KeyCode = Keys.F4 Then
            myAppWindow.Close()
            e.Handled = True
        ElseIf e.Alt AndAlso e.KeyCode = Keys.Enter Then
            ' Alt+Enter switches between full screen and windowed mode by recreating the renderer
            ' for the new mode.
            myFullScreen = Not myFullScreen
            myRenderer = Renderer.Recreate(myRenderer, CType(sender, Form), myFullScreen)
            e.Handled = True
        End If
    End Sub
    Public Sub SetWindowText(ByVal s As String)
        myAppWindow.Text = s
    End Sub

    Private Function TryRecoverFromException(ByVal ex As Exception) As Boolean
        ' Only two specific COM error codes are treated as recoverable; any other exception
        ' returns False.
        If TypeOf ex Is COMException Then
            Dim comExcep As COMException = DirectCast(ex, COMException)
            If comExcep.ErrorCode = &H887601C2 OrElse comExcep.ErrorCode = &H887602FB Then
                ' Keeps asking until the user declines or the renderer is recreated. After a
                ' failed attempt it waits one second before asking again. Recovery always returns
                ' to windowed mode.
                Do
                    If MessageBox.Show(myAppWindow, _
                        "ディスプレイ アダプタで障害が発生しました。回復を試みますか？", _
                        Application.ProductName, _
                        MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, _
                        MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                        Try
                            myRenderer = Renderer.Recreate(myRenderer, myAppWindow, False)
                            myFullScreen = False
                            Return True
                        Catch
                            Thread.Sleep(1000)
                        End Try
                    Else
                        Exit Do
                    End If
                Loop
            End If
        End If
        Return False
    End Function

    Private Sub MyExtinguisher()
        ' Disposes the joystick, audio, renderer and window in that order and clears each field.
        ' The Finally block makes sure the base Extinguish runs even if a Dispose throws.
        Try
            If myJoystick IsNot Nothing Then
                DirectCast(myJoystick, DisposableObject).Dispose()
                myJoystick = Nothing
            End If

            If myGalaxy IsNot Nothing Then
                myGalaxy.Dispose()
                myGalaxy = Nothing
            End If

            If myRenderer IsNot Nothing Then
                myRenderer.Dispose()
                myRenderer = Nothing
            End If

            If myAppWindow IsNot Nothing Then
                myAppWindow.Dispose()
                myAppWindow = Nothing
            End If
        Finally
            MyBase.Extinguish()
        End Try
    End Sub

    Public Overrides Sub Tick(ByVal delta As TimeSpan)
        ' While Tab is held the engine receives twice the elapsed time, so the game runs at double
        ' speed.
        If myKeyboard.IsDown(Keys.Tab) Then
            MyBase.Tick(delta + delta)
        Else
            MyBase.Tick(delta)
        End If
    End Sub
    ''' <summary>
    ''' The r parameter is ignored and all drawing goes through myRenderer.
    ''' </summary>
    Public Overrides Sub Render(ByVal r As IGraphicsDevice)
        myRenderer.Fill(Color.Black)
        myRenderer.BeginScene()
        ' EndScene sits in Finally so the scene is closed even when drawing throws; in that case
        ' Present is skipped because the exception propagates.
        Try
            MyBase.Render(myRenderer)
        Finally
            myRenderer.EndScene()
        End Try
        myRenderer.Present()
    End Sub
    Protected Overrides Sub FrameDone()
        ' Pumps window messages once per frame, which is how the KeyDown and Closed handlers above
        ' get called during the main loop.
        Application.DoEvents()
    End Sub

    Partial Private Class ActionFPSInfo
        Inherits ActionWithText
        ''' <summary>
        ''' The FPS value last shown, compared on each tick.
        ''' </summary>
        Private myFPS As Double = 0.0#
        Protected Overrides Sub RenderTex(ByVal r As Renderer)
            r.Render(Bounds.X, Bounds.Y, Bounds.Width, Bounds.Height, 0, 0, 128)
        End Sub
        Protected Overrides Sub TextOut()
            ' Rounds to one decimal and right-aligns to width 5; e.g. 59.94 is shown as " 59.9".
            DrawText(String.Format("{0,5:0.0}", Math.Round(myFPS, 1)), 0, 0, Bounds.Width, Bounds.Height, Color.White)
        End Sub
        Public Overrides Sub Tick(ByVal delta As TimeSpan)
            Dim oldFPS As Double = myFPS
            myFPS = Johan_Sebastian_Bach.[Global].GetCurrentFps()
            ' Invalidates only when the value changed, so the text is not redrawn on every tick.
            If oldFPS <> myFPS Then
                Invalidate()
            End If
        End Sub
    End Class
    Private NotInheritable Class BootEngine
        Inherits AppActionEngine
        ''' <summary>
        ''' Shared by all BootEngine instances; LoadGameData sets it through SetScript.
        ''' </summary>
        Private Shared myScriptInfo As ModuleInfo = Nothing
        Public Shared Sub SetScript(ByVal obj As ModuleInfo)
            myScriptInfo = obj
        End Sub
        Public Sub New(ByVal unreg As UnregisterActionCallback, ByVal parent As ScriptEngine, ByVal ParamArray args As ScriptValue())
            MyBase.New(unreg, parent, myScriptInfo, args)
        End Sub
        Public Overrides Sub Render(ByVal gd As IGraphicsDevice)
            Dim r As Renderer = CType(gd, Renderer)
            RenderImages(r)
            RenderInfoWindows(r)
            MyBase.Render(r)
            RenderAllProcess(r)
        End Sub

#Region "スクリプト・エンジン"
        ''' <summary>
        ''' 非同期にデータを読み込みます
        ''' </summary>
        Private Function cmdTheBeginning(ByVal params As ScriptValue()) As ScriptValue
            ' The script passes the save slot number first and then the name of a script to call
            ' on each tick while loading, which may be empty. The command returns an empty string
            ' as its result.
            RegisterThreadAction(New AsyncDataLoader(AddressOf UnregisterThreadAction, Me, params(0).AsInt32(), params(1).AsString()))
            Return String.Empty
        End Function
        Protected Overrides Function GetCommandMap() As System.Collections.Generic.IDictionary(Of String, CommandImpl)
            ' Copies the base command map and adds TheBeginning; Add throws if the base map
            ' already has that name.
            Dim map As New Dictionary(Of String, CommandImpl)(MyBase.GetCommandMap())
            map.Add("TheBeginning", AddressOf cmdTheBeginning)
            Return map
        End Function
#End Region

        Public Overrides Sub Tick(ByVal delta As TimeSpan)
            ' Processes are ticked before the base engine.
            TickAllProcess(delta)
            MyBase.Tick(delta)
        End Sub

        Private Class AsyncDataLoader
            Inherits Action
            Private myEngine As BootEngine = Nothing
            Private mySlot As Integer = 0
            Private myCallback As String = String.Empty
            Private th As Thread = Nothing
            ''' <summary>
            ''' Passes a failure from the loader thread to the game thread.
            ''' </summary>
            Private ex As Exception = Nothing
            Public Sub New(ByVal unreg As UnregisterActionCallback, ByVal eng As BootEngine, ByVal slot As Integer, ByVal cb As String)
                MyBase.New(unreg)
                myEngine = eng
                mySlot = slot
                myCallback = cb
                ' A background thread, so it does not keep the process alive at exit.
                th = New Thread(AddressOf LoadIt)
                th.IsBackground = True
                th.Name = "Async Data Loader"
                th.Start()
            End Sub
            Private Sub LoadIt()
                Try
                    Dim gi As SavedGameInfo = SystemInfo.[Global].GetSavedGameInfo(mySlot)

                    ' Reads from Saved\SlotN, e.g. Saved\Slot2 for slot 2; LoadElement falls back
                    ' to the working directory for any file missing there.
                    Dim path As String = Util.CombinePath("Saved", String.Format("Slot{0}", mySlot))
                    Dim elm As IList(Of Element)
                    ' Installs types in the order GetDefinedTypeNames returns them.
                    For Each name As String In Element.GetDefinedTypeNames()
                        elm = Johan_Sebastian_Bach.[Global].LoadElement(name, path)
                        Select Case name
                            Case "SystemInfo"
                                SystemInfo.SetGlobalData(CType(elm(0), SystemInfo))
                            Case "GameInfo"
                                GameInfo.SetGlobalData(CType(elm(0), GameInfo))
                            Case "Area"
                                ElementArray(Of Area).SetGlobalData(New AreaArray(CType(elm, IList(Of Area))))
                                ' Shared and per-area material, animation, block and script files
                                ' come from the working directory through MakeFilePath and
                                ' ParseModule, not from the slot folder. The loop below walks the
                                ' Area collection installed just above.
                                Area.LoadGlobalActorMaterial(Johan_Sebastian_Bach.GetStream(Johan_Sebastian_Bach.MakeFilePath("Area", "ActorMaterial")))
                                Area.LoadGlobalAnimation(Johan_Sebastian_Bach.GetStream(Johan_Sebastian_Bach.MakeFilePath("Area", "Animation")))
                                Area.SetGlobalScript(Johan_Sebastian_Bach.ParseModule(Util.CombinePath("Area", "Area")))
                                For Each area As Area In ElementArray(Of Area).[Global]
                                    area.LoadMaterial(Johan_Sebastian_Bach.GetStream(Johan_Sebastian_Bach.MakeFilePath("Area", area.Tag, "AreaMaterial")))
                                    area.LoadActorMaterial(Johan_Sebastian_Bach.GetStream(Johan_Sebastian_Bach.MakeFilePath("Area", area.Tag, "ActorMaterial")))
                                    area.LoadAnimation(Johan_Sebastian_Bach.GetStream(Johan_Sebastian_Bach.MakeFilePath("Area", area.Tag, "Animation")))
                                    area.LoadBlockName(Johan_Sebastian_Bach.GetStream(Johan_Sebastian_Bach.MakeFilePath("Area", area.Tag, "Block")))
                                    area.SetScript(Johan_Sebastian_Bach.ParseModule(Util.CombinePath("Area", area.Tag, "Script")))
                                Next
                            Case "Vehicle"
                                ElementArray(Of Vehicle).SetGlobalData(New VehicleArray(CType(elm, IList(Of Vehicle))))
                            Case "Hero"
                                ElementArray(Of Hero).SetGlobalData(New HeroArray(CType(elm, IList(Of Hero))))
                            Case "Enemy"
                                ElementArray(Of Enemy).SetGlobalData(New EnemyArray(CType(elm, IList(Of Enemy))))
                            Case Else
                                ' System フラグのついていないユーザー定義型を抽出し、汎用的なコンテナに統合する
                                If Not Element.GetMetaData(name, "System", False).AsBoolean() Then
                                    UserDefinedElementArray.SetData(name, New UserDefinedElementArray(CType(elm, IList(Of UserDefinedElement))))
                                End If
                        End Select
                    Next
                    ' The tag dictionary is rebuilt only after every type is installed, and then
                    ' the engine and party state are reset.
                    Johan_Sebastian_Bach.[Global].ResetGlobalRef()
                    AppActionEngine.CleanUp()
                    Party.Reset()
                Catch e As Exception
                    ' Keeps the failure for Tick on the game thread, so no exception escapes the
                    ' loader thread.
                    Interlocked.Exchange(ex, e)
                End Try
                Thread.MemoryBarrier()
            End Sub
            Public Overrides Sub Tick(ByVal delta As TimeSpan)
                MyBase.Tick(delta)
                ' Join(TimeSpan.Zero) checks for completion without blocking. Once the thread has
                ' finished, success ends this action and a stored failure is rethrown on the game
                ' thread.
                If th.Join(TimeSpan.Zero) Then
                    Dim e As Exception = Interlocked.Exchange(ex, Nothing)
                    If e Is Nothing Then
                        EndOfAction()
                    Else
                        Throw e
                    End If
                ElseIf myCallback <> String.Empty Then
                    ' While loading is still running, the callback script is called on every tick.
                    myEngine.CallScript(myCallback)
                End If
            End Sub
        End Class
    End Class

#Region "エントリ ポイント"

    <STAThread()> _
    Public Shared Sub Main()
        ' ログ出力の設定
        Trace.Listeners.Add(New TextWriterTraceListener(New FileStream("Log.txt", FileMode.Create, FileAccess.Write, FileShare.Read), Application.ProductName))
        Trace.AutoFlush = True

        Try
            Util.AppendToLog("Log started at ", DateTime.UtcNow.ToString("r"))
            ' Global is set before the game starts, so startup code that uses Global can reach the
            ' instance.
            globalInstance = New Johan_Sebastian_Bach(Nothing)
            Try
                globalInstance.MyFire()
                globalInstance.DoMainLoop()
            Finally
                ' Shutdown and the clearing of Global run even when the loop throws; the exception
                ' then reaches the outer Catch, which logs it and shows a message.
                globalInstance.MyExtinguisher()
                globalInstance = Nothing
            End Try
        Catch e As Exception
            Trace.WriteLine(String.Empty)
            Trace.WriteLine("Error Information-->")
            Trace.WriteLine(String.Empty)
            Trace.WriteLine(e.ToString())
            Trace.WriteLine(String.Empty)
            Trace.WriteLine("<--Error Information")
            Trace.WriteLine(String.Empty)

            MessageBox.Show("エラーが発生しました。", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
        Finally
            Util.AppendToLog("Log ended at ", DateTime.UtcNow.ToString("r"))
            Trace.Flush()
            Trace.Listeners.Remove(Application.ProductName)
        End Try
    End Sub

#End Region
End Class
