' Area is a map built from 32×32-pixel cells on up to 100 layers (indices 0–99), with its geometry
' streamed in named blocks as the view moves. LoadBlockName supplies each block's pixel rectangle.
' PreloadRegion creates or drops blocks around a view and marks which are visible. LoadBlock fills
' only blocks that PreloadRegion has already created. MakeThem merges the loaded, visible blocks
' into per-layer arrays of rows, which SetGeometry installs for GetThere and GetVisible. Shared
' fields hold the global actor materials, the global animations, the global script and
' GetVisible's last result for every instance.
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports GameEngine

Public NotInheritable Class Area
    Inherits GameEngine.Element
    Implements IRenderable

    Public Const CellWidth As Integer = 32
    Public Const CellHeight As Integer = 32
    Private Shared myGlobalScriptInfo As New GameEngine.ModuleInfo
    Private myBinaryGeometryFile As Boolean = False
    Private myTextureInfo As TextureInfo = Nothing
    ''' <summary>
    ''' Parsed by LoadGlobalActorMaterial; LoadActorMaterial copies every entry except key 0 into
    ''' each area's own actor table.
    ''' </summary>
    Private Shared myGlobalActorMaterialTable As New Dictionary(Of Integer, GeometryData())
    Private Shared myGlobalAnimationTable As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Indexed by layer, then row, then cell; GetThere and GetVisible depend on rows ascending by Y
    ''' and cells ascending by X, the order MakeThem produces.
    ''' </summary>
    Private myGeometries(99)()() As GeometryData
    ''' <summary>
    ''' Blocks created by PreloadRegion, keyed by block name; a block can exist here before its
    ''' geometry is loaded.
    ''' </summary>
    Private myBlocks As New Dictionary(Of String, AreaBlock)(4)
    ''' <summary>
    ''' Pixel rectangle of each block, filled by LoadBlockName and used by PreloadRegion to test
    ''' blocks against the view.
    ''' </summary>
    Private myBlockNames As New Dictionary(Of String, Rectangle)
    Private myBGTex As Integer = 0
    Private myMaterialTable As New Dictionary(Of Integer, GeometryData())
    Private myActorMaterialTable As New Dictionary(Of Integer, GeometryData())
    Private myAnimationTable As New Dictionary(Of Integer, Integer)
    Private myScriptInfo As New GameEngine.ModuleInfo
    ''' <summary>
    ''' Scratch grid of 100 layers × 256 rows × 256 columns, reused by MakeThem and released by
    ''' SetGeometry(Nothing).
    ''' </summary>
    Private geo_buf As GeometryData()()() = Nothing
    Public Sub New(ByVal tagName As String)
        MyBase.New(tagName)
    End Sub
    Public Property TextureInfo() As TextureInfo Implements IRenderable.TextureInfo
        Get
            Return Me.myTextureInfo
        End Get
        Set(ByVal value As TextureInfo)
            Me.myTextureInfo = value
        End Set
    End Property
    Public Property BGTex() As Integer
        Get
            Return Me.myBGTex
        End Get
        Set(ByVal value As Integer)
            Me.myBGTex = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the first entry of the material selected by the Background setting; the dictionary
    ''' indexer throws if that key is absent.
    ''' </summary>
    Public Function GetBGGeometry() As GeometryData
        Return Me.myMaterialTable(Me.myBGTex)(0)
    End Function
    ''' <summary>
    ''' Each matching line "id, x, y, z, c, t" appends one entry to the list for id; only x, y and t
    ''' may be negative, and lines that do not match are skipped. For example, "5,0,0,1,0,3" and
    ''' "5,1,0,1,0,4" give key 5 two entries, with cell offsets (0,0) and (1,0). Key 0 is seeded
    ''' with one blank entry, so any id 0 lines are appended after it.
    ''' </summary>
    Private Shared Function ParseMaterialDictionary(ByVal strm As IO.Stream) As Dictionary(Of Integer, GeometryData())
        Dim parsed As New Dictionary(Of Integer, List(Of GeometryData))(100)
        parsed(0) = New List(Of GeometryData)(New GeometryData(0) {New GeometryData(Nothing)})
        Using rd As New IO.StreamReader(strm, System.Text.Encoding.ASCII)
            Dim line As String = rd.ReadLine()
            While line IsNot Nothing
                ' Regex.Match searches anywhere in the line, so text around a matching group of
                ' six numbers is ignored.
                Dim m As Match = Regex.Match(line, "\s*(\d+)\s*,\s*(-?\d+)\s*,\s*(-?\d+)\s*,\s*(\d+)\s*,\s*(\d+)\s*,\s*(-?\d+)", RegexOptions.Compiled)
                If m.Success Then
                    Dim i As Integer = Util.ParseInt32(m.Groups(1).Value)
                    Dim x As Integer = Util.ParseInt32(m.Groups(2).Value)
                    Dim y As Integer = Util.ParseInt32(m.Groups(3).Value)
                    Dim z As Integer = Util.ParseInt32(m.Groups(4).Value)
                    Dim c As Integer = Util.ParseInt32(m.Groups(5).Value)
                    Dim t As Integer = Util.ParseInt32(m.Groups(6).Value)
                    Dim geo As New GeometryData(Nothing)
                    With geo
                        .X = x : .Y = y : .Z = z : .M = i
                        .T = New GeometryTexture
                        .T.Tex = t : .T.C = c
                    End With
                    Dim geodata As List(Of GeometryData) = Nothing
                    If Not parsed.TryGetValue(i, geodata) Then
                        geodata = New List(Of GeometryData)(4)
                        parsed.Add(i, geodata)
                    End If
                    geodata.Add(geo)
                End If
                m = Nothing
                line = rd.ReadLine()
            End While
        End Using
        ' Lists are converted to fixed arrays once parsing is finished.
        Dim result As New Dictionary(Of Integer, GeometryData())
        For Each key As Integer In parsed.Keys
            result(key) = parsed(key).ToArray()
        Next
        Return result
    End Function
    ''' <summary>
    ''' Each "a,b" line maps a to b; this pattern allows no spaces, and Dictionary.Add throws if a
    ''' key is repeated.
    ''' </summary>
    Private Shared Function ParseAnimationDictionary(ByVal strm As IO.Stream) As Dictionary(Of Integer, Integer)
        Dim result As New Dictionary(Of Integer, Integer)
        Using rd As New IO.StreamReader(strm, System.Text.Encoding.ASCII)
            Dim line As String = rd.ReadLine()
            While line IsNot Nothing
                Dim m As Match = Regex.Match(line, "(\d+),(\d+)")
                If m.Success Then
                    result.Add(Util.ParseInt32(m.Groups(1).Value), Util.ParseInt32(m.Groups(2).Value))
                End If
                m = Nothing
                line = rd.ReadLine()
            End While
        End Using
        Return result
    End Function
    Public Sub LoadMaterial(ByVal strm As IO.Stream)
        Me.myMaterialTable = Area.ParseMaterialDictionary(strm)
    End Sub
    ''' <summary>
    ''' Both tables come from ParseMaterialDictionary and so both hold key 0; skipping it avoids an
    ''' Add on a duplicate key. Any other key present in both tables still makes Add throw.
    ''' </summary>
    Public Sub LoadActorMaterial(ByVal strm As IO.Stream)
        Me.myActorMaterialTable = Area.ParseMaterialDictionary(strm)
        For Each mat As KeyValuePair(Of Integer, GeometryData()) In Area.myGlobalActorMaterialTable
            If mat.Key <> 0 Then
                Me.myActorMaterialTable.Add(mat.Key, mat.Value)
            End If
        Next
    End Sub
    Public Sub LoadAnimation(ByVal strm As IO.Stream)
        Me.myAnimationTable = Area.ParseAnimationDictionary(strm)
    End Sub
    ''' <summary>
    ''' Turns the cell offsets in a material into pixel positions. X and Y are added to the cell
    ''' coordinates and then multiplied by 32, while Z is only offset. For example, an entry
    ''' (1,-1,2) placed at (3,5,1) gives X=(1+3)*32=128, Y=(-1+5)*32=128, Z=3. Each result is a new
    ''' object that carries ref as its owner.
    ''' </summary>
    Public Shared Function GetRealGeometry(ByVal ref As IRenderable, ByVal x As Integer, ByVal y As Integer, ByVal z As Integer, ByVal geo As GeometryData()) As GeometryData()
        Dim result(geo.Length - 1) As GeometryData
        For i As Integer = 0 To geo.Length - 1
            With geo(i)
                Dim g As New GeometryData(ref)
                g.X = (.X + x) * Area.CellWidth : g.Y = (.Y + y) * Area.CellHeight : g.Z = .Z + z
                g.M = .M : g.T = .T
                result(i) = g
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' A comparison for sorting into draw order: lower Z first, then lower Y, then lower X. At
    ''' equal positions the owner types decide, in the order Area, Vehicle, Actor, Hero. Two Actors
    ''' or two Vehicles ascend by OrderInClass, and two Heroes descend by it. An owner of any other
    ''' type compares as 0 when it is the first argument.
    ''' </summary>
    Public Shared Function EuclidOrdering(ByVal g1 As GeometryData, ByVal g2 As GeometryData) As Integer
        ' The same reference always compares as equal.
        If g1 IsNot g2 Then
            If g1.Z <> g2.Z Then
                Return g1.Z - g2.Z
            End If
            If g1.Y <> g2.Y Then
                Return g1.Y - g2.Y
            End If
            If g1.X <> g2.X Then
                Return g1.X - g2.X
            End If
            If TypeOf g1.R Is Hero Then
                If TypeOf g2.R Is Hero Then
                    'Hero should be bottommost priority:
                    Return DirectCast(g2.R, Hero).OrderInClass - DirectCast(g1.R, Hero).OrderInClass
                Else
                    'Heroes are at the bottom of any drawing:
                    Return 1
                End If
            ElseIf TypeOf g1.R Is Actor Then
                If TypeOf g2.R Is Actor Then
                    Return DirectCast(g1.R, Actor).OrderInClass - DirectCast(g2.R, Actor).OrderInClass
                Else
                    If TypeOf g2.R Is Hero Then
                        Return -1
                    Else
                        Return 1
                    End If
                End If
            ElseIf TypeOf g1.R Is Vehicle Then
                If TypeOf g2.R Is Vehicle Then
                    Return DirectCast(g1.R, Vehicle).OrderInClass - DirectCast(g2.R, Vehicle).OrderInClass
                Else
                    If TypeOf g2.R Is Area Then
                        Return 1
                    Else
                        Return -1
                    End If
                End If
            ElseIf TypeOf g1.R Is Area Then
                If TypeOf g2.R Is Area Then
                    Return 0
                Else
                    Return -1
                End If
            Else
                Return 0
            End If
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Changes, in place, the texture of entry i of area material m; throws if m is missing or i is
    ''' out of range.
    ''' </summary>
    Public Sub SetAreaMaterial(ByVal m As Integer, ByVal i As Integer, ByVal t As Integer)
        Me.myMaterialTable(m)(i).T.Tex = t
    End Sub
    Public Function GetActorMaterial(ByVal m As Integer) As GeometryData()
        Return Me.myActorMaterialTable(m)
    End Function
    Public Function GetAnimation(ByVal m As Integer) As Integer
        Dim result As Integer = 0
        ' TryGetValue leaves result at 0 when m is absent, so unknown animations read as 0.
        Me.myAnimationTable.TryGetValue(m, result)
        Return result
    End Function
    ''' <summary>
    ''' Unlike the animation getters, this throws when m is not in the table.
    ''' </summary>
    Public Shared Function GetGlobalActorMaterial(ByVal m As Integer) As GeometryData()
        Return Area.myGlobalActorMaterialTable(m)
    End Function
    Public Shared Function GetGlobalAnimation(ByVal m As Integer) As Integer
        Dim result As Integer = 0
        Area.myGlobalAnimationTable.TryGetValue(m, result)
        Return result
    End Function
    Public Sub SetActorMaterial(ByVal m As Integer, ByVal i As Integer, ByVal t As Integer)
        Me.myActorMaterialTable(m)(i).T.Tex = t
    End Sub
    Public Sub SetScript(ByVal info As GameEngine.ModuleInfo)
        Me.myScriptInfo = info
    End Sub
    Public ReadOnly Property ScriptInfo() As GameEngine.ModuleInfo
        Get
            Return myScriptInfo
        End Get
    End Property
    Public Shared Sub SetGlobalScript(ByVal info As GameEngine.ModuleInfo)
        Area.myGlobalScriptInfo = info
    End Sub
    Public Shared Sub LoadGlobalActorMaterial(ByVal strm As IO.Stream)
        Area.myGlobalActorMaterialTable = Area.ParseMaterialDictionary(strm)
    End Sub
    Public Shared Sub LoadGlobalAnimation(ByVal strm As IO.Stream)
        Area.myGlobalAnimationTable = Area.ParseAnimationDictionary(strm)
    End Sub
    Public Shared ReadOnly Property GlobalScriptInfo() As GameEngine.ModuleInfo
        Get
            Return Area.myGlobalScriptInfo
        End Get
    End Property
    ''' <summary>
    ''' Each line "left, top, right, bottom, name" gives inclusive cell bounds, converted to a pixel
    ''' rectangle. For example, "2,3,4,5,B" becomes left 64, top 96, right 160, bottom 192. Names
    ''' accumulate across calls, and a repeated name makes Add throw.
    ''' </summary>
    Public Sub LoadBlockName(ByVal strm As IO.Stream)
        Using rd As New IO.StreamReader(strm, System.Text.Encoding.ASCII)
            Dim line As String = rd.ReadLine()
            Do Until line Is Nothing
                Dim m As Match = Regex.Match(line, "\s*(\d+)\s*,\s*(\d+)\s*,\s*(\d+)\s*,\s*(\d+)\s*,\s*(\w+)", RegexOptions.Compiled)
                If m.Success Then
                    Me.myBlockNames.Add(m.Groups(5).Value, Rectangle.FromLTRB(Util.ParseInt32(m.Groups(1).Value) * Area.CellWidth, Util.ParseInt32(m.Groups(2).Value) * Area.CellHeight, (Util.ParseInt32(m.Groups(3).Value) + 1) * Area.CellWidth, (Util.ParseInt32(m.Groups(4).Value) + 1) * Area.CellHeight))
                End If
                m = Nothing
                line = rd.ReadLine()
            Loop
        End Using
    End Sub
    ''' <summary>
    ''' The load area is the view grown by half its size on each side, and the unload area grows
    ''' that again. For a 640×480 view at the origin, the load area is (-320,-240) 1280×960 and the
    ''' unload area is (-960,-720) 2560×1920. Blocks between the two areas are kept but hidden, so
    ''' small movements do not discard them. The call returns only the names of blocks that became
    ''' visible during this call.
    ''' </summary>
    Public Function PreloadRegion(ByVal view As Rectangle, ByVal clearCache As Boolean) As String()
        Dim loadArea As Rectangle = Rectangle.Inflate(view, view.Width \ 2, view.Height \ 2)
        Dim unloadArea As Rectangle = Rectangle.Inflate(loadArea, loadArea.Width \ 2, loadArea.Height \ 2)
        If Not clearCache Then
            Dim unloadBlocks As New List(Of String)(Me.myBlocks.Count)
            For Each n As String In Me.myBlocks.Keys
                ' Every key in myBlocks was created from a myBlockNames key, so this lookup finds
                ' it.
                If Not unloadArea.IntersectsWith(Me.myBlockNames(n)) Then
                    unloadBlocks.Add(n)
                End If
            Next
            ' Removal happens after the enumeration because changing a Dictionary while
            ' enumerating it throws.
            For Each n As String In unloadBlocks
                Me.myBlocks.Remove(n)
            Next
        Else
            ' Dropping every block means that each block inside the load area is created again and
            ' reported as newly visible.
            Me.myBlocks.Clear()
        End If
        Dim result As New List(Of String)(Me.myBlockNames.Count)
        For Each name As KeyValuePair(Of String, Rectangle) In Me.myBlockNames
            Dim b As AreaBlock = Nothing
            Me.myBlocks.TryGetValue(name.Key, b)
            If loadArea.IntersectsWith(name.Value) Then
                If b Is Nothing Then
                    b = New AreaBlock(name.Key, Me)
                    Me.myBlocks.Add(b.Name, b)
                End If
                If Not b.Visible Then
                    b.Visible = True
                    result.Add(name.Key)
                End If
            ElseIf b IsNot Nothing Then
                b.Visible = False
            End If
        Next
        Return result.ToArray()
    End Function
    ''' <summary>
    ''' Loads only a block that PreloadRegion has created; for any other name the stream is closed
    ''' and nothing changes.
    ''' </summary>
    Public Sub LoadBlock(ByVal strm As IO.Stream, ByVal blockName As String)
        Dim b As AreaBlock = Nothing
        If Me.myBlocks.TryGetValue(blockName, b) Then
            b.LoadGeometry(Me, strm)
        Else
            strm.Close()
            Return
        End If
    End Sub
    ''' <summary>
    ''' Scans layer z for the first cell whose X lies in [x, x+32) and whose Y lies in [y, y+32).
    ''' The scan stops early once a row or cell passes that range, which relies on the sort order
    ''' MakeThem produces. Returns Nothing for a z outside the layers.
    ''' </summary>
    Public Function GetThere(ByVal x As Integer, ByVal y As Integer, ByVal z As Integer) As GeometryData
        ' x and y are closest *above-left* point of square (32x32).
        If z < 0 OrElse Me.myGeometries.Length - 1 < z Then
            Return Nothing
        End If
        Dim layer As GeometryData()() = Me.myGeometries(z)
        For iy As Integer = 0 To layer.Length - 1
            Dim row As GeometryData() = layer(iy)
            ' The first cell's Y is taken as the Y of the whole row.
            Dim ty As Integer = row(0).Y
            If ty < y Then
                Continue For
            ElseIf y + Area.CellHeight <= ty Then
                Return Nothing
            End If
            For ix As Integer = 0 To row.Length - 1
                Dim tx As Integer = row(ix).X
                If tx < x Then
                    Continue For
                ElseIf x + Area.CellWidth <= tx Then
                    Return Nothing
                End If
                Return row(ix)
            Next
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' A bucket sort. Each piece of geometry from the loaded, visible blocks goes into geo_buf at
    ''' [Z][(Y-minY)\32][(X-minX)\32]. The grid is then read in order to build, for each layer, the
    ''' non-empty rows in ascending Y, each with its cells in ascending X. For example, with
    ''' minX=320 a piece at X=384 lands in column 2. Z must lie in 0–99 and each span must fit in
    ''' 256 cells, otherwise indexing throws. A later piece in the same cell overwrites an earlier
    ''' one.
    ''' </summary>
    Public Function MakeThem() As GeometryData()()()
        ' Allocated once, about 6.5 million references, and reused on later calls.
        If Me.geo_buf Is Nothing Then
            Me.geo_buf = New GeometryData(99)()() {}
            For z As Integer = 0 To 99
                Me.geo_buf(z) = New GeometryData(255)() {}
                For y As Integer = 0 To 255
                    Me.geo_buf(z)(y) = New GeometryData(255) {}
                Next
            Next
        End If
        Dim list As List(Of GeometryData()) = Nothing
        list = New List(Of GeometryData())(Me.myBlocks.Count)
        For Each blk As AreaBlock In Me.myBlocks.Values
            If blk.IsLoaded AndAlso blk.Visible Then
                list.Add(blk.GetGeometry())
            End If
        Next
        Dim minY As Integer = Integer.MaxValue, minX As Integer = Integer.MaxValue, maxY As Integer = Integer.MinValue, maxX As Integer = Integer.MinValue
        For i As Integer = 0 To list.Count - 1
            Dim geos As GeometryData() = list.Item(i)
            For j As Integer = 0 To geos.Length - 1
                Dim p As GeometryData = geos(j)
                minY = Math.Min(p.Y, minY)
                minX = Math.Min(p.X, minX)
                maxY = Math.Max(p.Y, maxY)
                maxX = Math.Max(p.X, maxX)
            Next
        Next
        ' With no visible geometry the bounds collapse to 0, so the scan below reads only cell
        ' (0,0).
        If minY = Integer.MaxValue Then
            minY = 0 : maxY = 0
        End If
        If minX = Integer.MaxValue Then
            minX = 0 : maxX = 0
        End If
        For i As Integer = 0 To list.Count - 1
            Dim geos As GeometryData() = list.Item(i)
            For j As Integer = 0 To geos.Length - 1
                Dim g As GeometryData = geos(j)
                Me.geo_buf(g.Z)((g.Y - minY) \ Area.CellHeight)((g.X - minX) \ Area.CellWidth) = g
            Next
        Next
        ' Inclusive last indices of the occupied grid.
        Dim lastRow As Integer = (maxY - minY) \ Area.CellHeight, lastColumn As Integer = (maxX - minX) \ Area.CellWidth
        Dim result(99)()() As GeometryData
        Dim rows As List(Of GeometryData()) = New List(Of GeometryData())(lastRow)
        Dim row As New List(Of GeometryData)(lastColumn)
        For z As Integer = 0 To 99
            Dim src()() As GeometryData = Me.geo_buf(z)
            For i As Integer = 0 To lastRow
                Dim srcRow() As GeometryData = src(i)
                For j As Integer = 0 To lastColumn
                    Dim g As GeometryData = srcRow(j)
                    If g IsNot Nothing Then
                        ' Clearing each cell as it is read leaves the buffer empty for the next
                        ' call.
                        srcRow(j) = Nothing
                        row.Add(g)
                    End If
                Next
                ' Empty rows are left out, so a row's index in the result is not its grid row.
                If 0 < row.Count Then
                    rows.Add(row.ToArray())
                    row.Clear()
                End If
            Next
            ' ToArray copies, so the same lists can be cleared and reused for the next layer.
            result(z) = rows.ToArray()
            rows.Clear()
        Next
        Return result
    End Function
    ''' <summary>
    ''' Installs a layer/row/cell array such as MakeThem returns. Nothing empties all 100 layers,
    ''' unloads each block's geometry and releases the scratch grid. Either way GetVisible's shared
    ''' cache is reset, so its next call recomputes.
    ''' </summary>
    Public Sub SetGeometry(ByVal data()()() As GeometryData)
        If data IsNot Nothing Then
            Me.myGeometries = data
        Else
            Me.myGeometries = Enumerable.Repeat(New GeometryData(-1)() {}, 100).ToArray()
            For Each blk As AreaBlock In Me.myBlocks.Values
                blk.Unload()
            Next
            Me.geo_buf = Nothing
        End If
        Area.prevBounds = Rectangle.Empty
        Area.prevVisible = New GeometryData(-1)() {}
        Area.prevEmptyZone = New Point(-1) {}
    End Sub
    ''' <summary>
    ''' Last bounds, visible geometry and empty cells from GetVisible, shared by every Area
    ''' instance.
    ''' </summary>
    Private Shared prevBounds As Rectangle = Rectangle.Empty, prevVisible As GeometryData()() = New GeometryData(-1)() {}, prevEmptyZone As Point() = New Point(-1) {}
    ''' <summary>
    ''' Snaps bounds outward to whole cells. For example, Left -10 and Right 90 gives leftMod 22
    ''' after the sign correction, X=-32 and Width=122. The right adjustment then adds 6, since 90
    ''' Mod 32 is 26, giving -32 to 96. The original Right is unchanged by the left adjustment, so
    ''' the right step can read it from bounds. Work is done only when the snapped bounds differ
    ''' from the cached ones.
    ''' </summary>
    Public Function GetVisible(ByVal bounds As Rectangle, ByRef emptyZone() As Point) As GeometryData()()
        Dim result As New List(Of List(Of GeometryData))(16)
        Dim actualBounds As Rectangle = bounds
        Dim leftMod As Integer = bounds.Left Mod Area.CellWidth
        If leftMod <> 0 Then
            ' VB's Mod keeps the sign of the dividend, so a negative remainder needs +32 to become
            ' the distance back to the cell edge below.
            If leftMod < 0 Then
                leftMod += Area.CellWidth
            End If
            actualBounds.Width += leftMod
            actualBounds.X -= leftMod
        End If
        Dim topMod As Integer = bounds.Top Mod Area.CellHeight
        If topMod <> 0 Then
            If topMod < 0 Then
                topMod += Area.CellHeight
            End If
            actualBounds.Height += topMod
            actualBounds.Y -= topMod
        End If
        Dim rightMod As Integer = bounds.Right Mod Area.CellWidth
        If rightMod <> 0 Then
            actualBounds.Width += (Area.CellWidth - rightMod)
        End If
        Dim bottomMod As Integer = bounds.Bottom Mod Area.CellHeight
        If bottomMod <> 0 Then
            actualBounds.Height += (Area.CellHeight - bottomMod)
        End If
        If Area.prevBounds <> actualBounds Then
            Dim leftBoundary As Integer = actualBounds.Left, rightBoundary As Integer = actualBounds.Right
            For iz As Integer = 0 To Me.myGeometries.Length - 1
                result.Add(New List(Of GeometryData)(Me.myGeometries.Length))
                ' Each group of ten layers shifts the vertical window down by one cell. For
                ' example, with bounds 0–480, layer 25 covers 64–544.
                Dim topBoundary As Integer = actualBounds.Top + Area.CellHeight * (iz \ 10), bottomBoundary As Integer = actualBounds.Bottom + Area.CellHeight * (iz \ 10)
                Dim layer As GeometryData()() = Me.myGeometries(iz)
                For iy As Integer = 0 To layer.Length - 1
                    Dim row As GeometryData() = layer(iy)
                    Dim targetY As Integer = row(0).Y
                    ' Because rows ascend by Y and cells by X, rows above the window are skipped
                    ' and the loop exits at the first row or cell past it.
                    If targetY < topBoundary Then
                        Continue For
                    ElseIf targetY >= bottomBoundary Then
                        Exit For
                    End If
                    For ix As Integer = 0 To row.Length - 1
                        Dim targetX As Integer = row(ix).X
                        If targetX < leftBoundary Then
                            Continue For
                        ElseIf rightBoundary <= targetX Then
                            Exit For
                        End If
                        result(iz).Add(row(ix))
                    Next
                Next
            Next
            Area.prevBounds = actualBounds
            Area.prevVisible = New GeometryData(result.Count - 1)() {}
            For i As Integer = 0 To Area.prevVisible.Length - 1
                Area.prevVisible(i) = result(i).ToArray()
            Next
            ' Records each cell of the bounds that has no layer-0 geometry at exactly its top-left
            ' corner. The search resumes from the last hit, li, because cells and layer-0 geometry
            ' are both in row-major order.
            Dim li As Integer = 0
            Dim list As New List(Of Point)((Area.prevBounds.Width \ Area.CellWidth) * (Area.prevBounds.Height \ Area.CellHeight))
            For y As Integer = Area.prevBounds.Top To Area.prevBounds.Bottom - 1 Step Area.CellHeight
                For x As Integer = Area.prevBounds.Left To Area.prevBounds.Right - 1 Step Area.CellWidth
                    Dim isEmpty As Boolean = True
                    For i As Integer = li To Area.prevVisible(0).Length - 1
                        With Area.prevVisible(0)(i)
                            If .X = x AndAlso .Y = y Then
                                isEmpty = False
                                li = i
                                Exit For
                            End If
                        End With
                    Next
                    If isEmpty Then
                        list.Add(New Point(x, y))
                    End If
                Next
            Next
            Area.prevEmptyZone = list.ToArray()
        End If
        ' Both outputs are the shared cached arrays, so unchanged bounds return the same arrays
        ' again.
        emptyZone = Area.prevEmptyZone
        Return Area.prevVisible
    End Function
    ''' <summary>
    ''' The base class stores the value first, then three keys are matched case-insensitively.
    ''' Texture looks up a global TextureInfo by name, and an empty value clears it. Background
    ''' selects the material for GetBGGeometry. BinaryFormat selects the file format that
    ''' LoadGeometry reads.
    ''' </summary>
    Public Overrides Sub SetData(ByVal name As String, ByVal value As GameEngine.ScriptValue)
        MyBase.SetData(name, value)
        If Util.CaseInsensitiveEquals(name, Area.KeyTexture) Then
            If Not String.IsNullOrEmpty(value.AsString()) Then
                Me.TextureInfo = ElementArray(Of TextureInfo).Global(value.AsString())
            Else
                Me.TextureInfo = Nothing
            End If
        ElseIf Util.CaseInsensitiveEquals(name, Area.KeyBackground) Then
            Me.myBGTex = value.AsInt32()
        ElseIf Util.CaseInsensitiveEquals(name, Area.KeyBinaryFormat) Then
            Me.myBinaryGeometryFile = value.AsBoolean()
        End If
    End Sub
    Protected Const KeyTexture As String = "Texture", KeyBackground As String = "Background", KeyBinaryFormat As String = "BinaryFormat"
    ''' <summary>
    ''' Holds the geometry of one named block for its parent Area; IsLoaded stays false until
    ''' LoadGeometry runs and becomes false again after Unload.
    ''' </summary>
    Private Class AreaBlock
        Private myName As String = Nothing
        Private myArea As Area = Nothing
        Private myVisible As Boolean = False
        Private myGeometries() As GeometryData = Nothing
        Public ReadOnly Property IsLoaded() As Boolean
            Get
                Return Me.myGeometries IsNot Nothing
            End Get
        End Property
        Public Sub Unload()
            Me.myGeometries = Nothing
        End Sub
        Public Sub New(ByVal name As String, ByVal parent As Area)
            Me.myName = name
            Me.myArea = parent
        End Sub
        Public ReadOnly Property Name() As String
            Get
                Return Me.myName
            End Get
        End Property
        Public Property Visible() As Boolean
            Get
                Return Me.myVisible
            End Get
            Set(ByVal value As Boolean)
                Me.myVisible = value
            End Set
        End Property
        Public ReadOnly Property Area() As Area
            Get
                Return Me.myArea
            End Get
        End Property
        Public Function GetGeometry() As GeometryData()
            Return Me.myGeometries
        End Function
        ''' <summary>
        ''' Binary files are records of 16 bytes, each four Int32 values (x, y, z, material) in
        ''' BitConverter's byte order, so the length must be a multiple of 16. Text lines are "x, y,
        ''' z, material" with non-negative numbers. Each record is expanded through the parent's
        ''' area material table into pixel geometry owned by the parent. A missing material key
        ''' throws.
        ''' </summary>
        Public Sub LoadGeometry(ByVal parent As Area, ByVal strm As IO.Stream)
            Dim result As New List(Of GeometryData)(8192)
            If parent.myBinaryGeometryFile Then
                Dim RAW As Byte() = Nothing
                Using br As New IO.BinaryReader(strm)
                    ' Reads the whole stream at once using its Length, so the stream must report a
                    ' length.
                    RAW = br.ReadBytes(CInt(br.BaseStream.Length))
                End Using
                Dim x As Integer, y As Integer, z As Integer, t As Integer
                For i As Integer = 0 To RAW.Length - 1 Step 16
                    x = BitConverter.ToInt32(RAW, i + 0)
                    y = BitConverter.ToInt32(RAW, i + 4)
                    z = BitConverter.ToInt32(RAW, i + 8)
                    t = BitConverter.ToInt32(RAW, i + 12)
                    result.AddRange(Area.GetRealGeometry(parent, x, y, z, parent.myMaterialTable(t)))
                Next
            Else
                Using rd As New IO.StreamReader(strm, System.Text.Encoding.ASCII)
                    Dim line As String = rd.ReadLine
                    Do Until line Is Nothing
                        Dim m As Match = Regex.Match(line, "\s*(\d+)\s*,\s*(\d+)\s*,\s*(\d+)\s*,\s*(\d+)", RegexOptions.Compiled)
                        If m.Success Then
                            Dim x As Integer = Util.ParseInt32(m.Groups(1).Value)
                            Dim y As Integer = Util.ParseInt32(m.Groups(2).Value)
                            Dim z As Integer = Util.ParseInt32(m.Groups(3).Value)
                            Dim g As Integer = Util.ParseInt32(m.Groups(4).Value)
                            result.AddRange(Area.GetRealGeometry(parent, x, y, z, parent.myMaterialTable(g)))
                        End If
                        m = Nothing
                        line = rd.ReadLine
                    Loop
                End Using
            End If
            ' Replaces any earlier geometry; even an empty result counts as loaded because the
            ' array is not Nothing.
            Me.myGeometries = result.ToArray()
        End Sub
    End Class
End Class
