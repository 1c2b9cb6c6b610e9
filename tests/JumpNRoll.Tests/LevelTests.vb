Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports Xunit

''' <summary>
''' The track a level's image builds, and what CheckSquare reads from it.
''' </summary>
Public Class LevelTests
    Inherits GameTest

    ''' <summary>
    ''' Level 3 has rows "ohhhy" at image rows 8 and 9, a full hole at rows 19 and 20.
    ''' </summary>
    Private Function Level3() As GameLevel
        Return GetField(OpenLevel(game, 3), "Level")
    End Function

    <Fact>
    Public Sub CheckSquareReadsTilesProbesHoleEdgesAndReadsNormalOffTheImage()
        Dim level As GameLevel = Level3()
        Dim rowZ As Single = level.RowCount + 8.5F

        Assert.Equal(JumpType.Hole, level.CheckSquare(New Vector3(2.5F, 0, rowZ)))
        Assert.Equal(JumpType.Hole, level.CheckSquare(New Vector3(1.5F, 0, rowZ)))
        ' Within a tenth of a unit of the hole's edge the neighbour counts.
        Assert.Equal(JumpType.Normal1, level.CheckSquare(New Vector3(1.05F, 0, rowZ)))
        Assert.Equal(JumpType.Normal2, level.CheckSquare(New Vector3(3.95F, 0, rowZ)))
        ' Past the last column the right probe reads that column, not the next row's first.
        Assert.Equal(JumpType.Hole, level.CheckSquare(New Vector3(4.95F, 0, level.RowCount + 20.5F)))
        ' Lead-in rows and past the last row read as normal track.
        Assert.Equal(JumpType.Normal1, level.CheckSquare(New Vector3(2.5F, 0, 5.5F)))
        Assert.Equal(JumpType.Normal1, level.CheckSquare(New Vector3(2.5F, 0, level.RowCount + 60.5F)))
    End Sub

    <Fact>
    Public Sub TrackHasTopsInTileColoursWallsAtHolesAndRepeatsEndRowsBeforeAndAfter()
        Dim level As GameLevel = Level3()
        Dim pixels() As Color = LevelPixels(level)
        Dim rows As Integer = pixels.Length \ 5
        Dim vertex() As VertexPositionColor = GetField(level, "mVertex")

        ' Top squares by cell, and walls by the plane they stand in.
        Dim tops As New Dictionary(Of Point, Color)
        Dim walls As New HashSet(Of String)
        For i As Integer = 0 To vertex.Length - 1 Step 6
            Dim c As Vector3 = (vertex(i).Position + vertex(i + 1).Position + vertex(i + 2).Position) / 3
            If vertex(i).Position.Y = 0 And vertex(i + 1).Position.Y = 0 And vertex(i + 2).Position.Y = 0 Then
                tops(New Point(CInt(Math.Floor(c.X)), CInt(Math.Floor(c.Z)))) = vertex(i).Color
            ElseIf vertex(i).Position.X = vertex(i + 1).Position.X And vertex(i + 1).Position.X = vertex(i + 2).Position.X Then
                walls.Add("x" & vertex(i).Position.X & "@" & Math.Floor(c.Z))
            Else
                walls.Add("z" & vertex(i).Position.Z & "@" & Math.Floor(c.X))
            End If
        Next

        Dim lead As Integer = level.RowCount
        For x As Integer = 0 To 4
            For y As Integer = 0 To lead - 1
                Assert.Equal(pixels(5 * (y Mod 2) + x), tops(New Point(x, y)))
                Assert.Equal(pixels(5 * (rows - 2 + y Mod 2) + x), tops(New Point(x, lead + rows + y)))
            Next
        Next
        ' "ohhhy" at row 8: tops only at the ends, walls facing into the hole on both sides.
        Assert.Equal(JumpType.Normal1, tops(New Point(0, lead + 8)))
        Assert.False(tops.ContainsKey(New Point(2, lead + 8)))
        Assert.Contains("x1@" & (lead + 8), walls)
        Assert.Contains("x4@" & (lead + 8), walls)
        ' The row after the full hole at rows 19 and 20 has a front wall; rows within it have none.
        Assert.Contains("z" & (lead + 21) & "@2", walls)
        Assert.DoesNotContain("z" & (lead + 20) & "@2", walls)
        ' The track's outer edges have walls.
        Assert.Contains("x0@" & (lead + 3), walls)
        Assert.Contains("x5@" & (lead + 3), walls)
        Assert.Equal(rows * 5 + 2 * lead * 5 - 6 - 10 - 4, tops.Count)
    End Sub

End Class
