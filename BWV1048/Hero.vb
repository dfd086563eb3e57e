' Hero is a Fighter that also acts in the scene by wrapping a private Actor and forwarding every
' IActor and IBounds member to it unchanged. Location, direction, animation frame, speed, offset,
' material, visibility and draw order all live in that actor, not in the element data. HeroArray
' makes fresh Heroes by tag, and Party can drive one Hero as its leader by copying its own actor
' changes into it.
Imports System.Drawing
Imports GameEngine
Imports GameLib

Public NotInheritable Class Hero
    Inherits Fighter
    Implements IActor

#Region "Public Interface"

    Public Sub New(ByVal tagName As String)
        MyBase.New(tagName)
        ' The actor must exist before SetMaterial below, because that call is forwarded to it. It
        ' starts at a zero cuboid and is handed this Hero.
        myActor = New Actor("Internal", Nothing, New Cuboid(0, 0, 0), Me)
        Me.SetMaterial(1000)
    End Sub
    ''' <summary>
    ''' The copy gets a fresh actor from its own constructor. Fighter.CopyTo copies the texture on
    ''' top of the base element data, and nothing copies the actor, so direction, frame and location
    ''' start over.
    ''' </summary>
    Public Shadows Function Duplicate(ByVal newTag As String) As Hero
        Dim ret As New Hero(newTag)
        CopyTo(ret)
        Return ret
    End Function

    Public Function GetGeometry() As GeometryData Implements IActor.GetGeometry
        Return myActor.GetGeometry()
    End Function
    ''' <summary>
    ''' Position is held only in the actor, and Party.SetLocation calls this to keep its leader in
    ''' step.
    ''' </summary>
    Public Sub SetLocation(ByVal loc As Cuboid) Implements IActor.SetLocation
        myActor.SetLocation(loc)
    End Sub
    Public ReadOnly Property Bounds() As Cuboid Implements IBounds.Bounds
        Get
            Return myActor.Bounds
        End Get
    End Property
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
    Public Property WalkingSpeed() As Single Implements IActor.WalkingSpeed
        Get
            Return myActor.WalkingSpeed
        End Get
        Set(ByVal value As Single)
            myActor.WalkingSpeed = value
        End Set
    End Property
    Public Property Offset() As Point Implements IActor.Offset
        Get
            Return myActor.Offset
        End Get
        Set(ByVal value As Point)
            myActor.Offset = value
        End Set
    End Property
    Public Function GetMaterial() As GeometryData() Implements IActor.GetMaterial
        Return myActor.GetMaterial()
    End Function
    ''' <summary>
    ''' The constructor applies 1000 through this same path.
    ''' </summary>
    Public Sub SetMaterial(ByVal m As Integer) Implements IActor.SetMaterial
        myActor.SetMaterial(m)
    End Sub
    Public Property Visible() As Boolean Implements IActor.Visible
        Get
            Return myActor.Visible
        End Get
        Set(ByVal value As Boolean)
            myActor.Visible = value
        End Set
    End Property
    Public Property OrderInClass() As Integer Implements IActor.OrderInClass
        Get
            Return myActor.OrderInClass
        End Get
        Set(ByVal value As Integer)
            myActor.OrderInClass = value
        End Set
    End Property

#End Region

#Region "Internal Members"

    ''' <summary>
    ''' Backing actor for every forwarded member, set once in the constructor.
    ''' </summary>
    Private myActor As Actor = Nothing

#End Region

End Class

Public Class HeroArray
    Inherits ElementArray(Of Hero)

    Sub New()
        MyBase.New()
    End Sub
    Sub New(ByVal data As IList(Of Hero))
        MyBase.New(data)
    End Sub

#Region "Internal Members"

    ''' <summary>
    ''' Returns a Hero in its starting state; the actor and material 1000 come from the Hero
    ''' constructor.
    ''' </summary>
    Protected Overrides Function CreateElement(ByVal tagName As String) As Hero
        Return New Hero(tagName)
    End Function

#End Region

End Class
