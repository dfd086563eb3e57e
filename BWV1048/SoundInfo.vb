' Describes one sound effect: its file path and a multiplex count read from element data, plus the
' loaded OneShotSound. Sound loads lazily through Johan_Sebastian_Bach.Global when nothing is
' loaded, while RawSound reads and writes the field without that step. Galaxy.Load fills the field
' and Galaxy.Unload clears it.
Imports GameEngine
Imports GameLib

Public NotInheritable Class SoundInfo
    Inherits Element

#Region "Public Interface"

    Public Sub New(ByVal tagName As String)
        MyBase.New(tagName)
    End Sub
    Public Property RawSound() As OneShotSound
        Get
            Return mySound
        End Get
        Set(ByVal value As OneShotSound)
            mySound = value
        End Set
    End Property
    Public Property Sound() As OneShotSound
        Get
            If mySound Is Nothing Then
                ' If this load leaves the field empty, the getter still returns Nothing.
                Johan_Sebastian_Bach.Global.LoadSound(Tag)
            End If
            Return mySound
        End Get
        Set(ByVal value As OneShotSound)
            mySound = value
        End Set
    End Property
    Public ReadOnly Property FilePath() As String
        Get
            Return myFilePath
        End Get
    End Property
    Public ReadOnly Property Multiplex() As Integer
        Get
            Return myMultiplex
        End Get
    End Property

#End Region

#Region "Internal Members"

    Private mySound As OneShotSound = Nothing
    Private myFilePath As String = Nothing
    ''' <summary>
    ''' The value 2 holds only until RestoreState replaces it with the stored count.
    ''' </summary>
    Private myMultiplex As Integer = 2
    ' XML スキーマのテキスト
    Protected Const KeyPath As String = "Path"
    Protected Const KeyMultiplex As String = "Multiplex"

    Protected Overrides Sub RestoreState()
        myFilePath = GetString(KeyPath)
        myMultiplex = GetInt32(KeyMultiplex)
        MyBase.RestoreState()
    End Sub

#End Region

End Class

Public Class SoundArray
    Inherits ElementArray(Of SoundInfo)

    Sub New()
        MyBase.New()
    End Sub

#Region "Internal Members"

    Protected Overrides Function CreateElement(ByVal tagName As String) As SoundInfo
        Return New SoundInfo(tagName)
    End Function

#End Region

End Class
