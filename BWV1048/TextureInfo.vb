' Describes one texture: a file path or web URL read from element data, and a lazily loaded
' Texture. Texture and Size ask Johan_Sebastian_Bach.Global to load it by tag when the field is
' empty, while the Friend RawTexture reaches the field directly. Fighter.SetData finds these
' entries by tag in the global texture array.
Imports System.Drawing
Imports System.IO
Imports GameEngine
Imports GameLib

Public NotInheritable Class TextureInfo
    Inherits Element

#Region "Public Interface"

    Public Sub New(ByVal tagName As String)
        MyBase.New(tagName)
    End Sub
    Friend Property RawTexture() As Texture
        Get
            Return myTexture
        End Get
        Set(ByVal value As Texture)
            myTexture = value
        End Set
    End Property
    Public Property Texture() As Texture
        Get
            If myTexture Is Nothing Then
                Johan_Sebastian_Bach.Global.LoadTexture(Tag)
            End If
            Return myTexture
        End Get
        Set(ByVal value As Texture)
            myTexture = value
        End Set
    End Property
    ''' <summary>
    ''' Reads through Texture, so asking for the size can trigger a load.
    ''' </summary>
    Public ReadOnly Property Size() As Size
        Get
            Return Texture.Size
        End Get
    End Property
    Public ReadOnly Property FilePath() As String
        Get
            Return myFilePath
        End Get
    End Property

#End Region

#Region "Internal Members"

    Private myTexture As Texture = Nothing
    Private myFilePath As String = Nothing
    ' XML スキーマのテキスト
    Protected Const KeyPath As String = "Path"

    Protected Overrides Sub RestoreState()
        myFilePath = GetString(KeyPath)
        ' A path beginning with http, which also covers https, is kept as is, and so is a rooted
        ' path. A relative one such as img\a.png is resolved against the process's current
        ' directory when the state is restored.
        If Not myFilePath.StartsWith(Uri.UriSchemeHttp) _
                AndAlso Not Path.IsPathRooted(myFilePath) Then
            myFilePath = Path.GetFullPath(myFilePath)
        End If
        MyBase.RestoreState()
    End Sub

#End Region

End Class

Public Class TextureArray
    Inherits ElementArray(Of TextureInfo)

    Sub New()
        MyBase.New()
    End Sub

#Region "Internal Members"

    Protected Overrides Function CreateElement(ByVal tagName As String) As TextureInfo
        Return New TextureInfo(tagName)
    End Function

#End Region

End Class
