Imports Microsoft.Xna.Framework
Imports Xunit

''' <summary>
''' The high scores screen, from the title and back.
''' </summary>
Public Class HighScoreTests
    Inherits GameTest

    <Fact>
    Public Sub ScoresButtonShowsSavedBestScoresAndATouchReturnsToTitle()
        WriteSave(2, 1234)
        Dim button As Rectangle = GetField(ToTitle(game), "mScoresButton")
        Tap(game, button.Center.X, button.Center.Y, 6)
        Dim scores As HighScore = Screen(Of HighScore)(game)
        Assert.NotNull(scores)
        Assert.Null(Screen(Of TitleScreen)(game))
        ' The finger that opened the screen does not close it.
        Frames(game, 3)
        Assert.Same(scores, Screen(Of HighScore)(game))
        Assert.Equal(1234L, CType(GetField(scores, "SaveGame"), savegame).LevelScore(1))

        ' A tap where the title's Exit button comes to rest: the title is back and waits.
        Tap(game, 510, 400, 1)
        Dim title As TitleScreen = ToTitle(game)
        Frames(game, 5)
        Assert.Null(Screen(Of HighScore)(game))
        Assert.Same(title, Screen(Of TitleScreen)(game))
        Assert.False(HasExited(game))
    End Sub

End Class
