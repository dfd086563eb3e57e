Imports System.Drawing

''' <summary>
''' The drawing device handed to Render. Texture loading and selection take the program's own
''' texture type and so are not part of this interface.
''' </summary>
Public Interface IGraphicsDevice
    Sub Present()
    Sub Fill(ByVal c As Color)
    Sub Paint(ByVal bounds As Rectangle, ByVal c As Color)
    ''' <summary>
    ''' BeginGDI returns a System.Drawing Graphics for the given GDITexture. EndGDI takes no
    ''' argument, so it can only end the current GDI session, and each BeginGDI is matched by one
    ''' EndGDI.
    ''' </summary>
    Function BeginGDI(ByVal target As GameLib.GDITexture) As Graphics
    Sub EndGDI()
    Sub ResetTexture()
    ''' <summary>
    ''' These three overloads take a single width and height for both source and destination, so the
    ''' region keeps its pixel size. Destination positions are Single and source positions are
    ''' Integer.
    ''' </summary>
    Sub Render(ByVal destX As Single, ByVal destY As Single, _
        ByVal width As Integer, ByVal height As Integer, ByVal srcX As Integer, ByVal srcY As Integer)
    Sub Render(ByVal destX As Single, ByVal destY As Single, _
        ByVal width As Integer, ByVal height As Integer, ByVal srcX As Integer, ByVal srcY As Integer, _
        ByVal alpha As Integer)
    Sub Render(ByVal destX As Single, ByVal destY As Single, _
        ByVal width As Integer, ByVal height As Integer, _
        ByVal srcX As Integer, ByVal srcY As Integer, _
        ByVal mask As Color, ByVal light As Color)
    ''' <summary>
    ''' Destination and source sizes are given separately here, so the drawn region can differ in
    ''' size from its source. For example, destWidth 64 with srcWidth 32 doubles the width.
    ''' </summary>
    Sub Render(ByVal destX As Single, ByVal destY As Single, _
        ByVal destWidth As Single, ByVal destHeight As Single, _
        ByVal srcX As Integer, ByVal srcY As Integer, _
        ByVal srcWidth As Integer, ByVal srcHeight As Integer)
    Sub Render(ByVal destX As Single, ByVal destY As Single, _
        ByVal destWidth As Single, ByVal destHeight As Single, _
        ByVal srcX As Integer, ByVal srcY As Integer, _
        ByVal srcWidth As Integer, ByVal srcHeight As Integer, _
        ByVal alpha As Integer)
    Sub Render(ByVal destX As Single, ByVal destY As Single, _
        ByVal destWidth As Single, ByVal destHeight As Single, _
        ByVal srcX As Integer, ByVal srcY As Integer, _
        ByVal srcWidth As Integer, ByVal srcHeight As Integer, _
        ByVal mask As Color, ByVal light As Color)
    ''' <summary>
    ''' RenderBatch takes parallel arrays of destination coordinates that share one source rectangle
    ''' and size.
    ''' </summary>
    Sub RenderBatch(ByVal destX() As Single, ByVal destY() As Single, _
        ByVal width As Integer, ByVal height As Integer, ByVal srcX As Integer, ByVal srcY As Integer)
    Sub RenderBatch(ByVal destX() As Single, ByVal destY() As Single, _
        ByVal width As Integer, ByVal height As Integer, ByVal srcX As Integer, ByVal srcY As Integer, _
        ByVal mask As Color, ByVal light As Color)
    Sub BeginScene()
    Sub EndScene()
End Interface
