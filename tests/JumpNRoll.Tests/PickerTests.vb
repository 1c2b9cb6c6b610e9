Imports Xunit

''' <summary>
''' The level picker, its tiles locked and unlocked by the save file.
''' </summary>
Public Class PickerTests
    Inherits GameTest

    ''' <summary>
    ''' Taps Start at its centre once the title's buttons have risen, then runs frames until a
    ''' LevelPicker component exists.
    ''' </summary>
    Private Function OpenPicker() As LevelPicker
        Dim start As Microsoft.Xna.Framework.Rectangle = GetField(ToTitle(game), "mStartButton")
        Tap(game, start.Center.X, start.Center.Y)
        RunUntil(game, Function() Screen(Of LevelPicker)(game) IsNot Nothing)
        Return Screen(Of LevelPicker)(game)
    End Function

    ''' <summary>
    ''' Reads each tile's private mLocked flag in tile order, so index 0 is level 1.
    ''' </summary>
    Private Function Locked(ByVal picker As LevelPicker) As Boolean()
        Return CType(GetField(picker, "Levels"), LPItem()).Select(Function(item) CBool(GetField(item, "mLocked"))).ToArray()
    End Function

    <Fact>
    Public Sub StartOpensPickerWithSavedTilesLockedTileIgnoresTouchUnlockedTileStartsLevel()
        WriteSave(2)
        Dim picker As LevelPicker = OpenPicker()
        ' WriteSave(2) unlocks levels 1 and 2, so only the first two of the twelve tiles are
        ' unlocked.
        Assert.Equal(New Boolean() {False, False, True, True, True, True, True, True, True, True, True, True}, Locked(picker))

        ' Level 3's tile is locked, so its empty collision rectangle ignores the tap and the
        ' picker stays.
        Tap(game, TileX(3), TileY(3))
        Frames(game, 3)
        Assert.Null(Screen(Of GameRun)(game))
        Assert.Same(picker, Screen(Of LevelPicker)(game))

        ' Tile 2 is unlocked: the picker raises LevelSelected(2) and a GameRun replaces it within
        ' five frames.
        Tap(game, TileX(2), TileY(2))
        RunUntil(game, Function() Screen(Of GameRun)(game) IsNot Nothing, 5)
        Assert.Null(Screen(Of LevelPicker)(game))
        Dim level As Byte = GetField(Screen(Of GameRun)(game), "LevelData").Level
        Assert.Equal(2, level)
    End Sub

End Class
