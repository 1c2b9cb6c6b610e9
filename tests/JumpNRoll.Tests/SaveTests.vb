Imports Xunit

''' <summary>
''' Finishing a level keeps the best scores and the highest unlocked level in the save file.
''' </summary>
Public Class SaveTests
    Inherits GameTest

    <Fact>
    Public Sub FinishingAnEarlierLevelKeepsBestScoreAndLaterLevelsUnlocked()
        WriteSave(5, 99999999)
        Dim run As GameRun = PlayLevel(game, 1, False)
        RunUntil(game, Function() GetField(run, "LevelData").Level = 2, 900)
        Dim save As New savegame
        Assert.Equal(99999999L, save.LevelScore(1))
        Assert.True(save.LevelUnLocked(5))
        Assert.False(save.LevelUnLocked(6))
    End Sub

End Class
