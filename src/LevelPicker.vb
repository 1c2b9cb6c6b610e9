' Shows twelve level tiles over a scrolling checker backdrop and raises LevelSelected with the
' 1-based number of a touched unlocked tile. LoadContent builds one LPItem per level from the
' savegame's unlock state. Update advances the backdrop scroll and hit-tests the current touches
' against each tile. Draw renders the backdrop quad, the centred panel, then the tiles. The loaded
' flag is set last in LoadContent and cleared first in UnloadContent, so Update and Draw stay off
' fields that are not ready.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics


Public Class LevelPicker
    Inherits Microsoft.Xna.Framework.DrawableGameComponent


    Private mQuad() As VertexPositionTexture
    Private Parent As Game1


    Private mCheck As Texture2D
    Private mNormalLevItem As Texture2D
    Private mLockedLevItem As Texture2D
    Private mEffect As BasicEffect
    Private SpriteBatch As SpriteBatch



    Private mloaded As Boolean = False
    ''' <summary>
    ''' Backdrop U offset, stepped by 0.05 each Update and kept below 1.
    ''' </summary>
    Private mTCord As Single = 0

    Public Event LevelSelected(ByVal Level As Byte)

    Private mBacker As Texture2D
    Private Levels() As LPItem
    Private mFont As SpriteFont
    Private SaveGame As savegame

    Sub New(ByVal game As Microsoft.Xna.Framework.Game)
        MyBase.New(game)
        Parent = game
    End Sub

    Public Overrides Sub Initialize()
        MyBase.Initialize()
    End Sub

    Protected Overrides Sub LoadContent()
        SpriteBatch = New SpriteBatch(GraphicsDevice)

        mCheck = Game.Content.Load(Of Texture2D)("check")
        ' No matrices are set, so World, View and Projection stay identity and the quad's
        ' positions are used directly as clip-space coordinates.
        mEffect = New BasicEffect(GraphicsDevice) With {.TextureEnabled = True, .Texture = mCheck}
        mQuad = Helpers.CreateScrollQuad(-1)

        mBacker = Game.Content.Load(Of Texture2D)("backer")
        mNormalLevItem = Game.Content.Load(Of Texture2D)("levelitem")
        mLockedLevItem = Game.Content.Load(Of Texture2D)("levellocked")
        mFont = Game.Content.Load(Of SpriteFont)("motorwerklarge")
        SaveGame = New savegame

        ' Twelve tiles in two rows of six across the top of the panel, all above the title's
        ' Start button, so the finger that touched Start and is still down selects no level.
        Dim intLeft As Integer = CInt(GraphicsDevice.Viewport.Width / 2 - (6 * mNormalLevItem.Width + 5 * 16) / 2)
        Dim intTop As Integer = CInt(GraphicsDevice.Viewport.Height / 2 - 160)
        ReDim Levels(11)
        For i As Integer = 0 To Levels.Count - 1
            ' Column is i Mod 6 and row is i \ 6: index 7 is column 1, row 1, so 60 + 116 = 176
            ' across in the example above.
            Dim pos As New Vector2(intLeft + (i Mod 6) * (mNormalLevItem.Width + 16), intTop + (i \ 6) * (mNormalLevItem.Height + 16))
            ' Locked unless the savegame reports level i + 1 unlocked.
            Levels(i) = New LPItem(i + 1, mNormalLevItem, mLockedLevItem, mFont, pos, Not SaveGame.LevelUnLocked(i + 1))
        Next

        mloaded = True
        MyBase.LoadContent()
    End Sub

    Public Overrides Sub Update(ByVal gameTime As GameTime)
        If mloaded Then


            ' About 20 updates reach 1 and reset; a whole-unit jump in U hits the same spot of a
            ' repeating texture, so the reset doesn't show.
            mTCord += 0.05
            If mTCord >= 1 Then
                mTCord = 0
            End If

            If mQuad IsNot Nothing Then

                For i As Integer = 0 To mQuad.Count - 1
                    ' A U of 15 or more marks a far-edge vertex and a lower one a near-edge
                    ' vertex; both take the same offset, e.g. 0.35 and 15.35, so the span stays 15
                    ' and the pattern slides.
                    If mQuad(i).TextureCoordinate.X >= 15 Then
                        mQuad(i).TextureCoordinate.X = 15 + mTCord
                    Else
                        mQuad(i).TextureCoordinate.X = mTCord
                    End If
                Next
            End If

            Dim tc As Microsoft.Xna.Framework.Input.Touch.TouchCollection = Microsoft.Xna.Framework.Input.Touch.TouchPanel.GetState()


            For i As Integer = 0 To Levels.Count - 1
                ' Tiles are tested in index order and the loop stops at the first hit; a finger
                ' held on a tile raises the event again each update.
                If Levels(i).CheckColision(tc) Then
                    RaiseEvent LevelSelected(i + 1)


                    Exit For
                End If

            Next

        End If

        MyBase.Update(gameTime)
    End Sub

    Protected Overrides Sub UnloadContent()
        ' Cleared first so Update and Draw skip their work once the fields below are Nothing.
        mloaded = False
        mCheck = Nothing
        SpriteBatch = Nothing
        mQuad = Nothing
        mEffect = Nothing
        mBacker = Nothing
        mNormalLevItem = Nothing
        mLockedLevItem = Nothing
        mFont = Nothing

        If Levels IsNot Nothing Then
            For i As Integer = 0 To Levels.Count - 1
                Levels(i) = Nothing
            Next

        End If
        Levels = Nothing

        MyBase.UnloadContent()
    End Sub

    Public Overrides Sub Draw(ByVal gameTime As GameTime)

        If mloaded = True Then

            mEffect.CurrentTechnique.Passes(0).Apply()


            Dim rs As Helpers.RenderStates = New Helpers.RenderStates()
            ' Device states are saved here and restored after drawing, so the blend and depth
            ' changes below don't carry into later components.
            Helpers.RecordRenderState(rs, GraphicsDevice)

            GraphicsDevice.BlendState = BlendState.AlphaBlend
            GraphicsDevice.DepthStencilState = DepthStencilState.None


            Game.GraphicsDevice.DrawUserPrimitives(Of VertexPositionTexture)(Microsoft.Xna.Framework.Graphics.PrimitiveType.TriangleStrip, mQuad, 0, _
           2)

            SpriteBatch.Begin()
            SpriteBatch.Draw(mBacker, New Vector2(CInt(GraphicsDevice.Viewport.Width / 2 - mBacker.Width / 2), CInt(GraphicsDevice.Viewport.Height / 2 - mBacker.Height / 2)), Color.White)

            ' Tiles go after the panel in the same batch, so they draw on top of it.
            For l As Integer = 0 To Levels.Count - 1
                Levels(l).Draw(SpriteBatch)

            Next

            SpriteBatch.End()

            Helpers.RestoreRenderState(rs, GraphicsDevice)

        End If
        MyBase.Draw(gameTime)
    End Sub

End Class

Public Class LPItem

    Private mLevel As Integer
    Private mTextureLocked As Texture2D
    Private mTextureNormal As Texture2D

    Private mLocked As Boolean
    Private mCollision As Rectangle
    Private mFont As SpriteFont
    Private mPosition As Vector2

    ''' <summary>
    ''' A locked tile keeps an empty collision rectangle, so it ignores touches.
    ''' </summary>
    Public Sub New(ByVal Level As Integer, ByVal TextureNormal As Texture2D, ByVal TextureLocked As Texture2D, ByVal Font As SpriteFont, ByVal Position As Vector2, ByVal Locked As Boolean)
        mLevel = Level
        mTextureNormal = TextureNormal
        mTextureLocked = TextureLocked
        mFont = Font
        mPosition = Position
        mLocked = Locked
        If Not Locked Then mCollision = New Rectangle(CInt(Position.X), CInt(Position.Y), TextureNormal.Width, TextureNormal.Height)
    End Sub

    Public Sub Draw(ByRef SpriteBatch As SpriteBatch)
        If mLocked Then
            SpriteBatch.Draw(mTextureLocked, mPosition, Color.White)
        Else
            ' Centres the number using half of mTextureLocked's width minus half the text width,
            ' at the tile's top edge.
            Dim sMeasure As Vector2 = mFont.MeasureString(mLevel.ToString)
            Dim DPosition As Vector2 = New Vector2(CInt(mPosition.X + (mTextureLocked.Width / 2 - sMeasure.X / 2)), mPosition.Y) 'drawing position

            SpriteBatch.Draw(mTextureNormal, mPosition, Color.White)
            ' Four black copies shifted 2 pixels diagonally, then yellow on top, give the number
            ' an outline.
            SpriteBatch.DrawString(mFont, mLevel.ToString, New Vector2(DPosition.X - 2, DPosition.Y - 2), Color.Black)
            SpriteBatch.DrawString(mFont, mLevel.ToString, New Vector2(DPosition.X - 2, DPosition.Y + 2), Color.Black)
            SpriteBatch.DrawString(mFont, mLevel.ToString, New Vector2(DPosition.X + 2, DPosition.Y - 2), Color.Black)
            SpriteBatch.DrawString(mFont, mLevel.ToString, New Vector2(DPosition.X + 2, DPosition.Y + 2), Color.Black)
            SpriteBatch.DrawString(mFont, mLevel.ToString, DPosition, Color.Yellow)
        End If
    End Sub


    Public Function CheckColision(ByRef TC As Input.Touch.TouchCollection) As Boolean
        Dim result As Boolean = False
        If mCollision <> Rectangle.Empty Then
            For Each t As Microsoft.Xna.Framework.Input.Touch.TouchLocation In TC
                ' ORs across every touch, whatever its state, so one touch inside is enough;
                ' locked tiles skip this loop and return False.
                result = result Or mCollision.Contains(t.Position.X, t.Position.Y)
            Next
        End If
        Return result
    End Function


End Class
