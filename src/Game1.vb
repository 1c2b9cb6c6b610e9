' Hosts the game: it sets up an 800x480 full-screen device at about 30 updates a second, then
' swaps whole screens in and out as game components. Screen events only set mblnLoading and a base
' step number. Update then advances mintStep once per frame, removing and disposing the old screen
' on step x01 and creating the new one on step x02, while Draw shows the loading image until
' mblnLoading clears. Background, camera and title screen are built over the first four frames at
' start-up.
#Region " Using "
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Audio
Imports Microsoft.Xna.Framework.Content
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework.Input
Imports Microsoft.Xna.Framework.Media

#End Region

Public Class Game1
    Inherits Game

    Private WithEvents graphics As GraphicsDeviceManager
    Public WithEvents spriteBatch As SpriteBatch

    Public Camera As GameCamera
    Private Background As Background
    Private WithEvents GameRun As GameRun
    Private mLoading As Texture2D

    Private WithEvents TitleScreen As TitleScreen
    Private WithEvents LevelPicker As LevelPicker
    Private WithEvents HighScore As HighScore

    Private mblnLoading As Boolean = True
    Private mintStep As Integer = 0

    Private mlevel As Byte = 1

#Region " Initialize "

#Region " Methods "

    Public Sub New()
        graphics = New GraphicsDeviceManager(Me)
        graphics.IsFullScreen = True
        graphics.PreferredBackBufferWidth = 800
        graphics.PreferredBackBufferHeight = 480

        Content.RootDirectory = "Content"

        ' 333333 ticks is 33.3 ms, so about 30 updates per second.
        Me.TargetElapsedTime = TimeSpan.FromTicks(333333)
        Me.InactiveSleepTime = TimeSpan.FromSeconds(1)
    End Sub

    Protected Overrides Sub Initialize()
        ' Loaded before MyBase.Initialize, which runs LoadContent, so the loading image is ready
        ' for the first Draw.
        mLoading = Content.Load(Of Texture2D)("loading")
        mblnLoading = True
        MyBase.Initialize()
    End Sub

    Protected Overrides Sub LoadContent()
        spriteBatch = New SpriteBatch(GraphicsDevice)
        ' Default depth testing for the 3D components.
        GraphicsDevice.DepthStencilState = DepthStencilState.Default
    End Sub

#End Region

#End Region

#Region " UnLoad "

    Protected Overrides Sub UnloadContent()
        While Components.Count > 0 : Components.Remove(Components(0)) : End While
        Camera = Nothing
        Background = Nothing
        GameRun = Nothing
        TitleScreen = Nothing
    End Sub

#End Region

#Region " Update / Draw "

    Protected Overrides Sub Update(ByVal gameTime As GameTime)

        If mblnLoading Then
            ' Advanced one step per Update, so each build or teardown stage runs in its own frame
            ' with the loading image on screen; handlers set a hundreds base, so 500 becomes 501
            ' and then 502.
            mintStep = mintStep + 1
            Select Case mintStep
                Case 1
                    Background = New Background(Me) With {.DrawOrder = 1}
                Case 2
                    TitleScreen = New TitleScreen(Me) With {.DrawOrder = 10}
                Case 3
                    Camera = New GameCamera(Me)
                Case 4
                    ' The three objects are created on separate frames but added together, after
                    ' which loading ends.
                    Components.Add(Background)
                    Components.Add(TitleScreen)
                    Components.Add(Camera)
                    mblnLoading = False

                Case 1001
                    Components.Remove(GameRun)
                    GameRun.Dispose()
                    GameRun = Nothing

                ' Both the end of a game (1000) and leaving the high scores (800) return to a
                ' fresh title screen.
                Case 1002, 802
                    TitleScreen = New TitleScreen(Me) With {.DrawOrder = 10}
                    Components.Add(TitleScreen)
                    mblnLoading = False

                Case 501
                    Components.Remove(TitleScreen)
                    TitleScreen.Dispose()
                    TitleScreen = Nothing

                Case 502
                    LevelPicker = New LevelPicker(Me) With {.DrawOrder = 11}
                    Components.Add(LevelPicker)
                    mblnLoading = False

                Case 601
                    Components.Remove(LevelPicker)
                    LevelPicker.Dispose()
                    LevelPicker = Nothing

                Case 602
                    ' Built with the level chosen in LevelPicker_LevelSelected; mlevel starts at
                    ' 1.
                    GameRun = New GameRun(Me, mlevel) With {.DrawOrder = 11}
                    Components.Add(GameRun)
                    mblnLoading = False

                Case 701
                    Components.Remove(TitleScreen)
                    TitleScreen.Dispose()
                    TitleScreen = Nothing

                Case 702
                    HighScore = New HighScore(Me) With {.DrawOrder = 11}
                    Components.Add(HighScore)
                    mblnLoading = False

                Case 801
                    Components.Remove(HighScore)
                    HighScore.Dispose()
                    HighScore = Nothing

            End Select
        End If


        Dim gpState As GamePadState = GamePad.GetState(PlayerIndex.One)
        ' The Back button on the first gamepad quits from any screen, even while loading.
        If gpState.Buttons.Back = ButtonState.Pressed Then Me.Exit()


        MyBase.Update(gameTime)
    End Sub

    Protected Overrides Sub Draw(ByVal gameTime As GameTime)
        GraphicsDevice.Clear(ClearOptions.Target Or ClearOptions.DepthBuffer, Color.Black, 1.0F, 0)

        ' The background stays disabled while a screen is being swapped.
        Background.Enabled = Not mblnLoading

        If mblnLoading Then
            Dim savedStates As RenderStates
            ' SpriteBatch.Begin replaces blend, depth-stencil and rasterizer states, so the states
            ' captured before it are put back for the 3D components drawn by MyBase.Draw.
            RecordRenderState(savedStates, GraphicsDevice)
            spriteBatch.Begin()
            spriteBatch.Draw(mLoading, New Vector2(0, 0), Color.White)
            spriteBatch.End()
            RestoreRenderState(savedStates, GraphicsDevice)
        End If

        MyBase.Draw(gameTime)
    End Sub

#End Region

#Region " Game Methods "

    ''' <summary>
    ''' Each handler below only records the target sequence; the swap starts on the next Update,
    ''' which moves from the base to base + 1.
    ''' </summary>
    Private Sub TitleScreen_Start() Handles TitleScreen.Start
        mblnLoading = True
        mintStep = 500
    End Sub

    Private Sub TitleScreen_Scores() Handles TitleScreen.Scores
        mblnLoading = True
        mintStep = 700
    End Sub

    Private Sub HighScore_ScoreExit() Handles HighScore.ScoreExit
        mblnLoading = True
        mintStep = 800
    End Sub

    Private Sub GameRun_ReloadTitle() Handles GameRun.ReloadTitle
        mblnLoading = True
        mintStep = 1000
    End Sub

    Private Sub LevelPicker_LevelSelected(ByVal Level As Byte) Handles LevelPicker.LevelSelected
        mblnLoading = True
        mlevel = Level
        mintStep = 600
    End Sub


#End Region


End Class
