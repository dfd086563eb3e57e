' Enemy is a Fighter that adds no state of its own, and EnemyArray is its collection, whose
' CreateElement override makes a plain Enemy for each tag name.
Imports System.Drawing
Imports GameEngine
Imports GameLib

Public NotInheritable Class Enemy
    Inherits Fighter

#Region "Public Interface"

    Public Sub New(ByVal tagName As String)
        MyBase.New(tagName)
    End Sub
    ''' <summary>
    ''' Shadows hides the base Duplicate, so only calls made through an Enemy-typed reference reach
    ''' this one.
    ''' </summary>
    Public Shadows Function Duplicate(ByVal newTag As String) As Enemy
        Dim ret As New Enemy(newTag)
        CopyTo(ret)
        Return ret
    End Function

#End Region

End Class

Public Class EnemyArray
    Inherits ElementArray(Of Enemy)

    Sub New()
        MyBase.New()
    End Sub
    Sub New(ByVal data As IList(Of Enemy))
        MyBase.New(data)
    End Sub

#Region "Internal Members"

    Protected Overrides Function CreateElement(ByVal tagName As String) As Enemy
        Return New Enemy(tagName)
    End Function

#End Region

End Class
