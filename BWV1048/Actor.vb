' Defines integer spans and boxes for collision and placement, and a game object that keeps its
' position in a geometry record and chooses its current materials from a first material number,
' its direction and its animation frame. Actor stores only a box's start corner, so every Bounds
' it reports is rebuilt at tile size from that corner. GlobalActor adds location and area change
' events whose sender is an outer object. Vehicle wraps a GlobalActor, forwards its interface
' members to it, copies area changes to one linked actor, and reads texture, material, speed and
' hover from named script data.
Imports GameEngine

''' <summary>
''' Represents one axis of the bounds of a cuboid.
''' </summary>
Public Structure Vector
    ''' <summary>
    ''' Source is the start coordinate and Length the extent; the half-open tests below treat the
    ''' span as Source up to, but not including, Source + Length.
    ''' </summary>
    Public Source, Length As Integer

    ' constructor
    Public Sub New(ByVal source As Integer, ByVal length As Integer)
        Me.Source = source
        Me.Length = length
    End Sub

    ' target point
    Public Property Target() As Integer
        Get
            ' The end point is exclusive, e.g. Source 64 and Length 32 give Target 96.
            Return Source + Length
        End Get
        Set(ByVal value As Integer)
            ' Setting the end keeps Source and changes Length, e.g. Source 10 with Target set to
            ' 42 gives Length 32; a Target below Source gives a negative Length.
            Length = value - Source
        End Set
    End Property

    ' utility for collision detection
    Public Function IntersectsWith(ByVal vec As Vector) As Boolean
        ' Spans overlap when either start lies inside the other span. For 0..32 and 32..64, 0 <=
        ' 32 holds but 32 < 32 fails, and 32 <= 0 fails, so touching spans do not intersect; 0..32
        ' and 31..63 do.
        If Source <= vec.Source AndAlso vec.Source < Target OrElse _
            vec.Source <= Source AndAlso Source < vec.Target Then
            Return True
        End If
        Return False
    End Function

    ' utility for collision detection
    Public Function Contains(ByVal vec As Vector) As Boolean
        ' Both ends are inclusive here, so 0..32 contains itself and 10..20, but not 10..40
        ' because 40 > 32.
        If Source <= vec.Source AndAlso vec.Target <= Target Then
            Return True
        End If
        Return False
    End Function

    ' move
    Public Sub Offset(ByVal v As Integer)
        ' Only Source moves; Length is kept, so Target shifts by the same amount.
        Source += v
    End Sub

    ' equality
    Public Shared Operator =(ByVal a As Vector, ByVal b As Vector) As Boolean
        ' Source and Length together fix Target, so comparing them compares the whole span.
        If a.Source = b.Source AndAlso a.Length = b.Length Then
            Return True
        End If
        Return False
    End Operator
    Public Shared Operator <>(ByVal a As Vector, ByVal b As Vector) As Boolean
        If a.Source <> b.Source OrElse a.Length <> b.Length Then
            Return True
        End If
        Return False
    End Operator

    ' default
    Public Shared Empty As Vector
End Structure

''' <summary>
''' Represents the bounds of a cuboid.
''' </summary>
Public Structure Cuboid
    ''' <summary>
    ''' X and Y are pixel spans and Z a height span when built by the tile constructor.
    ''' </summary>
    Public X, Y, Z As Vector

    ' constructor
    Public Sub New(ByVal x As Vector, ByVal y As Vector, ByVal z As Vector)
        Me.X = x
        Me.Y = y
        Me.Z = z
    End Sub
    ''' <summary>
    ''' One tile: 32 by 32 pixels and one height step of 5.
    ''' </summary>
    Public Sub New(ByVal x As Integer, ByVal y As Integer, ByVal z As Integer)
        ' Sizes come from Area.CellWidth and Area.CellHeight, with a depth of 5, e.g. New
        ' Cuboid(64, 96, 10) gives Z from 10 to 15.
        Me.New(New Vector(x, Area.CellWidth), New Vector(y, Area.CellHeight), New Vector(z, 5))
    End Sub
    Public Sub New(ByVal geo As GeometryData)
        ' Only the geometry's location is read, so the result always has tile size.
        Me.New(geo.X, geo.Y, geo.Z)
    End Sub

    ' utility for collision detection
    Public Function IntersectsWith(ByVal cube As Cuboid) As Boolean
        ' One separated axis is enough to return False, so boxes that only touch at a face do not
        ' intersect.
        If Not X.IntersectsWith(cube.X) OrElse _
            Not Y.IntersectsWith(cube.Y) OrElse _
            Not Z.IntersectsWith(cube.Z) Then
            Return False
        End If
        Return True
    End Function

    ' utility for collision detection
    Public Function Contains(ByVal cube As Cuboid) As Boolean
        ' True when either box lies inside the other on all three axes, so a.Contains(b) and
        ' b.Contains(a) always agree.
        If (X.Contains(cube.X) AndAlso Y.Contains(cube.Y) AndAlso _
            Z.Contains(cube.Z)) OrElse (cube.X.Contains(X) AndAlso _
            cube.Y.Contains(Y) AndAlso cube.Z.Contains(Z)) Then
            Return True
        End If
        Return False
    End Function

    ' move
    Public Sub Offset(ByVal x As Integer, ByVal y As Integer, ByVal z As Integer)
        ' X, Y and Z are fields, so Offset changes them in place; calling it on a copy, such as
        ' the value returned by Actor.Bounds, does not move anything.
        Me.X.Offset(x)
        Me.Y.Offset(y)
        Me.Z.Offset(z)
    End Sub

    ' convert
    Public Property Location() As Point
        Get
            ' Only the X and Y starts are used; Z and all lengths are left as they are when set.
            Return New Point(X.Source, Y.Source)
        End Get
        Set(ByVal value As Point)
            X.Source = value.X
            Y.Source = value.Y
        End Set
    End Property

    ' equality
    Public Shared Operator =(ByVal a As Cuboid, ByVal b As Cuboid) As Boolean
        ' All three axes must match in both start and length.
        If a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z Then
            Return True
        End If
        Return False
    End Operator
    Public Shared Operator <>(ByVal a As Cuboid, ByVal b As Cuboid) As Boolean
        If a.X <> b.X OrElse a.Y <> b.Y OrElse a.Z <> b.Z Then
            Return True
        End If
        Return False
    End Operator

    ' default
    Public Shared Empty As Cuboid
End Structure

''' <summary>
''' Basic game object.
''' </summary>
Public Class Actor
    Inherits Element
    Implements IActor

    ' General
    Private myArea As Area = Nothing
    Dim myTextureInfo As TextureInfo = Nothing
    ''' <summary>
    ''' Holds the actor's location and is handed out live by GetGeometry.
    ''' </summary>
    Private myGeometry As GeometryData = Nothing
    ''' <summary>
    ''' First material number; zero or below means the actor has no material.
    ''' </summary>
    Private myMaterialNumber As Integer = Nothing
    ''' <summary>
    ''' Frames per direction, looked up when the material number is set; zero when there is no
    ''' material.
    ''' </summary>
    Private myFrameCount As Integer = Nothing
    ''' <summary>
    ''' Stays Nothing until Direction, Frame or SetMaterial(m) is first assigned, since the
    ''' constructors never compute it.
    ''' </summary>
    Private myMaterials() As GeometryData = Nothing

    ''' <summary>
    ''' The numeric value of the direction scales the frame count in the material index.
    ''' </summary>
    Private myDirection As Direction = Direction.Down
    ''' <summary>
    ''' While True, Direction assignments are dropped and no material refresh happens.
    ''' </summary>
    Private myDirectionFixed As Boolean = Nothing
    Private myFrame As Integer = Nothing
    ''' <summary>
    ''' While True, Frame assignments are dropped, as with DirectionFixed.
    ''' </summary>
    Private myFrameFixed As Boolean = Nothing
    ''' <summary>
    ''' Default speed; Vehicle.SetData overwrites it from hundredths.
    ''' </summary>
    Private myWalkingSpeed As Single = 3.0F
    ''' <summary>
    ''' Draw offset only; it is not part of Bounds.
    ''' </summary>
    Private myOffset As Point = Point.Empty

    Private myVisible As Boolean = True
    Private myOrderInClass As Integer = Nothing

    ''' <summary>
    ''' Constructor.
    ''' </summary>
    Public Sub New(ByVal tagName As String, ByVal area As Area, ByVal loc As Cuboid)
        MyBase.New(tagName)
        myArea = area
        ' The geometry's reference is this actor itself.
        myGeometry = New GeometryData(Me)
        ' Only the start corner of loc is stored; its lengths are discarded.
        SetLocation(loc)
    End Sub

    ' clone
    Public Sub New(ByVal tagName As String, ByVal area As Area, ByVal loc As Cuboid, ByVal ref As IActor)
        MyBase.New(tagName)
        myArea = area
        ' The geometry refers back to ref instead of this object, so whoever reads the geometry
        ' reaches ref.
        myGeometry = New GeometryData(ref)
        SetLocation(loc)
    End Sub

    ''' <summary>
    ''' Texture info.
    ''' </summary>
    Public Property TextureInfo() As TextureInfo Implements IRenderable.TextureInfo
        Get
            Return myTextureInfo
        End Get
        Set(ByVal value As TextureInfo)
            myTextureInfo = value
        End Set
    End Property

    ''' <summary>
    ''' Current bounds.
    ''' </summary>
    Public ReadOnly Property Bounds() As Cuboid Implements IBounds.Bounds
        Get
            ' Rebuilt from the geometry location on every read, so the lengths are always tile
            ' size and changing the returned copy does not move the actor.
            Return New Cuboid(myGeometry)
        End Get
    End Property

    Public Function GetGeometry() As GeometryData Implements IActor.GetGeometry
        ' Returns the live record, so changing its X, Y or Z moves the actor without any
        ' LocationChanged event.
        Return myGeometry
    End Function

    ''' <summary>
    ''' Direction.
    ''' </summary>
    Public Property Direction() As Direction Implements IActor.Direction
        Get
            Return myDirection
        End Get
        Set(ByVal value As Direction)
            ' The material is refreshed right after the change so that rendering follows the new
            ' direction.
            If Not myDirectionFixed Then
                myDirection = value
                SetMaterial()
            End If
        End Set
    End Property
    Public Property DirectionFixed() As Boolean Implements IActor.DirectionFixed
        Get
            Return myDirectionFixed
        End Get
        Set(ByVal value As Boolean)
            myDirectionFixed = value
        End Set
    End Property

    ''' <summary>
    ''' Animation frame (0 <=...).
    ''' </summary>
    Public Property Frame() As Integer Implements IActor.Frame
        Get
            Return myFrame
        End Get
        Set(ByVal value As Integer)
            If Not myFrameFixed Then
                ' No range check is made against FrameCount.
                myFrame = value
                SetMaterial()
            End If
        End Set
    End Property
    Public Property FrameFixed() As Boolean Implements IActor.FrameFixed
        Get
            Return myFrameFixed
        End Get
        Set(ByVal value As Boolean)
            myFrameFixed = value
        End Set
    End Property
    Public ReadOnly Property FrameCount() As Integer Implements IActor.FrameCount
        Get
            Return myFrameCount
        End Get
    End Property

    ''' <summary>
    ''' Walking speed.
    ''' </summary>
    Public Property WalkingSpeed() As Single Implements IActor.WalkingSpeed
        Get
            Return myWalkingSpeed
        End Get
        Set(ByVal value As Single)
            myWalkingSpeed = value
        End Set
    End Property

    ''' <summary>
    ''' Draw offset.
    ''' </summary>
    Public Property Offset() As Point Implements IActor.Offset
        Get
            Return myOffset
        End Get
        Set(ByVal value As Point)
            myOffset = value
        End Set
    End Property

    ''' <summary>
    ''' Get the current material.
    ''' </summary>
    Public Function GetMaterial() As GeometryData() Implements IActor.GetMaterial
        Return myMaterials
    End Function
    Private Sub SetMaterial()
        ' The index is first material + direction * frame count + frame, e.g. material 100, 4
        ' frames, a direction of value 2 and frame 1 give 100 + 8 + 1 = 109.
        If myMaterialNumber > 0 Then
            If myArea IsNot Nothing Then
                ' Uses the area passed to the constructor; GlobalActor passes Nothing, so it
                ' always takes the global branch below.
                myMaterials = myArea.GetActorMaterial(myMaterialNumber + myDirection * myFrameCount + myFrame)
            Else
                myMaterials = Area.GetGlobalActorMaterial(myMaterialNumber + myDirection * myFrameCount + myFrame)
            End If
        Else
            ' An empty array, not Nothing, marks the no-material case.
            myMaterials = New GeometryData() {}
        End If
    End Sub
    ''' <summary>
    ''' Set the first material number.
    ''' </summary>
    Public Sub SetMaterial(ByVal m As Integer) Implements IActor.SetMaterial
        ' The frame count must be looked up before the private SetMaterial runs, because the index
        ' formula uses it; the current direction and frame are kept.
        myMaterialNumber = m
        If myMaterialNumber > 0 Then
            If myArea IsNot Nothing Then
                myFrameCount = myArea.GetAnimation(myMaterialNumber)
            Else
                myFrameCount = Area.GetGlobalAnimation(myMaterialNumber)
            End If
        Else
            ' Nothing for an Integer is zero.
            myFrameCount = Nothing
        End If
        SetMaterial()
    End Sub

    ''' <summary>
    ''' Visible flag.
    ''' </summary>
    Public Property Visible() As Boolean Implements IActor.Visible
        Get
            Return myVisible
        End Get
        Set(ByVal value As Boolean)
            myVisible = value
        End Set
    End Property

    ''' <summary>
    ''' z order index.
    ''' </summary>
    Public Property OrderInClass() As Integer Implements IActor.OrderInClass
        Get
            Return myOrderInClass
        End Get
        Set(ByVal value As Integer)
            myOrderInClass = value
        End Set
    End Property

    ''' <summary>
    ''' Set the bounds.
    ''' </summary>
    Public Overridable Sub SetLocation(ByVal loc As Cuboid) Implements IActor.SetLocation
        ' Only the start corner is written; GlobalActor overrides this, and the override also runs
        ' from the base constructor.
        myGeometry.X = loc.X.Source
        myGeometry.Y = loc.Y.Source
        myGeometry.Z = loc.Z.Source
    End Sub

End Class

''' <summary>
''' Global Actor.
''' </summary>
Public Class GlobalActor
    Inherits Actor
    Implements IGlobalActor

    ''' <summary>
    ''' Used as the sender of both events; the same object is the geometry's reference.
    ''' </summary>
    Private myOuter As IGlobalActor

    ' general
    Private myArea As Area = Nothing

    ''' <summary>
    ''' Raised with the outer object as sender, not this actor.
    ''' </summary>
    Public Event LocationChanged As EventHandler Implements IGlobalActor.LocationChanged
    Public Event AreaChanged As EventHandler Implements IGlobalActor.AreaChanged

    ''' <summary>
    ''' The geometry's reference and the events' sender are outer, the object this actor works for.
    ''' </summary>
    Public Sub New(ByVal tagName As String, ByVal outer As IGlobalActor)
        ' This runs the SetLocation override before myOuter is assigned, but the new geometry
        ' already starts at 0, 0, 0, so the location does not change and no event is raised with a
        ' Nothing sender.
        MyBase.New(tagName, Nothing, New Cuboid(0, 0, 0), outer)
        myOuter = outer
    End Sub

    ''' <summary>
    ''' Set the bounds.
    ''' </summary>
    Public Overrides Sub SetLocation(ByVal loc As Cuboid)
        ' Bounds depends only on the start corner, so LocationChanged fires only when that corner
        ' moves; setting the same place again stays silent.
        Dim oldLoc As Cuboid = Bounds
        MyBase.SetLocation(loc)
        If oldLoc <> Bounds Then
            RaiseEvent LocationChanged(myOuter, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Current Area.
    ''' </summary>
    Public Property Area() As Area Implements IGlobalActor.Area
        Get
            Return myArea
        End Get
        Set(ByVal value As Area)
            ' This field is separate from the area Actor uses for material lookup, so changing it
            ' does not change which material table is used.
            Dim oldValue As Area = myArea
            myArea = value
            ' Compared by reference; assigning the same area again raises nothing.
            If myArea IsNot oldValue Then
                RaiseEvent AreaChanged(myOuter, EventArgs.Empty)
            End If
        End Set
    End Property
End Class

''' <summary>
''' Global Actor extension.
''' </summary>
Public NotInheritable Class Vehicle
    Inherits Element
    Implements IGlobalActor

    ' main implementation
    Private myActor As GlobalActor = Nothing
    ''' <summary>
    ''' Set only from the Hover script data.
    ''' </summary>
    Private myHover As Boolean
    ''' <summary>
    ''' Stored and exposed only; nothing here reads it.
    ''' </summary>
    Private myShadeMaterial As Integer = Nothing
    ''' <summary>
    ''' Receives area changes made on this vehicle; its location is not updated.
    ''' </summary>
    Private myLinkedActor As IGlobalActor = Nothing

    ' general
    Private myArea As Area = Nothing

    ''' <summary>
    ''' Constructor.
    ''' </summary>
    Sub New(ByVal tagName As String)
        MyBase.New(tagName)
        ' Passing Me as the outer object makes the vehicle both the geometry's reference and the
        ' sender of the inner actor's events.
        myActor = New GlobalActor("Internal", Me)
    End Sub

    ''' <summary>
    ''' Link actor.
    ''' </summary>
    Public Sub Link(ByVal theActor As IGlobalActor)
        ' Replaces any earlier link; only one actor is linked at a time.
        myLinkedActor = theActor
    End Sub
    Public Sub Unlink()
        myLinkedActor = Nothing
    End Sub

    ''' <summary>
    ''' Names of script data keys, matched case-insensitively in SetData.
    ''' </summary>
    Protected Const KeyTexture As String = "Texture"
    Protected Const KeyMaterial As String = "Material"
    Protected Const KeySpeed As String = "Speed"
    Protected Const KeyHover As String = "Hover"

    Public Custom Event LocationChanged As EventHandler Implements IGlobalActor.LocationChanged
        AddHandler(ByVal value As EventHandler)
            ' Subscriptions go straight to the inner actor, so handlers are called by its
            ' RaiseEvent with this vehicle as sender; the empty RaiseEvent block means raising on
            ' the vehicle itself does nothing.
            AddHandler myActor.LocationChanged, value
        End AddHandler
        RemoveHandler(ByVal value As EventHandler)
            RemoveHandler myActor.LocationChanged, value
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As EventArgs)
        End RaiseEvent
    End Event

    Public Custom Event AreaChanged As EventHandler Implements IGlobalActor.AreaChanged
        AddHandler(ByVal value As EventHandler)
            AddHandler myActor.AreaChanged, value
        End AddHandler
        RemoveHandler(ByVal value As EventHandler)
            RemoveHandler myActor.AreaChanged, value
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As EventArgs)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Texture info.
    ''' </summary>
    Public Property TextureInfo() As TextureInfo Implements IRenderable.TextureInfo
        Get
            Return myActor.TextureInfo
        End Get
        Set(ByVal value As TextureInfo)
            myActor.TextureInfo = value
        End Set
    End Property

    Public Function GetGeometry() As GeometryData Implements IActor.GetGeometry
        Return myActor.GetGeometry()
    End Function
    Public Sub SetLocation(ByVal loc As Cuboid) Implements IActor.SetLocation
        ' Runs the GlobalActor override, so LocationChanged fires when the corner moves.
        myActor.SetLocation(loc)
    End Sub

    ''' <summary>
    ''' Current bounds.
    ''' </summary>
    Public ReadOnly Property Bounds() As Cuboid Implements IBounds.Bounds
        Get
            Return myActor.Bounds
        End Get
    End Property

    ''' <summary>
    ''' Direction.
    ''' </summary>
    Public Property Direction() As Direction Implements IActor.Direction
        Get
            Return myActor.Direction
        End Get
        Set(ByVal value As Direction)
            myActor.Direction = value
        End Set
    End Property
    Public Property DirectionFixed() As Boolean Implements IActor.DirectionFixed
        Get
            Return myActor.DirectionFixed
        End Get
        Set(ByVal value As Boolean)
            myActor.DirectionFixed = value
        End Set
    End Property

    ''' <summary>
    ''' Animation frame (0 <=...).
    ''' </summary>
    Public Property Frame() As Integer Implements IActor.Frame
        Get
            Return myActor.Frame
        End Get
        Set(ByVal value As Integer)
            myActor.Frame = value
        End Set
    End Property
    Public Property FrameFixed() As Boolean Implements IActor.FrameFixed
        Get
            Return myActor.FrameFixed
        End Get
        Set(ByVal value As Boolean)
            myActor.FrameFixed = value
        End Set
    End Property
    Public ReadOnly Property FrameCount() As Integer Implements IActor.FrameCount
        Get
            Return myActor.FrameCount
        End Get
    End Property

    ''' <summary>
    ''' Walking speed.
    ''' </summary>
    Public Property WalkingSpeed() As Single Implements IActor.WalkingSpeed
        Get
            Return myActor.WalkingSpeed
        End Get
        Set(ByVal value As Single)
            myActor.WalkingSpeed = value
        End Set
    End Property

    ''' <summary>
    ''' Draw offset.
    ''' </summary>
    Public Property Offset() As Point Implements IActor.Offset
        Get
            Return myActor.Offset
        End Get
        Set(ByVal value As Point)
            myActor.Offset = value
        End Set
    End Property

    ''' <summary>
    ''' Get the current material.
    ''' </summary>
    Public Function GetMaterial() As GeometryData() Implements IActor.GetMaterial
        Return myActor.GetMaterial
    End Function
    ''' <summary>
    ''' Set the first material number.
    ''' </summary>
    Public Sub SetMaterial(ByVal m As Integer) Implements IActor.SetMaterial
        myActor.SetMaterial(m)
    End Sub

    ''' <summary>
    ''' Visible flag.
    ''' </summary>
    Public Property Visible() As Boolean Implements IActor.Visible
        Get
            Return myActor.Visible
        End Get
        Set(ByVal value As Boolean)
            myActor.Visible = value
        End Set
    End Property

    ''' <summary>
    ''' z order index.
    ''' </summary>
    Public Property OrderInClass() As Integer Implements IActor.OrderInClass
        Get
            Return myActor.OrderInClass
        End Get
        Set(ByVal value As Integer)
            myActor.OrderInClass = value
        End Set
    End Property

    ''' <summary>
    ''' Current area.
    ''' </summary>
    Public Property Area() As Area Implements IGlobalActor.Area
        Get
            Return myActor.Area
        End Get
        Set(ByVal value As Area)
            ' The vehicle's area is set first, so its AreaChanged fires before the linked actor
            ' gets the same area.
            myActor.Area = value
            If myLinkedActor IsNot Nothing Then
                myLinkedActor.Area = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Auto ride flag.
    ''' </summary>
    Public ReadOnly Property AutoRide() As Boolean
        Get
            ' Always True; nothing here changes it.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Get the hover mode.
    ''' </summary>
    Public ReadOnly Property IsHover() As Boolean
        Get
            Return myHover
        End Get
    End Property

    ''' <summary>
    ''' Shade material.
    ''' </summary>
    Public Property ShadeMaterial() As Integer
        Get
            Return myShadeMaterial
        End Get
        Set(ByVal value As Integer)
            myShadeMaterial = value
        End Set
    End Property

    ''' <summary>
    ''' Set a data.
    ''' </summary>
    Public Overrides Sub SetData(ByVal name As String, ByVal value As ScriptValue)
        ' Base handling runs first; the known keys then also configure the inner actor, and other
        ' names only reach the base.
        MyBase.SetData(name, value)
        If Util.CaseInsensitiveEquals(name, KeyTexture) Then
            If Not String.IsNullOrEmpty(value.AsString()) Then
                ' The texture is looked up by name in the global TextureInfo array; an empty or
                ' null name clears it.
                TextureInfo = ElementArray(Of TextureInfo).Global(value.AsString())
            Else
                TextureInfo = Nothing
            End If

        ElseIf Util.CaseInsensitiveEquals(name, KeyMaterial) Then
            ' Goes through SetMaterial so the frame count is looked up again before the material
            ' is recomputed.
            Me.SetMaterial(value.AsInt32)

        ElseIf Util.CaseInsensitiveEquals(name, KeySpeed) Then
            ' The value is in hundredths, e.g. 250 gives a speed of 2.5.
            WalkingSpeed = value.AsInt32() / 100.0F

        ElseIf Util.CaseInsensitiveEquals(name, KeyHover) Then
            myHover = value.AsBoolean

        End If
    End Sub

End Class

''' <summary>
''' An element array that produces Vehicle instances.
''' </summary>
Public Class VehicleArray
    Inherits ElementArray(Of Vehicle)

    ' ctor
    Sub New()
        MyBase.New()
    End Sub
    Sub New(ByVal data As IList(Of Vehicle))
        MyBase.New(data)
    End Sub

    ''' <summary>
    ''' Each vehicle built here creates its own inner actor in its constructor.
    ''' </summary>
    Protected Overrides Function CreateElement(ByVal tagName As String) As Vehicle
        Return New Vehicle(tagName)
    End Function
End Class

''' <summary>
''' Per-material texture data: a texture coordinate and a palette value.
''' </summary>
Public Class GeometryTexture
    ''' <summary>
    ''' A material texture coordinate.
    ''' </summary>
    Public Tex As Int32
    ''' <summary>
    ''' A material palette.
    ''' </summary>
    Public C As Int32
End Class

''' <summary>
''' Shared record of location, material and texture for one renderable; Actor writes only its
''' location fields.
''' </summary>
Public Class GeometryData
    ''' <summary>
    ''' Location.
    ''' </summary>
    Public X As Int32
    Public Y As Int32
    Public Z As Int32

    ''' <summary>
    ''' Material.
    ''' </summary>
    Public M As Int32
    ''' <summary>
    ''' Texture info.
    ''' </summary>
    Public T As GeometryTexture
    ''' <summary>
    ''' Reference.
    ''' </summary>
    Public ReadOnly R As IRenderable

    ''' <summary>
    ''' Constructor.
    ''' </summary>
    Public Sub New(ByVal ref As IRenderable)
        ' The reference is fixed once set; Actor passes itself or the outer object.
        R = ref
    End Sub
End Class
