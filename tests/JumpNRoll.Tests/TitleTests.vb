Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Input.Touch
Imports Xunit

''' <summary>
''' Start, the title with its demo track, Exit.
''' </summary>
Public Class TitleTests
    Inherits GameTest

    <Fact>
    Public Sub StartShowsTitleAndDemoTrackRestartsAtEachEnd()
        Dim title As TitleScreen = ToTitle(game)
        Assert.NotNull(Screen(Of Background)(game))
        Assert.NotNull(Screen(Of GameCamera)(game))
        Assert.True(CType(GetField(title, "mLSize"), Single) <= 0.7F)
        Assert.Equal(260, CType(GetField(title, "mStartButton"), Rectangle).Y)

        ' The demo track is entry 0 of LevelInfo, drawn from its image.
        Dim level As GameLevel = GetField(title, "Level")
        Dim fileName As String = GetField(title, "LevelData").FileName
        Assert.Equal("level0", fileName)
        Assert.NotNull(GetField(level, "mVBuffer"))

        ' The camera rolls on; at the end of the track it starts again, every time.
        Dim endZ As Single = LevelPixels(level).Length / 5 + level.RowCount
        Dim z As Single = CType(GetField(title, "cLocation"), Vector3).Z
        Frames(game, 3)
        Assert.True(CType(GetField(title, "cLocation"), Vector3).Z > z)
        For pass As Integer = 1 To 2
            SetField(title, "cLocation", New Vector3(2.5F, 1.5F, endZ - 0.5F))
            RunUntil(game, Function() CType(GetField(title, "cLocation"), Vector3).Z < 1, 10)
        Next
        Assert.Equal(game.Camera.Position.Z, CType(GetField(title, "cLocation"), Vector3).Z)
    End Sub

    <Fact>
    Public Sub TouchingExitClosesTheGame()
        Dim button As Rectangle = GetField(ToTitle(game), "mEndButton")
        TouchScreen.Touch(TouchLocationState.Pressed, button.Center.ToVector2())
        game.RunOneFrame()
        Assert.True(HasExited(game))
    End Sub

End Class
