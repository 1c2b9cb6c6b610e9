Imports System.IO
Imports System.IO.IsolatedStorage
Imports System.Reflection
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Input.Touch
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs Game1 frame by frame as Sub Main joins it, with the touch stand-in, and reaches into the
''' screens' private fields by name.
''' </summary>
Public Module Driver

    Sub New()
        ' The save file goes to isolated storage under XDG_DATA_HOME: a folder of the test run's own.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "jumpnroll-tests-" & Environment.ProcessId.ToString)
        Directory.CreateDirectory(dir)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", dir)
    End Sub

    ''' <summary>
    ''' A new save file that unlocks levels up to Level, with the given best scores.
    ''' </summary>
    Public Sub WriteSave(ByVal Level As Integer, ParamArray Scores() As Long)
        Using store As IsolatedStorageFile = IsolatedStorageFile.GetUserStoreForApplication()
            If store.FileExists("gamedata.txt") Then store.DeleteFile("gamedata.txt")
        End Using
        Dim save As New savegame
        save.SetLevel(Level)
        For i As Integer = 0 To Scores.Length - 1
            save.SetScore(i + 1, Scores(i))
        Next
        save.SaveData()
    End Sub

    Public Function NewGame() As Game1
        Dim game As New Game1()
        game.Components.Add(New TouchScreen(game))
        Return game
    End Function

    ''' <summary>
    ''' True once the game has asked its platform to close the window.
    ''' </summary>
    Public Function HasExited(ByVal game As Game1) As Boolean
        Return CInt(GetField(GetField(game, "Platform"), "_isExiting")) > 0
    End Function

    Public Sub Frames(ByVal game As Game1, ByVal Count As Integer)
        For i As Integer = 1 To Count
            game.RunOneFrame()
        Next
    End Sub

    ''' <summary>
    ''' Runs frames until Check holds, failing after Max frames.
    ''' </summary>
    Public Sub RunUntil(ByVal game As Game1, ByVal Check As Func(Of Boolean), Optional ByVal Max As Integer = 600)
        For i As Integer = 1 To Max
            game.RunOneFrame()
            If Check() Then Exit Sub
        Next
        Assert.Fail("condition not reached in " & Max.ToString & " frames")
    End Sub

    Public Function Screen(Of T)(ByVal game As Game1) As T
        Return game.Components.OfType(Of T)().FirstOrDefault()
    End Function

    ''' <summary>
    ''' A finger down at X, Y for a few frames, then up.
    ''' </summary>
    Public Sub Tap(ByVal game As Game1, ByVal X As Integer, ByVal Y As Integer, Optional ByVal Held As Integer = 3)
        TouchScreen.Touch(TouchLocationState.Pressed, New Vector2(X, Y))
        Frames(game, Held)
        TouchScreen.Touch(TouchLocationState.Released, New Vector2(X, Y))
        Frames(game, 2)
    End Sub

    Public Function GetField(ByVal Item As Object, ByVal Name As String) As Object
        Dim t As Type = Item.GetType()
        While t IsNot Nothing
            Dim f As FieldInfo = t.GetField(Name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
            If f IsNot Nothing Then Return f.GetValue(Item)
            Dim p As PropertyInfo = t.GetProperty(Name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
            If p IsNot Nothing Then Return p.GetValue(Item)
            t = t.BaseType
        End While
        Throw New MissingMemberException(Item.GetType().Name, Name)
    End Function

    Public Sub SetField(ByVal Item As Object, ByVal Name As String, ByVal Value As Object)
        Item.GetType().GetField(Name, BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(Item, Value)
    End Sub

    ''' <summary>
    ''' Title with its buttons risen.
    ''' </summary>
    Public Function ToTitle(ByVal game As Game1) As TitleScreen
        RunUntil(game, Function() Screen(Of TitleScreen)(game) IsNot Nothing AndAlso CType(GetField(Screen(Of TitleScreen)(game), "mEndButton"), Rectangle).Y = 360)
        Return Screen(Of TitleScreen)(game)
    End Function

    ''' <summary>
    ''' Level Level, until GO.
    ''' </summary>
    Public Function PlayLevel(ByVal game As Game1, ByVal Level As Integer, Optional ByVal Save As Boolean = True) As GameRun
        Dim run As GameRun = OpenLevel(game, Level, Save)
        RunUntil(game, Function() GetField(run, "mblnLevelStarted"), 150)
        Return run
    End Function

    ''' <summary>
    ''' From the title's Start through the picker's tile to level Level, before READY; unless Save
    ''' is False, a new save file first unlocks up to Level.
    ''' </summary>
    Public Function OpenLevel(ByVal game As Game1, ByVal Level As Integer, Optional ByVal Save As Boolean = True) As GameRun
        If Save Then WriteSave(Level)
        Dim start As Rectangle = GetField(ToTitle(game), "mStartButton")
        Tap(game, start.Center.X, start.Center.Y)
        RunUntil(game, Function() Screen(Of LevelPicker)(game) IsNot Nothing)
        Tap(game, TileX(Level), TileY(Level), 1)
        RunUntil(game, Function() Screen(Of GameRun)(game) IsNot Nothing)
        Return Screen(Of GameRun)(game)
    End Function

    ''' <summary>
    ''' Centre of the picker's tile for Level: two rows of six 80 pixel tiles.
    ''' </summary>
    Public Function TileX(ByVal Level As Integer) As Integer
        Return 120 + ((Level - 1) Mod 6) * 96 + 40
    End Function

    Public Function TileY(ByVal Level As Integer) As Integer
        Return 80 + ((Level - 1) \ 6) * 96 + 40
    End Function

    ''' <summary>
    ''' The level image's pixels, as GameLevel reads them.
    ''' </summary>
    Public Function LevelPixels(ByVal Level As GameLevel) As Color()
        Return GetField(Level, "mdatLevel")
    End Function

    ''' <summary>
    ''' Puts the ball in the middle of the first tile of colour Tile, the camera three units behind.
    ''' </summary>
    Public Sub PutBallOn(ByVal run As GameRun, ByVal Tile As Color, Optional ByVal Column As Integer = -1)
        Dim level As GameLevel = GetField(run, "Level")
        Dim pixels() As Color = LevelPixels(level)
        Dim i As Integer = 5
        While pixels(i) <> Tile Or (Column >= 0 And i Mod 5 <> Column)
            i += 1
        End While
        Dim ball As ball = GetField(run, "Ball")
        ball.Location = New Vector3(i Mod 5 + 0.5F, 0.3F, i \ 5 + level.RowCount + 0.5F)
        SetField(run, "cLocation", New Vector3(ball.LocationX, 1.5F, ball.LocationZ - 3))
    End Sub

End Module

''' <summary>
''' Each test gets a new Game1. Every screen it ever held is disposed before the game, so none is
''' left for a finalizer once the game has gone.
''' </summary>
Public MustInherit Class GameTest
    Implements IDisposable

    Protected game As Game1 = NewGame()
    Private mScreens As New List(Of IDisposable)

    Public Sub New()
        AddHandler game.Components.ComponentAdded, Sub(sender, e) mScreens.Add(TryCast(e.GameComponent, IDisposable))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each screen As IDisposable In mScreens
            screen?.Dispose()
        Next
        game.Dispose()
    End Sub

End Class
