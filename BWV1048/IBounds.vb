''' <summary>
''' Exposes an object's bounding cuboid as a read-only property.
''' </summary>
Public Interface IBounds
    ReadOnly Property Bounds() As Cuboid
End Interface
