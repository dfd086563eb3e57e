Imports System.IO

Imports GameEngine
Imports GameLib

Partial Public NotInheritable Class Johan_Sebastian_Bach

#Region "起動"
    ''' <summary>
    ''' Brings up the plug-ins and types, the window, the devices and the data tables in the order
    ''' they depend on each other, and registers the boot script.
    ''' </summary>
    Private Sub MyFire()
        MyBase.Fire()

        myAppWindow = New Form()

        ' The default copy is what ResetToDefault restores; the global one is what the game changes.
        SystemInfo.SetGlobalDefaultData(SystemInfo.CreateDefaultInstance())
        SystemInfo.SetGlobalData(SystemInfo.CreateDefaultInstance())

        myRenderer = New Renderer(myAppWindow, myFullScreen)

        ' Without an audio device the game runs silently.
        Try
            myGalaxy = New Galaxy(myAppWindow)
        Catch ex As Exception
            Util.AppendToLog("Audio disabled: ", ex.Message)
            myAudioEnabled = False
        End Try

        myKeyboard = New KeyboardDevice(myAppWindow)
        ' The first joystick is used when one is attached.
        Try
            myJoystick = New JoystickDevice(0)
            myJoyCaps = myJoystick.Caps
        Catch ex As Exception
            myJoystick = Nothing
        End Try

        ElementArray(Of TextureInfo).SetGlobalData(ElementArray(Of TextureInfo).Load(Of TextureArray)(File.OpenRead(MakeFilePath("TextureInfo")), GetEncoding(), "TextureInfo"))
        ElementArray(Of SoundInfo).SetGlobalData(ElementArray(Of SoundInfo).Load(Of SoundArray)(File.OpenRead(MakeFilePath("SoundInfo")), GetEncoding(), "SoundInfo"))
        ElementArray(Of MusicInfo).SetGlobalData(ElementArray(Of MusicInfo).Load(Of MusicArray)(File.OpenRead(MakeFilePath("MusicInfo")), GetEncoding(), "MusicInfo"))

        SystemInfo.LoadSavedGameInfoHeaders()
        LoadGameData()

        ' The boot script's end is the game's end.
        RegisterAction(New BootEngine(AddressOf EndOfTheGame, Nothing))
        RegisterAction(New ActionFPSInfo(AddressOf UnregisterAction))
    End Sub

    Private Sub DoMainLoop()
        myAppWindow.Show()
        Do
            Try
                Wheel()
                Exit Do
            Catch ex As Exception
                If Not TryRecoverFromException(ex) Then
                    Throw
                End If
            End Try
        Loop
    End Sub
#End Region

    Partial Private Class ActionFPSInfo
        ''' <summary>
        ''' Sits in the top right corner of the screen in the small font.
        ''' </summary>
        Public Sub New(ByVal unreg As UnregisterActionCallback)
            MyBase.New(unreg, New Rectangle(SystemInfo.Global.ScreenSize.Width - 48, 0, 48, GetLineHeight(SmallFontSize)), CreateSmallFont())
        End Sub
    End Class
End Class
