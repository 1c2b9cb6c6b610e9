' Holds a view matrix and a perspective projection and keeps both current. Every setter stores its
' field and then rebuilds only the matrix that depends on it: position and target feed the view,
' and field of view, near and far feed the projection. View and Projection just return the cached
' results. The aspect ratio is read from the viewport only when the projection is rebuilt, so a
' later viewport change has no effect until one of the projection setters runs.
Imports Microsoft.Xna.Framework

Public Class GameCamera
    Inherits GameComponent

    ''' <summary>
    ''' Cached results; derived classes can read or overwrite them directly, without going through
    ''' the setters.
    ''' </summary>
    Protected mView As Matrix
    Protected mProjection As Matrix
    Private mLookAt As Vector3
    Private mPosition As Vector3
    ''' <summary>
    ''' Vertical field of view in radians, passed straight to CreatePerspectiveFieldOfView.
    ''' </summary>
    Private mViewField As Single
    Private mViewNear As Single
    Private mViewFar As Single

    ''' <summary>
    ''' Field of view, near and far are set before the setters rebuild the projection, and the
    ''' camera starts at the origin looking ahead along Z.
    ''' </summary>
    Public Sub New(ByVal game As Game)
        MyBase.New(game)
        mViewField = MathHelper.PiOver4
        mViewNear = 0.1F
        mViewFar = 1000.0F
        SetProjection()
        ' The field is set directly and before LookAt, so the single view rebuild triggered by the
        ' LookAt setter already sees the origin position.
        mPosition = Vector3.Zero
        LookAt = New Vector3(0, 0, 1)
    End Sub

    Public ReadOnly Property Projection() As Matrix
        Get
            Return mProjection
        End Get
    End Property
    Public ReadOnly Property View() As Matrix
        Get
            Return mView
        End Get

    End Property

    Public Property ViewField() As Single
        Get
            Return mViewField
        End Get
        Set(ByVal value As Single)
            mViewField = value
            SetProjection()
        End Set

    End Property

    Public Property ViewNear() As Single
        Get
            Return mViewNear
        End Get
        Set(ByVal value As Single)
            mViewNear = value
            SetProjection()
        End Set
    End Property

    Public Property ViewFar() As Single
        Get
            Return mViewFar
        End Get
        Set(ByVal value As Single)
            mViewFar = value
            SetProjection()
        End Set
    End Property

    Public Property LookAt() As Vector3
        Get
            Return mLookAt
        End Get
        Set(ByVal value As Vector3)
            mLookAt = value
            SetCamera()
        End Set
    End Property

    Public Property Position() As Vector3
        Get
            Return mPosition
        End Get
        Set(ByVal value As Vector3)
            mPosition = value
            SetCamera()
        End Set
    End Property

    Private Sub SetCamera()
        ' The look direction is LookAt minus Position, so the two must differ, and that direction
        ' must not be parallel to Vector3.Up.
        mView = Matrix.CreateLookAt(mPosition, mLookAt, Vector3.Up)
    End Sub

    Private Sub SetProjection()
        ' Needs the graphics device to exist, because the constructor calls this through
        ' Game.GraphicsDevice.
        mProjection = Matrix.CreatePerspectiveFieldOfView(mViewField, Me.Game.GraphicsDevice.Viewport.AspectRatio, mViewNear, mViewFar)
    End Sub

    Public Overrides Sub Initialize()
        MyBase.Initialize()
    End Sub

    Public Overrides Sub Update(ByVal gameTime As GameTime)

        MyBase.Update(gameTime)
    End Sub

End Class
