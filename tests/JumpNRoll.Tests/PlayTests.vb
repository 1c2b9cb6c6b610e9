Imports Microsoft.Xna.Framework
Imports Xunit

''' <summary>
''' A level from READY, SET, GO to its end.
''' </summary>
Public Class PlayTests
    Inherits GameTest

    ''' <summary>
    ''' Screen points on the overlay's button row; as the tests below show, Left raises the ball's X
    ''' and Right lowers it.
    ''' </summary>
    Private Const LeftX As Integer = 80, RightX As Integer = 240, JumpX As Integer = 720, ButtonY As Integer = 430

    Private Function Ball(ByVal run As GameRun) As ball
        Return GetField(run, "Ball")
    End Function

    Private Function Controls(ByVal run As GameRun) As overlay
        Return GetField(run, "Controls")
    End Function

    ''' <summary>
    ''' Returned as Object so that LevelData's members, read below, are bound late by name.
    ''' </summary>
    Private Function Items(ByVal run As GameRun) As Object
        Return GetField(run, "LevelData")
    End Function

    <Fact>
    Public Sub LevelStartsAtGoThenBallAndCameraRollAndClockCountsFromGo()
        Dim run As GameRun = OpenLevel(game, 1)
        Dim levelTime As Integer = Items(run).LevelTime
        ' LoadLevel adds one bar for each row up to Level.RowCount, so 30 bars means level 1 has a
        ' RowCount of 30.
        Assert.Equal(30, game.Components.OfType(Of Claw)().Count())
        Assert.True(GetField(GetField(run, "SEState"), "mblnShowReady"))

        ' Until GO nothing moves and the clock stands at the level's time.
        Frames(game, 30)
        Assert.False(GetField(run, "mblnLevelStarted"))
        ' The scenery bars are turned a quarter turn, their length across the track.
        Dim bar As Matrix = game.Content.Load(Of Graphics.Model)("bigbar").Meshes(0).Effects.OfType(Of Graphics.BasicEffect)().First().World
        ' The model's Z axis, carried through its world matrix, has no Z part left, so its length
        ' no longer runs along the track; 3 is the number of decimal places compared.
        Assert.Equal(0.0F, Vector3.TransformNormal(Vector3.UnitZ, bar).Z, 3)
        ' LoadLevel puts the ball at UnitSize * 3, so this expects a unit size of 1.
        Assert.Equal(3.0F, Ball(run).LocationZ)
        ' LoadLevel sets Time to the level's time with StartTime False, so the clock has not yet
        ' moved.
        Assert.Equal(CSng(levelTime), Controls(run).Time)

        RunUntil(game, Function() GetField(run, "mblnLevelStarted"), 100)
        Dim z As Single = Ball(run).LocationZ
        Frames(game, 30)
        ' Over 30 frames the ball must gain more than 5 units, which is over a sixth of a unit a
        ' frame.
        Assert.True(Ball(run).LocationZ > z + 5)
        ' The camera follows three units behind the ball along Z.
        Assert.Equal(Ball(run).LocationZ - 3, CType(GetField(run, "cLocation"), Vector3).Z, 3)
        Assert.True(Controls(run).Score > 0)
        Dim left As Single = Controls(run).Time
        ' The clock runs only from GO, so the loss since then lies between half a second and two
        ' seconds.
        Assert.InRange(left, levelTime - 2, levelTime - 0.5F)
    End Sub

    <Fact>
    Public Sub ButtonsSteerWithinTheTrackAndJumpCostsOneUntilNoneAreLeft()
        Dim run As GameRun = PlayLevel(game, 1)
        Dim x As Single = Ball(run).LocationX

        Tap(game, LeftX, ButtonY, 3)
        Assert.True(Ball(run).LocationX > x)
        Assert.Equal(Ball(run).LocationX, CType(GetField(run, "cLocation"), Vector3).X)
        x = Ball(run).LocationX
        Tap(game, RightX, ButtonY, 3)
        Assert.True(Ball(run).LocationX < x)
        Ball(run).LocationX = 4.3F
        Tap(game, LeftX, ButtonY, 5)
        ' Steering is clamped: from 4.3 a five-frame press stops at 4.5, the middle of column 4,
        ' and 0.5 below is the middle of column 0.
        Assert.Equal(4.5F, Ball(run).LocationX)
        Ball(run).LocationX = 0.7F
        Tap(game, RightX, ButtonY, 5)
        Assert.Equal(0.5F, Ball(run).LocationX)

        Dim jumps As Integer = Controls(run).Jumps
        Tap(game, JumpX, ButtonY, 1)
        ' A jump costs one from the overlay's count, and the ball must land before the next tap.
        Assert.True(Ball(run).IsJumping)
        Assert.Equal(jumps - 1, Controls(run).Jumps)
        RunUntil(game, Function() Not Ball(run).IsJumping, 20)

        ' With no jumps left, the tap neither starts a jump nor takes the count below zero.
        Controls(run).Jumps = 0
        Tap(game, JumpX, ButtonY, 1)
        Assert.False(Ball(run).IsJumping)
        Assert.Equal(0, Controls(run).Jumps)
    End Sub

    ''' <summary>
    ''' Level 12 holds every tile kind.
    ''' </summary>
    <Fact>
    Public Sub TilesSetSpeedSteeringAndCamera()
        Dim run As GameRun = PlayLevel(game, 12)
        ' MoveSpeed is the steering step for one frame at a multiplier of 1.
        Dim moveSpeed As Single = Items(run).MoveSpeed

        PutBallOn(run, JumpType.Slow)
        Frames(game, 10)
        Assert.Equal(0.5F, CSng(Items(run).SpeedMultiplier))
        Assert.True(Items(run).CameraSpeedIncrement < 0)
        Dim x As Single = Ball(run).LocationX
        ' Press and release are queued apart, so the finger is down for exactly one frame and the
        ' step is moveSpeed times the Slow multiplier of 0.5.
        TouchScreen.Touch(Input.Touch.TouchLocationState.Pressed, New Vector2(LeftX, ButtonY))
        game.RunOneFrame()
        TouchScreen.Touch(Input.Touch.TouchLocationState.Released, New Vector2(LeftX, ButtonY))
        Assert.Equal(x + moveSpeed * 0.5F, Ball(run).LocationX, 4)

        ' Slow brought the camera in; fast moves it back a twentieth of a unit a frame.
        Dim offset As Single = Items(run).CameraSpeedIncrement
        PutBallOn(run, JumpType.Fast)
        Frames(game, 8)
        Assert.Equal(2.0F, CSng(Items(run).SpeedMultiplier))
        ' Eight frames on Fast give 8 × 0.05 = 0.4 on top of the offset Slow left.
        Assert.Equal(offset + 0.4F, CSng(Items(run).CameraSpeedIncrement), 3)
        offset = Items(run).CameraSpeedIncrement
        ' The drawn camera sits behind cLocation by this offset along Z.
        Assert.Equal(CType(GetField(run, "cLocation"), Vector3).Z - offset, game.Camera.Position.Z, 3)

        ' On Reverse, in column 2, the same Left tap now lowers X.
        PutBallOn(run, JumpType.Reverse, 2)
        Frames(game, 2)
        x = Ball(run).LocationX
        Tap(game, LeftX, ButtonY, 1)
        Assert.True(Ball(run).LocationX < x)

        PutBallOn(run, JumpType.Stuck, 2)
        Frames(game, 2)
        x = Ball(run).LocationX
        Dim jumps As Integer = Controls(run).Jumps
        Tap(game, LeftX, ButtonY, 1)
        Tap(game, JumpX, ButtonY, 1)
        ' On Stuck neither steering nor jumping acts, and no jump is spent.
        Assert.Equal(x, Ball(run).LocationX)
        Assert.False(Ball(run).IsJumping)
        Assert.Equal(jumps, Controls(run).Jumps)

        ' A Jump tile launches the ball without taking a jump from the count.
        PutBallOn(run, JumpType.Jump)
        Frames(game, 1)
        Assert.True(Ball(run).IsJumping)
        Assert.Equal(jumps, Controls(run).Jumps)
    End Sub

    <Fact>
    Public Sub HoleDropsTheBallTenUnitsAndBouncesItBack()
        Dim run As GameRun = PlayLevel(game, 12)
        PutBallOn(run, JumpType.Hole)
        Dim held As Vector3 = Ball(run).Location
        Frames(game, 1)
        Assert.True(Ball(run).IsFalling)
        ' The multiplier drops to 0 while the ball falls.
        Assert.Equal(0.0F, CSng(Items(run).SpeedMultiplier))
        ' It rolls on into the hole before it drops.
        Frames(game, 1)
        Assert.Equal(held.Y, Ball(run).LocationY)
        Assert.True(Ball(run).LocationZ > held.Z)

        Dim lowest As Single = 0
        RunUntil(game, Function()
                           lowest = Math.Min(lowest, Ball(run).LocationY)
                           Return Not Ball(run).IsFalling
                       End Function, 100)
        ' The fall bottoms out between 10 and 10.5 units below the track.
        Assert.InRange(lowest, -10.5F, -10.0F)
        ' Back where it fell, bouncing on, and carried over the hole.
        Assert.True(Ball(run).IsJumping)
        Assert.Equal(held.Y, Ball(run).LocationY, 3)
        ' The ball comes back within half a unit of where it fell.
        Assert.InRange(Ball(run).LocationZ, held.Z, held.Z + 0.5F)
    End Sub

    <Fact>
    Public Sub ClockAtZeroShowsGameOverFadesAndReturnsToTitle()
        Dim run As GameRun = PlayLevel(game, 1)
        Dim state As StartEndStates = GetField(run, "SEState")
        RunUntil(game, Function() Not GetField(state, "mblnShowReady"), 40)
        ' A tenth of a second left lets the clock reach zero within the ten frames allowed below.
        Controls(run).Time = 0.1F
        RunUntil(game, Function() GetField(state, "mblnShowTimeOut"), 10)
        Assert.True(Items(run).TimedOut)
        ' The message shown is one of the dead messages.
        Assert.Contains(CStr(GetField(state, "mstrGOMessages")), CType(GetField(state, "mDeadMessages"), String()))
        Dim z As Single = Ball(run).LocationZ
        Frames(game, 5)
        ' Once timed out, the ball no longer moves along the track.
        Assert.Equal(z, Ball(run).LocationZ)

        RunUntil(game, Function() Screen(Of TitleScreen)(game) IsNot Nothing, 300)
        Assert.Null(Screen(Of GameRun)(game))
        ' Leaving for the title removes every scenery bar.
        Assert.Empty(game.Components.OfType(Of Claw)())
    End Sub

    <Fact>
    Public Sub FinishedLevelTalliesBonusesSavesAndStartsTheNext()
        Dim run As GameRun = PlayLevel(game, 1)
        RunUntil(game, Function() Items(run).LevelEnded, 300)
        Dim score As Long = Controls(run).Score
        Dim jumps As Integer = Controls(run).Jumps
        Dim timeLeft As Single = Controls(run).Time
        Assert.True(timeLeft > 0)
        ' Once the level has ended the clock stands still until the tally.
        Frames(game, 20)
        ' After the level ends the clock holds still.
        Assert.Equal(timeLeft, Controls(run).Time)

        RunUntil(game, Function() Items(run).Level = 2, 600)
        Dim save As New savegame
        Dim saved As Long = save.LevelScore(1)
        ' 100 for each tenth of a second left, 1000 for each jump left.
        Assert.InRange(saved, score + jumps * 1000 + CLng(timeLeft * 10 - 2) * 100, score + jumps * 1000 + CLng(timeLeft * 10 + 2) * 100)
        Assert.True(save.LevelUnLocked(2))
        ' Finishing level 1 unlocks level 2 and nothing beyond it.
        Assert.False(save.LevelUnLocked(3))

        ' LoadLevel for level 2 has cleared the flags, put the ball back at 3 and reset the clock.
        Assert.False(Items(run).LevelEnded)
        Assert.False(GetField(run, "mblnLevelStarted"))
        Assert.Equal(3.0F, Ball(run).LocationZ)
        RunUntil(game, Function() GetField(run, "mblnLevelStarted"), 150)
        Assert.Equal(CSng(Items(run).LevelTime), Controls(run).Time, 1)
    End Sub

    <Fact>
    Public Sub AfterTheLastLevelTheTitleReturns()
        Dim run As GameRun = PlayLevel(game, 12)
        Dim level As GameLevel = GetField(run, "Level")
        ' The camera is moved to the image's last row on the track, after the lead-in rows, so
        ' level 12 ends without rolling the whole track; past the last level LoadLevel raises
        ' ReloadTitle.
        SetField(run, "cLocation", New Vector3(2.5F, 1.5F, LevelPixels(level).Length \ 5 + level.RowCount - 1))
        RunUntil(game, Function() Screen(Of TitleScreen)(game) IsNot Nothing, 600)
        Assert.Null(Screen(Of GameRun)(game))
        ' Level 12's score is saved before the title returns.
        Assert.True(New savegame().LevelScore(12) > 0)
    End Sub

End Class
