' Holds one music entry's file path and its start and loop points, read from element data, plus
' the audio object currently playing it. RestoreState turns the stored millisecond integers into
' TimeSpans. Galaxy reads these fields to build an ASF or MIDI player and disposes and clears
' Instance on shutdown.
Imports GameEngine
Imports GameLib

Public NotInheritable Class MusicInfo
    Inherits Element

#Region "Public Interface"

    Public Sub New(ByVal tagName As String)
        MyBase.New(tagName)
    End Sub
    ''' <summary>
    ''' Set from outside this class. Nothing means not playing, and GetMusicVolume treats that as an
    ''' error.
    ''' </summary>
    Public Property Instance() As AudioObject
        Get
            Return myInstance
        End Get
        Set(ByVal value As AudioObject)
            myInstance = value
        End Set
    End Property
    Public ReadOnly Property FilePath() As String
        Get
            Return myFilePath
        End Get
    End Property
    Public ReadOnly Property StartPos() As TimeSpan
        Get
            Return myStartPos
        End Get
    End Property
    Public ReadOnly Property LoopStart() As TimeSpan
        Get
            Return myLoopStart
        End Get
    End Property
    Public ReadOnly Property LoopEnd() As TimeSpan
        Get
            Return myLoopEnd
        End Get
    End Property

#End Region

#Region "Internal Members"

    Private myInstance As AudioObject = Nothing
    Private myFilePath As String = Nothing
    Private myStartPos As TimeSpan = TimeSpan.Zero
    Private myLoopStart As TimeSpan = TimeSpan.Zero
    Private myLoopEnd As TimeSpan = TimeSpan.Zero
    ' XML スキーマのテキスト
    Protected Const KeyPath As String = "Path"
    Protected Const KeyStartPos As String = "StartPos"
    Protected Const KeyLoopStart As String = "LoopStart"
    Protected Const KeyLoopEnd As String = "LoopEnd"

    Protected Overrides Sub RestoreState()
        myFilePath = GetString(KeyPath)
        ' Each point is stored as an integer count of milliseconds, so 1500 becomes 1.5 seconds.
        myStartPos = TimeSpan.FromMilliseconds(GetInt32(KeyStartPos))
        myLoopStart = TimeSpan.FromMilliseconds(GetInt32(KeyLoopStart))
        myLoopEnd = TimeSpan.FromMilliseconds(GetInt32(KeyLoopEnd))
        ' This class's own fields are read before the base restore runs.
        MyBase.RestoreState()
    End Sub

#End Region

End Class

Public Class MusicArray
    Inherits ElementArray(Of MusicInfo)

    Sub New()
        MyBase.New()
    End Sub

#Region "Internal Members"

    Protected Overrides Function CreateElement(ByVal tagName As String) As MusicInfo
        Return New MusicInfo(tagName)
    End Function

#End Region

End Class
