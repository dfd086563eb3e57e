Imports GameEngine

Partial Public Class ActionMessageWindow

    ''' <summary>
    ''' Four lines of the message font across the bottom of the screen.
    ''' </summary>
    Private Shared Function GetWindowBounds() As Rectangle
        Dim height As Integer = GetLineHeight(MsgFontSize) * 4 + FrameWidth * 2
        Dim screen As Size = SystemInfo.Global.ScreenSize
        Return New Rectangle(8, screen.Height - height - 8, screen.Width - 16, height)
    End Function

    ''' <summary>
    ''' With a callback, the window stays after the last line until the callback procedure returns,
    ''' and its result becomes the window's result.
    ''' </summary>
    Public Sub New(ByVal unreg As UnregisterActionCallback, ByVal engine As ScriptEngine, ByVal callback As String, ByVal callbackParam As ScriptValue, ByVal lines() As String)
        MyBase.New(unreg, GetWindowBounds(), CreateMsgFont())
        Me.myEngine = engine
        Me.myCallback = callback
        Me.myCallbackParam = callbackParam
        Me.myCallbacking = callback IsNot Nothing
        Me.myLines = lines
        Me.myIndex = 0
        Me.myCurrent = New List(Of String)(4)
        ' A key still held from the previous window counts as no new press.
        Me.myPrevState = -1
        Me.CreateNextTexts()
    End Sub
End Class
