' Draws a sphere model whose position, scale and rotation are set from outside, and animates two
' motions in Update: a vertical jump under constant gravity, and a fall that carries the ball
' forward, down to ten units below zero and back up. Jump and Fall start a motion only when none
' of that kind is running, and a finished fall restores the saved position and starts a jump. Both
' motions scale their steps by GameRun.UnitSize.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Public Class ball
    Inherits DrawableGameComponent

    Private mBall As Model

    Private mScale As Vector3
    Private mRotate As Vector3
    Private mLocation As Vector3
    Private mJumping As Boolean = False
    Private mFalling As Boolean = False
    Private msngJumpVelocity As Single
    Private msngJumpValue As Single
    Private msngGravity As Single
    Private mStartLocation As Single
    ''' <summary>
    ''' Location saved when a fall begins; the ball returns here when the fall ends.
    ''' </summary>
    Private mHeldLocation As Vector3
    ''' <summary>
    ''' Per-update step of a fall; its sign flips to bring the ball back up.
    ''' </summary>
    Private mFallSpeed As Single

    Private mGameRun As GameRun

    Public Sub New(ByVal game As Game, ByRef GameRun As GameRun)
        MyBase.New(game)
        mGameRun = GameRun
    End Sub

    Public ReadOnly Property IsJumping() As Boolean
        Get
            Return mJumping
        End Get
    End Property

    Public ReadOnly Property IsFalling() As Boolean
        Get
            Return mFalling
        End Get
    End Property

#Region "Real World 3D Properties"

    Public Property Location() As Vector3
        Get
            Return mLocation
        End Get
        Set(ByVal value As Vector3)
            mLocation = value
        End Set
    End Property

    Public Property Scale() As Vector3
        Get
            Return mScale
        End Get
        Set(ByVal value As Vector3)
            mScale = value
        End Set
    End Property

    Public Property Rotation() As Vector3
        Get
            Return mRotate
        End Get
        Set(ByVal value As Vector3)
            mRotate = value
        End Set
    End Property

    ''' <summary>
    ''' Rotation X: Degrees/360 Modded
    ''' </summary>
    ''' <value> Rotation X: Degrees/360 Modded </value>
    Public Property RotateX() As Single
        Get
            Return mRotate.X
        End Get
        Set(ByVal value As Single)
            ' VB Mod on Single keeps the sign of the value, so 370 stores 10 and -370 stores -10.
            mRotate.X = value Mod 360
        End Set
    End Property

    ''' <summary>
    ''' Rotation Y: Degrees/360 Modded
    ''' </summary>
    ''' <value> Rotation Y: Degrees/360 Modded </value>
    Public Property RotateY() As Single
        Get
            Return mRotate.Y
        End Get
        Set(ByVal value As Single)
            mRotate.Y = value Mod 360
        End Set
    End Property

    ''' <summary>
    ''' Rotation Z: Degrees/360 Modded
    ''' </summary>
    ''' <value> Rotation Z: Degrees/360 Modded </value>
    Public Property RotateZ() As Single
        Get
            Return mRotate.Z
        End Get
        Set(ByVal value As Single)
            mRotate.Z = value Mod 360
        End Set
    End Property


    ''' <summary>
    '''  Game Units Across
    ''' </summary>
    ''' <value>  Game Units Across </value>
    Public Property LocationX() As Single
        Get
            Return mLocation.X
        End Get
        Set(ByVal value As Single)
            mLocation.X = value
        End Set
    End Property

    ''' <summary>
    '''  Game Units Up
    ''' </summary>
    ''' <value>  Game Units Up </value>
    Public Property LocationY() As Single
        Get
            Return mLocation.Y
        End Get

        Set(ByVal value As Single)
            mLocation.Y = value
        End Set
    End Property

    ''' <summary>
    '''  Game Units Into The Screen
    ''' </summary>
    ''' <value>  Game Units Into The Screen </value>
    Public Property LocationZ() As Single
        Get
            Return mLocation.Z
        End Get
        Set(ByVal value As Single)
            mLocation.Z = value
        End Set

    End Property

#End Region

#Region " Drawing "

    Private Sub ResetModel()
        ' XNA multiplies row vectors, so scale is applied first, then rotations about X, Y and Z
        ' in degrees, then the translation to mLocation.
        Dim World As Matrix = Matrix.Identity * Matrix.CreateScale(mScale) * Matrix.CreateRotationX(MathHelper.ToRadians(mRotate.X)) * Matrix.CreateRotationY(MathHelper.ToRadians(mRotate.Y)) * Matrix.CreateRotationZ(MathHelper.ToRadians(mRotate.Z)) * Matrix.CreateTranslation(mLocation)
        For Each mesh As ModelMesh In mBall.Meshes
            For Each effect As BasicEffect In mesh.Effects
                effect.View = mGameRun.Effect.View
                effect.Projection = mGameRun.Effect.Projection
                effect.World = World
                effect.EnableDefaultLighting()
            Next
        Next
    End Sub


    Protected Overrides Sub LoadContent()
        mBall = Game.Content.Load(Of Model)("sphere")
        MyBase.LoadContent()
    End Sub

    Public Overrides Sub Draw(ByVal gameTime As Microsoft.Xna.Framework.GameTime)
        ResetModel()
        For Each mesh As ModelMesh In mBall.Meshes
            mesh.Draw()
        Next
        MyBase.Draw(gameTime)
    End Sub

#End Region

#Region " Update "

    Public Overrides Sub Update(ByVal gameTime As Microsoft.Xna.Framework.GameTime)

        If mJumping Then
            LocationY += msngJumpVelocity
            msngJumpVelocity += msngGravity
            If LocationY <= mStartLocation Then
                mJumping = False
                LocationY = mStartLocation
            End If
        End If

        If mFalling Then
            LocationZ += mFallSpeed
            ' Forward travel comes first; descent begins once the ball is a unit past the held Z
            ' or is already below zero.
            If LocationZ > mHeldLocation.Z + mGameRun.UnitSize Or LocationY < 0 Then
                LocationY -= mFallSpeed
            End If
            ' Below Y = 0 each Z step is taken back, so the ball moves only vertically.
            If LocationY < 0 Then
                LocationZ -= mFallSpeed
            End If

            ' Ten units below zero the speed turns negative, so the same steps now raise Y and the
            ' taken-back Z step leaves Z unchanged.
            If LocationY < -(mGameRun.UnitSize * 10) And mFallSpeed >= 0 Then
                mFallSpeed = -mFallSpeed
            End If

            ' Back at the held height on the way up, the ball is put at the saved spot and bounces
            ' with a jump; speed 0.1 from Y 0 takes about a hundred updates down and a hundred up.
            If LocationY >= mHeldLocation.Y And mFallSpeed < 0 Then
                Location = mHeldLocation
                mFalling = False
                Jump()
            End If
        End If

        MyBase.Update(gameTime)
    End Sub

    Public Sub Jump()
        ' Ignored while either motion runs, so a jump cannot restart mid-air.
        If Not mJumping And Not mFalling Then
            mJumping = True
            ' With UnitSize 1 the velocity runs 0.275, 0.225, 0.175 and so on, so the ball peaks
            ' 0.9 above its start after six updates and is back after about twelve, when Update
            ' snaps it to mStartLocation.
            msngJumpValue = mGameRun.UnitSize * 0.275
            msngGravity = -(mGameRun.UnitSize * 0.05)
            mStartLocation = LocationY
            msngJumpVelocity = msngJumpValue
        End If
    End Sub

    Public Sub Fall(ByVal Speed As Single)
        ' A second call while falling keeps the first saved location and speed.
        If Not mFalling Then
            mHeldLocation = Location
            mFallSpeed = Speed
            mFalling = True
        End If
    End Sub

#End Region

End Class
