' Draws a heads-up overlay over the game: touch buttons along the bottom of the screen, score,
' countdown and jump counts across the top, and an optional frame rate. Each Update reads touch
' and keyboard input and raises ClickedItem with a KeyType; it also stores the GameTime that the
' Time property needs to work out the remaining seconds. The countdown is kept as a start time
' plus a duration in mTime. While StartTime is False, Update moves that start forward so the
' countdown stays frozen. Draw counts frames and Update turns that count into a rate once per
' second.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Audio
Imports Microsoft.Xna.Framework.Content
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework.Input
Imports Microsoft.Xna.Framework.Media
Imports Microsoft.Xna.Framework.Input.Touch

Public Class overlay
    Inherits DrawableGameComponent
    Dim spriteBatch As SpriteBatch
    Dim mFont As SpriteFont
    ''' <summary>
    ''' Screen areas that both position the button textures and hit-test touches; they are set in
    ''' LoadContent, so touches before that hit nothing.
    ''' </summary>
    Dim mLRectangle As Rectangle
    Dim mRRectangle As Rectangle
    Dim mMRectangle As Rectangle
    Dim mJumpRectangle As Rectangle
    Dim bmpLeft As Texture2D, bmpRight As Texture2D, bmpNothing As Texture2D, bmpJump As Texture2D
    Dim mblnDisplayFrameRate As Boolean = True ' Flag to toggle frame rate
    Dim mintFrameRate As Integer = 0 ' Rate of frame updates.
    Dim mintFrameCounter As Integer = 0 ' Frame counter.
    Dim mtsElapsedTime As TimeSpan = TimeSpan.Zero ' Storage for elapsed time.
    ''' <summary>
    ''' Game time at which the countdown began; Update shifts it while the clock is not started, and
    ''' the Time setter and ResetTime replace it.
    ''' </summary>
    Dim mtmrStartTime As TimeSpan

    ''' <summary>
    ''' Last GameTime passed to Update; Nothing until the first Update, and Draw and Update both
    ''' test that.
    ''' </summary>
    Dim mtmrGameTime As GameTime
    Dim mtmrPauseTime As TimeSpan = TimeSpan.Zero
    Dim mtmrPauseTimeAcc As TimeSpan = TimeSpan.Zero
    Dim mGameRun As IGameProto


    ''' <summary>
    ''' Countdown length in seconds, as given to the Time setter.
    ''' </summary>
    Dim mTime As Single

    Public Event TimeEnded()

#Region "Properties"

    Private mScore As Long = 0
    ''' <summary>
    ''' Type is a KeyType: Left, Right or Jump.
    ''' </summary>
    Public Event ClickedItem(ByVal Type As Integer)
    Public Property Score() As Long
        Get
            Return mScore
        End Get
        Set(ByVal v As Long)
            mScore = v
        End Set
    End Property
    Private mJumps As Integer = 0
    Public Property Jumps() As Integer
        Get
            Return mJumps
        End Get
        Set(ByVal v As Integer)
            mJumps = v
        End Set
    End Property
    Private mStartTime As Boolean = False
    Public Property StartTime() As Boolean
        Get
            Return mStartTime
        End Get
        Set(ByVal v As Boolean)
            mStartTime = v
        End Set
    End Property
    Public Property Time() As Single
        Get
            Dim ret As Single
            Dim pausespan As TimeSpan = mtmrPauseTimeAcc
            If mtmrPauseTime <> TimeSpan.Zero Then
                pausespan += mtmrGameTime.TotalGameTime - mtmrPauseTime
            End If
            ' Remaining seconds equal start plus pauses plus duration minus now; e.g. start 10 s,
            ' duration 60, now 25 s, no pause gives 45.
            ret = ((mtmrStartTime.Ticks + pausespan.Ticks) + (TimeSpan.TicksPerMillisecond * mTime * 1000.0) - mtmrGameTime.TotalGameTime.Ticks) / TimeSpan.TicksPerSecond
            If ret < 0 Then
                ret = 0
                ' Raised on every read once time has run out, and Draw reads this every frame.
                RaiseEvent TimeEnded()
            End If
            Return ret
        End Get
        Set(ByVal value As Single)
            mtmrPauseTime = TimeSpan.Zero
            mtmrPauseTimeAcc = TimeSpan.Zero
            If mtmrGameTime IsNot Nothing Then
                ' Before the first Update there is no game time, so the earlier start stays and
                ' Update replaces it on its first call.
                mtmrStartTime = mtmrGameTime.TotalGameTime
            End If
            mTime = value
        End Set
    End Property
#End Region
    Sub New(ByVal game As Game, ByVal GameRun As IGameProto)
        MyBase.New(game)
        mGameRun = GameRun
    End Sub
    Public Overrides Sub Initialize()

        MyBase.Initialize()
        ' LoadContent() will be called here
    End Sub
    Public Sub ResetTime()
        mtmrStartTime = Nothing
        ' A zero start means the countdown is measured from the beginning of game time.
        mtmrStartTime = New TimeSpan
    End Sub
    Private Sub DrawWord(ByVal strItem As String, ByVal intX As Integer, ByVal intY As Integer, ByVal colour As Color, Optional ByVal Justify As Integer = 0)
        Dim ptLeft As New Vector2(intX, intY)
        'Justify options
        '0 = Left Justify
        '1 = Centre Justify
        '2 = Right Justify
        If Justify > 0 Then
            ' Example: text 100 pixels wide at x=400 starts at 350 when centred or 300 when
            ' right-justified.
            Dim vecSize As Vector2 = mFont.MeasureString(strItem)
            If Justify = 1 Then
                ptLeft.X -= vecSize.X / 2.0F
            Else
                ptLeft.X -= vecSize.X
            End If
        End If
        ' Shadow first, 2 pixels down and right in translucent black, so the coloured text lands
        ' on top.
        spriteBatch.DrawString(mFont, strItem, New Vector2(ptLeft.X + 2, ptLeft.Y + 2), New Color(0, 0, 0, 150))
        spriteBatch.DrawString(mFont, strItem, ptLeft, colour)
    End Sub

    Protected Overrides Sub LoadContent()
        spriteBatch = New SpriteBatch(GraphicsDevice)
        bmpRight = Game.Content.Load(Of Texture2D)("rbutton")
        bmpNothing = Game.Content.Load(Of Texture2D)("nothing")
        bmpLeft = Game.Content.Load(Of Texture2D)("lbutton")
        bmpJump = Game.Content.Load(Of Texture2D)("jump")
        mFont = Game.Content.Load(Of SpriteFont)("motorwerk")

        ' Along the bottom of the screen: Left, Right, the blank middle and Jump at the right edge.
        Dim intTop As Integer = GraphicsDevice.Viewport.Height - bmpLeft.Height
        mLRectangle = New Rectangle(0, intTop, bmpLeft.Width, bmpLeft.Height)
        mRRectangle = New Rectangle(mLRectangle.Right, intTop, bmpRight.Width, bmpRight.Height)
        mJumpRectangle = New Rectangle(GraphicsDevice.Viewport.Width - bmpJump.Width, intTop, bmpJump.Width, bmpJump.Height)
        ' The blank middle stretches to fill the gap; e.g. an 800-wide view with 100-wide left and
        ' right and 120-wide jump gives a 480-wide middle.
        mMRectangle = New Rectangle(mRRectangle.Right, intTop, mJumpRectangle.Left - mRRectangle.Right, bmpNothing.Height)

        MyBase.LoadContent()
    End Sub

    Public Overrides Sub Draw(ByVal gameTime As GameTime)
        Dim renderState As New Helpers.RenderStates()
        ' SpriteBatch changes device states, so the earlier state is recorded here and put back
        ' after End.
        Helpers.RecordRenderState(renderState, GraphicsDevice)

        spriteBatch.Begin()
        spriteBatch.Draw(bmpLeft, mLRectangle, Color.White)
        spriteBatch.Draw(bmpRight, mRRectangle, Color.White)
        spriteBatch.Draw(bmpNothing, mMRectangle, Color.White)
        spriteBatch.Draw(bmpJump, mJumpRectangle, Color.White)

        Dim sngTime As Single = mTime
        ' Before the first Update there is no game time to measure against, so the raw duration is
        ' shown.
        If mtmrGameTime IsNot Nothing Then sngTime = Time
        DrawWord("Score: " & mScore.ToString, 10, 10, Color.White)
        ' Rounded up, so 4.2 seconds left shows as 5 and only a true zero shows 0.
        DrawWord("Time: " & CInt(Math.Ceiling(sngTime)).ToString, GraphicsDevice.Viewport.Width / 2, 10, Color.Yellow, 1)
        DrawWord("Jumps: " & mJumps.ToString, GraphicsDevice.Viewport.Width - 10, 10, Color.White, 2)
        If mblnDisplayFrameRate Then
            ' Counted per Draw and converted to a per-second rate in Update.
            mintFrameCounter += 1
            DrawWord("FPS: " & mintFrameRate.ToString, 10, 45, Color.Gray)
        End If
        spriteBatch.End()

        Helpers.RestoreRenderState(renderState, GraphicsDevice)
        MyBase.Draw(gameTime)
    End Sub
    Public Overrides Sub Update(ByVal gameTime As GameTime)
        Dim tcState As TouchCollection = TouchPanel.GetState()
        Dim kbState As KeyboardState = Keyboard.GetState 'Determine movement
        Dim blnHandled As Boolean = False 'Did we get a button press?
        ' The clock stands still while it is not started: its start moves on with the game. A time
        ' set before the first Update counts from the first Update.
        If Not mStartTime And mtmrGameTime IsNot Nothing Then mtmrStartTime += gameTime.ElapsedGameTime
        If mtmrGameTime Is Nothing Then mtmrStartTime = gameTime.TotalGameTime
        mtmrGameTime = gameTime
        ' Events fire on every frame a touch or key is held, not once per press.
        For Each tLocation As TouchLocation In tcState
            'left was hit
            If IsTouching(tLocation, mLRectangle) Then
                RaiseEvent ClickedItem(KeyType.Left)
                blnHandled = True
            End If
            'RIGHT was hit
            If IsTouching(tLocation, mRRectangle) And Not blnHandled Then
                RaiseEvent ClickedItem(KeyType.Right)
            End If
            'Jump was hit
            If IsTouching(tLocation, mJumpRectangle) Then
                RaiseEvent ClickedItem(KeyType.Jump)
            End If
        Next
        If kbState.IsKeyDown(Keys.Left) Then RaiseEvent ClickedItem(KeyType.Left)
        If kbState.IsKeyDown(Keys.Right) Then RaiseEvent ClickedItem(KeyType.Right)
        If kbState.IsKeyDown(Keys.Space) Then RaiseEvent ClickedItem(KeyType.Jump)


        If mblnDisplayFrameRate Then
            ' Update our elapsed time.
            mtsElapsedTime += gameTime.ElapsedGameTime


            ' Check the elapsed time was greater than one second.
            If mtsElapsedTime > TimeSpan.FromSeconds(1) Then
                ' Keep the rest of the seconds and milliseconds.
                mtsElapsedTime -= TimeSpan.FromSeconds(1)
                ' A second has passed, so update the frame rate and
                ' reset the frame counter.
                mintFrameRate = mintFrameCounter
                mintFrameCounter = 0
            End If
        End If

        MyBase.Update(gameTime)
    End Sub

    Private Function IsTouching(ByRef TouchLocation As TouchLocation, ByRef rect As Rectangle) As Boolean
        ' The touch position is turned into a whole-pixel point before testing it against the
        ' rectangle.
        Return rect.Contains(New Point(TouchLocation.Position.X, TouchLocation.Position.Y))
    End Function


End Class
