' Turns a level image into a drawable strip of coloured squares and answers which kind of square
' lies under a world position. JumpType names the pixel colours that mark each kind of square.
' LoadLevel copies the texture's pixels into a flat row-major array and emits cells for RowCount
' filler rows, then the image rows, then RowCount more filler rows. It uploads the resulting
' vertices to one buffer, which Draw renders with the effect shared through IGameProto. Update
' compares the camera's Z with the last image row and raises EndOfLevel once per loaded level.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
''' <summary>
''' Colours are matched by exact equality against level pixels, so a texture must use these colours
''' exactly for a square to count as that kind.
''' </summary>
Public NotInheritable Class JumpType
    Public Shared Normal1 As Microsoft.Xna.Framework.Color = Microsoft.Xna.Framework.Color.Orange
    Public Shared Normal2 As Microsoft.Xna.Framework.Color = Microsoft.Xna.Framework.Color.Yellow
    Public Shared Hole As Microsoft.Xna.Framework.Color = Microsoft.Xna.Framework.Color.Black
    Public Shared Slow As Microsoft.Xna.Framework.Color = Microsoft.Xna.Framework.Color.Gray
    Public Shared Fast As Microsoft.Xna.Framework.Color = Microsoft.Xna.Framework.Color.Brown
    Public Shared Jump As Microsoft.Xna.Framework.Color = Microsoft.Xna.Framework.Color.Purple
    Public Shared Stuck As Microsoft.Xna.Framework.Color = Microsoft.Xna.Framework.Color.Maroon
    Public Shared Normal3 As Microsoft.Xna.Framework.Color = Microsoft.Xna.Framework.Color.White
    Public Shared Normal4 As Microsoft.Xna.Framework.Color = Microsoft.Xna.Framework.Color.Blue
    Public Shared Reverse As Microsoft.Xna.Framework.Color = Microsoft.Xna.Framework.Color.YellowGreen
End Class

Partial Public Class GameLevel
Inherits DrawableGameComponent

Private mdatLevel() As Color
Private mVertex() As VertexPositionColor
Private mVBuffer As DynamicVertexBuffer
''' <summary>
''' Copied from IGameProto on each LoadLevel; world X and Z divided by it give the column and row.
''' </summary>
Private mUnitSize As Single
Private mstrLevel As String
''' <summary>
''' Pixels per image row; assigned only at the end of LoadLevel.
''' </summary>
Private mWidth As Integer
Private mGameRun As IGameProto
Private mblnLevelNotified As Boolean
Public Event EndOfLevel()
''' <summary>
''' Number of filler rows placed before and after the image rows. Set it before LoadLevel, because
''' the layout, CheckSquare's row offset and the end test all use it.
''' </summary>
Public Property RowCount As Integer

Public Sub New(ByVal game As Game, ByVal GameRun As IGameProto)
    MyBase.New(game)
    mdatLevel = Nothing
    mGameRun = GameRun
    RowCount = 50
End Sub
Protected Overrides Sub LoadContent()

    MyBase.LoadContent()
End Sub
Public Overrides Sub Draw(ByVal gameTime As GameTime)
    If Not mVBuffer Is Nothing Then
        mGameRun.Effect.CurrentTechnique.Passes(0).Apply()
        GraphicsDevice.SetVertexBuffer(mVBuffer)
        ' Three vertices per triangle in a TriangleList; nothing is drawn until LoadLevel has
        ' created the buffer.
        GraphicsDevice.DrawPrimitives(PrimitiveType.TriangleList, 0, mVertex.Count / 3)
    End If
    MyBase.Draw(gameTime)
End Sub

''' <summary>
''' Maps world X to a column and world Z to a row, then shifts the row by RowCount so that image row
''' 0 is 0. Example: with unit 10 and RowCount 50, position (37, y, 523) gives column 3 and row 52 -
''' 50 = 2. Rows up to 0 and indices past the array return Normal1, so filler rows read as normal
''' ground. Location is only read.
''' </summary>
Public Function CheckSquare(ByRef Location As Vector3) As Microsoft.Xna.Framework.Color

    Dim intX As Integer
    Dim intY As Integer
    Dim sngX As Single = Location.X
    Dim sngY As Single = Location.Z

    intX = (sngX - (sngX Mod mUnitSize)) / mUnitSize
    intY = (sngY - (sngY Mod mUnitSize)) / mUnitSize
    intY -= RowCount

    If intY <= 0 Or (intY * mWidth + intX >= mdatLevel.Count) Then
        Return JumpType.Normal1
    End If

    Dim datColor As Color = mdatLevel(intY * mWidth + intX)
    ' On a hole, probe a tenth of a unit to the left and then to the right, and return the first
    ' side that is not a hole. Example: with unit 10, X = 30.5 in hole column 3 probes X = 29.5 in
    ' column 2; if that is also a hole, X = 31.5 is tried, clamped to the last column.
    If datColor = JumpType.Hole Then

        sngX -= CSng(mUnitSize * 0.1)
        intX = (sngX - (sngX Mod mUnitSize)) / mUnitSize
        datColor = mdatLevel(intY * mWidth + intX)

        If datColor <> JumpType.Hole Then
            Return datColor
        Else
            sngX += CSng(mUnitSize * 0.1) * 2
            intX = Math.Min((sngX - (sngX Mod mUnitSize)) / mUnitSize, mWidth - 1)
            datColor = mdatLevel(intY * mWidth + intX)

            If datColor <> JumpType.Hole Then
                Return datColor
            End If

        End If


    End If


    ' Reaches here with Hole only when both probes also hit holes.
    Return datColor

End Function

Public Sub LoadLevel(ByVal strLevel As String)
    Dim datTexture As Texture2D = Me.Game.Content.Load(Of Texture2D)(strLevel)
    Dim datColor As Color
    Dim blnBefore As Boolean
    Dim blnAfter As Boolean
    Dim blnBelow As Boolean

    ' Drops the previous level and frees its vertex buffer before rebuilding.
    mdatLevel = Nothing
    mVertex = Nothing
    If Not mVBuffer Is Nothing Then mVBuffer.Dispose()
    mVBuffer = Nothing
    mUnitSize = mGameRun.UnitSize
    ReDim mdatLevel(datTexture.Width * datTexture.Height - 1)
    ' GetData fills the array row by row, so pixel (x, y) sits at index Width * y + x.
    datTexture.GetData(mdatLevel)

    For y As Integer = 0 To datTexture.Height - 1
        For x As Integer = 0 To datTexture.Width - 1

            datColor = mdatLevel(datTexture.Width * y + x)
            ' A cell is flagged at a side when it is on that edge of the image or its neighbour
            ' there is a hole. The below flag looks at the previous image row.
            blnBefore = x = 0
            If Not blnBefore And x > 0 Then
                blnBefore = mdatLevel(datTexture.Width * y + x - 1) = JumpType.Hole
            End If
            blnAfter = x = datTexture.Width - 1
            If Not blnAfter And x < datTexture.Width - 1 Then
                blnAfter = mdatLevel(datTexture.Width * y + x + 1) = JumpType.Hole
            End If
            blnBelow = False
            If y > 0 Then
                blnBelow = mdatLevel(datTexture.Width * (y - 1) + x) = JumpType.Hole
            End If
            ' Image rows start at row RowCount, after the lead-in rows.
            CreateCell(x, y + RowCount, datColor, blnBefore, blnAfter, blnBelow)
        Next
    Next

    For y As Integer = 0 To RowCount - 1
        For x As Integer = 0 To datTexture.Width - 1
            ' The lead-in repeats image rows 0 and 1 alternately, with only the outer edges
            ' flagged.
            CreateCell(x, y, mdatLevel(datTexture.Width * (y Mod 2) + x), x = 0, x = datTexture.Width - 1, False)
        Next
    Next

    For y As Integer = 0 To RowCount - 1
        For x As Integer = 0 To datTexture.Width - 1
            ' The run-out alternates the last two image rows and follows the image directly. This
            ' and the lead-in both need an image at least two rows high.
            CreateCell(x, y + RowCount + datTexture.Height, mdatLevel(datTexture.Width * (y Mod 2) + x + (datTexture.Height - 2) * datTexture.Width), x = 0, x = datTexture.Width - 1, False)
        Next
    Next

    ' Cleared so the new level can raise EndOfLevel again.
    mblnLevelNotified = False
    ' Sized from mVertex, which was reset above and rebuilt by the CreateCell calls.
    mVBuffer = New DynamicVertexBuffer(GraphicsDevice, VertexPositionColor.VertexDeclaration, mVertex.Count, BufferUsage.None)
    mVBuffer.SetData(mVertex)
    mWidth = datTexture.Width
    datTexture = Nothing
End Sub

Public Overrides Sub Initialize()
    MyBase.Initialize()
End Sub

Public Overrides Sub Update(ByVal gameTime As GameTime)

    If Not mdatLevel Is Nothing And Not mblnLevelNotified Then
        ' The right-hand side is the index of the last image row in world rows. Example: a 200-row
        ' image with RowCount 50 fires once the camera's row passes 249, which is inside the
        ' run-out.
        If mGameRun.CameraPosition.Z / mUnitSize > (mdatLevel.Length / mWidth) + RowCount - 1 Then
            mblnLevelNotified = True
            RaiseEvent EndOfLevel()
        End If
    End If

    MyBase.Update(gameTime)
End Sub

End Class
