' Base for game actions whose picture is drawn with GDI+ into an off-screen texture and then put
' on screen through the renderer. Each Render creates the texture if it is absent, repaints it
' through Paint only when it is marked dirty, and then binds it while RenderTex draws it, with
' optional hooks before and after. Subclasses call Invalidate whenever what Paint draws changes.
Imports GameEngine
Imports GameLib
Imports RectangleF = System.Drawing.RectangleF
Public MustInherit Class ActionWithGDI
    Inherits GameEngine.Action : Implements IDisposableAction

    Protected MustOverride Sub RenderTex(ByVal r As Renderer)
    Protected MustOverride Sub Paint(ByVal g As System.Drawing.Graphics)
    Protected Overridable Sub Dispose()
        If Not myGdiTex Is Nothing Then
            CType(myGdiTex.Texture, GameLib.DisposableObject).Dispose()
            myGdiTex = Nothing
        End If
    End Sub
    Private Sub IDisposableAction_Dispose() Implements IDisposableAction.Dispose
        Me.Dispose()
    End Sub

    Public Sub New(ByVal unreg As GameEngine.Action.UnregisterActionCallback, ByVal surfaceSize As System.Drawing.Size)
        MyBase.New(unreg)
        mySurfaceSize = surfaceSize
    End Sub
    Public Overrides Sub EndOfAction()
        If Not myGdiTex Is Nothing Then
            If Not myGdiTex.RawTexture Is Nothing Then
                CType(myGdiTex.RawTexture, GameLib.DisposableObject).Dispose()
                myGdiTex.RawTexture = Nothing
            End If
            myGdiTex = Nothing
        End If
        MyBase.EndOfAction()
    End Sub

    Private mySurfaceSize As System.Drawing.Size
    Private myGdiTex As TextureInfo = Nothing
    ''' <summary>
    ''' Starts True so the first Render paints. It stays True if Paint throws, because it is cleared
    ''' only after the paint block, so the next Render tries again.
    ''' </summary>
    Private myDirty As Boolean = True
    Protected Sub Invalidate()
        myDirty = True
    End Sub
    Protected Overridable Sub PreRenderTex(ByVal r As Renderer)

    End Sub
    Protected Overridable Sub PostRenderTex(ByVal r As Renderer)

    End Sub
    Public Overrides Sub Render(ByVal gd As IGraphicsDevice)
        Dim r As Renderer = DirectCast(gd, Renderer)
        ' RawTexture becomes Nothing when the renderer releases its GDI textures, as its Dispose
        ' does during Recreate, so a fresh texture is made here and then repainted.
        If myGdiTex Is Nothing OrElse myGdiTex.RawTexture Is Nothing Then
            myGdiTex = r.CreateGDITexture(mySurfaceSize.Width, mySurfaceSize.Height)
            myDirty = True
        End If
        Dim rawTex As GameLib.GDITexture = CType(myGdiTex.RawTexture, GameLib.GDITexture)
        If myDirty Then
            rawTex.Clear()
            Try
                ' BeginGDI ends the renderer's scene and EndGDI reopens it, so EndGDI sits in
                ' Finally to restore the scene even if Paint throws.
                Paint(r.BeginGDI(rawTex))
            Finally
                r.EndGDI()
            End Try
            myDirty = False
        End If

        PreRenderTex(r)
        r.SetTexture(myGdiTex)
        Try
            RenderTex(r)
        Finally
            r.ResetTexture()
        End Try
        PostRenderTex(r)

        MyBase.Render(r)
    End Sub
End Class
