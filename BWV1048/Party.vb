' Party is the single global moving actor. Reset replaces the shared instance, and the party's
' position, facing and animation live in a private GlobalActor. An optional leader Hero follows
' it: setters for location, direction, frame, speed, offset and visibility write the party's actor
' first and then copy the same value to the leader. Getters read only the party's actor. Material,
' draw order, texture and area stay on the party alone, and the two change events are passed
' straight through to the GlobalActor.
Imports System.Drawing
Imports GameEngine
Imports GameLib

Public Class Party
    Inherits Element
    Implements IGlobalActor

#Region "Public Interface"

    ''' <summary>
    ''' Nothing until Reset has run once.
    ''' </summary>
    Public Shared ReadOnly Property [Global]() As Party
        Get
            Return globalInstance
        End Get
    End Property
    ''' <summary>
    ''' Each call discards the previous party, and with it the leader link and any handlers attached
    ''' to the old actor's events.
    ''' </summary>
    Public Shared Sub Reset()
        globalInstance = New Party("Hero")
    End Sub
    ''' <summary>
    ''' Only stores the link and syncs nothing now; the Hero picks up values on the next copied set,
    ''' and a replaced leader keeps its last state.
    ''' </summary>
    Public Sub SetLeader(ByVal who As Hero)
        myLeader = who
    End Sub
    Public Sub New(ByVal tagName As String)
        MyBase.New(tagName)
        ' The actor must exist before the setters below, because they forward to it.
        myActor = New GlobalActor("Internal", Me)
        Me.SetMaterial(1000)
        ' The leader is still Nothing here, so a leader set later does not receive this speed of 6
        ' until the speed is set again.
        Me.WalkingSpeed = 6
    End Sub

    ''' <summary>
    ''' Texture is stored on the actor and is not copied to the leader.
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
        myActor.SetLocation(loc)
        If myLeader IsNot Nothing Then
            myLeader.SetLocation(loc)
        End If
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
            If myLeader IsNot Nothing Then
                myLeader.Direction = value
            End If
        End Set
    End Property
    Public Property DirectionFixed() As Boolean Implements IActor.DirectionFixed
        Get
            Return myActor.DirectionFixed
        End Get
        Set(ByVal value As Boolean)
            myActor.DirectionFixed = value
            If myLeader IsNot Nothing Then
                myLeader.DirectionFixed = value
            End If
        End Set
    End Property
    Public Property Frame() As Integer Implements IActor.Frame
        Get
            Return myActor.Frame
        End Get
        Set(ByVal value As Integer)
            myActor.Frame = value
            If myLeader IsNot Nothing Then
                myLeader.Frame = value
            End If
        End Set
    End Property
    Public Property FrameFixed() As Boolean Implements IActor.FrameFixed
        Get
            Return myActor.FrameFixed
        End Get
        Set(ByVal value As Boolean)
            myActor.FrameFixed = value
            If myLeader IsNot Nothing Then
                myLeader.FrameFixed = value
            End If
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
            If myLeader IsNot Nothing Then
                myLeader.WalkingSpeed = value
            End If
        End Set
    End Property
    Public Property Offset() As Point Implements IActor.Offset
        Get
            Return myActor.Offset
        End Get
        Set(ByVal value As Point)
            myActor.Offset = value
            If myLeader IsNot Nothing Then
                myLeader.Offset = value
            End If
        End Set
    End Property
    Public Function GetMaterial() As GeometryData() Implements IActor.GetMaterial
        Return myActor.GetMaterial()
    End Function
    Public Sub SetMaterial(ByVal m As Integer) Implements IActor.SetMaterial
        ' The leader keeps its own material.
        myActor.SetMaterial(m)
    End Sub
    Public Property Visible() As Boolean Implements IActor.Visible
        Get
            Return myActor.Visible
        End Get
        Set(ByVal value As Boolean)
            myActor.Visible = value
            If myLeader IsNot Nothing Then
                myLeader.Visible = value
            End If
        End Set
    End Property
    Public Property OrderInClass() As Integer Implements IActor.OrderInClass
        Get
            Return myActor.OrderInClass
        End Get
        Set(ByVal value As Integer)
            ' Draw order is not copied to the leader.
            myActor.OrderInClass = value
        End Set
    End Property

    Public Property Area() As Area Implements IGlobalActor.Area
        Get
            Return myActor.Area
        End Get
        Set(ByVal value As Area)
            ' Area is kept only on the party's actor.
            myActor.Area = value
        End Set
    End Property

    ''' <summary>
    ''' Handlers go onto the actor's event and fire when the actor raises it. The RaiseEvent block
    ''' is empty, so raising this on Party itself does nothing; the same holds for AreaChanged.
    ''' </summary>
    Public Custom Event LocationChanged As EventHandler Implements IGlobalActor.LocationChanged
        AddHandler(ByVal value As EventHandler)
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

#End Region

#Region "Internal Members"

    ''' <summary>
    ''' Read through Global and replaced only by Reset.
    ''' </summary>
    Private Shared globalInstance As Party = Nothing
    Private myLeader As Hero = Nothing
    Private myActor As GlobalActor = Nothing

#End Region

End Class
