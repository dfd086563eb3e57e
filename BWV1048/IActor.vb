''' <summary>
''' Defines the four facing directions, plus what an actor exposes: geometry, location, facing,
''' animation frame, walking speed, offset, materials, visibility and order.
''' </summary>
Public Enum Direction
    Down = 0
    Up = 1
    Right = 2
    Left = 3
End Enum

Public Interface IActor
    Inherits IRenderable, IBounds
    Function GetGeometry() As GeometryData
    Sub SetLocation(ByVal loc As Cuboid)

    Property Direction() As Direction
    Property DirectionFixed() As Boolean

    Property Frame() As Integer
    Property FrameFixed() As Boolean
    ReadOnly Property FrameCount() As Integer


    Property WalkingSpeed() As Single
    Property Offset() As Drawing.Point

    Function GetMaterial() As GeometryData()
    Sub SetMaterial(ByVal m As Integer)
    Property Visible() As Boolean

    Property OrderInClass() As Integer
End Interface
