Imports Xunit

''' <summary>
''' The save file keeps the unlocked level and the best score of each level.
''' </summary>
Public Class SaveTests

    <Fact>
    Public Sub SaveFileKeepsLevelAndBestScores()
        WriteSave(4, 700, 0, 300)
        Dim save As New savegame
        save.SetScore(1, 500)
        save.SetScore(12, 900)
        save.SaveData()

        save = New savegame
        Assert.True(save.LevelUnLocked(4))
        Assert.False(save.LevelUnLocked(5))
        Assert.Equal(700L, save.LevelScore(1))
        Assert.Equal(300L, save.LevelScore(3))
        Assert.Equal(900L, save.LevelScore(12))
    End Sub

End Class
