' Plays three timed overlays: a ready/set/go countdown, a game-over screen that fades to black,
' and an end-of-level bonus tally. ReadyGo, TimeOut and EndOfLevel each set a flag and reset the
' shared mOpStart to zero. Draw then runs the whole sequence and raises StartCompleted,
' TimeoutCompleted or NextLevel at fixed points. Draw reads a zero mOpStart as the first frame of
' a sequence and stamps it with the current total game time. Because all sequences share that
' start time, calling a trigger while another sequence runs also resets the running one's clock.
' Each trigger ignores repeat calls until Draw clears its flag.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Content
Imports Microsoft.Xna.Framework.Graphics

Public Class StartEndStates
    Inherits Microsoft.Xna.Framework.DrawableGameComponent

    Public Event StartCompleted()
    Public Event TimeoutCompleted()
    Public Event NextLevel()

    Private mblnShowReady As Boolean = False
    ''' <summary>
    ''' Guards StartCompleted so it is raised once, even though GO is drawn for a whole second of
    ''' frames.
    ''' </summary>
    Private mblnEventEnded As Boolean = False

    Private mblnShowTimeOut As Boolean = False
    Private mblnEndOfLevel As Boolean = False

    Private mFont As SpriteFont
    Private mFontL As SpriteFont
    Private SpriteBatch As SpriteBatch
    Private mOpStart As TimeSpan

    Private mFadeRect As Texture2D

    ''' <summary>
    ''' TimeOut picks one of these at random as the line shown under GAME OVER.
    ''' </summary>
    Private mDeadMessages As String() = {"Finger to screen interface error?", _
                                          "Wow..... that was..... great :)", _
                                          "At least you're happy in yourself.. right?", _
                                          "It's only a game!", _
                                          "Mission Status : Serious Fail!", _
                                          "The miracle never happened", _
                                          "YEEEEAAAAAAAAAAAAAAAAAAAAAH!", _
                                          "Won't somebody think of the children!", _
                                          "Error 0002921 : You Suck!", _
                                          "Game over man.... GAME OVER!", _
                                          "You win.... at losing!", _
                                          "Yoda says.... Loser you are!", _
                                          "ohhhh noooooooeeeessssss"}
    Private mstrGOMessages As String

    ''' <summary>
    ''' Draw drains Time and Jumps from this overlay and adds the matching points to its Score.
    ''' </summary>
    Private mcntOverLay As overlay

    Public Sub TimeOut()
        If Not mblnShowTimeOut Then
            ' A new Random is made per call. The upper bound of Next is exclusive, so every index
            ' from 0 to Length-1 can be picked.
            Dim rnd As New Random
            mstrGOMessages = mDeadMessages(rnd.Next(0, mDeadMessages.Length))

            mblnShowTimeOut = True
            mblnEventEnded = False
            mOpStart = TimeSpan.Zero
        End If
    End Sub

    Public Sub ReadyGo()
        If Not mblnShowReady Then
            mblnShowReady = True
            mblnEventEnded = False
            mOpStart = TimeSpan.Zero
        End If
    End Sub

    ''' <summary>
    ''' The overlay is only stored here, and the tally runs later in Draw.
    ''' </summary>
    Public Sub EndOfLevel(ByRef cntOverlay As overlay)
        If Not mblnEndOfLevel Then
            mcntOverLay = cntOverlay
            mblnEndOfLevel = True
            mblnEventEnded = False
            mOpStart = TimeSpan.Zero
        End If
    End Sub

    Public Sub New(ByVal game As Game)
        MyBase.New(game)
    End Sub

#Region " Initialize "
    ''' <summary>
    ''' Required for initilalization games 
    ''' components and other none graphical
    ''' content. Similar to the old framework 
    ''' methods InitializeComponent() and Form_Load().
    ''' </summary>
    Public Overrides Sub Initialize()
        MyBase.Initialize()
    End Sub
#End Region

#Region " LoadContent "
    ''' <summary>
    ''' A graphic device has been made so lets
    ''' assiocate the graphical context content
    ''' to that device
    ''' </summary>
    Protected Overrides Sub LoadContent()
        'create the sprite batch object.
        SpriteBatch = New SpriteBatch(GraphicsDevice)

        'Load the fonts that we will use.
        mFont = Me.Game.Content.Load(Of SpriteFont)("motorwerk")
        mFontL = Me.Game.Content.Load(Of SpriteFont)("motorwerklarge")

        MyBase.LoadContent()
    End Sub
#End Region

    Public Overrides Sub Draw(ByVal gameTime As Microsoft.Xna.Framework.GameTime)
        ' These Static locals keep their values between Draw calls on this instance. They are
        ' reset on the first frame of each end-of-level sequence.
        Static intTimeBonus As Single = 0
        Static intJumpBonus As Single = 0
        Static tspNextLevel As TimeSpan = TimeSpan.Zero
        Static tspBonusEnd As TimeSpan = TimeSpan.Zero
        Static tspNextJump As TimeSpan = TimeSpan.Zero

        'Save the current rendering state and restore
        'before the next frame in the drawing. This will
        'make sure that the XNA game renders correctly in
        'this component child of the partent game.
        Dim renderState As New Helpers.RenderStates()

        'Record the render state of the XNA game so that we can
        'restore the render settings after the component draws its
        'game elements.
        Helpers.RecordRenderState(renderState, GraphicsDevice)

        If mblnShowReady Then
            If mOpStart = TimeSpan.Zero Then mOpStart = gameTime.TotalGameTime
            Dim tspElapsed As TimeSpan = gameTime.TotalGameTime - mOpStart
            Dim tsElapsed = tspElapsed.TotalSeconds
            ' Countdown timeline: nothing until 1 s, READY from 1 to 2 s, SET from 2 to 3 s, and
            ' GO from 3 to 4 s with StartCompleted raised on its first frame. The sequence ends at
            ' 4 s.
            If tsElapsed >= 1 And tsElapsed < 2 Then
                Me.SpriteBatch.Begin()
                DrawWord(mFontL, "READY", GraphicsDevice.Viewport.Width / 2, GraphicsDevice.Viewport.Height / 2 - 50, Microsoft.Xna.Framework.Color.White, 1)
                Me.SpriteBatch.End()
            End If
            If tsElapsed >= 2 And tsElapsed < 3 Then
                Me.SpriteBatch.Begin()
                DrawWord(mFontL, "SET", GraphicsDevice.Viewport.Width / 2, GraphicsDevice.Viewport.Height / 2 - 50, New Color(255, 255, 150), 1)
                Me.SpriteBatch.End()
            End If
            If tsElapsed >= 3 And tsElapsed < 4 Then
                If Not mblnEventEnded Then
                    mblnEventEnded = True
                    RaiseEvent StartCompleted()
                End If
                Me.SpriteBatch.Begin()
                DrawWord(mFontL, "GO", GraphicsDevice.Viewport.Width / 2, GraphicsDevice.Viewport.Height / 2 - 50, Microsoft.Xna.Framework.Color.Yellow, 1)
                Me.SpriteBatch.End()
            End If
            If tsElapsed >= 4 Then mblnShowReady = False
        End If

        If mblnShowTimeOut Then
            If mOpStart = TimeSpan.Zero Then
                mOpStart = gameTime.TotalGameTime
                If mFadeRect IsNot Nothing Then mFadeRect.Dispose()
                ' A viewport-sized texture is rebuilt each time a game over starts, and any
                ' earlier one is disposed first.
                mFadeRect = New Texture2D(GraphicsDevice, GraphicsDevice.Viewport.Width, GraphicsDevice.Viewport.Height)
                ' One colour per pixel, for example 384000 black entries for an 800x480 viewport.
                Dim color((mFadeRect.Width * mFadeRect.Height) - 1) As Microsoft.Xna.Framework.Color
                Dim i As Int32
                For i = 0 To color.Length - 1
                    color(i) = Microsoft.Xna.Framework.Color.Black
                Next
                mFadeRect.SetData(color)
            End If
            Dim tspElapsed As TimeSpan = gameTime.TotalGameTime - mOpStart
            Dim tsElapsed = tspElapsed.TotalSeconds
            Dim tsmElapsed = tspElapsed.TotalMilliseconds

            ' Elapsed is exactly 0 on the stamping frame, so the text first appears on the next
            ' frame. The sequence ends at 7 s, well before 30.
            If tsElapsed > 0 And tsElapsed < 30 Then
                Me.SpriteBatch.Begin()
                DrawWord(mFontL, "GAME OVER", GraphicsDevice.Viewport.Width / 2, GraphicsDevice.Viewport.Height / 2 - 60, New Color(150, 150, 255), 1)
                DrawWord(mFont, mstrGOMessages, GraphicsDevice.Viewport.Width / 2, GraphicsDevice.Viewport.Height / 2, Microsoft.Xna.Framework.Color.Yellow, 1)
                Me.SpriteBatch.End()
            End If
            If tsElapsed > 5 Then
                ' Opacity rises by 0.1275 per millisecond after 5 s: 128 at 6 s and 255 at 7 s.
                ' The cap only trims overshoot from a late frame.
                Dim intOpa As Int32 = (0.1275 * (tsmElapsed - 5000))
                If intOpa > 255 Then intOpa = 255
                Me.SpriteBatch.Begin()
                ' Tinting black texels with (255,255,255,a) leaves only the alpha, so the screen
                ' darkens toward black as intOpa grows.
                Me.SpriteBatch.Draw(mFadeRect, New Vector2(0, 0), New Color(255, 255, 255, intOpa))
                Me.SpriteBatch.End()
            End If
            ' Clearing the flag in the same frame means TimeoutCompleted is raised once.
            If tsElapsed > 7 Then
                RaiseEvent TimeoutCompleted()
                mblnShowTimeOut = False
            End If
        End If

        ' Tally timeline: the message appears after 1 s. From 2 s, each frame moves 0.1 of
        ' remaining time into 100 points, so the rate follows the frame rate. Once time is gone,
        ' two seconds pass and then each jump pays 1000 points every 400 ms. When no jumps are
        ' left, NextLevel follows two seconds later.
        If mblnEndOfLevel Then
            If mOpStart = TimeSpan.Zero Then
                mOpStart = gameTime.TotalGameTime
                intTimeBonus = 0
                intJumpBonus = 0
                tspBonusEnd = TimeSpan.Zero
                tspNextLevel = TimeSpan.Zero
                tspNextJump = TimeSpan.Zero
            End If
            Dim tspElapsed As TimeSpan = gameTime.TotalGameTime - mOpStart
            Dim tsElapsed = tspElapsed.TotalSeconds
            Me.SpriteBatch.Begin()

            If tsElapsed > 1 Then DrawWord(mFont, "Cheer up... you made it for the bonus!", GraphicsDevice.Viewport.Width / 2, 100, New Color(200, 200, 255), 1)
            If tsElapsed > 2 Then
                ' Remaining time of 3.0 takes about thirty frames and adds about 3000 points.
                If mcntOverLay.Time > 0 Then
                    mcntOverLay.Time -= 0.1F
                    intTimeBonus += 1
                    mcntOverLay.Score += 100
                End If
                ' The zero test sets the two-second pause only once. The clamp removes a small
                ' negative left by the last subtraction.
                If mcntOverLay.Time <= 0 And tspBonusEnd = TimeSpan.Zero Then
                    mcntOverLay.Time = 0
                    tspBonusEnd = gameTime.TotalGameTime + TimeSpan.FromSeconds(2)
                End If
                DrawWord(mFont, "Time Bonus * 100 : " & intTimeBonus.ToString, GraphicsDevice.Viewport.Width / 2, 150, Microsoft.Xna.Framework.Color.Yellow, 1)

                If gameTime.TotalGameTime > tspBonusEnd And tspBonusEnd <> TimeSpan.Zero Then
                    'test for jumps
                    DrawWord(mFont, "Jump Bonus * 1000 : " & intJumpBonus.ToString, GraphicsDevice.Viewport.Width / 2, 200, Microsoft.Xna.Framework.Color.Yellow, 1)
                    If mcntOverLay.Jumps > 0 Then
                        ' tspNextJump starts at zero, so the first jump is paid at once.
                        If gameTime.TotalGameTime > tspNextJump Then
                            intJumpBonus += 1
                            mcntOverLay.Jumps -= 1
                            mcntOverLay.Score += 1000
                            tspNextJump = gameTime.TotalGameTime + TimeSpan.FromMilliseconds(400)
                        End If
                    Else
                        If tspNextLevel = TimeSpan.Zero Then
                            tspNextLevel = gameTime.TotalGameTime + TimeSpan.FromSeconds(2)
                        End If
                    End If
                End If
            End If

            Me.SpriteBatch.End()

            ' This check sits after End because raising NextLevel draws nothing. It stays false
            ' until the jumps are exhausted.
            If gameTime.TotalGameTime > tspNextLevel And tspNextLevel <> TimeSpan.Zero Then
                RaiseEvent NextLevel()
                mblnEndOfLevel = False
            End If
        End If

        'Set the render state to values used before any components
        '(this allows all 2D XNA games to work together with little
        ' concern for renderstate issues between"screens" that
        ' are components).
        Helpers.RestoreRenderState(renderState, GraphicsDevice)

        'Call the parent method
        MyBase.Draw(gameTime)
    End Sub

#Region " UnloadContent "
    ''' <summary>
    ''' UnaLoad any graphical contant used by
    ''' the game here ie anything assigned in
    ''' the LoadContent() method
    ''' </summary>
    Protected Overrides Sub UnloadContent()
        'get rid of any resources we no longer need.
        mFont = Nothing
        mFontL = Nothing

        MyBase.UnloadContent()
    End Sub
#End Region


    Public Overrides Sub Update(ByVal gameTime As Microsoft.Xna.Framework.GameTime)
        'here hou would put code that updates this gamecommpon
        'ie AI or any other game Logic code here

        'call base method to stop this method being broken and providing base level functionality

        MyBase.Update(gameTime)
    End Sub

    ''' <summary>
    ''' Justify 0 draws from intX, 1 centres on intX, and any other value right-aligns at intX.
    ''' Callers pass Double positions, which round to Int32 on the way in. A translucent black copy
    ''' offset by 3 pixels is drawn first as a shadow. The caller must have SpriteBatch between
    ''' Begin and End.
    ''' </summary>
    Private Sub DrawWord(ByVal font As SpriteFont, ByVal strItem As String, ByVal intX As Int32, ByVal intY As Int32, ByVal colour As Microsoft.Xna.Framework.Color, Optional ByVal Justify As Int32 = 0)

        Dim v As New Microsoft.Xna.Framework.Vector2(intX, intY)
        If Justify > 0 Then
            Dim vecSize As Microsoft.Xna.Framework.Vector2 = font.MeasureString(strItem)
            If Justify = 1 Then
                v.X -= (vecSize.X / 2)
            Else
                v.X -= vecSize.X
            End If
        End If

        Me.SpriteBatch.DrawString(font, strItem, New Vector2(v.X + 3, v.Y + 3), New Microsoft.Xna.Framework.Color(0, 0, 0, 150))
        Me.SpriteBatch.DrawString(font, strItem, v, colour)

    End Sub

End Class
