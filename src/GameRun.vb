Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Content
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework.Input

''' <summary>
''' Main Game Running System
''' </summary>
''' <remarks></remarks>
Partial Public Class GameRun : Inherits DrawableGameComponent : Implements IGameProto

#Region "Declarations"

    ''' <summary>
    ''' Game Level Component
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents Level As GameLevel
    ''' <summary>
    ''' Ball Component
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents Ball As ball
    ''' <summary>
    ''' Control System for Running Game
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents Controls As overlay
    ''' <summary>
    ''' Starting and End States
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents SEState As StartEndStates
    ''' <summary>
    ''' Camera Location
    ''' </summary>
    ''' <remarks></remarks>
    Private cLocation As Vector3
    ''' <summary>
    ''' Game Level Item
    ''' </summary>
    ''' <remarks></remarks>
    Private LevelData As Helpers.GameItems
    ''' <summary>
    ''' Parent Game Component
    ''' </summary>
    ''' <remarks></remarks>
    Private Parent As Game1
    ''' <summary>
    ''' Current Level of the game
    ''' </summary>
    ''' <remarks></remarks>
    Private mIntLevel As Byte
    ''' <summary>
    ''' Level Started or not
    ''' </summary>
    ''' <remarks></remarks>
    Private mblnLevelStarted As Boolean = False

    ''' <summary>
    ''' Effect used for drawing the game
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Effect As BasicEffect Implements IGameProto.Effect

#End Region

#Region "Events"

    ''' <summary>
    ''' Notify Parent control to 
    ''' reload the title screen
    ''' </summary>
    ''' <remarks></remarks>
    Public Event ReloadTitle()

#End Region

    ''' <summary>
    ''' Main Constructor for Game
    ''' </summary>
    ''' <param name="game"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal game As Game, ByVal intLevel As Byte)
        ' The game passed in must be a Game1, because Parent is typed Game1 and its camera is
        ' driven every frame.
        MyBase.New(game)

        'Set Level Information
        mIntLevel = intLevel

        Level = New GameLevel(game, Me)
        Ball = New ball(game, Me)
        Controls = New overlay(game, Me)
        SEState = New StartEndStates(game)

        ' The child components are registered with the game so it updates and draws them;
        ' UnloadContent removes them again.
        game.Components.Add(Level)
        game.Components.Add(Ball)
        game.Components.Add(Controls)
        game.Components.Add(SEState)

        ' Higher DrawOrder draws later, so the track comes first, then the ball, then the overlay,
        ' with the start and end screens on top.
        Level.DrawOrder = 2
        Ball.DrawOrder = 3
        Controls.DrawOrder = 4
        SEState.DrawOrder = 5

        Parent = game
    End Sub

    ''' <summary>
    ''' Initialize game
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Initialize()
        MyBase.Initialize()
    End Sub

    ''' <summary>
    ''' Load Game
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub LoadContent()
        ' LevelData must exist before the level loads and before the fog settings below read
        ' UnitSize.
        LevelData = New Helpers.GameItems(Me.Game)
        Level.RowCount = 30

        'Load starting level
        LoadLevel(mIntLevel)

        Effect = Helpers.CreateTrackEffect(GraphicsDevice, Me.LevelData.UnitSize, Me.Level.RowCount, Parent.Camera)

        MyBase.LoadContent()
    End Sub

    ''' <summary>
    ''' Unload content for game
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub UnloadContent()
        MyBase.UnloadContent()

        Game.Components.Remove(Level)
        Game.Components.Remove(Ball)
        Game.Components.Remove(Controls)
        Game.Components.Remove(SEState)
        RemoveBars()

        Level = Nothing
        Ball = Nothing
        Controls = Nothing
        SEState = Nothing
    End Sub

    ''' <summary>
    ''' Update Game to check if they hit anything
    ''' </summary>
    ''' <param name="gameTime"></param>
    ''' <remarks></remarks>
    Public Overrides Sub Update(ByVal gameTime As GameTime)
        Dim Located As Color

        ' ReadyGo is called every frame until StartCompleted sets mblnLevelStarted.
        If Not mblnLevelStarted Then
            SEState.ReadyGo()
        End If

        'If level not ended, move camera then
        If Not (LevelData.LevelEnded) And mblnLevelStarted Then
            Located = Level.CheckSquare(Ball.Location)

            'Can only jump if on regular square or already not jumping/falling
            If Not (Ball.IsJumping) And Not (Ball.IsFalling) Then

                'Toggle different item locations
                Select Case Located
                    ' Jump tiles are not listed, so the ball keeps its previous multiplier while
                    ' crossing one.
                    Case JumpType.Normal1, JumpType.Normal2, JumpType.Normal3, JumpType.Normal4, JumpType.Hole, JumpType.Reverse, JumpType.Stuck
                        LevelData.SpeedMultiplier = 1.0F
                    Case JumpType.Slow
                        LevelData.SpeedMultiplier = 0.5F
                    Case JumpType.Fast
                        LevelData.SpeedMultiplier = 2F
                End Select

                'Set Direction Change
                Select Case Located
                    ' Direction only affects steering: Reverse swaps left and right, and Stuck
                    ' makes steering do nothing.
                    Case JumpType.Reverse
                        LevelData.Direction = -1
                    Case JumpType.Stuck
                        LevelData.Direction = 0
                    Case Else
                        If Not (Ball.IsJumping) And Located <> JumpType.Jump Then LevelData.Direction = 1
                End Select

                If Located = JumpType.Jump Then
                    Ball.Jump()
                End If

                If Located = JumpType.Hole Then
                    ' Fall gets the speed at multiplier 1, which was just set above, and forward
                    ' travel then stops at 0.
                    Ball.Fall(LevelData.Speed * LevelData.SpeedMultiplier)
                    LevelData.SpeedMultiplier = 0
                End If
            End If

            'Force ball to continue moving if hole passed
            If Not Ball.IsFalling And LevelData.SpeedMultiplier = 0 And Located = JumpType.Hole Then
                ' Restores forward travel if the ball is over a hole and not falling but the
                ' multiplier was left at 0.
                LevelData.SpeedMultiplier = 1
                LevelData.Direction = 1
            End If

            'Move ball in direction
            cLocation.Z += LevelData.Speed * LevelData.SpeedMultiplier
            ' Camera and ball advance by the same amount, so their Z distance stays fixed.
            ' Rotation follows the distance travelled to look like rolling.
            Ball.LocationZ += LevelData.Speed * LevelData.SpeedMultiplier
            Ball.RotateZ -= LevelData.Speed * LevelData.SpeedMultiplier

            'Increase Score based on Speed multipliers
            Controls.Score += CInt(LevelData.ScoreIncrease * LevelData.SpeedMultiplier)
        End If

        If mblnLevelStarted Then
            'Determine if camera moving either faster
            'slower or staying same speed
            If LevelData.SpeedMultiplier = 1 Then
                LevelData.ReduceCamera()
            ElseIf LevelData.SpeedMultiplier < 1 Then
                LevelData.SlowCamera()
            Else
                LevelData.SpeedCamera()
            End If
        End If

        'Set position close to ball
        If LevelData.CameraSpeedIncrement <> 0 Then
            ' A positive offset pulls the camera back behind the ball when fast, and a negative
            ' one moves it closer when slow.
            Parent.Camera.Position = New Vector3(cLocation.X, cLocation.Y, cLocation.Z - LevelData.CameraSpeedIncrement)
        Else
            Parent.Camera.Position = cLocation
        End If

        'Set camera target based on location of ball
        Parent.Camera.LookAt = New Vector3(LevelData.UnitSize * 2.5 + ((cLocation.X - LevelData.UnitSize * 2.5) / 1.2), _
                                                -(LevelData.UnitSize * 1.5), _
                                                cLocation.Z + (LevelData.UnitSize * 6.0F) + (LevelData.CameraSpeedIncrement / 3))
        ' Copied after the position and target are set, so drawing uses this frame's camera.
        Effect.View = Parent.Camera.View

        MyBase.Update(gameTime)
    End Sub

    ''' <summary>
    ''' Return the camera position
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CameraPosition() As Vector3 Implements IGameProto.CameraPosition
        Get
            Return cLocation
        End Get
    End Property

    ''' <summary>
    ''' Return Unit Size from Level Data
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property UnitSize As Single Implements IGameProto.UnitSize
        Get
            Return LevelData.UnitSize
        End Get
    End Property

    ''' <summary>
    ''' Drawing - Should never see this component
    ''' </summary>
    ''' <param name="gameTime"></param>
    ''' <remarks></remarks>
    Public Overrides Sub Draw(ByVal gameTime As GameTime)

        MyBase.Draw(gameTime)
    End Sub

    ''' <summary>
    ''' When running out of time
    ''' figure out that time is up
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Controls_TimeEnded() Handles Controls.TimeEnded
        ' The guard makes the timeout run once, even if the event fires again.
        If Not LevelData.LevelEnded Then
            ' Setting LevelEnded makes SpeedMultiplier read 0, which freezes movement, score and
            ' steering.
            LevelData.LevelEnded = True

            LevelData.SpeedMultiplier = 0
            'stop accepting commands

            LevelData.TimedOut = True

            SEState.TimeOut()
        End If
    End Sub

    ''' <summary>
    ''' When hitting end of level, show
    ''' final scoring screen
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Level_EndOfLevel() Handles Level.EndOfLevel
        Controls.StartTime = False

        ' As with a timeout, LevelEnded stops movement and score through the SpeedMultiplier
        ' getter.
        LevelData.LevelEnded = True

        SEState.EndOfLevel(Controls)
    End Sub

    ''' <summary>
    ''' Handle Key presses from controls
    ''' </summary>
    ''' <param name="Type"></param>
    ''' <remarks></remarks>
    Private Sub Controls_ClickedItem(ByVal Type As Integer) Handles Controls.ClickedItem
        Dim sngSteerScale As Single = 1

        'Only use input commands when level not finished
        If mblnLevelStarted And Not LevelData.LevelEnded Then
            ' Steering is scaled down on slow tiles (0.5) and blocked entirely (0) over a hole.
            If LevelData.SpeedMultiplier < 1 Then sngSteerScale = LevelData.SpeedMultiplier

            Select Case Type
                Case KeyType.Left
                    'increase x position
                    Ball.LocationX += LevelData.MoveSpeed * LevelData.Direction * sngSteerScale
                Case KeyType.Right
                    'decrease
                    Ball.LocationX -= LevelData.MoveSpeed * LevelData.Direction * sngSteerScale
                Case KeyType.Jump
                    'jump
                    If Not (Ball.IsJumping) And Not (Ball.IsFalling) And Controls.Jumps > 0 Then
                        ' A jump costs one of the limited jumps and is refused on Stuck tiles.
                        If Level.CheckSquare(Ball.Location) <> JumpType.Stuck Then
                            Controls.Jumps -= 1
                            Ball.Jump()
                        End If
                    End If
            End Select

            'Make sure ball doesn't move out of range
            If Ball.LocationX < LevelData.UnitSize / 2 Then Ball.LocationX = CSng(LevelData.UnitSize / 2)
            If Ball.LocationX > (LevelData.UnitSize * 5) - (LevelData.UnitSize / 2) Then
                Ball.LocationX = CSng((LevelData.UnitSize * 5) - (LevelData.UnitSize / 2))
            End If

            ' The camera follows the ball sideways.
            cLocation.X = Ball.LocationX
        End If
    End Sub

    ''' <summary>
    ''' Go to next level by reloading the level with plus 1 on the number level
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SEState_NextLevel() Handles SEState.NextLevel

        Dim oSaveData As New savegame
        'Figure out the new level and score

        'Set Score and Level to GameData
        oSaveData.SetScore(LevelData.Level, Controls.Score)

        'Increment level
        oSaveData.SetLevel(LevelData.Level + 1)
        oSaveData.SaveData()

        LoadLevel(CByte(LevelData.Level + 1))
    End Sub

    ''' <summary>
    ''' Game started start the running of things
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SEState_StartCompleted() Handles SEState.StartCompleted
        mblnLevelStarted = True
        ' Movement, input and the level clock all start only after the start sequence completes.
        Controls.StartTime = True
    End Sub

    ''' <summary>
    ''' should restart game
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SEState_TimeoutCompleted() Handles SEState.TimeoutCompleted
        RaiseEvent ReloadTitle()
    End Sub
End Class
