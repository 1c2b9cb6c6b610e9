''' <summary>
''' Starts the game.
''' </summary>
Public Module Program

    Sub Main()
        Using game As New Game1()
            ' On the desktop the phone's full screen is an 800x480 window, and the mouse is the
            ' finger.
            CType(game.Services.GetService(GetType(Microsoft.Xna.Framework.IGraphicsDeviceManager)), Microsoft.Xna.Framework.GraphicsDeviceManager).IsFullScreen = False
            game.Components.Add(New TouchScreen(game))
            game.Run()
        End Using
    End Sub

End Module
