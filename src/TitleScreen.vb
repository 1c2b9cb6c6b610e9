' Runs the title menu over a self-driving demo of a track. The constructor creates and registers a
' GameLevel, passing itself as the IGameProto. LoadContent loads the demo track and builds the
' track effect, the backdrop and the menu textures. Each Update moves the camera forward in a
' side-to-side sweep, copies its view into Effect, shrinks the title and raises the buttons. Once
' the buttons settle, touches become Start, Scores or exit. EndOfLevel sends the camera back and
' reloads the track.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Audio
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework.Input

Public Class TitleScreen
    Inherits Microsoft.Xna.Framework.DrawableGameComponent
    Implements IGameProto

    Dim spriteBatch As SpriteBatch

    Private WithEvents Level As GameLevel
    ''' <summary>
    ''' Camera position: X sweeps between half a unit and 4.5 units, and Z grows each update until
    ''' EndOfLevel resets it.
    ''' </summary>
    Private cLocation As Vector3
    Private LevelData As Helpers.GameItems
    Private Parent As Game1
    Public Property Effect As BasicEffect Implements IGameProto.Effect
    ''' <summary>
    ''' Sideways step of UnitSize / 20 per update; its sign flips at each edge of the sweep.
    ''' </summary>
    Private mMove As Single

    Private mQuad() As VertexPositionTexture
    Private mEffect As BasicEffect
    Private mCheck As Texture2D
    Private mTitle, mStart, mEnd, mScores As Texture2D

    ''' <summary>
    ''' mLSize scales the title, starting at 1.5 and shrinking by 0.08 per update until it is no
    ''' longer above 0.7, about ten updates.
    ''' </summary>
    Private mTCord, mLSize As Single
    Private mStartButton, mEndButton, mScoresButton As Rectangle

    Private mloaded As Boolean

    Public Event Start()
    Public Event Scores()

    Public ReadOnly Property CameraPosition As Vector3 Implements IGameProto.CameraPosition
        Get
            Return cLocation
        End Get
    End Property

    Public ReadOnly Property UnitSize As Single Implements IGameProto.UnitSize
        Get
            Return LevelData.UnitSize
        End Get

    End Property


    Sub New(ByVal game As Microsoft.Xna.Framework.Game)
        MyBase.New(game)
        mTCord = 0
        mLSize = 1.5
        mloaded = False


        Parent = game


        ' Built here because LoadContent calls LoadLevel on it; DrawOrder 2 draws it after
        ' components with a lower DrawOrder.
        Level = New GameLevel(game, Me)
        Level.DrawOrder = 2
        game.Components.Add(Level)


    End Sub
    Protected Overrides Sub UnloadContent()


        Game.Components.Remove(Level)
        Level = Nothing


        Effect = Nothing


        mQuad = Nothing
        mEffect = Nothing

        mloaded = False


        MyBase.UnloadContent()
    End Sub

    Public Overrides Sub Draw(ByVal gameTime As GameTime)

        mEffect.CurrentTechnique.Passes(0).Apply()

        Dim rs As Helpers.RenderStates = New Helpers.RenderStates()
        Helpers.RecordRenderState(rs, GraphicsDevice)

        GraphicsDevice.BlendState = BlendState.AlphaBlend
        GraphicsDevice.DepthStencilState = DepthStencilState.None


        Game.GraphicsDevice.DrawUserPrimitives(Of VertexPositionTexture)(Microsoft.Xna.Framework.Graphics.PrimitiveType.TriangleStrip, mQuad, 0, _
       2)


        spriteBatch.Begin()

        ' Title is centred horizontally, 20 pixels from the top, at mLSize scale: a 400-pixel
        ' title at 0.7 is 280 wide.
        spriteBatch.Draw(mTitle, New Rectangle(CInt(GraphicsDevice.Viewport.Width / 2) - CInt(mTitle.Width * mLSize / 2), 20, mTitle.Width * mLSize, mTitle.Height * mLSize), Color.White)
        spriteBatch.Draw(mStart, mStartButton, Color.White)
        spriteBatch.Draw(mEnd, mEndButton, Color.White)
        spriteBatch.Draw(mScores, mScoresButton, Color.White)

        spriteBatch.End()

        Helpers.RestoreRenderState(rs, GraphicsDevice)

        MyBase.Draw(gameTime)
    End Sub

    Private Sub Level_EndOfLevel() Handles Level.EndOfLevel
        ' Sends the camera back to Z 0 and reloads the track, which raises EndOfLevel once for
        ' each load, so the demo runs again at every end.
        cLocation.Z = 0
        Level.LoadLevel(LevelData.FileName)
    End Sub

    Public Overrides Sub Initialize()

        MyBase.Initialize()

    End Sub

    Protected Overrides Sub LoadContent()
        spriteBatch = New SpriteBatch(GraphicsDevice)

        ' Entry 0 of LevelInfo is the demo track.
        LevelData = New Helpers.GameItems(Game)
        ' LevelData must exist first for the file name, and the level must be loaded before the
        ' effect is built, since RowCount comes from it.
        Level.LoadLevel(LevelData.FileName)

        Effect = Helpers.CreateTrackEffect(GraphicsDevice, LevelData.UnitSize, Level.RowCount, Parent.Camera)

        ' The backdrop is a band across the top of the screen, behind the title.
        mCheck = Game.Content.Load(Of Texture2D)("check")
        mEffect = New BasicEffect(GraphicsDevice) With {.TextureEnabled = True, .Texture = mCheck}
        mQuad = Helpers.CreateScrollQuad(0.4F)

        mTitle = Game.Content.Load(Of Texture2D)("title")
        mStart = Game.Content.Load(Of Texture2D)("start")
        mEnd = Game.Content.Load(Of Texture2D)("exit")
        mScores = Game.Content.Load(Of Texture2D)("scores")

        ' The buttons start below the screen and rise in Update: Start in the middle, then the
        ' scores on the left and Exit on the right, side by side.
        mStartButton = New Rectangle(CInt(GraphicsDevice.Viewport.Width / 2 - mStart.Width / 2), GraphicsDevice.Viewport.Height, mStart.Width, mStart.Height)
        mEndButton = New Rectangle(CInt(GraphicsDevice.Viewport.Width / 2 + 10), GraphicsDevice.Viewport.Height + 100, mEnd.Width, mEnd.Height)
        ' Mirrors Exit across the centre with the same 10-pixel gap: 800 wide and a 150-pixel
        ' image give X = 240.
        mScoresButton = New Rectangle(CInt(GraphicsDevice.Viewport.Width / 2 - 10 - mScores.Width), mEndButton.Y, mScores.Width, mScores.Height)

        mMove = LevelData.UnitSize / 20
        cLocation = New Vector3(LevelData.UnitSize * 2.5F, LevelData.UnitSize * 1.5F, 0)
        mloaded = True

        MyBase.LoadContent()
    End Sub

    Public Overrides Sub Update(ByVal gameTime As GameTime)
        ' A local reset every update and set only while the Exit button sits at its rest position,
        ' so touches are ignored until the buttons have settled.
        Dim CheckEnd As Boolean = False
        If mloaded Then


            cLocation.X -= mMove
            ' With UnitSize 10, mMove is 0.5 and X falls from 25 to 5 in 40 updates; the negated
            ' step then carries it back up to 45.
            If cLocation.X <= LevelData.UnitSize / 2 Then
                mMove = -mMove
                cLocation.X = LevelData.UnitSize / 2
            End If
            If cLocation.X >= LevelData.UnitSize * 5 - LevelData.UnitSize / 2 Then
                mMove = -mMove
                cLocation.X = LevelData.UnitSize * 5 - LevelData.UnitSize / 2
            End If

            cLocation.Z += LevelData.Speed * LevelData.SpeedMultiplier


            Parent.Camera.Position = cLocation
            ' Look-at X is pulled toward the centre: with UnitSize 10 and X 5, 25 + (5 - 25) / 1.2
            ' is about 8.33; the target sits 6 units ahead, plus a third of CameraSpeedIncrement.
            Parent.Camera.LookAt = New Vector3(LevelData.UnitSize * 2.5 + (cLocation.X - LevelData.UnitSize * 2.5) / 1.2, -LevelData.UnitSize * 1.5, cLocation.Z + LevelData.UnitSize * 6 + LevelData.CameraSpeedIncrement / 3)

            Effect.View = Parent.Camera.View


            If mLSize > 0.7 Then
                mLSize -= 0.08F
            Else

                ' Start rises 20 pixels per update and is pinned at 260; once its Y is below 300,
                ' Exit and Scores rise together until pinned at 360.
                If mStartButton.Y <= 260 Then mStartButton.Y = 260 Else mStartButton.Y -= 20
                If mStartButton.Y < 300 Then
                    If mEndButton.Y <= 360 Then
                        mEndButton.Y = 360
                        CheckEnd = True
                    Else
                        mEndButton.Y -= 20
                    End If
                    mScoresButton.Y = mEndButton.Y
                End If

            End If

            If CheckEnd Then
                Dim tc As Microsoft.Xna.Framework.Input.Touch.TouchCollection = Microsoft.Xna.Framework.Input.Touch.TouchPanel.GetState()


                ' Every touch is checked against all three buttons, so one update can trigger more
                ' than one action.
                For Each t As Microsoft.Xna.Framework.Input.Touch.TouchLocation In tc

                    If IsTouching(t, mStartButton) Then
                        RaiseEvent Start()
                    End If

                    If IsTouching(t, mEndButton) Then
                        Parent.Exit()
                    End If

                    If IsTouching(t, mScoresButton) Then
                        RaiseEvent Scores()
                    End If
                Next

            End If

            mTCord += 0.05
            If mTCord >= 1 Then
                mTCord = 0
            End If

            If mQuad IsNot Nothing Then

                For i As Integer = 0 To mQuad.Count - 1
                    If mQuad(i).TextureCoordinate.X >= 15 Then
                        mQuad(i).TextureCoordinate.X = 15 + mTCord
                    Else
                        mQuad(i).TextureCoordinate.X = mTCord
                    End If
                Next
            End If

        End If

        MyBase.Update(gameTime)
    End Sub

    Private Function IsTouching(ByRef TouchLocation As Microsoft.Xna.Framework.Input.Touch.TouchLocation, ByRef rect As Rectangle) As Boolean

        ' Contains counts the left and top edges but not the right and bottom.
        Return rect.Contains(New Point(TouchLocation.Position.X, TouchLocation.Position.Y))
    End Function
End Class
