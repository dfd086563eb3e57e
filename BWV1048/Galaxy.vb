' Owns the audio device built on the main window and hands out sound and music objects looked up
' by tag in the global SoundArray and MusicArray. Load and Unload create and release a SoundInfo's
' one-shot sound on that device. GetAudioObject returns an entry's sound, or builds a new ASF or
' MIDI player for a music entry. Dispose releases music instances and loaded sounds in the global
' arrays before the device itself, after which every method that calls ThrowIfDisposed refuses to
' work.
Imports System.Windows.Forms
Imports GameEngine
Imports GameLib

Public NotInheritable Class Galaxy
    Implements IDisposable

#Region "Public Interface"

    Public Sub New(ByVal mainWindow As Form)
        myAudio = New AudioDevice(mainWindow)
    End Sub

    Private disposed As Boolean = False
    Public ReadOnly Property IsDisposed() As Boolean
        Get
            Return disposed
        End Get
    End Property
    Public Sub ThrowIfDisposed()
        If IsDisposed Then
            Throw New ObjectDisposedException(Nothing)
        End If
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The flag check makes repeated Dispose calls do nothing, and finalization is suppressed
        ' only on the first real dispose.
        If Not IsDisposed Then
            Dispose(True)
            GC.SuppressFinalize(Me)
        End If
    End Sub
    ''' <summary>
    ''' Managed cleanup runs only when disposing is True, but the flag is set either way, so
    ''' ThrowIfDisposed starts failing even after a False call. Music instances go first, then
    ''' sounds, then the device they were made on.
    ''' </summary>
    Public Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If MusicArray.Global IsNot Nothing Then
                For Each mus As MusicInfo In MusicArray.Global
                    If mus.Instance IsNot Nothing Then
                        mus.Instance.Dispose()
                        mus.Instance = Nothing
                    End If
                Next
            End If
            If SoundArray.Global IsNot Nothing Then
                For Each snd As SoundInfo In SoundArray.Global
                    If snd.Sound IsNot Nothing Then
                        snd.Sound.Dispose()
                        snd.Sound = Nothing
                    End If
                Next
            End If
            If myAudio IsNot Nothing Then
                myAudio.Dispose()
                myAudio = Nothing
            End If
        End If
        disposed = True
    End Sub
    Public Sub Load(ByVal obj As SoundInfo)
        ThrowIfDisposed()
        ' Builds the sound from the entry's path and Multiplex count on this device, and writes
        ' RawSound so the lazy Sound getter is not used.
        obj.RawSound = New OneShotSound(myAudio, obj.FilePath, obj.Multiplex)
    End Sub
    Public Sub Unload(ByVal obj As SoundInfo)
        ThrowIfDisposed()
        If obj.RawSound IsNot Nothing Then
            ' Clearing the field after disposing lets a later Sound access go through lazy loading
            ' again.
            obj.RawSound.Dispose()
            obj.RawSound = Nothing
        End If
    End Sub
    Public Property DefaultMusicVolume() As Integer
        Get
            Return myDefaultMusicVolume
        End Get
        Set(ByVal value As Integer)
            myDefaultMusicVolume = value
        End Set
    End Property
    Public ReadOnly Property CurrentMusic() As MusicInfo
        Get
            Return myCurrentMusic
        End Get
    End Property
    Public Function GetMusicVolume(ByVal tagName As String) As Integer
        ThrowIfDisposed()
        Dim mus As MusicInfo = MusicArray.Global(tagName)
        If mus.Instance IsNot Nothing Then
            ' The device volume is scaled to a percentage: 0.625 gives 62.5, which Math.Round's
            ' default to-even rounding turns into 62.
            Return CInt(Math.Round(mus.Instance.GetVolume() * 100))
        End If
        Throw New InvalidOperationException(tagName + " は再生中でありません。")
    End Function
    Public Function GetSoundVolume() As Integer
        Return mySoundVolume
    End Function
    Public Sub SetSoundVolume(ByVal value As Integer)
        mySoundVolume = value
    End Sub
    Public Function GetAudioObject(ByVal tagName As String) As AudioObject
        ' Sound tags are checked before music tags, so a tag in both arrays returns the sound. A
        ' music tag builds a new player on every call, picked by file extension, and a tag found
        ' in neither gives Nothing.
        If SoundArray.Global.Contains(tagName) Then
            Return SoundArray.Global(tagName).Sound
        ElseIf MusicArray.Global.Contains(tagName) Then
            Dim mus As MusicInfo = MusicArray.Global(tagName)
            If ASFObject.CheckExtension(mus.FilePath) Then
                Return New ASFObject( _
                    myAudio, mus.FilePath, mus.StartPos, mus.LoopStart, mus.LoopEnd)
            Else
                Return New MIDIObject( _
                    myAudio, mus.FilePath, mus.StartPos, mus.LoopStart, mus.LoopEnd)
            End If
        End If
        Return Nothing
    End Function
    Public Function GetMasterVolume() As Single
        Return myAudio.GetVolume()
    End Function
    Public Sub SetMasterVolume(ByVal value As Single)
        myAudio.SetVolume(value)
    End Sub

#End Region

#Region "Internal Members"

    Private myAudio As AudioDevice = Nothing
    ''' <summary>
    ''' These volumes are only stored here and start at 100.
    ''' </summary>
    Private myDefaultMusicVolume As Integer = 100
    Private myCurrentMusic As MusicInfo = Nothing
    Private mySoundVolume As Integer = 100

#End Region

End Class
