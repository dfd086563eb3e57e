' Shows a script message up to four lines at a time, with inline slash markers that pause for
' input, wait a set time or start a new page. CreateNextTexts parses onward from a saved line and
' character position into the display buffer. ProcessInput advances it on a fresh confirm or
' cancel press, and Tick advances it after timed waits, blinks the page mark and runs the script
' callback once all lines are shown. Without a pending callback a later press ends the window;
' otherwise SetResult ends it and stores the value GetResult returns.
Imports System
Imports System.Collections.Generic
Imports GameEngine
Imports System.Text
Imports System.Windows.Forms

Partial Public Class ActionMessageWindow
    Inherits ActionWithTextWindow
    Implements IActionResultReceiver, IActionResultSender

    Private myEngine As ScriptEngine
    Private myLines() As String
    ''' <summary>
    ''' myIndex is the line being parsed; myNextIndex is the character offset in it where parsing
    ''' resumes.
    ''' </summary>
    Private myIndex As Integer
    Private myCallback As String
    Private myCallbackParam As ScriptValue
    Private myResult As ScriptValue
    Private myCallbacking As Boolean

    Private myCurrent As List(Of String)
    ''' <summary>
    ''' myContinuePage keeps the last display line so the next segment joins it; myNextPage clears
    ''' the display first.
    ''' </summary>
    Private myContinuePage As Boolean, myNextPage As Boolean
    Private myNextIndex As Integer
    Private Sub CreateNextTexts()
        Dim addStr As String = Nothing
        ' The unfinished last line is taken out and put at the start of the next builder, so text
        ' after a /, marker continues on the same display line.
        If Not Me.myContinuePage Then
            Me.myCurrent.Clear()
        Else
            addStr = Me.myCurrent(Me.myCurrent.Count - 1)
            Me.myCurrent.RemoveAt(Me.myCurrent.Count - 1)
        End If
        Me.myContinuePage = False
        Me.myNextPage = False
        ' A timed wait lasts only until the next segment is built.
        myWaiting = TimeSpan.Zero
        Dim continueLoop As Boolean = False
        For index As Integer = myIndex To myLines.Length - 1
            Dim s As String = myLines(index)
            Dim sb As New StringBuilder(s.Length)
            If addStr IsNot Nothing Then
                sb.Append(addStr)
                addStr = Nothing
            End If
            Dim sIndex As Integer = Me.myNextIndex
            While sIndex < s.Length
                ' A slash starts a two-character marker; a slash as the last character of a line
                ' is kept as plain text.
                If s.Chars(sIndex) = "/"c AndAlso sIndex < s.Length - 1 Then
                    Select Case s.Chars(sIndex + 1)
                        Case ","c
                            sIndex += 2
                            ' Input is only awaited when at least one character follows the marker
                            ' or another line remains.
                            If sIndex < s.Length OrElse index < Me.myLines.Length - 1 Then
                                Me.myContinuePage = True
                                Me.myWaitForInput = True
                            End If
                            continueLoop = True
                            Exit While
                        Case "."c
                            sIndex += 2
                            If sIndex < s.Length OrElse index < Me.myLines.Length - 1 Then
                                Me.myNextPage = True
                                Me.myWaitForInput = True
                            End If
                            continueLoop = True
                            Exit While
                        Case "w"c
                            ' The four characters after /w give the wait in milliseconds; Tick
                            ' builds the next segment once it has passed, with no key press.
                            Me.myWaiting = TimeSpan.FromMilliseconds(Util.ParseInt32(s.Substring(sIndex + 2, 4)))
                            sIndex += 6
                            Me.myContinuePage = True
                            Me.myWaitForInput = False
                            continueLoop = True
                            Exit While
                        Case "x"c
                            ' Appends the character whose code is the four characters after /x
                            ' read with a 0x prefix, then keeps parsing the same line.
                            sb.Append(ChrW(Util.ParseInt32("0x" & s.Substring(sIndex + 2, 4))))
                            sIndex += 6
                        ' Any other character after a slash is taken literally, so a doubled slash
                        ' yields one slash.
                        Case Else
                            sb.Append(s.Chars(sIndex + 1))
                            sIndex += 2
                    End Select
                Else
                    sb.Append(s.Chars(sIndex))
                    sIndex += 1
                End If
            End While
            ' A continued page, or a new page with text left on the line, remembers where to
            ' resume. Otherwise the line is finished and the next one starts at offset 0.
            If Me.myContinuePage OrElse (Me.myNextPage AndAlso sIndex < s.Length) Then
                Me.myNextIndex = sIndex
            Else
                Me.myNextIndex = 0
                Me.myIndex += 1
            End If
            Me.myCurrent.Add(sb.ToString())
            ' A fifth display line pushes the oldest off the top.
            If myCurrent.Count > 4 Then
                myCurrent.RemoveAt(0)
            End If
            If continueLoop Then
                Exit For
            End If
        Next
    End Sub
    Public ReadOnly Property IsScrolling() As Boolean
        Get
            ' True while any line is not fully parsed, including one left part way.
            Return myIndex < myLines.Length
        End Get
    End Property

    Protected Overrides Sub TextOut()
        If Not Me.myWaitForInput Then
            For index As Integer = 0 To myCurrent.Count - 1
                DrawText(myCurrent.Item(index), 0, Me.LineHeight * index, Me.Bounds.Width, Me.LineHeight)
            Next
        Else
            ' While waiting, the last line is drawn on its own so the page mark can be appended in
            ' the visible phase of the blink.
            For index As Integer = 0 To myCurrent.Count - 2
                DrawText(myCurrent.Item(index), 0, Me.LineHeight * index, Me.Bounds.Width, Me.LineHeight)
            Next
            Dim last As String = myCurrent(myCurrent.Count - 1)
            If Not Me.myWaitingCursorVisible Then
                DrawText(last, 0, Me.LineHeight * (myCurrent.Count - 1), Me.Bounds.Width, Me.LineHeight)
            Else
                DrawText(last + SystemInfo.Global.NextPage, 0, Me.LineHeight * (myCurrent.Count - 1), Me.Bounds.Width, Me.LineHeight)
            End If
        End If
    End Sub

    Private myWaitForInput As Boolean
    Private myPrevState As Integer
    Private Sub ProcessInput()
        Dim state As Integer = Johan_Sebastian_Bach.Global.GetInputState()
        ' Bits set now but not on the last poll, so a held button counts once.
        Dim st As Integer = (myPrevState Xor state) And state
        myPrevState = state
        If Johan_Sebastian_Bach.CheckInputOK(st) OrElse Johan_Sebastian_Bach.CheckInputCancel(st) Then
            If Me.myWaitForInput Then
                Me.myWaitForInput = False
                Me.CreateNextTexts()
                Me.Invalidate()
            ElseIf Not IsScrolling AndAlso Not Me.myCallbacking Then
                'NextActionを呼ぶ
                Me.EndOfAction()
            End If
        End If
    End Sub

    Private myWaitingCursorVisible As Boolean
    Private myDuration As TimeSpan
    Private myWaiting As TimeSpan
    Private myMiniTimer As TimeSpan
    Public Overrides Sub Tick(ByVal delta As System.TimeSpan)
        MyBase.Tick(delta)
        myDuration += delta
        ProcessInput()
        If IsScrolling Then
            If Me.myWaitForInput Then
                ' Milliseconds is the sub-second part, so the mark shows in the second half of
                ' each second: at 1.7 s it reads 700 and shows, at 2.2 s it reads 200 and hides.
                If myDuration.Milliseconds >= 500 Then
                    If Not Me.myWaitingCursorVisible Then
                        Me.myWaitingCursorVisible = True
                        Me.Invalidate()
                    End If
                Else
                    If Me.myWaitingCursorVisible Then
                        Me.myWaitingCursorVisible = False
                        Me.Invalidate()
                    End If
                End If
            ElseIf myWaiting <> TimeSpan.Zero Then
                'myWaitをこえない場合、次の文字列が決まらないので、
                'テキストが来たのであればここでNextPageを作る必要がある
                myMiniTimer += delta
                If myMiniTimer >= myWaiting Then
                    myMiniTimer = TimeSpan.Zero
                    Me.CreateNextTexts()
                    Me.Invalidate()
                End If
            End If
        Else
            ' Clearing myCallback runs the script only once; -1 stops the button held from the
            ' last page counting as a new press.
            If Me.myCallbacking AndAlso Me.myCallback IsNot Nothing Then
                Me.myEngine.CallScript(Me.myCallback, Me.myCallbackParam)
                Me.myCallback = Nothing
                Me.myPrevState = -1
            End If
            Me.myWaitingCursorVisible = False
        End If
    End Sub
    Public Function GetResult() As ScriptValue Implements GameEngine.IActionResultSender.GetResult
        Return Me.myResult
    End Function
    Public Sub SetResult(ByVal state As GameEngine.ScriptValue) Implements GameEngine.IActionResultReceiver.SetResult
        Me.myResult = state
        Me.EndOfAction()
    End Sub
End Class
