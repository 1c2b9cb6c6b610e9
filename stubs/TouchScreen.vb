' Stand-in for the phone's touch screen, a device that MonoGame DesktopGL does not feed: the left
' mouse button becomes one finger on TouchPanel, so the game's own TouchPanel.GetState() calls
' see it. MonoGame takes touches through its internal TouchPanel.AddEvent, reached by reflection.
Imports System.Reflection
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Input
Imports Microsoft.Xna.Framework.Input.Touch

''' <summary>
''' Turns the left mouse button into touches: pressed, moved while held, released.
''' </summary>
Public Class TouchScreen
    Inherits GameComponent

    Private Shared ReadOnly mAddEvent As MethodInfo = GetType(TouchPanel).GetMethod("AddEvent", BindingFlags.Static Or BindingFlags.NonPublic, Nothing, New Type() {GetType(Integer), GetType(TouchLocationState), GetType(Vector2)}, Nothing)
    Private mblnDown As Boolean = False
    Private mLast As Vector2

    Public Sub New(ByVal game As Game)
        MyBase.New(game)
        ' Runs before the screens, so a touch is there in the frame the button goes down.
        UpdateOrder = Integer.MinValue
    End Sub

    ''' <summary>
    ''' Hands one finger event to TouchPanel.
    ''' </summary>
    Public Shared Sub Touch(ByVal State As TouchLocationState, ByVal Position As Vector2)
        mAddEvent.Invoke(Nothing, New Object() {1, State, Position})
    End Sub

    Public Overrides Sub Update(ByVal gameTime As GameTime)
        Dim mouse As MouseState = Input.Mouse.GetState()
        Dim position As New Vector2(mouse.X, mouse.Y)
        Dim down As Boolean = mouse.LeftButton = ButtonState.Pressed

        If down And Not mblnDown Then
            Touch(TouchLocationState.Pressed, position)
        ElseIf down And position <> mLast Then
            Touch(TouchLocationState.Moved, position)
        ElseIf Not down And mblnDown Then
            Touch(TouchLocationState.Released, mLast)
        End If
        mblnDown = down
        mLast = position

        MyBase.Update(gameTime)
    End Sub

End Class
