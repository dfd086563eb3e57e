''' <summary>
''' Extends an actor with an area and events for location and area changes.
''' </summary>
Public Interface IGlobalActor
    Inherits IActor

    Property Area() As Area
    Event LocationChanged As EventHandler
    Event AreaChanged As EventHandler
End Interface
