Imports System.Drawing
Imports BWV1048
Imports GameEngine

Partial Public Class AreaEngine

    '================================================================================
    'てろぷ
    '================================================================================
    Private Class ActionTerop
        Inherits ActionWithText

        ''' <summary>
        ''' Time one line takes to scroll by.
        ''' </summary>
        Private myTimePerLine As TimeSpan
        Private lines() As String
        ''' <summary>
        ''' startIndex is the first line drawn, shift the pixel offset within that line, and
        ''' dummies the number of lines drawn at once.
        ''' </summary>
        Private startIndex, shift, dummies As Integer
        Private myDuration As TimeSpan

        ''' <summary>
        ''' The surface holds dummies lines, two more than fit on the screen, and the text is
        ''' padded with dummies blank lines on both sides, so it scrolls in from the bottom and
        ''' out at the top.
        ''' </summary>
        Public Sub New(ByVal unreg As UnregisterActionCallback, ByVal timePerLine As TimeSpan, ByVal text() As String)
            MyBase.New(unreg, New Rectangle(0, 0, SystemInfo.Global.ScreenSize.Width, _
                (SystemInfo.Global.ScreenSize.Height \ GetLineHeight(NormalFontSize) + 2) * GetLineHeight(NormalFontSize)))
            myTimePerLine = timePerLine
            dummies = Bounds.Height \ LineHeight
            Dim padded As New List(Of String)(text.Length + dummies * 2)
            padded.AddRange(Enumerable.Repeat(String.Empty, dummies))
            padded.AddRange(text)
            padded.AddRange(Enumerable.Repeat(String.Empty, dummies))
            lines = padded.ToArray()
        End Sub

        Protected Overrides Sub RenderTex(ByVal r As Renderer)
            ' Draws a 480-pixel strip of the text texture starting shift pixels down, so the
            ' text scrolls smoothly between lines.
            r.Render(Bounds.X, Bounds.Y, Bounds.Width, 480.0F, 0, shift, Bounds.Width, 480)
        End Sub

        Protected Overrides Sub TextOut()
            Dim i As Integer
            For i = 0 To dummies - 1
                DrawText(lines(startIndex + i), 0, LineHeight * i, Bounds.Width, LineHeight)
            Next i
        End Sub

        Public Overrides Sub Tick(ByVal delta As TimeSpan)
            ' myDuration counts lines, stored as seconds: with 2000 ms per line, a 500 ms tick
            ' adds 0.25.
            myDuration += TimeSpan.FromSeconds(delta.TotalMilliseconds / myTimePerLine.TotalMilliseconds)
            Dim line As Integer = CInt(Fix(myDuration.TotalSeconds))
            shift = CInt(Fix((myDuration.TotalSeconds - line) * LineHeight))

            ' The scroll ends once the last dummies lines have come into view.
            If line < lines.Length - dummies Then
                ' Text is redrawn only when a new line starts; in between, only shift moves.
                If line > startIndex Then
                    startIndex = line
                    Invalidate()
                End If
            Else    '終了処理
                EndOfAction()
            End If
        End Sub
    End Class
    '================================================================================


    Private Class ActionTranslate
        Inherits GameEngine.Action

        Private myActor As IActor = Nothing
        Private myBaseLoc As Cuboid = Cuboid.Empty
        Private myMoveX As Integer = 0, myMoveY As Integer = 0, myMoveZ As Integer = 0
        Private myFinish As TimeSpan = TimeSpan.Zero
        Private myDuration As TimeSpan = TimeSpan.Zero

        Public Sub New(ByVal unreg As UnregisterActionCallback, ByVal theActor As IActor, _
                ByVal x As Integer, ByVal y As Integer, ByVal z As Integer, ByVal t As TimeSpan)
            MyBase.New(unreg)

            myActor = theActor
            ' Start bounds are kept, so the x, y and z movement over time t is relative to
            ' where the actor began.
            myBaseLoc = theActor.Bounds
            myMoveX = x
            myMoveY = y
            myMoveZ = z
            myFinish = t
        End Sub

        ''' <summary>
        ''' Moves the share of the way that the elapsed time is of t; the last tick puts the actor
        ''' exactly on the target and ends the action.
        ''' </summary>
        Public Overrides Sub Tick(ByVal delta As TimeSpan)
            myDuration += delta
            Dim loc As Cuboid = myBaseLoc
            If myDuration < myFinish Then
                Dim rate As Double = myDuration.TotalMilliseconds / myFinish.TotalMilliseconds
                loc.Offset(CInt(Fix(myMoveX * rate)), CInt(Fix(myMoveY * rate)), CInt(Fix(myMoveZ * rate)))
                myActor.SetLocation(loc)
            Else
                loc.Offset(myMoveX, myMoveY, myMoveZ)
                myActor.SetLocation(loc)
                EndOfAction()
            End If
        End Sub

    End Class

    Private Class Zone
        Inherits Element
        Implements IBounds

        ''' <summary>
        ''' Set once at construction; a zone never moves.
        ''' </summary>
        Private myBounds As Cuboid = Cuboid.Empty

        Public Sub New(ByVal tagName As String, ByVal bounds As Cuboid)
            MyBase.New(tagName)
            myBounds = bounds
        End Sub

        Public ReadOnly Property Bounds() As Cuboid Implements IBounds.Bounds
            Get
                Return myBounds
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Per-process state: the area, actors by tag and in order, zones, named destinations, and
    ''' the bounds the primary actor is inside. Area stays Nothing for FirstProcess.
    ''' </summary>
    Private Class AreaInfo
        Public Area As Area = Nothing
        Public ActorDic As Dictionary(Of String, IActor) = CollectionUtil.CreateCaseInsensitiveDictionary(Of IActor)(128)
        Public Actors As List(Of IActor) = New List(Of IActor)(128)
        Public Zones As List(Of Zone) = New List(Of Zone)(16)
        Public Destinations As Dictionary(Of String, Cuboid) = CollectionUtil.CreateCaseInsensitiveDictionary(Of Cuboid)(128)
        Public EnteringBounds As List(Of IBounds) = New List(Of IBounds)(4)
    End Class

    '================================================================================
    Private Class ActionStepping
        Inherits GameEngine.Action
        Implements IActionResultSender

        Private myEng As AreaEngine
        Private myActor As IActor
        Private myStartLocation As Point
        Private myShiftTarget As Size
        Private myThereZ As Integer
        Private innerCounter As TimeSpan

        Public Sub New(ByVal unreg As UnregisterActionCallback, ByVal eng As AreaEngine, ByVal theActor As IActor, _
                       ByVal shiftTarget As Size, ByVal thereZ As Integer)
            MyBase.New(unreg)
            myEng = eng
            myActor = theActor
            myStartLocation = theActor.Bounds.Location
            myShiftTarget = shiftTarget
            myThereZ = thereZ
        End Sub

        ''' <summary>
        ''' WalkingSpeed is in tiles per second: at 6 the step takes a sixth of a second. The
        ''' frames run once through FrameCount during the step, and the last tick sets frame 0 and
        ''' the new height with the actor exactly on the tile, so the Move event fires there.
        ''' </summary>
        Public Overrides Sub Tick(ByVal delta As TimeSpan)
            innerCounter += delta
            Dim rate As Double = Math.Min(innerCounter.TotalSeconds * myActor.WalkingSpeed, 1.0)
            Dim z As Integer = myActor.Bounds.Z.Source
            If rate >= 1.0 Then
                z = myThereZ
            End If
            If myActor.FrameCount > 0 Then
                myActor.Frame = CInt(Fix(rate * myActor.FrameCount)) Mod myActor.FrameCount
            End If
            Dim loc As New Cuboid(myStartLocation.X + CInt(Fix(myShiftTarget.Width * rate)), _
                                  myStartLocation.Y + CInt(Fix(myShiftTarget.Height * rate)), z)
            myActor.SetLocation(loc)
            ' A ridden vehicle carries the party, so RideOff puts the heroes where it stopped.
            If myActor Is myEng.myPrimaryActor AndAlso myActor IsNot myEng.theHero Then
                myEng.theHero.SetLocation(loc)
            End If
            If rate >= 1.0 Then
                EndOfAction()
            End If
        End Sub

        ''' <summary>
        ''' Walk's value once the step is done.
        ''' </summary>
        Public Function GetResult() As ScriptValue Implements IActionResultSender.GetResult
            Return True
        End Function
    End Class
    '================================================================================

End Class
