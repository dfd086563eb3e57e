' Wraps a GraphicDevice and its back buffer as the game's IGraphicsDevice. It owns the device, the
' file textures in the global TextureInfo array and the GDI textures it hands out, and it disposes
' them together. Drawing follows a fixed order: SetTexture binds a source, the Render or
' RenderBatch overloads draw rectangles from it, and ResetTexture unbinds it. BeginGDI and EndGDI
' step outside the scene so GDI+ can paint into a texture. Recreate disposes a renderer and builds
' a new one for another window mode, then reloads the textures that held device data. Each drawing
' and texture call first checks that the renderer is not disposed.
Imports System
Imports System.Drawing
Imports GameLib
Imports GameEngine
Imports Bitmap = System.Drawing.Bitmap
Imports GDITexture = GameLib.GDITexture
Imports Graphics = System.Drawing.Graphics
Imports Rectangle = System.Drawing.Rectangle
Imports RectangleF = System.Drawing.RectangleF

Public NotInheritable Class Renderer
    Implements IGraphicsDevice, IDisposable

    Public ReadOnly Property IsDisposed() As Boolean
        Get
            Return disposed
        End Get
    End Property

    ''' <summary>
    ''' Called at the start of each device operation, so any use after Dispose fails with
    ''' ObjectDisposedException instead of reaching a released device.
    ''' </summary>
    Public Sub ThrowIfDisposed()
        If IsDisposed Then
            Throw New ObjectDisposedException(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The IsDisposed check makes repeated calls do nothing.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        If Not IsDisposed Then
            Dispose(True)
            GC.SuppressFinalize(Me)
        End If
    End Sub

    ''' <summary>
    ''' Builds a new renderer on presentTarget, for example when switching between windowed and
    ''' full-screen mode. current is disposed first and stays disposed whatever happens afterwards.
    ''' If reloading fails, the new renderer is disposed as well and the exception is rethrown.
    ''' </summary>
    Public Shared Function Recreate(ByVal current As Renderer, ByVal presentTarget As Form, ByVal fullScreen As Boolean) As Renderer
        ' This list must be built before current.Dispose, because Dispose sets each RawTexture to
        ' Nothing. After that, the list is the only record of which textures to reload.
        Dim recList As New List(Of TextureInfo)
        For Each i As TextureInfo In ElementArray(Of TextureInfo).Global
            If Not i.RawTexture Is Nothing Then
                recList.Add(i)
            End If
        Next
        ' The GDI list moves to the new renderer. Dispose emptied its entries, so CreateGDITexture
        ' later prunes them, and ActionWithGDI sees RawTexture as Nothing and asks for a new
        ' texture.
        Dim bak As List(Of KeyValuePair(Of Size, TextureInfo)) = current.myGDITextureList
        current.Dispose()

        Dim dev As New Renderer(presentTarget, fullScreen)
        Try
            For Each t As TextureInfo In recList
                ' Reloads each texture from its FilePath into RawTexture on the new device.
                ' Textures that had no device data before stay unloaded.
                t.RawTexture = LoadTexture(dev.device, t.FilePath)
            Next
            dev.myGDITextureList = bak
        Catch ex As Exception
            dev.Dispose()
            Throw
        End Try
        Return dev
    End Function
    ''' <summary>
    ''' Sets the form's client area to SystemInfo's screen size when windowed. Windowed mode uses a
    ''' fixed border and presents into the form. Full-screen mode drops the border, keeps the form
    ''' on top and also passes zBit to the device.
    ''' </summary>
    Public Sub New(ByVal presentTarget As Form, ByVal fullScreen As Boolean)
        Const zBit As Integer = 16
        ' Starts as Nothing; the GraphicDevice constructor is relied on to fill it, because
        ' element 0 is read right after the call as the back buffer.
        Dim backSurf As RenderTarget() = Nothing
        Dim screenSize As Size = SystemInfo.Global.ScreenSize

        If Not fullScreen Then
            presentTarget.FormBorderStyle = FormBorderStyle.FixedSingle
            presentTarget.TopMost = False
            presentTarget.ClientSize = screenSize
            Me.device = New GraphicDevice(screenSize.Width, screenSize.Height, 1, backSurf)
            backBuffer = backSurf(0)
            Me.device.SetPresentTarget(presentTarget)
        Else
            presentTarget.FormBorderStyle = FormBorderStyle.None
            presentTarget.TopMost = True
            Me.device = New GraphicDevice(presentTarget, screenSize.Width, screenSize.Height, zBit, 1, backSurf)
            backBuffer = backSurf(0)
        End If
    End Sub
    Private disposed As Boolean = False
    ''' <summary>
    ''' When disposing, releases objects in dependency order: global file textures and GDI textures
    ''' first, then the back buffer, then the device they came from. GDI entries stay in the list
    ''' with RawTexture set to Nothing, so Recreate can hand the list over. disposed is set even
    ''' when disposing is False, and in that case nothing is released.
    ''' </summary>
    Public Overloads Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If ElementArray(Of TextureInfo).Global IsNot Nothing Then
                For Each i As TextureInfo In ElementArray(Of TextureInfo).Global
                    If Not i.RawTexture Is Nothing Then
                        CType(i.RawTexture, DisposableObject).Dispose()
                        i.RawTexture = Nothing
                    End If
                Next
            End If
            For Each i As KeyValuePair(Of Size, TextureInfo) In myGDITextureList
                If Not i.Value Is Nothing AndAlso Not i.Value.RawTexture Is Nothing Then
                    CType(i.Value.RawTexture, DisposableObject).Dispose()
                    i.Value.RawTexture = Nothing
                End If
            Next
            If Not backBuffer Is Nothing Then
                CType(backBuffer, DisposableObject).Dispose()
                backBuffer = Nothing
            End If
            If Not device Is Nothing Then
                CType(device, DisposableObject).Dispose()
                device = Nothing
            End If
        End If
        disposed = True
    End Sub
    Public ReadOnly Property DisplayAdapterName() As String
        Get
            Return Me.device.DisplayAdapterName
        End Get
    End Property
    ''' <summary>
    ''' Returns the smallest power of two not below value; any value of 1 or less gives 1. Example:
    ''' for 300, result doubles 1, 2, 4 … 256 to 512, while 256 returns 256.
    ''' </summary>
    Private Shared Function GetMinPow2(ByVal value As Integer) As Integer
        Dim result As Integer = 1
        While result < value
            result *= 2
        End While
        Return result
    End Function
    Private device As GraphicDevice = Nothing
    Private backBuffer As RenderTarget = Nothing
    ''' <summary>
    ''' Holds every GDI texture handed out, keyed by the requested size rather than the rounded
    ''' texture size. Entries whose RawTexture is Nothing are dead and are removed on the next
    ''' CreateGDITexture.
    ''' </summary>
    Private myGDITextureList As New List(Of KeyValuePair(Of Size, TextureInfo))
    Friend Function CreateGDITexture(ByVal width As Integer, ByVal height As Integer) As TextureInfo
        ThrowIfDisposed()
        Dim i As Integer = 0
        ' i advances only when nothing was removed, so when two dead entries sit next to each
        ' other, both are dropped.
        While i < myGDITextureList.Count
            Dim ti As KeyValuePair(Of Size, TextureInfo) = myGDITextureList(i)
            If ti.Value.RawTexture Is Nothing Then
                myGDITextureList.RemoveAt(i)
            Else
                i += 1
            End If
        End While

        Dim result As New TextureInfo("GDITEX")
        ' Each side is rounded up separately, so a 300 by 100 request gets a 512 by 128 device
        ' texture while the list records 300 by 100.
        result.RawTexture = Me.device.CreateGDITexture(GetMinPow2(width), GetMinPow2(height))
        myGDITextureList.Add(New KeyValuePair(Of Size, TextureInfo)(New Size(width, height), result))
        Return result
    End Function
    Private Shared Function LoadTexture(ByVal device As GraphicDevice, ByVal filePath As String) As Texture
        ' filePath must be an absolute URI, or New Uri throws. WebRequest accepts file as well
        ' as http(s) schemes. The texture holds its own copy, so the picture and the response
        ' are closed here.
        Using res As System.Net.WebResponse = System.Net.WebRequest.Create(New Uri(filePath)).GetResponse, bmp As New Bitmap(res.GetResponseStream)
            Return device.CreateTexture(bmp, SystemInfo.Global.Transparent)
        End Using
    End Function
    ''' <summary>
    ''' Goes through LoadTexture, so FilePath must be an absolute URI.
    ''' </summary>
    Public Sub Load(ByVal obj As TextureInfo)
        ThrowIfDisposed()
        obj.Texture = LoadTexture(Me.device, obj.FilePath)
    End Sub
    ''' <summary>
    ''' Does nothing when obj has no device data, so unloading twice is harmless.
    ''' </summary>
    Public Sub Unload(ByVal obj As TextureInfo)
        ThrowIfDisposed()
        If Not obj.RawTexture Is Nothing Then
            CType(obj.RawTexture, DisposableObject).Dispose()
            obj.RawTexture = Nothing
        End If
    End Sub
    Public Sub Present() Implements IGraphicsDevice.Present
        ThrowIfDisposed()
        ' Retries until the device reports a successful present, yielding the thread with Sleep(0)
        ' between tries. The caller stays blocked for as long as Present keeps failing.
        While Not Me.device.Present()
            System.Threading.Thread.Sleep(0)
        End While
    End Sub
    Public Sub Fill(ByVal c As Color) Implements IGraphicsDevice.Fill
        ThrowIfDisposed()
        ' Fills the back buffer with c.
        Me.device.Fill(backBuffer, c)
    End Sub
    ''' <summary>
    ''' Builds one quad per position: x(i) and y(i) fill indexes i*4 to i*4+3. Two sprites give
    ''' eight points, and the second sprite starts at index 4. y must be at least as long as x; any
    ''' extra y entries are ignored.
    ''' </summary>
    Private Function ToVertices(ByVal x() As Single, ByVal y() As Single, ByVal width As Integer, ByVal height As Integer) As PointF()
        Dim result As PointF() = New PointF(x.Length * 4 - 1) {}
        For i As Integer = 0 To x.Length - 1
            Array.Copy(ToVertices(x(i), y(i), width, height), 0, result, i * 4, 4)
        Next
        Return result
    End Function
    Private Function ToVertices(ByVal x As Single, ByVal y As Single, ByVal width As Integer, ByVal height As Integer) As PointF()
        Return ToVertices(New RectangleF(x, y, width, height))
    End Function
    ''' <summary>
    ''' Corners come in the order top-left, top-right, bottom-left, bottom-right, and the device
    ''' calls receive them in that order.
    ''' </summary>
    Private Function ToVertices(ByVal rect As Rectangle) As PointF()
        Return New PointF() {New PointF(rect.Left, rect.Top), New PointF(rect.Right, rect.Top), _
            New PointF(rect.Left, rect.Bottom), New PointF(rect.Right, rect.Bottom)}
    End Function
    Private Function ToVertices(ByVal rect As RectangleF) As PointF()
        Return New PointF() {New PointF(rect.Left, rect.Top), New PointF(rect.Right, rect.Top), _
            New PointF(rect.Left, rect.Bottom), New PointF(rect.Right, rect.Bottom)}
    End Function
    Public Sub Paint(ByVal bounds As Rectangle, ByVal c As Color) Implements IGraphicsDevice.Paint
        ThrowIfDisposed()
        Me.device.Paint(ToVertices(bounds), c)
    End Sub
#Region "GDI"
    Private ownedGraphics As Graphics = Nothing
    Private graphicsUsing As GDITexture = Nothing
    ''' <summary>
    ''' Only one GDI surface may be open at a time; a second call before EndGDI throws
    ''' InvalidOperationException. The scene is ended first so GDI+ paints outside it, and the
    ''' texture is remembered so EndGDI can return the Graphics to it.
    ''' </summary>
    Public Function BeginGDI(ByVal target As GDITexture) As Graphics Implements IGraphicsDevice.BeginGDI
        ThrowIfDisposed()
        If Me.ownedGraphics Is Nothing Then
            EndScene()
            Me.ownedGraphics = target.GetGraphics
            Me.graphicsUsing = target
            Return Me.ownedGraphics
        Else
            Throw New InvalidOperationException("Another GDI being used.")
        End If
    End Function
    ''' <summary>
    ''' Does nothing when no GDI surface is open. Otherwise it gives the Graphics back to the
    ''' texture that issued it and restarts the scene that BeginGDI ended.
    ''' </summary>
    Public Sub EndGDI() Implements IGraphicsDevice.EndGDI
        ThrowIfDisposed()
        If Not ownedGraphics Is Nothing Then
            graphicsUsing.ReleaseGraphics(ownedGraphics)
            ownedGraphics = Nothing
            graphicsUsing = Nothing
            BeginScene()
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Binds tex.Texture as the source for the Render and RenderBatch calls that follow, until
    ''' ResetTexture. ActionWithGDI brackets its drawing this way, with ResetTexture in a Finally.
    ''' </summary>
    Public Sub SetTexture(ByVal tex As TextureInfo)
        ThrowIfDisposed()
        Me.device.PrepareSource(tex.Texture)
    End Sub
    Public Sub ResetTexture() Implements IGraphicsDevice.ResetTexture
        ThrowIfDisposed()
        Me.device.UnprepareSource()
    End Sub
    Public Overloads Sub Render(ByVal destX As Single, ByVal destY As Single, _
        ByVal width As Integer, ByVal height As Integer, ByVal srcX As Integer, ByVal srcY As Integer) Implements IGraphicsDevice.Render
        ' Uses default colours: mask White and light Empty, passed on to the device.
        Render(destX, destY, width, height, srcX, srcY, Color.White, Color.Empty)
    End Sub
    Public Overloads Sub Render(ByVal destX As Single, ByVal destY As Single, _
        ByVal width As Integer, ByVal height As Integer, ByVal srcX As Integer, ByVal srcY As Integer, _
        ByVal alpha As Integer) Implements IGraphicsDevice.Render

        ' Color.FromArgb throws ArgumentException unless alpha is between 0 and 255.
        Render(destX, destY, width, height, srcX, srcY, _
            Color.FromArgb(alpha, Color.White), Color.Empty)
    End Sub
    Public Overloads Sub Render(ByVal destX As Single, ByVal destY As Single, _
        ByVal width As Integer, ByVal height As Integer, _
        ByVal srcX As Integer, ByVal srcY As Integer, _
        ByVal mask As Color, ByVal light As Color) Implements IGraphicsDevice.Render
        ' A negative width or height mirrors the source. The quad uses the absolute size, while
        ' the source rectangle keeps the negative size and moves its origin to the far edge.
        ' Example: width -32 with srcX 0 draws a quad 32 wide from a source rectangle with X 31
        ' and width -32, which flips it horizontally; height works the same way vertically.
        ThrowIfDisposed()
        If width >= 0 Then
            If height >= 0 Then
                Me.device.Render(ToVertices(destX, destY, width, height), _
                    New Rectangle(srcX, srcY, width, height), mask, light)
            Else
                Me.device.Render(ToVertices(destX, destY, width, -height), _
                    New Rectangle(srcX, srcY - height - 1, width, height), mask, light)
            End If
        Else
            If height >= 0 Then
                Me.device.Render(ToVertices(destX, destY, -width, height), _
                    New Rectangle(srcX - width - 1, srcY, width, height), mask, light)
            Else
                Me.device.Render(ToVertices(destX, destY, -width, -height), _
                    New Rectangle(srcX - width - 1, srcY - height - 1, width, height), mask, light)
            End If
        End If
    End Sub
    Public Overloads Sub Render(ByVal destX As Single, ByVal destY As Single, _
        ByVal destWidth As Single, ByVal destHeight As Single, _
        ByVal srcX As Integer, ByVal srcY As Integer, _
        ByVal srcWidth As Integer, ByVal srcHeight As Integer) Implements IGraphicsDevice.Render

        Render(destX, destY, destWidth, destHeight, srcX, srcY, srcWidth, srcHeight, _
            Color.White, Color.Empty)
    End Sub
    Public Overloads Sub Render(ByVal destX As Single, ByVal destY As Single, _
        ByVal destWidth As Single, ByVal destHeight As Single, _
        ByVal srcX As Integer, ByVal srcY As Integer, _
        ByVal srcWidth As Integer, ByVal srcHeight As Integer, _
        ByVal alpha As Integer) Implements IGraphicsDevice.Render

        Render(destX, destY, destWidth, destHeight, srcX, srcY, srcWidth, srcHeight, _
            Color.FromArgb(alpha, Color.White), Color.Empty)
    End Sub
    Public Overloads Sub Render(ByVal destX As Single, ByVal destY As Single, _
        ByVal destWidth As Single, ByVal destHeight As Single, _
        ByVal srcX As Integer, ByVal srcY As Integer, _
        ByVal srcWidth As Integer, ByVal srcHeight As Integer, _
        ByVal mask As Color, ByVal light As Color) Implements IGraphicsDevice.Render
        ' Stretch variant: the quad takes destWidth and destHeight as given, and only negative
        ' source sizes mirror, with the same origin shift as the overload above.
        ThrowIfDisposed()
        If srcWidth >= 0 Then
            If srcHeight >= 0 Then
                Me.device.Render(ToVertices(New RectangleF(destX, destY, destWidth, destHeight)), _
                    New Rectangle(srcX, srcY, srcWidth, srcHeight), mask, light)
            Else
                Me.device.Render(ToVertices(New RectangleF(destX, destY, destWidth, destHeight)), _
                    New Rectangle(srcX, srcY - srcHeight - 1, srcWidth, srcHeight), mask, light)
            End If
        Else
            If srcHeight >= 0 Then
                Me.device.Render(ToVertices(New RectangleF(destX, destY, destWidth, destHeight)), _
                    New Rectangle(srcX - srcWidth - 1, srcY, srcWidth, srcHeight), mask, light)
            Else
                Me.device.Render(ToVertices(New RectangleF(destX, destY, destWidth, destHeight)), _
                    New Rectangle(srcX - srcWidth - 1, srcY - srcHeight - 1, srcWidth, srcHeight), mask, light)
            End If
        End If
    End Sub
    Public Overloads Sub RenderBatch(ByVal destX() As Single, ByVal destY() As Single, _
        ByVal width As Integer, ByVal height As Integer, ByVal srcX As Integer, ByVal srcY As Integer) Implements IGraphicsDevice.RenderBatch
        ' Draws one quad per destX and destY pair, all from the same source rectangle, with the
        ' same mirroring for negative sizes. This overload passes the byte 255 where the next one
        ' takes mask and light colours.
        ThrowIfDisposed()
        If width >= 0 Then
            If height >= 0 Then
                Me.device.RenderBatch(ToVertices(destX, destY, width, height), _
                    New Rectangle(srcX, srcY, width, height), CByte(255))
            Else
                Me.device.RenderBatch(ToVertices(destX, destY, width, -height), _
                    New Rectangle(srcX, srcY - height - 1, width, height), CByte(255))
            End If
        Else
            If height >= 0 Then
                Me.device.RenderBatch(ToVertices(destX, destY, -width, height), _
                    New Rectangle(srcX - width - 1, srcY, width, height), CByte(255))
            Else
                Me.device.RenderBatch(ToVertices(destX, destY, -width, -height), _
                    New Rectangle(srcX - width - 1, srcY - height - 1, width, height), CByte(255))
            End If
        End If
    End Sub
    Public Overloads Sub RenderBatch(ByVal destX() As Single, ByVal destY() As Single, _
        ByVal width As Integer, ByVal height As Integer, ByVal srcX As Integer, ByVal srcY As Integer, _
        ByVal mask As Color, ByVal light As Color) Implements IGraphicsDevice.RenderBatch
        ' Works like the overload above, except that the caller's mask and light go to the device.
        ThrowIfDisposed()
        If width >= 0 Then
            If height >= 0 Then
                Me.device.RenderBatch(ToVertices(destX, destY, width, height), _
                    New Rectangle(srcX, srcY, width, height), mask, light)
            Else
                Me.device.RenderBatch(ToVertices(destX, destY, width, -height), _
                    New Rectangle(srcX, srcY - height - 1, width, height), mask, light)
            End If
        Else
            If height >= 0 Then
                Me.device.RenderBatch(ToVertices(destX, destY, -width, height), _
                    New Rectangle(srcX - width - 1, srcY, width, height), mask, light)
            Else
                Me.device.RenderBatch(ToVertices(destX, destY, -width, -height), _
                    New Rectangle(srcX - width - 1, srcY - height - 1, width, height), mask, light)
            End If
        End If
    End Sub
    ''' <summary>
    ''' BeginGDI and EndGDI also call BeginScene and EndScene, so a GDI paint ends the current scene
    ''' and opens a new one.
    ''' </summary>
    Public Sub BeginScene() Implements IGraphicsDevice.BeginScene
        ThrowIfDisposed()
        Me.device.BeginScene()
    End Sub
    Public Sub EndScene() Implements IGraphicsDevice.EndScene
        ThrowIfDisposed()
        Me.device.EndScene()
    End Sub
End Class
