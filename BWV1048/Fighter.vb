' Fighter is the shared base for Hero and Enemy. It adds a texture reference that CopyTo carries
' to copies and that SetData fills from script data by tag name.
Imports GameEngine
Imports GameLib

Public MustInherit Class Fighter
    Inherits Element
    Implements IRenderable

#Region "Public Interface"

    Public Property TextureInfo() As TextureInfo Implements IRenderable.TextureInfo
        Get
            Return myTextureInfo
        End Get
        Set(ByVal value As TextureInfo)
            myTextureInfo = value
        End Set
    End Property
    Protected Overrides Sub CopyTo(ByVal dest As Element)
        MyBase.CopyTo(dest)
        ' dest must be a Fighter or the cast throws, and the texture reference is shared rather
        ' than cloned.
        With CType(dest, Fighter)
            .myTextureInfo = myTextureInfo
        End With
    End Sub
    Public Overrides Sub SetData(ByVal name As String, ByVal value As ScriptValue)
        ' Base handling runs first. Only the Texture key is handled here: it looks the string up
        ' in the global TextureInfo array, and a null or empty string clears it.
        MyBase.SetData(name, value)
        Select Case name
            Case KeyTexture
                If Not String.IsNullOrEmpty(value.AsString) Then
                    myTextureInfo = ElementArray(Of TextureInfo).Global(value.AsString)
                Else
                    myTextureInfo = Nothing
                End If
        End Select
    End Sub

#End Region

#Region "Internal Members"

    Protected Sub New(ByVal tagName As String)
        MyBase.New(tagName)
    End Sub

    Private myTextureInfo As TextureInfo = Nothing
    ' XML スキーマのテキスト
    Protected Const KeyTexture As String = "Texture"

#End Region

End Class
