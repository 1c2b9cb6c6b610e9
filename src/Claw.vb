' Draws one bar model below the track at a row position along Z and recycles it as the camera
' passes. Each Draw copies fog from the shared GameRun effect on the first pass, rebuilds world,
' view and projection from GameRun's effect and unit size, and moves the bar mRowCount rows ahead
' once it falls behind the camera.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Public Class Claw
    Inherits DrawableGameComponent

    Private mModel As Model

    Private mRowCount As Integer = 30

    Private mModelSet As Boolean = False

    Private mLeft As Boolean
    Private mRow As Integer

    Private mGameRun As GameRun

    Public Sub New(ByVal game As Game, ByVal GameRun As GameRun, ByVal Left As Boolean, ByVal Row As Integer)
        MyBase.New(game)
        mGameRun = GameRun
        mLeft = Left
        mRow = Row
    End Sub

    Public Overrides Sub Initialize()
        MyBase.Initialize()
    End Sub

    Protected Overrides Sub LoadContent()
        mModel = Game.Content.Load(Of Model)("bigbar")
        MyBase.LoadContent()
    End Sub

    ''' <value>Model characteristics </value>
    ''' <remarks> Resets the Matricies </remarks>
    Private Sub ResetModel()
        ' Sizes all come from UnitSize: the bar is a fifth of a unit, turned 90 degrees about Y
        ' and placed at Z = mRow units, so UnitSize 2 and mRow 4 put it at (0, -10, 8).
        Dim Scale As Single = mGameRun.UnitSize
        Dim vecScale As New Vector3(Scale * 0.2, Scale * 0.2, Scale * 0.2)
        Dim vecRotate As New Vector3(0, 90, 0)
        Dim vecLocation As New Vector3(0, -Scale * 5, mRow * Scale)
        Dim World As Matrix = Matrix.Identity * Matrix.CreateScale(vecScale) * Matrix.CreateRotationX(MathHelper.ToRadians(vecRotate.X)) * Matrix.CreateRotationY(MathHelper.ToRadians(vecRotate.Y)) * Matrix.CreateRotationZ(MathHelper.ToRadians(vecRotate.Z)) * Matrix.CreateTranslation(vecLocation)
        For Each mesh As ModelMesh In mModel.Meshes
            For Each effect As BasicEffect In mesh.Effects
                effect.View = mGameRun.Effect.View
                effect.Projection = mGameRun.Effect.Projection
                effect.World = World
                effect.EnableDefaultLighting()
            Next
        Next
    End Sub

    Public Overrides Sub Draw(ByVal gameTime As Microsoft.Xna.Framework.GameTime)
        ' Fog is copied into the model's effects on the first draw only.
        If Not mModelSet Then
            mModelSet = True
            For Each mesh As ModelMesh In mModel.Meshes
                For Each effect As BasicEffect In mesh.Effects
                    With mGameRun
                        effect.FogEnabled = .Effect.FogEnabled
                        effect.FogColor = .Effect.FogColor
                        effect.FogStart = .Effect.FogStart
                        effect.FogEnd = .Effect.FogEnd
                    End With
                Next effect
            Next mesh
        End If

        ' Rebuilt each frame because the view follows the shared GameRun effect.
        ResetModel()

        ' Once more than two units behind the camera the bar jumps mRowCount rows ahead, at most
        ' once per frame: UnitSize 1, mRow 3 and camera Z 6 give 3 < 4, so mRow becomes 33.
        If mRow * mGameRun.UnitSize < mGameRun.CameraPosition.Z - mGameRun.UnitSize * 2 Then
            mRow = mRow + mRowCount
            ResetModel()
        End If

        For Each mesh As ModelMesh In mModel.Meshes
            mesh.Draw()
        Next

        MyBase.Draw(gameTime)
    End Sub

    Public Overrides Sub Update(ByVal gameTime As Microsoft.Xna.Framework.GameTime)
        MyBase.Update(gameTime)
    End Sub
End Class
