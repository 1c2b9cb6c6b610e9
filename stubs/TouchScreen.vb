' Stand-in for the phone's touch screen, a device that MonoGame DesktopGL does not feed: the left
' mouse button becomes one finger on TouchPanel, so the game's own TouchPanel.GetState() calls
' see it. MonoGame takes touches through its internal TouchPanel.AddEvent, reached by reflection.
' The phone's panel holds a lifted finger for one frame; MonoGame's holds it until it is read, so
' this reads the panel once a frame before handing it the frame's touches.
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
    Private Shared mPending As New List(Of TouchLocation)

    Public Sub New(ByVal game As Game)
        MyBase.New(game)
        ' Runs before the screens, so a touch is there in the frame the button goes down.
        UpdateOrder = Integer.MinValue
    End Sub

    ''' <summary>
    ''' Queues one finger event, handed to TouchPanel in the next Update.
    ''' </summary>
    Public Shared Sub Touch(ByVal State As TouchLocationState, ByVal Position As Vector2)
        mPending.Add(New TouchLocation(1, State, Position))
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

        TouchPanel.GetState()
        For Each t As TouchLocation In mPending
            mAddEvent.Invoke(Nothing, New Object() {t.Id, t.State, t.Position})
        Next
        mPending.Clear()

        MyBase.Update(gameTime)
    End Sub

End Class
