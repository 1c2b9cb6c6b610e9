' Draws a two-layer rotating backdrop of textured quads behind the rest of the scene. LoadContent
' loads both textures, binds each to its own BasicEffect and builds the two vertex strips. Update
' advances one shared angle and rebuilds each effect's world, view and projection from it. Draw
' then renders the far layer before the near one with alpha blending and depth testing off, and
' puts the device state back afterwards. Update writes into the effects, so it can only run once
' LoadContent has created them.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Public Class Background
    Inherits DrawableGameComponent

    Private myEffect As BasicEffect
    Private myEffectBack As BasicEffect
    Private myPrimitives() As VertexPositionTexture
    Private myPrimitivesback() As VertexPositionTexture
    Private colorTexture As Texture2D
    Private backTexture As Texture2D
    Dim mRenderState As BlendState
    ''' <summary>
    ''' Half-width of the front quad in world units; it also sets the spin rate and the front
    ''' layer's vertical offset in Update.
    ''' </summary>
    Private mintSize As Integer = 3000
    ''' <summary>
    ''' Distance along +Z to the front quad; the back quad and both far clip planes derive from it.
    ''' </summary>
    Private mintDist As Integer = 5000
    ''' <summary>
    ''' Angle in radians, grown on every enabled Update and never wrapped.
    ''' </summary>
    Private msngRotate As Single = 0
    Private mblnEnabled As Boolean = False
    
    Public Sub New(ByVal game As Game)
        MyBase.New(game)
    End Sub
    Public Overrides Sub Initialize()
        
        MyBase.Initialize()

    End Sub
    Protected Overrides Sub LoadContent()
        colorTexture = Game.Content.Load(Of Texture2D)("background")
        backTexture = Game.Content.Load(Of Texture2D)("backgroundback")

        myEffect = New BasicEffect(GraphicsDevice) With {.TextureEnabled = True, .Texture = colorTexture}
        myEffectBack = New BasicEffect(GraphicsDevice) With {.TextureEnabled = True, .Texture = backTexture}

        ' The front quad lies mintDist ahead, the back one four times as far and six times as
        ' large, so it fills the view at any turn. X runs from +size to -size so the strip faces
        ' the camera, which looks along +Z.
        myPrimitives = CreateQuad(mintSize, mintDist)
        myPrimitivesback = CreateQuad(mintSize * 6, mintDist * 4)

        MyBase.LoadContent()
    End Sub
    ''' <summary>
    ''' Builds a square of side 2 * intSize in the plane Z = intDist, in triangle-strip order, so
    ''' the triangles are vertices 0-1-2 and 1-2-3. U runs from 0 to 1 as X falls from +size to
    ''' -size, and V runs from 0 to 1 from top to bottom.
    ''' </summary>
    Private Function CreateQuad(ByVal intSize As Integer, ByVal intDist As Integer) As VertexPositionTexture()
        Return New VertexPositionTexture() { _
            New VertexPositionTexture(New Vector3(intSize, intSize, intDist), New Vector2(0, 0)), _
            New VertexPositionTexture(New Vector3(-intSize, intSize, intDist), New Vector2(1, 0)), _
            New VertexPositionTexture(New Vector3(intSize, -intSize, intDist), New Vector2(0, 1)), _
            New VertexPositionTexture(New Vector3(-intSize, -intSize, intDist), New Vector2(1, 1))}
    End Function
    Public Overrides Sub Draw(ByVal gameTime As GameTime)
        If Enabled = True Then
            ' Save current render states
            Dim savedRenderState As RenderStates = New RenderStates()
            RecordRenderState(savedRenderState, GraphicsDevice)

            ' Alpha blending lets transparent texels of the front layer show the back layer
            ' through them.
            GraphicsDevice.BlendState = BlendState.AlphaBlend
            ' With depth off, draw order alone decides what covers what, and these distant quads
            ' leave no depth values that could hide geometry drawn later.
            GraphicsDevice.DepthStencilState = DepthStencilState.None

            myEffectBack.CurrentTechnique.Passes(0).Apply()

            ' Four strip vertices make two triangles; the back layer goes first so the front layer
            ' lands on top.
            GraphicsDevice.DrawUserPrimitives(Of VertexPositionTexture)(PrimitiveType.TriangleStrip, myPrimitivesback, 0, 2)

            myEffect.CurrentTechnique.Passes(0).Apply()

            GraphicsDevice.DrawUserPrimitives(Of VertexPositionTexture)(PrimitiveType.TriangleStrip, myPrimitives, 0, 2)

            ' Restore render states
            RestoreRenderState(savedRenderState, GraphicsDevice)
        End If
        MyBase.Draw(gameTime)
    End Sub
    Public Overrides Sub Update(ByVal gameTime As GameTime)

        If Enabled Then
            ' With mintSize = 3000 this adds 3000 * 0.0000002 = 0.0006 radians per call.
            msngRotate += mintSize * 0.0000002

            ' The translation comes before the rotation, so the quad is lifted 2700 units off the
            ' view axis and then swung around it, orbiting the view centre rather than spinning in
            ' place.
            myEffect.World = Matrix.Identity * Matrix.CreateTranslation(New Vector3(0, mintSize * 0.9, 0)) * Matrix.CreateRotationZ(msngRotate)
            ' The camera sits at the origin looking along +Z; only the direction to the target
            ' matters, not its distance.
            myEffect.View = Matrix.CreateLookAt(Vector3.Zero, New Vector3(0, 0, mintDist + 1), Vector3.Up)
            ' The far plane at 20001 is just past the back quad at 20000, so both layers stay
            ' inside the clip range.
            myEffect.Projection = Matrix.CreatePerspectiveFieldOfView(MathHelper.PiOver4, Me.Game.GraphicsDevice.Viewport.AspectRatio, 1.0F, mintDist * 4 + 1)

            ' The back layer turns twice as fast in the opposite direction; the constant offset is
            ' in radians, as CreateRotationZ takes radians.
            myEffectBack.World = Matrix.Identity * Matrix.CreateRotationZ(-msngRotate * 2 - 90)

            myEffectBack.View = Matrix.CreateLookAt(Vector3.Zero, New Vector3(0, 0, mintDist * 4 + 1), Vector3.Up)
            myEffectBack.Projection = Matrix.CreatePerspectiveFieldOfView(MathHelper.PiOver4, Me.Game.GraphicsDevice.Viewport.AspectRatio, 1.0F, mintDist * 4 + 1)
        End If

        MyBase.Update(gameTime)
    End Sub

End Class
