''' <summary>
''' A collection of Area elements, in which CreateElement builds each new Area from its tag name.
''' </summary>
Public Class AreaArray
    Inherits GameEngine.ElementArray(Of Area)
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal data As IList(Of Area))
        MyBase.New(data)
    End Sub
    Protected Overrides Function CreateElement(ByVal tagName As String) As Area
        Return New Area(tagName)
    End Function
End Class
