Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Content
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework.Input

Friend Module Helpers
    ''' <summary>
    ''' Render State class
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure RenderStates
        ''' <summary>
        ''' A snapshot of device state, so drawing code can change states and then put them back.
        ''' </summary>
        Dim BlendState As BlendState
        Dim DepthStencilState As DepthStencilState
        Dim RasterizerState As RasterizerState
        Dim SamplerState As SamplerState
    End Structure

    ''' <summary>
    ''' Copy current renderstate for
    ''' graphic device
    ''' </summary>
    ''' <param name="States"></param>
    ''' <param name="GraphicsDevice"></param>
    ''' <remarks></remarks>
    Public Sub RecordRenderState(ByRef States As RenderStates, ByRef GraphicsDevice As GraphicsDevice)
        States.BlendState = GraphicsDevice.BlendState
        States.DepthStencilState = GraphicsDevice.DepthStencilState
        States.RasterizerState = GraphicsDevice.RasterizerState
        ' Only sampler slot 0 is recorded and restored.
        States.SamplerState = GraphicsDevice.SamplerStates(0)
    End Sub

    ''' <summary>
    ''' Restore Graphics Device state from
    ''' recorded renderstate
    ''' </summary>
    ''' <param name="States"></param>
    ''' <param name="GraphicsDevice"></param>
    ''' <remarks></remarks>
    Public Sub RestoreRenderState(ByRef States As RenderStates, ByRef GraphicsDevice As GraphicsDevice)
        GraphicsDevice.BlendState = States.BlendState
        GraphicsDevice.DepthStencilState = States.DepthStencilState
        GraphicsDevice.RasterizerState = States.RasterizerState
        GraphicsDevice.SamplerStates(0) = States.SamplerState
    End Sub

    ''' <summary>
    ''' The effect a track is drawn with, in its vertex colours under the camera.
    ''' </summary>
    Public Function CreateTrackEffect(ByVal GraphicsDevice As GraphicsDevice, ByVal UnitSize As Single, ByVal RowCount As Integer, ByVal Camera As GameCamera) As BasicEffect
        Dim Effect As New BasicEffect(GraphicsDevice)

        Effect.World = Matrix.Identity
        Effect.FogEnabled = True
        Effect.FogColor = New Vector3(0, 0, 0) 'Black
        ' With UnitSize 1 and 30 rows, fog starts 4 units ahead and fully hides the track at 30
        ' units.
        Effect.FogEnd = UnitSize * RowCount
        Effect.FogStart = UnitSize * 4
        Effect.View = Camera.View
        Effect.Projection = Camera.Projection
        Effect.VertexColorEnabled = True
        Return Effect
    End Function

    ''' <summary>
    ''' The scrolling backdrop of the menu screens: a quad in screen space, so its effect keeps
    ''' identity matrices, from the top of the screen down to sngBottom (1 top, -1 bottom). U runs
    ''' from 0 to 15 so the screens can scroll it.
    ''' </summary>
    Public Function CreateScrollQuad(ByVal sngBottom As Single) As VertexPositionTexture()
        Dim sngV As Single = (1 - sngBottom) * 4.5F
        Return New VertexPositionTexture() { _
            New VertexPositionTexture(New Vector3(-1, 1, 0), New Vector2(0, 0)), _
            New VertexPositionTexture(New Vector3(1, 1, 0), New Vector2(15, 0)), _
            New VertexPositionTexture(New Vector3(-1, sngBottom, 0), New Vector2(0, sngV)), _
            New VertexPositionTexture(New Vector3(1, sngBottom, 0), New Vector2(15, sngV))}
    End Function

    ''' <summary>
    ''' Game level Item
    ''' </summary>
    ''' <remarks></remarks>
    Public Class GameItems

#Region "Declarations"

        Private Game As Game

        Private mCameraSpeedMax As Single
        Private mCameraSpeedMin As Single
        Private mCameraSpeedIncrements As Single
        Private mCameraSpeedLocation As Single
        Private mLevelData() As CrossClasses.LevelData
        Private mSpeedMultiplier As Single


        Private mUnitSize As Single
        Private mState As RenderStates

        Public RenderTarget As RenderTarget2D

        Public RemainingJumps As Byte
        Public ScoreIncrease As Byte
        Public Level As Byte
        Public LevelEnded As Boolean
        Public Direction As Integer
        Public Speed As Single
        Public MoveSpeed As Single
        Public TimedOut As Boolean

#End Region

        ''' <summary>
        ''' Get Camera Speed
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property CameraSpeedIncrement() As Single
            Get
                ' A signed camera offset that stays between -0.8 and +1.2 units when UnitSize is
                ' 1.
                Return mCameraSpeedLocation
            End Get
        End Property

        ''' <summary>
        ''' Make CameraSpeedIncrement Bigger
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub SpeedCamera()
            ' With UnitSize 1 each call adds 0.05, so it takes 24 calls to go from 0 to the 1.2
            ' cap.
            mCameraSpeedLocation += mCameraSpeedIncrements

            If mCameraSpeedLocation > mCameraSpeedMax Then mCameraSpeedLocation = mCameraSpeedMax
        End Sub

        ''' <summary>
        ''' Make CameraSpeedIncrement smaller
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub ReduceCamera()
            ' Moves the offset one step toward zero from either side without crossing it. For
            ' example, 0.03 becomes 0, not -0.02.
            If mCameraSpeedLocation = 0 Then
            ElseIf mCameraSpeedLocation > 0 Then
                mCameraSpeedLocation -= mCameraSpeedIncrements
                If mCameraSpeedLocation < 0 Then mCameraSpeedLocation = 0
            End If

            If mCameraSpeedLocation < 0 Then
                mCameraSpeedLocation += mCameraSpeedIncrements
                If mCameraSpeedLocation > 0 Then mCameraSpeedLocation = 0
            End If
        End Sub

        ''' <summary>
        ''' Continue to Slow Camera Down
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub SlowCamera()
            ' The floor is -0.8 units, which is reached after 16 calls from 0 when UnitSize is 1.
            mCameraSpeedLocation -= mCameraSpeedIncrements

            If mCameraSpeedLocation < -mCameraSpeedMin Then mCameraSpeedLocation = -mCameraSpeedMin
        End Sub

        ''' <summary>
        ''' Move camera to bottom
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub BottomCamera()
            mCameraSpeedLocation = -mCameraSpeedMin
        End Sub

        ''' <summary>
        ''' Get Unit Size
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property UnitSize As Single
            Get
                Return mUnitSize
            End Get
            Set(value As Single)
                mUnitSize = value

                ' The camera limits follow UnitSize. Speed, MoveSpeed and the camera step are
                ' derived only once in the constructor and are not recomputed here.
                mCameraSpeedMax = CSng(mUnitSize * 1.2)
                mCameraSpeedMin = CSng(mUnitSize * 0.8)
            End Set
        End Property

        ''' <summary>
        ''' Get Speed multiplier
        ''' Will equal 0 when game is stopped/ended
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property SpeedMultiplier As Single
            Get
                ' While LevelEnded is set, this always reads 0, whatever value was last stored.
                If LevelEnded Then
                    Return 0
                Else
                    Return mSpeedMultiplier
                End If
            End Get
            Set(value As Single)
                mSpeedMultiplier = value
            End Set
        End Property

        ''' <summary>
        ''' Class for holding info on game
        ''' </summary>
        ''' <param name="GameItem"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal GameItem As Game)
            Game = GameItem

            ' UnitSize must be set first so the setter fills the camera limits and the lines below
            ' derive from it. That gives Speed 0.4, MoveSpeed about 0.067 and a camera step of
            ' 0.05.
            UnitSize = 1.0F
            Speed = CSng(mUnitSize / 2.5)
            MoveSpeed = CSng(mUnitSize / 15)
            mCameraSpeedIncrements = CSng(mUnitSize / 20)
            SpeedMultiplier = 1.0F
            RemainingJumps = 0
            ScoreIncrease = 3
            Level = 0
            LevelEnded = False
            TimedOut = False
            Direction = 1

            mLevelData = Game.Content.Load(Of CrossClasses.LevelData())("LevelInfo")

            ' With no level entries the game is asked to exit, but the constructor still returns
            ' and RenderTarget is left Nothing.
            If mLevelData.Count <= 0 Then
                Game.Exit()
            Else
                Dim pp As PresentationParameters = Game.GraphicsDevice.PresentationParameters

                ' The render target matches the back buffer size and depth format and has no
                ' mipmaps.
                RenderTarget = New RenderTarget2D(Game.GraphicsDevice, pp.BackBufferWidth, _
                                                pp.BackBufferHeight, False, _
                                                Game.GraphicsDevice.DisplayMode.Format, _
                                                pp.DepthStencilFormat)
            End If

        End Sub

        ''' <summary>
        ''' Set Microsoft.Xna.Framework.Graphics.RenderTarget2D
        ''' </summary>
        ''' <param name="blnHow"></param>
        ''' <remarks></remarks>
        Public Sub SetRenderTarget(blnHow As Boolean)
        End Sub

        ''' <summary>
        ''' Number of entries in LevelInfo, the title's demo track included
        ''' </summary>
        Public ReadOnly Property LevelCount As Integer
            Get
                Return mLevelData.Length
            End Get
        End Property

        ''' <summary>
        ''' Get level time
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property LevelTime As Integer
            Get
                ' Level is a zero-based index into the LevelInfo array and must be below its
                ' length, or these properties throw.
                Return mLevelData(Level).Time
            End Get
        End Property

        ''' <summary>
        ''' Get Number of Jumps allowable
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Jumps As Byte
            Get
                Return mLevelData(Level).Jumps
            End Get
        End Property

        ''' <summary>
        ''' Get Filename for Which level to create
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property FileName As String
            Get
                Return mLevelData(Level).Level
            End Get
        End Property

        ''' <summary>
        ''' Get current Level Data for level
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property LevelData As CrossClasses.LevelData
            Get
                Return mLevelData(Level)
            End Get
        End Property

    End Class
End Module
