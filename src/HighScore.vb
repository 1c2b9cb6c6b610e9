' Shows a scrolling textured background, a centred panel and the best score of each of twelve
' levels, and raises ScoreExit when the screen gets a new touch. LoadContent creates every
' resource and only then sets mloaded. Update and Draw do nothing until that flag is set, and
' UnloadContent clears it. Each Update moves one shared texture offset and writes it into the
' quad's vertices. Draw renders that quad through the BasicEffect, then the sprite layer, and
' saves and restores the device render state around both.
Imports Microsoft.Xna.Framework.Input.Touch
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Input
Imports Microsoft.Xna.Framework.Audio
Imports CrossClasses

Public Class HighScore
    Inherits DrawableGameComponent

    Public Event ScoreExit()

    Private mQuad() As VertexPositionTexture
    Private Parent As Game1
    Private mCheck As Texture2D
    Private mEffect As BasicEffect

    Private SpriteBatch As SpriteBatch
    Private mloaded As Boolean = False

    ''' <summary>
    ''' The game passed in is also stored in a Game1 field, so the constructor expects a Game1
    ''' instance.
    ''' </summary>
    Public Sub New(ByVal game As Game)
        MyBase.New(game)
        Parent = game
    End Sub


    Public Overrides Sub Initialize()
        'Once this component has been added to games component collection all that may be done within this method (at this level) is set the diplay index.
        MyBase.Initialize()
    End Sub

    Protected Overrides Sub LoadContent()
        SpriteBatch = New SpriteBatch(GraphicsDevice)
        mCheck = Game.Content.Load(Of Texture2D)("check")
        mEffect = New BasicEffect(GraphicsDevice) With {.TextureEnabled = True, .Texture = mCheck}
        mQuad = Helpers.CreateScrollQuad(-1)
        mBacker = Game.Content.Load(Of Texture2D)("backer")
        mFont = Game.Content.Load(Of SpriteFont)("motorwerk")
        SaveGame = New savegame
        mloaded = True
        MyBase.LoadContent()
    End Sub

    ''' <summary>
    ''' Scroll offset that advances by 0.05 each update and wraps to 0 at 1.0, so the pattern cycles
    ''' about every twenty updates.
    ''' </summary>
    Private mTCord As Single = 0.0
    Public Overrides Sub Update(ByVal gameTime As GameTime)
        If mloaded Then
            ' Only a new touch leaves, not the finger still down from the title's button.
            For Each t As TouchLocation In TouchPanel.GetState()
                If t.State = TouchLocationState.Pressed Then RaiseEvent ScoreExit()
            Next
            mTCord += 0.05
            If mTCord >= 1.0 Then
                mTCord = 0
            End If
            If Not mQuad Is Nothing Then
                ' Vertices with U of 15 or more are the far edge and stay 15 ahead of the near
                ' edge, so the texture keeps its repeat count while it slides. For example, an
                ' offset of 0.3 gives U values of 0.3 and 15.3. The near edge stays below 1, so
                ' each vertex keeps its side on later frames.
                For intCnt As Int32 = 0 To mQuad.Count - 1
                    If mQuad(intCnt).TextureCoordinate.X >= 15 Then
                        mQuad(intCnt).TextureCoordinate.X = 15 + mTCord
                    Else
                        mQuad(intCnt).TextureCoordinate.X = mTCord
                    End If
                Next
            End If
        End If
        MyBase.Update(gameTime)
    End Sub


    Protected Overrides Sub UnloadContent()
        ' The flag is cleared before the fields are nulled, so Update and Draw stop touching them.
        mloaded = False
        mCheck = Nothing
        SpriteBatch = Nothing
        mQuad = Nothing
        mEffect = Nothing
        mBacker = Nothing
        mFont = Nothing
        MyBase.UnloadContent()
    End Sub

    Private mBacker As Texture2D
    Private mFont As SpriteFont
    Private SaveGame As savegame


    Public Overrides Sub Draw(ByVal gameTime As GameTime)
        If mloaded = True Then
            ' The effect pass is applied before DrawUserPrimitives so the quad is drawn with the
            ' check texture.
            mEffect.CurrentTechnique.Passes(0).Apply()
            Dim renderState As New Helpers.RenderStates()
            Helpers.RecordRenderState(renderState, GraphicsDevice)
            GraphicsDevice.BlendState = BlendState.AlphaBlend
            GraphicsDevice.DepthStencilState = DepthStencilState.None

            Me.Game.GraphicsDevice.DrawUserPrimitives(Of VertexPositionTexture)(PrimitiveType.TriangleStrip, mQuad, 0, 2)

            SpriteBatch.Begin()
            ' Centres the panel: an 800x480 viewport with a 600x400 backer puts it at (100, 40).
            SpriteBatch.Draw(mBacker, New Microsoft.Xna.Framework.Vector2(CInt(GraphicsDevice.Viewport.Width / 2 - (mBacker.Width / 2)), CInt(GraphicsDevice.Viewport.Height / 2 - (mBacker.Height / 2))), Microsoft.Xna.Framework.Color.White)
            ' The best score of each level, in two columns of six on the panel.
            For intLevel As Integer = 1 To 12
                ' Level n goes in column (n-1)\6 and row (n-1) Mod 6. Level 7 lands at x = W/2+10,
                ' y = H/2-150, and level 6 at x = W/2-270, y = H/2+100.
                SpriteBatch.DrawString(mFont, "Level " & intLevel.ToString & ": " & SaveGame.LevelScore(intLevel).ToString, _
                    New Vector2(GraphicsDevice.Viewport.Width / 2 - 270 + ((intLevel - 1) \ 6) * 280, GraphicsDevice.Viewport.Height / 2 - 150 + ((intLevel - 1) Mod 6) * 50), Color.Yellow)
            Next
            SpriteBatch.End()
            Helpers.RestoreRenderState(renderState, GraphicsDevice)
        End If
        MyBase.Draw(gameTime)
    End Sub


End Class
