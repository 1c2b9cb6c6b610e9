Imports Microsoft.Xna.Framework

''' <summary>
''' The overlay's buttons, as it raises them in ClickedItem.
''' </summary>
Public Enum KeyType
    Left = 1
    Right = 2
    Jump = 3
End Enum

Partial Public Class GameRun

    ''' <summary>
    ''' Scenery bars along the rows a bar jumps ahead by.
    ''' </summary>
    Private mBars As New List(Of Claw)

    ''' <summary>
    ''' Loads level intLevel of LevelInfo (1-based, entry 0 is the title's demo), puts the ball and
    ''' the camera at the start of the track and starts READY, SET, GO again. Past the last level
    ''' the title is reloaded.
    ''' </summary>
    Private Sub LoadLevel(ByVal intLevel As Byte)
        If intLevel >= LevelData.LevelCount Then
            RaiseEvent ReloadTitle()
            Exit Sub
        End If

        LevelData.Level = intLevel
        LevelData.LevelEnded = False
        LevelData.TimedOut = False
        LevelData.Direction = 1
        LevelData.SpeedMultiplier = 1.0F
        Level.LoadLevel(LevelData.FileName)

        Controls.StartTime = False
        Controls.Time = LevelData.LevelTime
        Controls.Jumps = LevelData.Jumps

        ' The camera sits 1.5 units above the middle of the track, the ball three units ahead of it
        ' with its 0.3 unit radius resting on the track's top at height 0.
        cLocation = New Vector3(UnitSize * 2.5F, UnitSize * 1.5F, 0)
        Ball.Scale = New Vector3(UnitSize * 0.3F)
        Ball.Location = New Vector3(UnitSize * 2.5F, UnitSize * 0.3F, UnitSize * 3)

        RemoveBars()
        For intRow As Integer = 0 To Level.RowCount - 1
            Dim bar As New Claw(Game, Me, intRow Mod 2 = 0, intRow) With {.DrawOrder = 2}
            mBars.Add(bar)
            Game.Components.Add(bar)
        Next

        mblnLevelStarted = False
    End Sub

    Private Sub RemoveBars()
        For Each bar As Claw In mBars
            Game.Components.Remove(bar)
        Next
        mBars.Clear()
    End Sub

End Class
