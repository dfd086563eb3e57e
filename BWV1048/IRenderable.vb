''' <summary>
''' Lets an object carry the texture information used to draw it.
''' </summary>
Public Interface IRenderable
    Property TextureInfo() As TextureInfo
End Interface
