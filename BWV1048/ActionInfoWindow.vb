' Draws tables of text and a scrolling log inside text windows. The table windows take columns as
' a jagged array: each even column is drawn left-aligned and the next odd column right-aligned in
' the same cell, so a pair shows a label and its value. The detail variant also polls input each
' tick and can hand a confirm press to a script before it closes.
Imports System.Collections.Generic
Imports GameEngine
Imports System.Windows.Forms
Imports System.Drawing
Imports System

Public Class ActionInfoWindow
    Inherits ActionWithTextWindow

    ''' <summary>
    ''' Indexed as column then row; columns 2k and 2k+1 share the width myWidth(k).
    ''' </summary>
    Private myText()() As String
    Private myWidth() As Integer
    Private myHeight As Integer
    Private myCallback As String = Nothing
    Private myCallbackParam As ScriptValue

    ''' <summary>
    ''' col indexes the jagged array directly, so the value of pair k is col 2k+1; Invalidate makes
    ''' TextOut run again.
    ''' </summary>
    Public Sub Update(ByVal col As Integer, ByVal row As Integer, ByVal text As String)
        myText(col)(row) = text
        Invalidate()
    End Sub
    Public Sub New(ByVal unreg As UnregisterActionCallback, ByVal bounds As Rectangle, _
                   ByVal width() As Integer, ByVal text()() As String)
        MyBase.New(unreg, bounds)
        Me.myText = text
        Me.myWidth = width
        Dim sum As Integer = 0
        ' Clamps each pair width so the running total never passes the client width. With a client
        ' width of 300 and widths 100, 150 and 120, the sums are 100 and 250, then 370 is not
        ' below 300. The third width becomes 50 and the sum is pinned at 300, so any later width
        ' is 0. The caller's array is changed in place.
        For n As Integer = 0 To myWidth.Length - 1
            If sum + width(n) < MyBase.ClientBounds.Width Then
                sum += Me.myWidth(n)
            Else
                Me.myWidth(n) = MyBase.ClientBounds.Width - sum
                sum = MyBase.ClientBounds.Width
            End If
        Next
        ' Row height is integer division by the row count of the first column, so text needs at
        ' least one column with at least one row; 200 pixels over 6 rows gives 33.
        Me.myHeight = MyBase.ClientBounds.Height \ text(0).Length
    End Sub

    Protected Overrides Sub TextOut()
        Dim sum As Integer = 0
        ' sum is the left edge of the current pair and grows only after the odd column, so both
        ' columns of a pair start at the same x.
        For n As Integer = 0 To myText.Length - 1
            Dim flags As TextFormatFlags
            If n Mod 2 = 0 Then
                flags = TextFormatFlags.Default
            Else
                flags = TextFormatFlags.Right
            End If
            For m As Integer = 0 To myText(n).Length - 1
                DrawText(Me.myText(n)(m), sum, m * Me.myHeight, Me.myWidth(n \ 2), Me.myHeight, _
                    flags Or TextFormatFlags.VerticalCenter)
            Next
            If n Mod 2 = 1 Then
                sum += Me.myWidth(n \ 2)
            End If
        Next
    End Sub

End Class

''' <summary>
''' Log that holds at most rows lines, one row height each, newest at the bottom.
''' </summary>
Public Class ActionLogInfoWindow
    Inherits ActionWithTextWindow
    Private myWidth As Integer = 0
    Private myHeight As Integer = 0
    Private myTexts As List(Of String) = Nothing
    Private myRows As Integer = 0

    Public Sub New(bounds As System.Drawing.Rectangle, rows As Integer)
        MyBase.New(Nothing, bounds)
        Me.myWidth = MyBase.ClientBounds.Width
        Me.myHeight = MyBase.ClientBounds.Height \ rows
        Me.myTexts = New List(Of String)(rows)
        Me.myRows = rows
    End Sub
    Public Sub Append(ByVal line As String)
        ' When full, the oldest line goes first so Count stays at myRows; with rows 3 holding A,
        ' B, C, appending D leaves B, C, D.
        If Me.myTexts.Count = Me.myRows Then
            Me.myTexts.RemoveAt(0)
        End If
        Me.myTexts.Add(line)
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' On an empty log this starts the first line instead of extending one.
    ''' </summary>
    Public Sub AppendToCurrent(ByVal line As String)
        If Me.myTexts.Count > 0 Then
            Me.myTexts(Me.myTexts.Count - 1) += line
        Else
            Me.myTexts.Add(line)
        End If
        Me.Invalidate()
    End Sub
    Public Sub Clear()
        Me.myTexts.Clear()
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' The log must not be empty here, since RemoveAt(-1) throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Sub Pop()
        myTexts.RemoveAt(myTexts.Count - 1)
        Me.Invalidate()
    End Sub
    Protected Overrides Sub TextOut()
        For n As Integer = 0 To Me.myTexts.Count - 1
            Me.DrawText(Me.myTexts(n), 0, Me.myHeight * n, Me.myWidth, Me.myHeight)
        Next
    End Sub
End Class

Public Class ActionDatilInfoWindow
    Inherits ActionWithTextWindow
    Implements IActionResultReceiver

    Private myEngine As ScriptEngine = Nothing
    Private myText()() As String
    Private myWidth() As Integer
    Private myCallback As String = Nothing
    Private myCallbackParam As ScriptValue
    Private myMustCallback As String = Nothing
    Private myHeight As Integer
    Private done As Boolean = False
    Public Sub New(ByVal unreg As UnregisterActionCallback, ByVal eng As ScriptEngine, ByVal bounds As Rectangle, ByVal cb As String, ByVal cbParam As ScriptValue, _
                   ByVal width() As Integer, ByVal text()() As String)
        MyBase.New(unreg, bounds)
        Me.myEngine = eng
        Me.myText = text
        Me.myWidth = width
        Dim sum As Integer = 0
        For n As Integer = 0 To myWidth.Length - 1
            If sum + width(n) < MyBase.ClientBounds.Width Then
                sum += Me.myWidth(n)
            Else
                Me.myWidth(n) = MyBase.ClientBounds.Width - sum
                sum = MyBase.ClientBounds.Width
            End If
        Next
        Me.myCallback = cb
        Me.myCallbackParam = cbParam
        Me.myHeight = MyBase.ClientBounds.Height \ text(0).Length
    End Sub
    Protected Overrides Sub TextOut()
        Dim sum As Integer = 0
        For n As Integer = 0 To myText.Length - 1
            Dim flags As TextFormatFlags
            If n Mod 2 = 0 Then
                flags = TextFormatFlags.Default
            Else
                flags = TextFormatFlags.Right
            End If
            For m As Integer = 0 To myText(n).Length - 1
                DrawText(myText(n)(m), sum, m * Me.myHeight, Me.myWidth(n \ 2), Me.myHeight, _
                    flags Or TextFormatFlags.VerticalCenter)
            Next
            If n Mod 2 = 1 Then
                sum += Me.myWidth(n \ 2)
            End If
        Next

    End Sub
    ''' <summary>
    ''' -1 sets every bit, so buttons already held when polling starts are not taken as new presses.
    ''' </summary>
    Private myPrevState As Integer = -1
    Private Sub ProcessInput()
        Dim state As Integer = Johan_Sebastian_Bach.Global.GetInputState()
        ' Keeps bits set now but clear on the last poll: previous 0b01 and current 0b11 give 0b10,
        ' the newly pressed button only.
        Dim st As Integer = (myPrevState Xor state) And state
        myPrevState = state
        If Johan_Sebastian_Bach.CheckInputOK(st) Then
            ' With a callback the window stays open; the script runs on the next Tick, and its
            ' result reaches SetResult.
            If Not String.IsNullOrEmpty(myCallback) Then
                myMustCallback = myCallback
            Else
                done = True
            End If
        ElseIf Johan_Sebastian_Bach.CheckInputCancel(st) Then
            done = True
        End If
    End Sub
    Public Overrides Sub Tick(ByVal delta As System.TimeSpan)
        MyBase.Tick(delta)
        If Not Me.done Then
            If myMustCallback IsNot Nothing Then
                Me.myEngine.CallScript(Me.myCallback, Me.myCallbackParam)
                Me.myMustCallback = Nothing
                ' The confirm button is probably still held, so -1 stops it counting as a new
                ' press.
                Me.myPrevState = -1
            Else
                Me.ProcessInput()
            End If
        Else
            Me.EndOfAction()
        End If
    End Sub
    Public Sub SetResult(ByVal state As ScriptValue) Implements GameEngine.IActionResultReceiver.SetResult
        ' True keeps the window open for another press; false ends it on the next Tick.
        Me.done = Not state.AsBoolean()
    End Sub
End Class
