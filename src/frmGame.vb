''' <summary>
''' Runs a falling-block puzzle game inside one Windows Forms window, driving its own frame loop
''' from Main, which Load enters and stays in until closing; Delay keeps menus, keys and painting
''' alive by pumping events while it waits. Board is a 21 by 21 grid of Block objects in which
''' columns 0 to 10 are the playfield and columns 11 to 20 hold inactive grey blocks that act as the
''' right wall and are drawn as the side panel. The falling piece sits on Board as active blocks
''' that PlayerPiece erases, tests and redraws each game frame, locking them as inactive blocks when
''' they no longer fit. Flags such as GameOver, InitNewgame, CheckRows, DestructingRow, DoingBonus
''' and Paused choose what each pass of Main does, and the menu handlers work mostly by setting
''' them. All drawing goes into an off-screen bitmap that PlayField_Paint copies to the screen after
''' each Invalidate, and settings and the top five scores are kept in text files in the current
''' directory.
''' </summary>
Public Class frmGame
#Region "Initialization"
    'Windows API definitions
    Private Declare Function GetAsyncKeyState Lib "user32" (ByVal vkey As Integer) As Short
    ''' <summary>
    ''' timeGetTime gives milliseconds from the system's multimedia timer; every timed loop
    ''' subtracts a saved start value from it, and InitDelay's timeBeginPeriod(1) lets it step in
    ''' single milliseconds.
    ''' </summary>
    Private Declare Function timeGetTime Lib "winmm.dll" () As Integer
    Private Declare Function timeBeginPeriod Lib "winmm.dll" (ByVal uPeriod As Integer) As Integer
    ''' <summary>
    ''' The DEVMODE argument is passed ByRef so EnumDisplaySettings can fill it in place;
    ''' ChangeScrnRes zeroes it and sets dmSize before the call, as the API requires.
    ''' </summary>
    Private Declare Function EnumDisplaySettings Lib "user32" Alias "EnumDisplaySettingsA" (ByVal lpszDeviceName As Integer, ByVal iModeNum As Integer, ByRef lpDevMode As DEVMODE) As Boolean
    Private Declare Function ChangeDisplaySettings Lib "user32" Alias "ChangeDisplaySettingsA" (ByRef lpDevMode As DEVMODE, ByVal dwflags As Integer) As Integer
    Private Const ENUM_CURRENT_SETTINGS As Integer = -1
    Private Const CCDEVICENAME As Int16 = 32
    Private Const CCFORMNAME As Int16 = 32
    ''' <summary>
    ''' These DM_ flags go into dmFields to tell ChangeDisplaySettings which DEVMODE members to
    ''' apply; ChangeScrnRes sets only the width and height ones.
    ''' </summary>
    Private Const DM_BITSPERPEL As Integer = &H60000
    Private Const DM_PELSWIDTH As Integer = &H80000
    Private Const DM_PELSHEIGHT As Integer = &H100000
    Private Const DM_DISPLAYFREQUENCY As Integer = &H400000

    'Declare Structure of DEVMODE
    Private Structure DEVMODE
        ''' <summary>
        ''' The structure must match the Win32 ANSI DEVMODE member for member: the two names are
        ''' marshalled as inline 32-character buffers (the CCDEVICENAME and CCFORMNAME sizes), so
        ''' every later field lands at the offset the API expects, and adding, removing or resizing
        ''' a member breaks both display calls.
        ''' </summary>
        <VBFixedString(CCDEVICENAME), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=CCDEVICENAME)> Public dmDeviceName As String
        Public dmSpecVersion As Int16
        Public dmDriverVersion As Int16
        Public dmSize As Int16
        Public dmDriverExtra As Int16
        Public dmFields As Int32
        Public dmOrientation As Int16
        Public dmPaperSize As Int16
        Public dmPaperLength As Int16
        Public dmPaperWidth As Int16
        Public dmScale As Int16
        Public dmCopies As Int16
        Public dmDefaultSource As Int16
        Public dmPrintQuality As Int16
        Public dmColor As Int16
        Public dmDuplex As Int16
        Public dmYResolution As Int16
        Public dmTTOption As Int16
        Public dmCollate As Int16
        <VBFixedString(CCFORMNAME), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=CCFORMNAME)> Public dmFormName As String
        Public dmUnusedPadding As Int16
        Public dmBitsPerPel As Int32
        Public dmPelsWidth As Int32
        Public dmPelsHeight As Int32
        Public dmDisplayFlags As Int32
        Public dmDisplayFrequency As Int32
    End Structure

    'Screen Bitmaps & Graphics
    Private ScrnBufferBmp As Bitmap
    ''' <summary>
    ''' Back buffer of 505 by 540 pixels that almost every drawing routine targets; PlayField_Paint
    ''' copies it to the screen, so nothing appears until PlayField is invalidated and events are
    ''' pumped.
    ''' </summary>
    Private GraphicsBuffer As Graphics

    ''' <summary>
    ''' Snapshot of the back buffer taken by FlashText and copied back between flashes, so the
    ''' flashing text disappears without redrawing the scene.
    ''' </summary>
    Private oScrnBufferBmp As Bitmap
    Private oGraphicsBuffer As Graphics

    ''' <summary>
    ''' Side panel image holding the grey wall blocks, drawn once per game or level by InitInfoArea
    ''' and tiled into the back buffer by DrawInfoArea on every render.
    ''' </summary>
    Private InfoAreaBmp As Bitmap
    Private InfoGraphics As Graphics

    'Game Sprites
    Private Blocks As Bitmap
    Private Cloud As Bitmap
    Private Ballon As Bitmap
    Private Plane As Bitmap
    Private Glider As Bitmap

    ''' <summary>
    ''' TitleX and TitleY are paired by index and list the 47 board cells that spell the title;
    ''' Title keeps background blocks off these cells and later brightens all of them, so both
    ''' arrays need the length its 0 to 46 loops expect.
    ''' </summary>
    Private TitleX() As Integer = {0, 1, 2, 1, 1, 1, 1, 5, 6, 5, 6, 5, 6, 4, _
        4, 4, 4, 4, 8, 9, 10, 9, 9, 9, 9, 12, 12, 12, 12, _
        12, 13, 13, 14, 14, 14, 16, 16, 16, 16, 16, 19, 20, 18, 19, _
        20, 18, 19}

    Private TitleY() As Integer = {3, 3, 3, 4, 5, 6, 7, 3, 3, 5, 5, 7, 7, 3, _
    4, 5, 6, 7, 3, 3, 3, 4, 5, 6, 7, 3, 4, 5, 6, _
    7, 3, 5, 4, 6, 7, 3, 7, 4, 5, 6, 3, 3, 4, 5, 6, _
    7, 7}

    ''' <summary>
    ''' The six TitleL pairs split those same 47 cells into groups of 7, 11, 7, 10, 5 and 7, which
    ''' Title reveals one cell per frame, taking from each group in turn; the group sizes must match
    ''' the Rnd ranges in Title's Select Case.
    ''' </summary>
    Private TitleL1X() As Integer = {0, 1, 2, 1, 1, 1, 1}
    Private TitleL1Y() As Integer = {3, 3, 3, 4, 5, 6, 7}

    Private TitleL2X() As Integer = {5, 6, 5, 6, 5, 6, 4, _
            4, 4, 4, 4}
    Private TitleL2Y() As Integer = {3, 3, 5, 5, 7, 7, 3, _
    4, 5, 6, 7}

    Private TitleL3X() As Integer = {8, 9, 10, 9, 9, 9, 9}
    Private TitleL3Y() As Integer = {3, 3, 3, 4, 5, 6, 7}

    Private TitleL4X() As Integer = {12, 12, 12, 12, 12, 13, 13, 14, 14, 14}
    Private TitleL4Y() As Integer = {3, 4, 5, 6, 7, 3, 5, 4, 6, 7}

    Private TitleL5X() As Integer = {16, 16, 16, 16, 16}
    Private TitleL5Y() As Integer = {3, 7, 4, 5, 6}

    Private TitleL6X() As Integer = {19, 20, 18, 19, 20, 18, 19}
    Private TitleL6Y() As Integer = {3, 3, 4, 5, 6, 7, 7}

    'Gameplay
    Private Board(20, 20) As Block
    ''' <summary>
    ''' PieceData(shape, x, y) is 1 where a shape fills that cell of its 4 by 4 grid; LoadPieceData
    ''' fills shapes 0 to 14, and every shape has a filled cell in grid column 0, so PlayerX is also
    ''' the piece's leftmost board column.
    ''' </summary>
    Private PieceData(15, 4, 4) As Integer

    ''' <summary>
    ''' PieceInUse is the piece type from 0 to 5 and selects the rotation rule; PieceIndex is the
    ''' current shape in PieceData, starting at GetPieceStartingIndex(PieceInUse).
    ''' </summary>
    Private PieceInUse As Integer
    Private PieceIndex As Integer
    Private NextPiece As Integer
    Private PieceColor As Integer
    Private NextPieceColor As Integer
    ''' <summary>
    ''' Board column and row of the top-left cell of the piece's 4 by 4 grid; a new piece always
    ''' appears at column 5, row 0.
    ''' </summary>
    Private PlayerX As Integer
    Private PlayerY As Integer
    Private PrevPlayerX As Integer
    Private PrevPlayerY As Integer
    Private PrevPieceIndex As Integer
    Private PreRotateIndex As Integer
    ''' <summary>
    ''' Frames since the piece last fell a row; Main moves the piece down when it reaches GameSpeed,
    ''' and a Down key press or a new piece resets it to 0.
    ''' </summary>
    Private ShiftPieceDown As Integer
    ''' <summary>
    ''' RowsCleared counts rows removed in the current clearing pass for the multi-row bonus;
    ''' TotalRowCleared counts rows this level against LevelQuota.
    ''' </summary>
    Private RowsCleared As Integer
    Private Score As Integer
    Private Level As Integer
    Private GameSpeed As Integer
    Private TotalRowCleared As Integer
    Private EndOfLevelBonus As Integer
    ''' <summary>
    ''' Board row being faded by DestructRow; set by CheckCompletedRows together with
    ''' DestructingRow.
    ''' </summary>
    Private RowToDestruct As Integer
    Private BonusPts As Integer
    Private MoveLeft As Boolean
    Private MoveRight As Boolean
    Private MoveDown As Boolean
    Private Rotate As Boolean
    Private PlayRotateSnd As Boolean
    Private Paused As Boolean
    ''' <summary>
    ''' Starts True so the first pass of Main shows the title and high scores instead of starting
    ''' play.
    ''' </summary>
    Private GameOver As Boolean = True
    ''' <summary>
    ''' Set by the New menu item; Delay, Title and ShowHighScores poll it to cut their animations
    ''' short, and Main clears it after resetting the game.
    ''' </summary>
    Private InitNewgame As Boolean
    ''' <summary>
    ''' Cleared by the first FormClosing; Delay, Title and ShowHighScores check it so Main can
    ''' unwind and end.
    ''' </summary>
    Private AppRunning As Boolean = True
    ''' <summary>
    ''' Rotate latch: Up or Space rotates once, and rotation stays blocked until a frame in which
    ''' none of the five scanned keys is down.
    ''' </summary>
    Private AllowRotate As Boolean = True
    ''' <summary>
    ''' Main checks DoingBonus, then DestructingRow, then CheckRows; only when all three are False
    ''' does it read input and move the piece.
    ''' </summary>
    Private CheckRows As Boolean
    Private DestructingRow As Boolean
    Private DoingBonus As Boolean

    ''' <summary>
    ''' Seeded from the clock and used only through GetRandomNumber; the effects, the title and the
    ''' block removal use VB's own Rnd instead.
    ''' </summary>
    Private objRandom As New Random(CInt(DateTime.Now.Ticks Mod Integer.MaxValue))
    ''' <summary>
    ''' Captured when the form is created, before any display change, so Window Mode and closing can
    ''' restore the original resolution.
    ''' </summary>
    Private ScrnRes As Size = SystemInformation.PrimaryMonitorSize
    ''' <summary>
    ''' An ImageAttributes with no adjustments, passed to the DrawImage overloads that take a source
    ''' rectangle and need an attributes argument.
    ''' </summary>
    Private ImageAttributes As New Imaging.ImageAttributes

    'Increase Game Speed Accordingly
    Private LevelSpeed() As Integer = {12, 11, 10, 9, 8, 8, 7, 7, 6, 5}

    'Number of Rows Cleared to Reach Level X
    Private LevelQuota() As Integer = {5, 10, 20, 25, 30, 35, 40, 45, 75, 100}
    ''' <summary>
    ''' Rain(i, 0) and Rain(i, 1) are a drop's x and y, Rain(i, 2) its streak length; rows 0 to 49
    ''' are used.
    ''' </summary>
    Public Rain(50, 2) As Integer
    ''' <summary>
    ''' Bubbles(i, ...) holds start x, sway size, phase, current y, rise per frame and a colour
    ''' choice for each of bubbles 0 to 49.
    ''' </summary>
    Public Bubbles(50, 5) As Single
    ''' <summary>
    ''' Shared, and read by CheckForNewHighScore after the name-entry dialog closes.
    ''' </summary>
    Public Shared PlayerName As String

    ''' <summary>
    ''' Kept in descending score order at indexes 0 to 4, which CheckForNewHighScore relies on when
    ''' inserting; LoadScoreTable and SaveHighScores use those five as well.
    ''' </summary>
    Private Top5PlayerName(5) As String
    Private Top5PlayerScore(5) As Integer

    'Sound Effects
    Private SndClear As New SndEffects("Clear.wav")
    ''' <summary>
    ''' Each use below calls Open on the effect before PlayEffect, and plays only when the Play
    ''' Sounds item is checked.
    ''' </summary>
    Private SndRotate As New SndEffects("Rotate.wav")
    Private SndDrop As New SndEffects("Drop.wav")
    Private SndBonus As New SndEffects("Bonus.wav")
    Private SndLock As New SndEffects("Lock.wav")
    ''' <summary>
    ''' BkMusic1 plays on the title screens; BkMusic2 to BkMusic4 rotate across levels as chosen in
    ''' InitNextLevel.
    ''' </summary>
    Private BkMusic1 As New System.Media.SoundPlayer(My.Resources.Music_01)
    Private BkMusic2 As New System.Media.SoundPlayer(My.Resources.Music_02)
    Private BkMusic3 As New System.Media.SoundPlayer(My.Resources.Music_03)
    Private BkMusic4 As New System.Media.SoundPlayer(My.Resources.Music_04)

#End Region

#Region "Game Engine"
    ''' <summary>
    ''' Prepares sprites and the three drawing buffers, loads saved scores, settings and piece
    ''' shapes, then calls Main, which does not return until the program is closing; the Load
    ''' handler therefore stays on the stack for the whole run.
    ''' </summary>
    Private Sub frmGame_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Enable Double Buffer
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)

        'Load Sprites
        Blocks = My.Resources.Blocks
        Cloud = My.Resources.Cloud
        Ballon = My.Resources.Ballons
        Plane = My.Resources.Planes
        Glider = My.Resources.Glider

        'Make Bkgrounds Transparent
        Blocks.MakeTransparent(Color.White)
        Cloud.MakeTransparent(Color.White)
        Ballon.MakeTransparent(Color.White)
        Plane.MakeTransparent(Color.White)
        Glider.MakeTransparent(Color.White)

        'Create GDI+ Render Buffer
        ScrnBufferBmp = New Bitmap(505, 540, Me.CreateGraphics)
        GraphicsBuffer = Graphics.FromImage(ScrnBufferBmp)

        oScrnBufferBmp = New Bitmap(505, 540, Me.CreateGraphics)
        oGraphicsBuffer = Graphics.FromImage(oScrnBufferBmp)

        InfoAreaBmp = New Bitmap(256, 540, Me.CreateGraphics)
        InfoGraphics = Graphics.FromImage(InfoAreaBmp)

        ' The form has to be shown and painted here because Load stays inside Main from this point
        ' on. Delay's DoEvents then keeps menus and painting working. Hide first, as Mono already
        ' marks the form visible during Load, which would make Show do nothing.
        Me.Hide()
        Me.Show()
        Me.Refresh()

        'Start Background Music
        If MenuSettingsPlayMusic.Checked = True Then
            BkMusic1.PlayLooping()
        End If

        'Init Game
        LoadScoreTable()
        ' LoadConfig applies the saved menu checks only here, so the music choice just above used
        ' the menu's initial state. LoadPieceData must run before Main because every piece move
        ' reads PieceData.
        LoadConfig()
        LoadPieceData()
        InitDelay()
        InitEffects()

        'Enter Program Loop Until User Exits
        Main()
    End Sub

    ''' <summary>
    ''' Runs one pass per frame: the title and high score screens while GameOver is set, a full
    ''' reset when InitNewgame is set, and otherwise one game frame of about 75 ms. Nested calls
    ''' such as ShowLevelCompleted and FlashText can hold a single pass for seconds.
    ''' </summary>
    Public Sub Main()
        ' The loop ends when FormClosing clears AppRunning; Delay and the title animations also
        ' return early on that flag so the pass finishes quickly.
        Do While AppRunning
            'Check For Game Over Condition, Display High Scores
            If GameOver Then
                ' Title and ShowHighScores block for many seconds but return as soon as New Game
                ' or closing is requested; the wipe and board clear run either way, so the next
                ' pass starts from an empty board.
                Title()
                ShowHighScores()
                WipeGraphicsBuffer()
                DelAllSpriteInstances()
            ElseIf InitNewgame Then
                'Reset Game Variables, Draw Objects/Background, Start Music !
                WipeGraphicsBuffer()
                DelAllSpriteInstances()
                InitInfoArea()
                InitEffects()
                ' Two pieces and two colours are drawn so the preview has a next piece from the
                ' first frame.
                PieceInUse = FetchNewPiece()
                NextPiece = FetchNewPiece()
                PieceIndex = GetPieceStartingIndex(PieceInUse)
                NextPieceColor = FetchNewPieceColor()
                PieceColor = FetchNewPieceColor()
                PlayerX = 5
                PlayerY = 0
                Score = 0
                Level = 1
                GameSpeed = LevelSpeed(0)
                TotalRowCleared = 0
                ShiftPieceDown = 0
                InitNewgame = False
                MenuPause.Enabled = True
                If MenuSettingsPlayMusic.Checked Then
                    BkMusic2.PlayLooping()
                End If

            Else
                ' Frame start time, read by GetTimeTaken at the end of the frame.
                StartmS = timeGetTime()
                If Not DoingBonus Then
                    If Not DestructingRow Then
                        If Not CheckRows Then
                            ' LevelHandler runs first so a level change takes effect before this
                            ' frame's input.
                            LevelHandler()
                            ScanKeyboard()
                            ProcessPlayerInput()
                            'Validate Drop Piece
                            PlayerY = PlayerY + (PlayerY > PrevPlayerY + 1) * 2

                            ' In the drop check just before this, a True comparison converts to
                            ' -1. So PlayerY drops back 2 when the piece is more than one row
                            ' below where it was last drawn. Example: PrevPlayerY 4 and PlayerY 6
                            ' give 6 + (-1 * 2) = 4.
                            If Not GameOver Then
                                ' PlayerPiece erases the piece from where it was drawn, then
                                ' either redraws it at PlayerX and PlayerY or locks it and brings
                                ' in the next piece.
                                PlayerPiece()
                            End If
                        Else
                            CheckCompletedRows()
                        End If
                    Else
                        DestructRow(RowToDestruct)
                    End If
                End If

                ' This gravity counter runs on every game frame, whichever of the modes above
                ' handled it.
                ShiftPieceDown = ShiftPieceDown + 1
                ' GameSpeed comes from LevelSpeed: 12 frames at level 1, about 0.9 s per row at 75
                ' ms a frame, down to 5 frames at level 10, about 0.4 s.
                If ShiftPieceDown = GameSpeed Then
                    PlayerY = PlayerY + 1
                    ShiftPieceDown = 0
                End If

                If Not GameOver Then
                    'Render Main Scene
                    RenderMain(True)
                End If

                'Delay Main Loop
                DelaymS = 75 - GetTimeTaken()
                ' Clamps the wait using True as -1: a result below 1 becomes DelaymS - DelaymS + 1
                ' = 1, any other result gains 1. Example: a frame that took 20 ms gives 55, then
                ' 56; one that took 90 ms gives -15, then 1.
                DelaymS = DelaymS + (DelaymS < 1) * DelaymS + 1
                Delay(DelaymS)
            End If

            'Has User Paused Game ?
            Do While Paused
                ' Each FlashText call pumps events through Delay, so the Pause item and closing,
                ' both of which clear Paused, can end this loop.
                FlashText(50, 245, 3, "PAUSED", 2, 25, FontStyle.Bold Or FontStyle.Italic, Brushes.Red, Brushes.Black)
            Loop
        Loop

        ' Second close request: FormClosing now sees AppRunning False and lets the window close.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Writes a shape into Board with its top-left grid cell at (x, y), creating a new Block per
    ''' filled cell and drawing each straight into the back buffer. Color 1 to 7 picks the sprite
    ''' colour, matching FetchNewPieceColor. Active True marks a falling piece, which
    ''' AreBlocksAdjacent ignores; False marks locked or preview blocks that count as obstacles.
    ''' </summary>
    Public Sub CreatePiece(ByVal x As Integer, ByVal y As Integer, ByVal Piece As Integer, ByVal Color As Integer, ByVal Active As Boolean, ByVal InfoAreaBlock As Boolean)
        Dim j As Integer
        Dim i As Integer

        For j = 0 To 3
            For i = 0 To 3
                If PieceData(Piece, i, j) = 1 Then
                    ' Cells are filled row by row; when one is already taken and InfoAreaBlock is
                    ' False the method stops there, keeping the cells it has already written. The
                    ' preview passes True so its blocks can replace the grey panel blocks.
                    If Not Board(i + x, j + y) Is Nothing Then
                        If InfoAreaBlock = False Then
                            Exit Sub
                        End If
                    End If
                    Select Case Color
                        Case 1
                            Board(i + x, j + y) = New Block(Blocks, "Cyan", Active)
                        Case 2
                            Board(i + x, j + y) = New Block(Blocks, "Green", Active)
                        Case 3
                            Board(i + x, j + y) = New Block(Blocks, "Orange", Active)
                        Case 4
                            Board(i + x, j + y) = New Block(Blocks, "Red", Active)
                        Case 5
                            Board(i + x, j + y) = New Block(Blocks, "White", Active)
                        Case 6
                            Board(i + x, j + y) = New Block(Blocks, "Yellow", Active)
                        Case 7
                            Board(i + x, j + y) = New Block(Blocks, "Purple", Active)
                    End Select
                    ' Drawing here lets the piece show without waiting for RenderMain to redraw
                    ' the board.
                    Board(i + x, j + y).DrawSprite(GraphicsBuffer, i + x, j + y)
                End If
            Next i
        Next j
    End Sub

    ''' <summary>
    ''' The falling piece lives on the board as active blocks and is erased and redrawn every frame.
    ''' PrevPlayerX, PrevPlayerY and PrevPieceIndex record what was last drawn so it can be erased.
    ''' Only the bottom row is checked here: the left edge is held by ProcessPlayerInput and the
    ''' right edge by the wall columns.
    ''' </summary>
    Public Sub PlayerPiece()
        Dim i As Integer
        Dim j As Integer

        'Remove Player Piece From Its Previous Position
        For j = 0 To 3
            For i = 0 To 3
                ' Erasing uses PrevPieceIndex rather than PieceIndex, so a rotation made this
                ' frame still removes the old shape's cells.
                If Me.PieceData(PrevPieceIndex, i, j) = 1 Then
                    If Not Board(i + PrevPlayerX, j + PrevPlayerY) Is Nothing Then
                        Board(i + PrevPlayerX, j + PrevPlayerY) = Nothing
                    End If
                End If
            Next i
        Next j

        'Scan For Block Collisions Beneath PlayerPiece, Enforce Screen Bottom
        For j = 0 To 3
            For i = 0 To 3
                ' This test runs after the erase, so any remaining block, locked or grey wall,
                ' blocks the new position; unlike AreBlocksAdjacent it does not look at Active.
                ' Example: a filled cell at grid row 2 with PlayerY 19 lands on row 21, so the
                ' piece locks.
                If Me.PieceData(PieceIndex, i, j) = 1 Then
                    Dim YOfs As Integer = j + PlayerY
                    Dim XOfs As Integer = i + PlayerX
                    ' Checked before indexing Board, since row 21 would be outside the array.
                    If YOfs > 20 Then
                        GoTo ValidateMovement
                    End If

                    If Not Board(XOfs, YOfs) Is Nothing Then
                        GoTo ValidateMovement
                    End If

                End If
            Next i
        Next j

        'Player Monitor Does Not Generate Collisions - Draw At Current Position
        CreatePiece(PlayerX, PlayerY, PieceIndex, PieceColor, True, False)

        'Update Monitor Positions
        PrevPlayerX = PlayerX
        PrevPlayerY = PlayerY
        PrevPieceIndex = PieceIndex
        Exit Sub

ValidateMovement:
        ' Reached when the new position overlaps a block or runs past row 20. The piece is rebuilt
        ' as inactive blocks at PrevPlayerX and PrevPlayerY, the last place it was drawn, using
        ' the current PieceIndex; the preview piece and colour are then promoted and a new next
        ' piece chosen.
        If MenuSettingsPlaySounds.Checked Then
            SndLock.Open()
            SndLock.PlayEffect()
        End If

        'Lock Player Piece In Place, Fetch Next Piece
        CreatePiece(PrevPlayerX, PrevPlayerY, PieceIndex, PieceColor, False, False)
        PieceInUse = NextPiece
        PieceColor = NextPieceColor
        PieceIndex = GetPieceStartingIndex(PieceInUse)
        NextPiece = FetchNewPiece()
        NextPieceColor = FetchNewPieceColor()
        PlayerX = 5
        PlayerY = 0
        PrevPlayerX = PlayerX
        PrevPlayerY = PlayerY
        ' The new piece gets a full GameSpeed interval before its first fall.
        ShiftPieceDown = 0

        'Are We Placing Player Piece Too High ?
        If AreBlocksAdjacent(PlayerX, PlayerY, False) Then
            ' The new piece already overlaps locked blocks at column 5, row 0, so the stack has
            ' reached the top. CheckScrnBounds is False because rows 0 to 3 cannot pass the
            ' bottom.
            GameOver = True
            ShowGameOver(False)
            Exit Sub
        End If

        ' 10 points per locked piece; CheckRows makes the next frames scan for full rows instead
        ' of moving a piece.
        Score = Score + 10
        CheckRows = True

        'Update Monitor Positions
        PrevPlayerX = PlayerX
        PrevPlayerY = PlayerY
        PrevPieceIndex = PieceIndex
    End Sub

    ''' <summary>
    ''' Polls the key state directly each frame; the result is nonzero when the key is down or was
    ''' pressed since the previous poll, which If treats as True. Codes 39, 37, 40, 38 and 32 are
    ''' the Right, Left, Down, Up and Space virtual keys. The ElseIf chain records at most one
    ''' action per frame, Right first, and held keys repeat every frame.
    ''' </summary>
    Private Sub ScanKeyboard()
        If GetAsyncKeyState(39) Then
            MoveRight = True

        ElseIf GetAsyncKeyState(37) Then
            MoveLeft = True

        ElseIf GetAsyncKeyState(40) Then
            MoveDown = True
            ' Resets gravity so this frame's Down step is not followed by a second fall from the
            ' counter.
            ShiftPieceDown = 0

        ElseIf GetAsyncKeyState(38) Then
            If AllowRotate Then
                Rotate = True
                AllowRotate = False
            End If

        ElseIf GetAsyncKeyState(32) Then
            If AllowRotate Then
                Rotate = True
                AllowRotate = False
            End If

        Else
            ' Only a frame with none of the five keys down re-arms rotation.
            AllowRotate = True

        End If
    End Sub

    ''' <summary>
    ''' Applies the one action ScanKeyboard recorded, testing moves and rotations against locked
    ''' blocks, then clears all four flags so each key reading acts once.
    ''' </summary>
    Private Sub ProcessPlayerInput()
        'Has The Player Performed Any Actions ?
        If MoveRight Then
            ' No right-edge test is needed: the grey inactive blocks in columns 11 to 20 make
            ' AreBlocksAdjacent report a collision at column 11.
            If Not AreBlocksAdjacent(PlayerX + 1, PlayerY, True) Then
                PlayerX = PlayerX + 1
            End If
        ElseIf MoveLeft Then
            ' There is no wall left of column 0, so this test stops the piece there; since every
            ' shape fills grid column 0, PlayerX 0 puts the piece against the edge and keeps Board
            ' indexes from going negative.
            If PlayerX > 0 Then
                If Not AreBlocksAdjacent(PlayerX - 1, PlayerY, True) Then
                    PlayerX = PlayerX - 1
                End If
            End If
        ElseIf MoveDown Then
            ' Down moves a row without a test; PlayerPiece in the same frame locks the piece at
            ' its previous row if the new one does not fit.
            PlayerY = PlayerY + 1
        ElseIf Rotate Then
            'Rotation is Achieved By Iterating Through Piece Data
            ' If The Rotated Piece Makes Contact With Another, It Is Rejected And
            ' PieceIndex is Restored From PreRotateIndex To Negate Rotation Effects
            Dim RotatedX As Integer
            ' Saved so ValidateRotate can undo a rejected rotation.
            PreRotateIndex = PieceIndex
            Select Case PieceInUse
                ' The square has a single shape, so rotating changes nothing.
                Case 0  'Block
                Case 1  'L
                    ' The L shapes are 1 to 4: Mod 4 then + 1 steps 1 to 2, 2 to 3, 3 to 4, and 4
                    ' to 0 + 1 = 1.
                    PieceIndex = PieceIndex Mod 4
                    PieceIndex = PieceIndex + 1
                    ' The rotated shape is first moved left off the right wall, then tested at
                    ' that column.
                    RotatedX = EnforceScrnBounds()
                    ValidateRotate(RotatedX)
                Case 2  'L reverse
                    PieceIndex = PieceIndex + 1
                    ' Reverse L shapes are 5 to 8; True counts as -1, so 8 becomes 9, then 9 + (-1
                    ' × 4) = 5.
                    PieceIndex = PieceIndex + (PieceIndex > 8) * 4
                    RotatedX = EnforceScrnBounds()
                    ValidateRotate(RotatedX)
                Case 3  'Z
                    PieceIndex = PieceIndex + 1
                    PieceIndex = PieceIndex + (PieceIndex > 10) * 2
                    RotatedX = EnforceScrnBounds()
                    ValidateRotate(RotatedX)
                Case 4  'S
                    PieceIndex = PieceIndex + 1
                    PieceIndex = PieceIndex + (PieceIndex > 12) * 2
                    RotatedX = EnforceScrnBounds()
                    ValidateRotate(RotatedX)
                Case 5  'I
                    PieceIndex = PieceIndex + 1
                    PieceIndex = PieceIndex + (PieceIndex > 14) * 2
                    RotatedX = EnforceScrnBounds()
                    ValidateRotate(RotatedX)
            End Select
            ' PlayRotateSnd is set only when ValidateRotate accepts the turn, so a rejected
            ' rotation stays silent.
            If MenuSettingsPlaySounds.Checked = True Then
                If PlayRotateSnd = True Then
                    SndRotate.Open()
                    SndRotate.PlayEffect()
                    PlayRotateSnd = False
                End If
            End If
        End If
        Rotate = False
        MoveDown = False
        MoveLeft = False
        MoveRight = False
    End Sub

    ''' <summary>
    ''' Tests the rotated shape at the shifted column, including the bottom row; a collision
    ''' restores the old shape, a fit moves the piece to that column and arms the rotate sound.
    ''' </summary>
    Public Sub ValidateRotate(ByVal RotatedX As Integer)
        If AreBlocksAdjacent(RotatedX, PlayerY, True) Then
            PieceIndex = PreRotateIndex 'Reject Rotate
        Else
            PlayRotateSnd = True
            PlayerX = RotatedX
        End If
    End Sub

    Public Function EnforceScrnBounds() As Integer
        'Offset Rotate Variable Ensure Block Does Not Exceed Right Screen Boundary
        Dim YOfs As Integer
        Dim XOfs As Integer

        EnforceScrnBounds = PlayerX
        For YOfs = 0 To 3
            For XOfs = 0 To 3
                If Me.PieceData(Me.PieceIndex, XOfs, YOfs) = 1 Then
                    ' Counting is per cell, so a shape with two filled cells in the same column
                    ' past 10 moves two columns: shape 4 at PlayerX 9 has cells at column 11 in
                    ' both rows and returns 7.
                    If (XOfs + Me.PlayerX) > 10 Then
                        EnforceScrnBounds = EnforceScrnBounds - 1
                    End If
                End If
            Next XOfs
        Next YOfs
        Exit Function
    End Function

    ''' <summary>
    ''' Tests the current PieceIndex shape with its grid at (x, y), so callers change PieceIndex
    ''' before calling. Only inactive blocks count, so the falling piece's own active cells never
    ''' block it; the function returns its default False unless the Collision label is reached.
    ''' </summary>
    Public Function AreBlocksAdjacent(ByVal x As Integer, ByVal y As Integer, ByVal CheckScrnBounds As Boolean) As Boolean
        Dim XOfs As Integer
        Dim YOfs As Integer

        For YOfs = 0 To 3
            For XOfs = 0 To 3
                If Me.PieceData(Me.PieceIndex, XOfs, YOfs) = 1 Then
                    If CheckScrnBounds = True Then
                        ' With bounds checking, a cell below row 20 is a collision and the Board
                        ' lookup below is skipped for it.
                        If y + YOfs > 20 Then GoTo Collision
                    End If

                    If Not Me.Board(x + XOfs, y + YOfs) Is Nothing Then
                        If Me.Board(x + XOfs, y + YOfs).Active = False Then GoTo Collision
                    End If

                End If
            Next XOfs
        Next YOfs
        Exit Function

Collision:
        AreBlocksAdjacent = True
    End Function

    ''' <summary>
    ''' Each call finds at most one full row, the topmost, starts its fade and returns with
    ''' CheckRows still set, so Main calls again after ClearRow has run. Example: two full rows give
    ''' two calls of +100 each, then a third call finds none and adds the 1000-point bonus.
    ''' </summary>
    Public Sub CheckCompletedRows()
        Dim BlocksInRow As Integer
        Dim i As Integer
        Dim j As Integer

        ' Only columns 0 to 10 are counted; 11 filled cells make a full row.
        For j = 0 To 20
            For i = 0 To 10
                If Not Me.Board(i, j) Is Nothing Then
                    BlocksInRow = BlocksInRow + 1
                End If
                If BlocksInRow = 11 Then
                    If MenuSettingsPlaySounds.Checked = True Then
                        SndClear.Open()
                        SndClear.PlayEffect()
                    End If
                    RowsCleared = RowsCleared + 1
                    TotalRowCleared = TotalRowCleared + 1
                    Me.Score = Score + 100
                    RowToDestruct = j
                    DestructingRow = True
                    Exit Sub
                End If

            Next i
            ' The count restarts for each row.
            BlocksInRow = 0
        Next j

        Me.CheckRows = False
        ' A single row earns no bonus; two or more pay 500 each, shown by RenderMain through
        ' ShowBonus while DoingBonus is set.
        If Me.RowsCleared > 1 Then
            BonusPts = RowsCleared * 500
            DoingBonus = True
            If MenuSettingsPlaySounds.Checked = True Then
                SndBonus.Open()
                SndBonus.PlayEffect()
            End If
            Score = Score + BonusPts
        End If
        RowsCleared = 0
        Exit Sub
    End Sub

    ''' <summary>
    ''' Draws Text as a stack of copies one pixel apart for a smear effect. Per-frame calls from
    ''' RenderMain grow the stack by 2 until it reaches 30, then end DoingBonus; FullCycle draws all
    ''' 30 layers in its own blocking 30-frame loop; a nonzero StartDepth draws that many layers at
    ''' once. CNT and Pulse are Static, so the stack and colour cycle carry across calls.
    ''' </summary>
    Public Sub ShowBonus(ByVal Destination As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal Text As String, ByVal FullCycle As Boolean, ByVal PlaySnd As Boolean, ByVal StartDepth As Integer)
        Static CNT As Integer
        Static Pulse As Integer

        If MenuSettingsPlaySounds.Checked = True Then
            If PlaySnd = True Then
                ' The sound plays only on the first call of a run, while CNT is still 0.
                If CNT = 0 Then
                    SndBonus.Open()
                    SndBonus.PlayEffect()
                End If
            End If
        End If
        ' In per-frame mode 15 calls bring CNT to 30, about 1.1 s of game frames.
        CNT = CNT + 2
        If StartDepth <> 0 Then
            CNT = StartDepth
        End If
        If FullCycle = True Then
            CNT = 30
        End If
        Dim i As Integer
        Dim j As Integer
        Dim Depth As Integer
        ' The For limit is read once at loop start, so the CNT + 1 inside does not lengthen the
        ' loop: FullCycle always makes 30 passes.
        For Depth = 1 To CNT
            If FullCycle = True Then
                StartmS = timeGetTime()
            End If
            ' After this loop j is 2, so the coloured top layer below sits two pixels right and
            ' down of the black copy.
            For j = 0 To 1
                DrawText(Destination, Text, x + j, y + j + Depth, 20, FontStyle.Bold Or FontStyle.Italic, IIf(j <> 0, Brushes.Red, Brushes.Black))
            Next j
            ' Pulse cycles 0 to 3, so the top layer is yellow when it is 2 or 3 and red otherwise.
            If Pulse > 1 Then
                DrawText(Destination, Text, x + j, y + j + Depth, 20, FontStyle.Bold Or FontStyle.Italic, Brushes.Yellow)
            Else
                DrawText(Destination, Text, x + j, y + j + Depth, 20, FontStyle.Bold Or FontStyle.Italic, Brushes.Red)
            End If

            ' Each FullCycle pass is its own frame of about 36 ms with events pumped, so the full
            ' cycle holds the caller for about 1.1 s.
            If FullCycle = True Then
                DelaymS = 35 - GetTimeTaken()
                DelaymS = DelaymS + (DelaymS < 1) * DelaymS + 1
                Delay(DelaymS)
                CNT = CNT + 1
                Pulse = Pulse + 1
                Pulse = Pulse Mod 4
                PlayField.Invalidate(New Rectangle(0, 0, 505, 540))
                DrawText(Destination, Text, x + j, y + j + Depth, 20, FontStyle.Bold Or FontStyle.Italic, Brushes.Red)
            End If
        Next Depth
        Pulse = Pulse + 1
        Pulse = Pulse Mod 4
        ' Ends the run and resets CNT so the next bonus starts from zero with its sound.
        If CNT >= 30 Then
            DrawText(Destination, Text, x + j, y + j + Depth, 20, FontStyle.Bold Or FontStyle.Italic, Brushes.Yellow)
            DoingBonus = False
            CNT = 0
        End If
    End Sub

    ''' <summary>
    ''' Called once per frame while DestructingRow is set; the Static Count rises 1 to 10 and each
    ''' step changes the gamma and colour matrix of every block in the row. On the tenth frame,
    ''' about 0.75 s in, it resets and removes the row. All 11 cells hold blocks because the row was
    ''' found full.
    ''' </summary>
    Public Sub DestructRow(ByVal Row As Integer)
        Static Count As Integer
        Dim i As Integer
        Count = Count + 1
        For i = 0 To 10
            Board(i, Row).ImageAttributes.SetGamma(Count)
            Board(i, Row).ImageAttributes.SetColorMatrix(AlphaBlendingMatrix(100 - Count))
        Next i
        If Count = 10 Then
            Count = 0
            DestructingRow = False
            ClearRow(RowToDestruct)
        End If
    End Sub

    ''' <summary>
    ''' Row 0 needs no move: the loop does not run and only the top row is emptied. The Block
    ''' objects move by reference, so their sprite settings go with them.
    ''' </summary>
    Public Sub ClearRow(ByVal Row As Integer)
        Dim j As Integer
        Dim i As Integer
        ' Each row above Row moves down by one and the top row is emptied. Only the playfield
        ' columns move, so the wall stays in place.
        For j = Row To 1 Step -1
            For i = 0 To 10
                Board(i, j) = Board(i, j - 1)
            Next i
        Next j
        For i = 0 To 10
            Board(i, 0) = Nothing
        Next i

        If MenuSettingsPlaySounds.Checked = True Then
            SndDrop.Open()
            SndDrop.PlayEffect()
        End If

    End Sub

    ''' <summary>
    ''' Redraws the whole scene back to front into the back buffer: sky gradient, clouds, balloon,
    ''' plane, bubbles, playfield blocks, glider, rain, side panel and any bonus text. Passing False
    ''' leaves the screen untouched so the caller can draw over the frame before invalidating.
    ''' </summary>
    Public Sub RenderMain(ByVal ScreenRender As Boolean)
        RenderBkGradient()
        RenderDriftingCloud()
        RenderBallon()
        RenderPlane()
        RenderClouds()
        ' The level tests force an effect on for those levels; on others RenderBubble,
        ' RenderGlider and RenderRain start only by chance.
        RenderBubble(Level = 1 Or Level = 4)

        Dim x As Integer
        Dim y As Integer
        ' Only playfield columns are drawn here; columns 11 to 20 reach the screen through
        ' DrawInfoArea.
        For y = 0 To 20
            For x = 0 To 10
                If Not Board(x, y) Is Nothing Then
                    Board(x, y).DrawSprite(GraphicsBuffer, x, y)
                End If
            Next
        Next
        RenderGlider(Level = 1 Or Level = 5)
        RenderRain(Level = 3 Or Level = 8)
        DrawInfoArea()

        If DoingBonus Then
            ShowBonus(GraphicsBuffer, 50, 200, "Bonus " & Str(BonusPts), False, True, 0)
        End If

        If ScreenRender Then
            PlayField.Invalidate(New Rectangle(0, 0, 505, 540))
        End If
    End Sub

    ''' <summary>
    ''' Attract screen: slides the heading into place, then lists the top five and blinks each entry
    ''' in turn, three times over, roughly 25 s in all. It returns early once New Game or closing is
    ''' requested.
    ''' </summary>
    Public Sub ShowHighScores()
        Dim x As Integer
        Dim Pos As Integer
        Dim k As Integer
        Dim i As Integer
        DrawText(GraphicsBuffer, "By Sam Carter, Copyright ©2008 All Rights Reserved", 18, 193, 14, FontStyle.Regular, Brushes.White)
        For x = 0 To 10
            StartmS = timeGetTime()
            DrawText(GraphicsBuffer, "TOP 5 PLAYERS", 125 + x, 255 + x, 22, FontStyle.Bold Or FontStyle.Italic, Brushes.Gold)
            DelaymS = 100 - GetTimeTaken()
            DelaymS = DelaymS + (DelaymS < 1) * DelaymS + 1
            Delay(DelaymS)
            DrawText(GraphicsBuffer, "TOP 5 PLAYERS", 125 + x, 255 + x, 22, FontStyle.Bold Or FontStyle.Italic, Brushes.Black)
            If InitNewgame Or Not AppRunning Then Exit Sub
            PlayField.Invalidate(New Rectangle(0, 0, 505, 540))
        Next x
        DrawText(GraphicsBuffer, "TOP 5 PLAYERS", 125 + x, 255 + x, 22, FontStyle.Bold Or FontStyle.Italic, Brushes.Gold)

        For i = 0 To 2
            For Pos = 0 To 4
                For k = 0 To 1
                    For x = 0 To 4
                        ' k 0 draws a black shadow and k 1 a white copy one pixel off; all five
                        ' rows are redrawn so the previous entry's highlight is covered.
                        DrawText(GraphicsBuffer, Top5PlayerName(x), 135 + k, 310 + (x * 30) + k, 16, FontStyle.Regular, IIf(k <> 0, Brushes.White, Brushes.Black))
                        DrawText(GraphicsBuffer, CStr(Top5PlayerScore(x)), 310 + k, 310 + x * 30 + k, 16, FontStyle.Regular, IIf(k <> 0, Brushes.White, Brushes.Black))
                    Next x
                Next k
                PlayField.Invalidate(New Rectangle(0, 0, 505, 540))
                Dim y As Integer
                ' Eleven red and yellow blinks of about 150 ms each, about 1.7 s per entry.
                For y = 0 To 10
                    StartmS = timeGetTime()
                    If InitNewgame Or Not AppRunning Then Exit Sub
                    DrawText(GraphicsBuffer, Top5PlayerName(Pos), 135, 310 + (Pos * 30), 16, FontStyle.Regular, Brushes.Red)
                    DrawText(GraphicsBuffer, CStr(Top5PlayerScore(Pos)), 310, 310 + (Pos * 30), 16, FontStyle.Regular, Brushes.Red)
                    PlayField.Invalidate(New Rectangle(0, 0, 505, 540))
                    DelaymS = 75 - GetTimeTaken()
                    DelaymS = DelaymS + (DelaymS < 1) * DelaymS + 1
                    Delay(DelaymS)
                    DrawText(GraphicsBuffer, Top5PlayerName(Pos), 135, 310 + (Pos * 30), 16, FontStyle.Regular, Brushes.Yellow)
                    DrawText(GraphicsBuffer, CStr(Top5PlayerScore(Pos)), 310, 310 + (Pos * 30), 16, FontStyle.Regular, Brushes.Yellow)
                    PlayField.Invalidate(New Rectangle(0, 0, 505, 540))
                    Delay(DelaymS)
                Next y
            Next Pos
        Next i
    End Sub

    ''' <summary>
    ''' Clears all 21 columns, grey panel included, so callers rebuild the panel with InitInfoArea
    ''' before play resumes.
    ''' </summary>
    Public Sub DelAllSpriteInstances()
        Dim i As Integer
        Dim j As Integer

        For j = 0 To 20
            For i = 0 To 20
                Board(i, j) = Nothing
            Next i
        Next j
    End Sub

    ''' <summary>
    ''' Called at the start of each normal game frame. Quotas are per level, since
    ''' ShowLevelCompleted resets TotalRowCleared: level 1 needs 5 rows, level 3 needs 20, level 10
    ''' needs 100.
    ''' </summary>
    Public Sub LevelHandler()
        'Has the Player Cleared Enough Rows to Advance to Next Level ?
        If TotalRowCleared >= LevelQuota(Level - 1) Then
            ShowLevelCompleted()
            ' ShowLevelCompleted sets GameOver after level 10, so that case ends the game instead
            ' of advancing.
            If Not GameOver Then
                Level = Level + 1
                ' Read after the increment, so reaching level 2 gives LevelSpeed(1) = 11 frames
                ' per row.
                GameSpeed = LevelSpeed(Level - 1)
                InitNextLevel()
            Else
                ShowGameOver(True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes the playfield's blocks one by one in random order, one per frame of about 100 ms,
    ''' counting the end-of-level bonus down by 100 per block.
    ''' </summary>
    Public Sub DestroyRemainingBlocks()
        Dim j As Integer
        Dim i As Integer
        Dim BlocksRem As Integer
        Dim rndX As Integer
        Dim rndY As Integer
        ' Marks cells already picked so each block is removed once.
        Dim Selected(10, 20) As Boolean
        Dim RNDPointsX() As Integer
        Dim RNDPointsY() As Integer
        Dim x As Integer
        Dim y As Integer

        For y = 0 To 20
            For x = 0 To 10
                If Not Board(x, y) Is Nothing Then
                    BlocksRem = BlocksRem + 1
                End If
            Next
        Next

        ' Sized 0 to BlocksRem, one slot more than the picks.
        ReDim RNDPointsX(BlocksRem)
        ReDim RNDPointsY(BlocksRem)

        rndX = 0
        rndY = 0
        ' Retries random cells until it finds a filled one not yet picked; as exactly BlocksRem
        ' filled cells exist, the loop ends once all are listed. Starting at (0, 0) lets that cell
        ' be taken first when it holds a block.
        Do While i <> BlocksRem
            Do Until Not Board(rndX, rndY) Is Nothing And Not Selected(rndX, rndY)
                rndX = Int(Rnd() * 11)
                rndY = Int(Rnd() * 21)
            Loop

            RNDPointsX(i) = rndX
            RNDPointsY(i) = rndY
            Selected(rndX, rndY) = True           'Selected Array Stores Selected Points
            i = i + 1
        Loop

        ' Plays the full bonus intro once; each removal frame then redraws the scene and draws the
        ' complete 30-layer stack at once with StartDepth 30.
        ShowBonus(GraphicsBuffer, 80, 170, "Bonus ", True, True, 0)
        EndOfLevelBonus = 25000
        ' Example: 40 remaining blocks give 40 frames showing 24900, 24800 and so on down to
        ' 21000.
        For j = 0 To i - 1
            StartmS = timeGetTime()
            Board(RNDPointsX(j), RNDPointsY(j)) = Nothing
            RenderMain(False)
            ShowBonus(GraphicsBuffer, 80, 170, "Bonus ", False, False, 30)

            For x = 0 To 2
                DrawText(GraphicsBuffer, "25000 - (Blocks Remaining x 100)", 20 + x, 250 + x, 10, FontStyle.Bold, IIf(x = 2, Brushes.Gold, Brushes.Black))
            Next x

            ' The bonus counts down 100 per block removed, ending at 25000 - (BlocksRem x 100); an
            ' empty playfield keeps the full 25000 set above.
            EndOfLevelBonus = 25000 - ((j + 1) * 100)

            For x = 0 To 2
                DrawText(GraphicsBuffer, Str(EndOfLevelBonus) & " Pts", 55 + x, 275 + x, 20, FontStyle.Bold, IIf(x <> 0, Brushes.Red, Brushes.Black))
            Next x

            PlayField.Invalidate(New Rectangle(0, 0, 505, 540))
            DelaymS = 100 - GetTimeTaken()
            DelaymS = DelaymS + (DelaymS < 1) * DelaymS + 1
            Delay(DelaymS)
        Next j
    End Sub

    ''' <summary>
    ''' Runs inside a game frame and holds it for well over ten seconds: flash, block removal,
    ''' pause, title animation, level summary and bonus. Level is still the finished level here;
    ''' LevelHandler increments it after this returns.
    ''' </summary>
    Public Sub ShowLevelCompleted()
        'End Of Level - Show Completed Level Text
        Dim x As Integer

        FlashText(40, 150, 3, "Well Done!", 5, 25, FontStyle.Bold Or FontStyle.Italic, Brushes.Gold, Brushes.Black)
        RenderMain(False)
        ' DestroyRemainingBlocks sets EndOfLevelBonus from the blocks still on the playfield, so
        ' it has to run before DelAllSpriteInstances below.
        DestroyRemainingBlocks()

        Delay(2500)

        'Restart Background Music
        If MenuSettingsPlayMusic.Checked = True Then
            BkMusic1.PlayLooping()
        End If

        'Next Level - Show Completed Level Text
        DelAllSpriteInstances()
        ' Title fills the whole board again, panel columns included; InitNextLevel, or the level
        ' 10 branch below, clears it.
        Title()
        For x = 0 To 2
            ' Two-digit levels start 15 pixels further left so the wider text stays in place.
            If Me.Level < 10 Then
                DrawText(GraphicsBuffer, "LEVEL " & Me.Level, 130 + x, 245 + x, 40, FontStyle.Bold Or FontStyle.Italic, IIf(x <> 0, Brushes.White, Brushes.Black))
            Else
                DrawText(GraphicsBuffer, "LEVEL " & Me.Level, 115 + x, 245 + x, 40, FontStyle.Bold Or FontStyle.Italic, IIf(x <> 0, Brushes.White, Brushes.Black))
            End If

            DrawText(GraphicsBuffer, "COMPLETED", 130 + x, 305 + x, 25, FontStyle.Bold Or FontStyle.Italic, IIf(x <> 0, Brushes.Gold, Brushes.Black))
        Next x

        ShowBonus(GraphicsBuffer, 150, 350, "Bonus " & Str(EndOfLevelBonus), True, True, 0)
        Delay(5000)
        ' The bonus is added once the summary ends, and the row count starts over for the next
        ' quota.
        Me.Score = Me.Score + EndOfLevelBonus
        TotalRowCleared = 0

        'Check For Completed Game (Level 10)
        If Me.Level = 10 Then
            ' After level 10 the game ends: GameOver makes LevelHandler call ShowGameOver, which
            ' checks the high score table.
            DelAllSpriteInstances()
            WipeGraphicsBuffer()
            FlashText(100, 150, 1, "Congratulations !!!", 10, 25, FontStyle.Bold Or FontStyle.Italic, Brushes.Gold, Brushes.Black)
            For x = 0 To 2
                DrawText(GraphicsBuffer, "You're a REAL Tetris Superstar ...", 20 + x, 245 + x, 20, FontStyle.Bold Or FontStyle.Italic, IIf(x <> 0, Brushes.White, Brushes.Black))
            Next x
            Delay(5000)
            WipeGraphicsBuffer()
            GameOver = True
        End If
    End Sub

    ''' <summary>
    ''' Prepares the board for a new level, keeping the current and preview pieces; only the
    ''' position returns to the spawn point.
    ''' </summary>
    Public Sub InitNextLevel()
        WipeGraphicsBuffer()
        DelAllSpriteInstances()
        InitInfoArea()
        'Change Background Music
        If MenuSettingsPlayMusic.Checked = True Then
            ' Tracks repeat every three levels: 1, 4, 7 and 10 use BkMusic2, 2, 5 and 8 use
            ' BkMusic3, and 3, 6 and 9 use BkMusic4.
            Select Case Level
                Case 1, 4, 7, 10
                    BkMusic2.PlayLooping()
                Case 2, 5, 8
                    BkMusic3.PlayLooping()
                Case 3, 6, 9
                    BkMusic4.PlayLooping()
            End Select
        End If

        PlayerX = 5
        PlayerY = 0
    End Sub

    ''' <summary>
    ''' Center True comes from a finished game and puts the text at x 125; False, from a full stack,
    ''' puts it at x 20.
    ''' </summary>
    Public Sub ShowGameOver(ByVal Center As Boolean)
        Dim TextX As Integer
        If Center = True Then
            TextX = 125
        Else
            TextX = 20
        End If
        FlashText(TextX, 245, 3, "GAME OVER", 10, 25, FontStyle.Bold Or FontStyle.Italic, Brushes.Red, Brushes.Black)

        ' The high score check runs before the board and buffer are wiped and before Main returns
        ' to the title.
        CheckForNewHighScore()

        ' Pause stays disabled until Main resets for a new game.
        MenuPause.Enabled = False

        DelAllSpriteInstances()
        WipeGraphicsBuffer()

        ' Stops the track for the current level, using InitNextLevel's mapping, and starts the
        ' title track.
        If MenuSettingsPlayMusic.Checked = True Then
            Select Case Level
                Case 1, 4, 7, 10
                    BkMusic2.Stop()
                Case 2, 5, 8
                    BkMusic3.Stop()
                Case 3, 6, 9
                    BkMusic4.Stop()
            End Select
            BkMusic1.PlayLooping()
        End If
    End Sub

    ''' <summary>
    ''' Flashes text Repeat + 1 times, each time drawn for half a period and removed for the other
    ''' half. Dly is that half period in milliseconds: Rate 3 gives Int(166.67) = 166 ms, so the
    ''' pause screen's three flashes take about 1 s.
    ''' </summary>
    Public Sub FlashText(ByVal x As Integer, ByVal y As Integer, ByVal Rate As Integer, ByVal Text As String, ByVal Repeat As Integer, ByVal FontSize As Integer, ByVal Style As FontStyle, ByVal Col1 As Brush, ByVal Col2 As Brush)
        Dim i As Integer
        Dim j As Integer
        Dim Dly As Single
        Dly = Int(1 / Rate * 1000 / 2)
        ' The snapshot is taken before any text is drawn, so each restore brings back the scene
        ' without the text.
        oGraphicsBuffer.DrawImage(ScrnBufferBmp, New Rectangle(0, 0, 505, 540),
        0, 0, 505, 540, GraphicsUnit.Pixel, ImageAttributes)

        For j = 0 To Repeat
            StartmS = timeGetTime()
            For i = 0 To 2
                DrawText(GraphicsBuffer, Text, x + i, y + i, FontSize, Style, IIf(i <> 0, Col1, Col2))
            Next i
            PlayField.Invalidate(New Rectangle(0, 0, 505, 540))
            ' Same clamp as in Main: the wait never drops below 1 ms.
            DelaymS = Dly - GetTimeTaken()
            DelaymS = DelaymS + (DelaymS < 1) * DelaymS + 1
            Delay(DelaymS)
            StartmS = timeGetTime()
            GraphicsBuffer.DrawImage(oScrnBufferBmp, New Rectangle(0, 0, 505, 540),
            0, 0, 505, 540, GraphicsUnit.Pixel, ImageAttributes)
            PlayField.Invalidate(New Rectangle(0, 0, 505, 540))
            DelaymS = Dly - GetTimeTaken()
            DelaymS = DelaymS + (DelaymS < 1) * DelaymS + 1
            Delay(DelaymS)
            PlayField.Invalidate(New Rectangle(0, 0, 505, 540))
        Next j
    End Sub

    ''' <summary>
    ''' Fills columns 11 to 20 with inactive grey blocks, which stop pieces at column 11 and, drawn
    ''' at column i - 11, form the side panel image.
    ''' </summary>
    Public Sub InitInfoArea()
        Dim i As Integer
        Dim j As Integer

        'Right Hand Side of ScrnBuffer (Half Cropped Image of Board)
        For j = 0 To 20
            For i = 11 To 20
                Board(i, j) = New Block(Blocks, "Grey", False)
                ' Gamma 2 is applied to every panel block.
                Board(i, j).ImageAttributes.SetGamma(2)
                Board(i, j).DrawSprite(InfoGraphics, i - 11, j)
            Next i
        Next j
    End Sub

    Public Sub DrawInfoArea()
        Dim j As Integer
        Dim i As Integer
        For j = 0 To 1
            For i = 0 To 1
                ' Scales the 256 by 505 panel area, from y 2 of the bitmap, into four 128 by 254
                ' tiles at x 265 and 384, y 0 and 253; the tiles overlap by 9 pixels across and 1
                ' down.
                GraphicsBuffer.DrawImage(InfoAreaBmp, New Rectangle(265 + i * 119, j * 253, 128, 254),
                    0, 2, 256, 505, GraphicsUnit.Pixel, ImageAttributes)
            Next i
        Next j

        'Other Info Area Text
        For i = 0 To 5
            ' After the loop i is 6, so the gold line below lands on top of six black shadow
            ' copies.
            DrawText(GraphicsBuffer, "LEVEL " & Me.Level, 320 + i, 55 + i, 20, FontStyle.Bold Or FontStyle.Italic, Brushes.Black)
        Next i
        DrawText(GraphicsBuffer, "LEVEL " & Me.Level, 320 + i, 55 + i, 20, FontStyle.Bold Or FontStyle.Italic, Brushes.Gold)

        For i = 0 To 2
            DrawText(GraphicsBuffer, "SCORE: " & Me.Score, 272 + i, 152 + i, 20, FontStyle.Regular, IIf(i <> 0, Brushes.White, Brushes.Black))
        Next i

        For i = 0 To 2
            DrawText(GraphicsBuffer, "NEXT PIECE", 300 + i, 248 + i, 20, FontStyle.Regular, IIf(i <> 0, Brushes.White, Brushes.Black))
        Next i

        ' The preview starts at column 15, row 13, or column 14 for the four-wide I; InfoAreaBlock
        ' True lets it replace the grey blocks there, and CreatePiece draws it directly since
        ' RenderMain skips those columns.
        CreatePiece(IIf(NextPiece = 5, 14, 15), 13, GetPieceStartingIndex(NextPiece), NextPieceColor, False, True)
    End Sub

    ''' <summary>
    ''' Builds the title screen on Board over 50 frames of about 50 ms: each frame adds 8 cyan
    ''' blocks on free cells off the title, plus one title cell taken from each letter group in
    ''' turn. It then brightens the title cells for 11 frames of about 100 ms. New Game or closing
    ''' ends it at the next check.
    ''' </summary>
    Public Sub Title()
        Dim i As Integer
        Dim j As Integer
        Dim Frame As Integer
        Dim Count As Integer
        Dim OnTitle As Boolean
        Dim Table As Integer
        Dim TitleCellsPlaced As Integer
        Dim TestX As Integer
        Dim TestY As Integer
        For Frame = 0 To 49
            'Generate Background
            StartmS = timeGetTime()
            If InitNewgame Or Not AppRunning Then
                Exit Sub
            End If
            i = 0
            Do
                TestX = Int(Rnd() * 21)
                TestY = Int(Rnd() * 21)
                ' 394 is the 441 board cells minus the 47 title cells. Eight placements a frame
                ' give 392 after 49 frames, and the 50th adds the last 2, so the background is
                ' complete.
                If Count < 394 Then
                    If Board(TestX, TestY) Is Nothing Then
                        ' A free cell is rejected if it is one of the title cells listed in TitleX
                        ' and TitleY.
                        For j = 0 To 46
                            If TestX = TitleX(j) AndAlso TestY = TitleY(j) Then
                                OnTitle = True
                                Exit For
                            End If
                        Next j
                        If Not OnTitle Then
                            Board(TestX, TestY) = New Block(Blocks, "Cyan", False)
                            Board(TestX, TestY).DrawSprite(GraphicsBuffer, TestX, TestY)
                            Count = Count + 1
                            GoTo NextBlock
                        End If
                    End If
                    ' A failed try does not count toward the 8 per frame, and OnTitle is reset for
                    ' the next try.
                    OnTitle = False
                    Continue Do
                End If
NextBlock:
                i = i + 1
            Loop Until i > 7

            'Generate Title Sprites, One Out of Each List

            If TitleCellsPlaced < 47 Then
                ' Table steps round the six groups, starting at Table 1, the TitleL2 cells. The
                ' loop exits only through Exit Do; a group whose cells are all taken is passed
                ' over on the next try, and a free title cell always remains while fewer than 47
                ' are placed.
                Do
                    Table = Table + 1
                    Table = Table Mod 6
                    Select Case Table
                        Case 0
                            j = Int(Rnd() * 7)
                            TestX = TitleL1X(j)
                            TestY = TitleL1Y(j)
                        Case 1
                            j = Int(Rnd() * 11)
                            TestX = TitleL2X(j)
                            TestY = TitleL2Y(j)
                        Case 2
                            j = Int(Rnd() * 7)
                            TestX = TitleL3X(j)
                            TestY = TitleL3Y(j)
                        Case 3
                            j = Int(Rnd() * 10)
                            TestX = TitleL4X(j)
                            TestY = TitleL4Y(j)
                        Case 4
                            j = Int(Rnd() * 5)
                            TestX = TitleL5X(j)
                            TestY = TitleL5Y(j)
                        Case 5
                            j = Int(Rnd() * 7)
                            TestX = TitleL6X(j)
                            TestY = TitleL6Y(j)
                    End Select
                    If Board(TestX, TestY) Is Nothing Then
                        Exit Do
                    End If
                Loop Until 1 = 0
                'Add to Board(), and Flash Text
                TitleCellsPlaced = TitleCellsPlaced + 1
                ' The colour shows which group the cell came from.
                Select Case Table
                    Case 0
                        Board(TestX, TestY) = New Block(Blocks, "Red", False)
                    Case 1
                        Board(TestX, TestY) = New Block(Blocks, "Green", False)
                    Case 2
                        Board(TestX, TestY) = New Block(Blocks, "White", False)
                    Case 3
                        Board(TestX, TestY) = New Block(Blocks, "Orange", False)
                    Case 4
                        Board(TestX, TestY) = New Block(Blocks, "Purple", False)
                    Case 5
                        Board(TestX, TestY) = New Block(Blocks, "Yellow", False)
                End Select
                ' Title cells are first drawn with gamma 50 and an alpha factor of 25.
                Board(TestX, TestY).ImageAttributes.SetGamma(50)
                Board(TestX, TestY).ImageAttributes.SetColorMatrix(AlphaBlendingMatrix(25))
                Board(TestX, TestY).DrawSprite(GraphicsBuffer, TestX, TestY)
            End If

            PlayField.Invalidate(New Rectangle(0, 0, 505, 540))
            DelaymS = 50 - GetTimeTaken()
            DelaymS = DelaymS + (DelaymS < 1) * DelaymS + 1
            Delay(DelaymS)
        Next Frame

        ' Every title cell holds a block by now, since the 47 placements need only 47 of the 50
        ' frames; these frames redraw them with gamma 1 and an alpha factor of 200.
        For i = 0 To 10
            'Display Title
            StartmS = timeGetTime()
            For j = 0 To 46
                TestX = TitleX(j)
                TestY = TitleY(j)
                Board(TestX, TestY).ImageAttributes.SetGamma(1)
                Board(TestX, TestY).ImageAttributes.SetColorMatrix(AlphaBlendingMatrix(200))
                Board(TestX, TestY).DrawSprite(GraphicsBuffer, TestX, TestY)
            Next
            PlayField.Invalidate(New Rectangle(0, 0, 505, 540))
            DelaymS = 100 - GetTimeTaken()
            DelaymS = DelaymS + (DelaymS < 1) * DelaymS + 1
            Delay(DelaymS)
            If InitNewgame Or Not AppRunning Then
                Exit Sub
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Four clouds at set positions, drawn each frame.
    ''' </summary>
    Public Sub RenderClouds()
        Dim r As Rectangle
        Dim i As Integer
        For i = 0 To 1
            r = New Rectangle(25 + i * 100, 75 + i * 25, 60, 45)
            GraphicsBuffer.DrawImage(Cloud, r, 0, 0, 60, 45, GraphicsUnit.Pixel, ImageAttributes)
        Next i

        For i = 0 To 1
            r = New Rectangle(65 + i * 125, 125 + i * 55, 60, 45)
            GraphicsBuffer.DrawImage(Cloud, r, 0, 0, 60, 45, GraphicsUnit.Pixel, ImageAttributes)
        Next i
    End Sub

    ''' <summary>
    ''' One cloud that drifts sideways in a 1000-frame cycle: for about 500 frames XOffs rises by 1
    ''' every 20 frames, so the cloud's x falls by 25 pixels, and the next 500 frames undo it.
    ''' </summary>
    Public Sub RenderDriftingCloud()
        Static CNT(2) As Integer
        Static Right As Boolean
        Static Left As Boolean
        Static XOffs As Integer
        CNT(0) = CNT(0) + 1
        CNT(0) = CNT(0) Mod 20
        CNT(1) = CNT(1) + 1
        CNT(1) = CNT(1) Mod 1000

        If CNT(1) < 500 Then
            Right = True
            Left = False
        Else
            Right = False
            Left = True
        End If

        If Right = True Then
            XOffs = XOffs + (CNT(0) = 0) * -1
        Else
            XOffs = XOffs + (CNT(0) = 0) * 1
        End If

        Dim r As Rectangle
        r = New Rectangle(175 - XOffs, 115, 60, 45)
        GraphicsBuffer.DrawImage(Cloud, r, 0, 0, 60, 45, GraphicsUnit.Pixel, ImageAttributes)

    End Sub

    ''' <summary>
    ''' A balloon crosses from x 350 to the left edge at 1 pixel a frame, about 26 s, and restarts
    ''' at a new random height between 50 and 200. A 4-frame sprite animation steps every 10 frames,
    ''' taking 25 by 35 pixel frames 32 pixels apart.
    ''' </summary>
    Public Sub RenderBallon()
        Static CNT(2) As Integer
        Static XOfs As Integer
        Static YOfs As Integer
        Dim r As Rectangle

        CNT(0) = CNT(0) + 1
        CNT(0) = CNT(0) Mod 10
        ' True is -1, so multiplying by -1 adds 1 each time CNT(0) wraps to 0.
        CNT(1) = CNT(1) + (CNT(0) = 0) * -1
        CNT(1) = CNT(1) Mod 4
        If XOfs = 0 Then
            XOfs = 350
            YOfs = Rnd() * 150 + 50
        End If
        XOfs = XOfs - 1
        r = New Rectangle(XOfs, YOfs, 25, 35)
        GraphicsBuffer.DrawImage(Ballon, r, CNT(1) * 32, 0, 25, 35, GraphicsUnit.Pixel, ImageAttributes)
    End Sub

    ''' <summary>
    ''' A plane crosses left to right at 3 pixels a frame and restarts at x 0 with a new height
    ''' between 50 and 250 once past x 450; its two sprite frames, 50 pixels apart in the sheet,
    ''' alternate every 5 frames.
    ''' </summary>
    Public Sub RenderPlane()
        Static CNT(2) As Integer
        Static XOfs As Integer
        Static YOfs As Integer
        CNT(0) = CNT(0) + 1
        CNT(0) = CNT(0) Mod 5
        CNT(1) = CNT(1) + (CNT(0) = 0) * -1
        CNT(1) = CNT(1) Mod 2
        If XOfs > 450 Then
            XOfs = 0
            YOfs = Rnd() * 200 + 50
        End If
        XOfs = XOfs + 3

        'Draw Plane
        Dim r As Rectangle
        r = New Rectangle(XOfs, YOfs, 40, 25)
        GraphicsBuffer.DrawImage(Plane, r, CNT(1) * 50, 0, 40, 25, GraphicsUnit.Pixel, ImageAttributes)
    End Sub

    ''' <summary>
    ''' A glider falls from the top, 2 pixels a frame, growing 2 pixels every other frame up to 90
    ''' and swaying sideways, and disappears when YOfs reaches 500, 250 frames later. With
    ''' OverrideRandom it starts again at x 100 as soon as the last one ends; otherwise it starts by
    ''' chance.
    ''' </summary>
    Public Sub RenderGlider(ByVal OverrideRandom As Boolean)
        Static CNT(2) As Integer
        Static YOfs As Integer
        Static InUse As Boolean
        Static XOfs As Integer
        Static Width As Integer
        Static Height As Integer

        If OverrideRandom = True AndAlso InUse = False Then
            InUse = True
            XOfs = 100
        End If

        If InUse = False Then
            Dim Rndm As Integer = Rnd() * 2000
            ' Boolean arithmetic: False + (-1 × 1) is -1, which is True, so the glider starts when
            ' the rounded random number equals 100, a chance of about 1 in 2000 per frame.
            InUse = InUse + (Rndm = 100) * 1
            If InUse = True Then
                XOfs = 50 + Rnd() * 150
            End If
        Else
            CNT(0) = CNT(0) + 1
            CNT(0) = CNT(0) Mod 2
            If CNT(0) = 0 Then
                ' CNT(1) runs 1 to 20 before wrapping: nine steps of +2 and eleven of -2 per
                ' cycle, so the sway drifts 4 pixels left every 40 frames.
                CNT(1) = CNT(1) + 1
                If CNT(1) < 10 Then
                    XOfs = XOfs + 2
                Else
                    XOfs = XOfs - 2
                End If
                CNT(1) = CNT(1) Mod 20
                If Width < 90 Then
                    Width = Width + 2
                    Height = Height + 2
                End If
            End If
            ' YOfs rises by 2 from 0, so it reaches 500 exactly.
            If YOfs = 500 Then
                Width = 0
                Height = 0
                YOfs = 0
                XOfs = 0
                InUse = False
            End If

            YOfs = YOfs + 2
            GraphicsBuffer.DrawImage(Glider, New Rectangle(XOfs, YOfs, Width, Height),
            0, 0, 60, 75, GraphicsUnit.Pixel, ImageAttributes)
        End If
    End Sub

    Public Sub RenderRain(ByVal OverrideRandom As Boolean)
        Static InUse As Boolean
        Static RestartGroups As Integer
        Static Restarts As Integer
        Dim i As Integer
        Dim PrevX As Integer
        Dim PrevY As Integer
        Dim x As Integer
        Dim y As Integer
        If InUse = False Then
            If OverrideRandom = False Then
                Dim Rndm As Integer = Rnd() * 2500
                InUse = InUse + (Rndm = 100) * 1
            Else
                InUse = OverrideRandom
            End If
            If InUse = True Then
                For i = 0 To 49
                    Rain(i, 0) = Rnd() * 350
                    Rain(i, 1) = Rnd() * -50
                    Rain(i, 2) = Rnd() * 15
                Next i
            End If
        Else
            For i = 0 To 49
                PrevX = Rain(i, 0)
                PrevY = Rain(i, 1)
                ' The angle argument is the same constant for every drop, so all streaks slant the
                ' same way; Rain(i, 2), from 0 to 15, sets both streak length and speed.
                x = PrevX + (Rain(i, 2) * (Math.Sin(565.2)))
                y = PrevY + (Rain(i, 2) * (Math.Cos(565.2)))
                GraphicsBuffer.DrawLine(Pens.White, PrevX, PrevY + 3, x, y + 3)
                GraphicsBuffer.DrawLine(Pens.Blue, PrevX, PrevY, x, y)
                PrevX = PrevX + (Rain(i, 2) * 5 * (Math.Sin(565.2)))
                PrevY = PrevY + (Rain(i, 2) * 5 * (Math.Cos(565.2)))

                ' Drops past y 400 restart above the top. Restarts counts them and RestartGroups
                ' counts groups of 50, and the shower ends when RestartGroups exceeds 10, after
                ' about 550 restarts. With OverrideRandom True it starts again on the next frame.
                If PrevY > 400 Then
                    PrevX = Rnd(1) * 350
                    PrevY = Rnd(1) * -50
                    Restarts = Restarts + 1
                End If
                Rain(i, 0) = PrevX
                Rain(i, 1) = PrevY
                If Restarts = 50 Then
                    RestartGroups = RestartGroups + 1
                    Restarts = 0
                Else
                    If RestartGroups > 10 Then
                        Restarts = 0
                        RestartGroups = 0
                        InUse = False
                    End If

                End If
            Next i

        End If

    End Sub

    ''' <summary>
    ''' A set of 50 bubbles rising from near the bottom, started by chance about 1 in 2500 per frame
    ''' or at once with OverrideRandom. Each frame lifts each bubble by its own rise, sways it
    ''' around its start x and draws it as two circles; the set ends when all 50 have reached y 50.
    ''' </summary>
    Public Sub RenderBubble(ByVal OverrideRandom As Boolean)
        Static InUse As Boolean
        Static Lines As Integer
        Dim i As Integer
        Dim x As Single
        Dim StartX As Integer
        Dim dx As Integer
        Dim StartY As Single
        Dim Dy As Single
        Dim Phase As Integer
        If InUse = False Then
            If OverrideRandom = False Then
                Dim Rndm As Integer = Rnd() * 2500
                InUse = InUse + (Rndm = 100) * 1
            Else
                InUse = OverrideRandom
            End If
            If InUse = True Then
                For i = 0 To 49
                    Bubbles(i, 0) = Rnd() * 250
                    Bubbles(i, 1) = Rnd() * 250
                    Bubbles(i, 2) = Rnd() * 3 + 1
                    Bubbles(i, 3) = Rnd() * 100 + 450
                    Bubbles(i, 4) = Rnd() * 0.75 + 0.45
                    Bubbles(i, 5) = Rnd() * 2
                Next i
            End If
        Else
            For i = 0 To 49
                StartX = Bubbles(i, 0)
                dx = Bubbles(i, 1)
                Phase = Bubbles(i, 2)
                StartY = Bubbles(i, 3)
                Dy = Bubbles(i, 4)
                ' The sway is a product of a sine and a cosine, so x stays within dx of StartX.
                x = StartX + (dx * Math.Sin(Phase * 6.28) * Math.Cos(Phase / 100))
                ' Example: a bubble starting at y 500 with a rise of 0.75 needs 600 frames, about
                ' 45 s, to reach y 50.
                StartY = StartY - Dy
                Phase = Phase + 1
                If StartY > 50 Then
                    GraphicsBuffer.DrawEllipse(Pens.Blue, x, StartY, 4, 4)
                    Bubbles(i, 2) = Phase
                    Bubbles(i, 3) = StartY
                    Dim tmpPen As Pen
                    If Bubbles(i, 5) = 1 Then
                        tmpPen = New Pen(Color.Cyan)
                    Else
                        tmpPen = New Pen(Color.White)
                    End If
                    GraphicsBuffer.DrawEllipse(tmpPen, x + 1, StartY + 1, 5, 5)
                    tmpPen.Dispose()
                ElseIf Bubbles(i, 3) <> Nothing Then
                    Lines = Lines + 1
                    Bubbles(i, 3) = Nothing
                End If
            Next i
            ' Reached when all 50 bubbles are counted, ending the effect until the next start.
            If Lines = 50 Then
                Lines = 0
                InUse = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the playfield area with a two-colour gradient chosen by level; levels five apart share
    ''' one.
    ''' </summary>
    Public Sub RenderBkGradient()
        Dim GradBrush As System.Drawing.Drawing2D.LinearGradientBrush
        Select Case Level
            Case 1, 6
                GradBrush = New System.Drawing.Drawing2D.LinearGradientBrush(New Rectangle(0, 0, 265, 505), Color.Blue, Color.White, System.Drawing.Drawing2D.LinearGradientMode.Vertical)
            Case 2, 7
                GradBrush = New System.Drawing.Drawing2D.LinearGradientBrush(New Rectangle(0, 0, 265, 505), Color.HotPink, Color.Gold, System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal)
            Case 3, 8
                GradBrush = New System.Drawing.Drawing2D.LinearGradientBrush(New Rectangle(0, 0, 265, 505), Color.MistyRose, Color.SkyBlue, System.Drawing.Drawing2D.LinearGradientMode.Vertical)
            Case 4, 9
                GradBrush = New System.Drawing.Drawing2D.LinearGradientBrush(New Rectangle(0, 0, 265, 505), Color.HotPink, Color.Orange, System.Drawing.Drawing2D.LinearGradientMode.BackwardDiagonal)
            Case 5, 10
                GradBrush = New System.Drawing.Drawing2D.LinearGradientBrush(New Rectangle(0, 0, 265, 505), Color.Khaki, Color.Blue, System.Drawing.Drawing2D.LinearGradientMode.Vertical)
        End Select

        ' Disposed at once because a new brush is made on every call.
        GraphicsBuffer.FillRectangle(GradBrush, 0, 0, 265, 505)
        GradBrush.Dispose()
    End Sub

    ''' <summary>
    ''' Refills the rain and bubble arrays with random positions; Load and each new game call it.
    ''' </summary>
    Public Sub InitEffects()
        Dim i As Integer
        For i = 0 To 49
            Rain(i, 0) = Rnd() * 350
            Rain(i, 1) = Rnd() * -50
            Rain(i, 2) = Rnd() * 15
        Next i

        For i = 0 To 49
            Bubbles(i, 0) = Rnd() * 250
            Bubbles(i, 1) = Rnd() * 250
            Bubbles(i, 2) = Rnd() * 3 + 1
            Bubbles(i, 3) = Rnd() * 100 + 400
            Bubbles(i, 4) = Rnd() * 0.75 + 0.45
            Bubbles(i, 5) = Rnd() * 2
        Next i
    End Sub

    ''' <summary>
    ''' Switches the primary display to Width by Height: DevM is zeroed, given its size, filled with
    ''' mode 0 of the current display, then given the new width and height and applied. Passing 0 as
    ''' the device name selects the current display.
    ''' </summary>
    Public Sub ChangeScrnRes(ByVal Width As Integer, ByVal Height As Integer)
        Dim DevM As DEVMODE
        DevM = Nothing
        DevM.dmSize = System.Runtime.InteropServices.Marshal.SizeOf(DevM)
        EnumDisplaySettings(0, 0, DevM)

        ' dmFields names only width and height, so those are the members ChangeDisplaySettings is
        ' told to use.
        DevM.dmFields = DM_PELSHEIGHT Or DM_PELSWIDTH
        DevM.dmPelsWidth = Width
        DevM.dmPelsHeight = Height
        DevM.dmBitsPerPel = 24

        ' A dwflags of 0 changes the mode for the current session without saving it.
        ChangeDisplaySettings(DevM, 0)
        EnumDisplaySettings(0, 0, DevM)
    End Sub

    ''' <summary>
    ''' Raises the system timer resolution to 1 ms so timeGetTime and Delay's waits are accurate to
    ''' about a millisecond; Load calls it once before Main.
    ''' </summary>
    Public Sub InitDelay()
        timeBeginPeriod(1)
    End Sub

    ''' <summary>
    ''' Waits mS milliseconds in a busy loop that calls DoEvents on every turn; this is where menus,
    ''' key presses, painting and closing are handled while Main runs. It returns early when New
    ''' Game or closing is requested, so callers check those flags afterwards.
    ''' </summary>
    Public Sub Delay(ByVal mS As Integer)
        Dim TimeElapsed As Integer
        Dim t As Integer
        t = timeGetTime()

        'Stall mS and Update
        Do While TimeElapsed < mS
            TimeElapsed = timeGetTime() - t
            System.Windows.Forms.Application.DoEvents()
            If InitNewgame Or Not AppRunning Then
                Exit Sub
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Looks for the first rank the score beats, asks for a name, shifts the lower entries down by
    ''' one and writes the new entry there. Example: inserting at rank 2 copies 3 to 4 and 2 to 3,
    ''' so the old fifth entry drops out.
    ''' </summary>
    Public Sub CheckForNewHighScore()
        Dim i As Integer
        Dim x As Integer

        For i = 0 To 4
            ' AndAlso means the dialog opens only when the score beats the entry at rank i.
            If Score > Top5PlayerScore(i) AndAlso frmNameEntry.ShowDialog = Windows.Forms.DialogResult.OK Then
                For x = 4 To i + 1 Step -1
                    Top5PlayerName(x) = Top5PlayerName(x - 1)
                    Top5PlayerScore(x) = Top5PlayerScore(x - 1)
                Next x
                ' An empty name is stored as "Anonymous".
                If PlayerName = Nothing Then
                    PlayerName = "Anonymous"
                End If

                Top5PlayerName(i) = PlayerName
                Top5PlayerScore(i) = Score
                Exit For
            End If
        Next i
        Me.Focus()
    End Sub

    ''' <summary>
    ''' Creates and disposes a font per call, so callers can pass any size and style; NoFontFallback
    ''' keeps to the named font.
    ''' </summary>
    Public Sub DrawText(ByVal Destination As Graphics, ByVal Text As String, ByVal x As Integer, ByVal y As Integer, ByVal FontSize As Integer, ByVal Style As FontStyle, ByVal Col As Brush)
        Dim TextFont As New Font("MS Sans Serif", FontSize, Style)
        Dim format As System.Drawing.StringFormat
        format = New StringFormat()
        format.FormatFlags = StringFormatFlags.NoFontFallback
        Destination.DrawString(Text, TextFont, Col, x, y, format)
        TextFont.Dispose()
        format.Dispose()
    End Sub

    ''' <summary>
    ''' Reads ten lines from high scores.txt in the current directory, a name then a score for each
    ''' of the five ranks. Any error, such as a missing file or a score that does not convert to a
    ''' number, replaces all five with defaults of 75000 down to 45000 in steps of 7500.
    ''' </summary>
    Public Sub LoadScoreTable()
        Dim Path As String
        Dim sr As System.IO.StreamReader
        Dim i As Integer

        Path = CurDir() & "\high scores.txt"

        Try
            sr = System.IO.File.OpenText(Path)
            For i = 0 To 4
                Top5PlayerName(i) = sr.ReadLine()
                Top5PlayerScore(i) = sr.ReadLine()
            Next
            sr.Close()
        Catch
            'No High Score File Exists - Initialise Default Entries
            For i = 0 To 4
                Top5PlayerName(i) = "Tetris Superstar"
            Next i

            For i = 0 To 4
                Top5PlayerScore(i) = 75000 - (i * 7500)
            Next i
        End Try
    End Sub

    ''' <summary>
    ''' Writes four lines to config.txt in the current directory: the difficulty word, then the
    ''' sounds, music and save-scores settings as True or False. LoadConfig reads them back in the
    ''' same order.
    ''' </summary>
    Public Sub SaveConfig()
        Dim path As String
        Dim en As System.Text.ASCIIEncoding
        Dim bytes() As Byte
        Dim LineContents As String

        path = CurDir() & "\config.txt"
        Dim fs As System.IO.FileStream = System.IO.File.Create(path)
        en = New System.Text.ASCIIEncoding()

        If MenuDifficultyHard.Checked Then
            LineContents = "hard"
        ElseIf MenuDifficultyEasy.Checked Then
            LineContents = "easy"
        Else
            LineContents = "norm"
        End If
        LineContents = LineContents & vbCrLf
        ' ASCII gives one byte per character, so the buffer is sized to the string length.
        ReDim bytes(LineContents.Length - 1)
        en.GetBytes(LineContents, 0, LineContents.Length, bytes, 0)
        fs.Write(bytes, 0, bytes.Length)

        LineContents = MenuSettingsPlaySounds.Checked
        LineContents = LineContents & vbCrLf
        ReDim bytes(LineContents.Length - 1)
        en.GetBytes(LineContents, 0, LineContents.Length, bytes, 0)
        fs.Write(bytes, 0, bytes.Length)

        LineContents = MenuSettingsPlayMusic.Checked
        LineContents = LineContents & vbCrLf
        ReDim bytes(LineContents.Length - 1)
        en.GetBytes(LineContents, 0, LineContents.Length, bytes, 0)
        fs.Write(bytes, 0, bytes.Length)

        ' The last line has no line break; ReadLine still returns it.
        LineContents = MenuSettingsSaveHighScores.Checked
        ReDim bytes(LineContents.Length - 1)
        en.GetBytes(LineContents, 0, LineContents.Length, bytes, 0)
        fs.Write(bytes, 0, bytes.Length)

        fs.Close()
    End Sub

    ''' <summary>
    ''' Restores the menu checks written by SaveConfig. Any error, such as a missing file, is
    ''' ignored, leaving the settings from the failing line onward as they were.
    ''' </summary>
    Public Sub LoadConfig()
        Dim Path As String
        Dim sr As System.IO.StreamReader
        Dim LineContents As String

        Path = CurDir() & "\config.txt"

        Try
            sr = System.IO.File.OpenText(Path)
            LineContents = sr.ReadLine()
            ' Clears all three checks after the first line so exactly one difficulty ends up
            ' checked; anything other than hard or easy selects normal.
            DifficultyMenuRemoveChecks()
            If LineContents = "hard" Then
                MenuDifficultyHard.Checked = True
            ElseIf LineContents = "easy" Then
                MenuDifficultyEasy.Checked = True
            Else
                MenuDifficultyNorm.Checked = True
            End If
            LineContents = sr.ReadLine()
            ' The text True or False converts to the Boolean Checked value.
            MenuSettingsPlaySounds.Checked = LineContents
            LineContents = sr.ReadLine()
            MenuSettingsPlayMusic.Checked = LineContents
            LineContents = sr.ReadLine()
            MenuSettingsSaveHighScores.Checked = LineContents
            sr.Close()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Clears the top 505 of the buffer's 540 rows.
    ''' </summary>
    Public Sub WipeGraphicsBuffer()
        GraphicsBuffer.FillRectangle(Brushes.Black, 0, 0, 505, 505)
    End Sub

    Public Sub WipeSecondaryGraphicsBuffer()
        oGraphicsBuffer.FillRectangle(Brushes.Black, 0, 0, 505, 505)
    End Sub

    Public Sub SetStartTime()
        StartmS = timeGetTime()
    End Sub
#End Region

#Region "Initialization Support"
    ''' <summary>
    ''' Returns an identity colour matrix except that the alpha channel is multiplied by Amount, so
    ''' drawing with it changes opacity only.
    ''' </summary>
    Private Function AlphaBlendingMatrix(ByVal Amount As Single) As Imaging.ColorMatrix
        Dim matrixItems As Single()() = {New Single() {1, 0, 0, 0, 0}, _
                New Single() {0, 1, 0, 0, 0}, New Single() {0, 0, 1, 0, 0}, _
                New Single() {0, 0, 0, Amount, 0}, New Single() {0, 0, 0, 0, 1}}
        Return New Imaging.ColorMatrix(matrixItems)
    End Function

    ''' <summary>
    ''' Maps a piece type 0 to 5 to its first shape in PieceData: 0, 1, 5, 9, 11 or 13. Other values
    ''' return 0.
    ''' </summary>
    Public Function GetPieceStartingIndex(ByVal Piece As Integer) As Integer
        Select Case Piece
            Case 0
                GetPieceStartingIndex = 0
            Case 1
                GetPieceStartingIndex = 1
            Case 2
                GetPieceStartingIndex = 5
            Case 3
                GetPieceStartingIndex = 9
            Case 4
                GetPieceStartingIndex = 11
            Case 5
                GetPieceStartingIndex = 13
        End Select
    End Function

    ''' <summary>
    ''' Last piece type dealt, kept across calls so Easy and Hard never deal the same type twice in
    ''' a row.
    ''' </summary>
    Dim PrevPiece As Integer
    Public Function FetchNewPiece() As Integer
        If MenuDifficultyHard.Checked Then 'Hard
            ' The result starts at 0, which Hard rejects, so at least one number is always drawn.
            ' Example: after type 2, Hard can deal only 1, 3 or 4.
            Do Until FetchNewPiece <> 0 And FetchNewPiece <> 5 And FetchNewPiece <> PrevPiece
                FetchNewPiece = GetRandomNumber(0, 5)
            Loop
        ElseIf MenuDifficultyEasy.Checked Then 'Easy
            ' Easy leaves out types 3 and 4 and the previous type; Normal below allows any of 0 to
            ' 5, repeats included.
            Do
                FetchNewPiece = GetRandomNumber(0, 5)
            Loop Until FetchNewPiece <> 3 And FetchNewPiece <> 4 And FetchNewPiece <> PrevPiece
        Else 'Normal
            FetchNewPiece = GetRandomNumber(0, 5)
        End If
        PrevPiece = FetchNewPiece
    End Function

    Public Function FetchNewPieceColor() As Integer
        FetchNewPieceColor = GetRandomNumber(1, 7)
    End Function

    ''' <summary>
    ''' Random.Next excludes its upper bound, so High + 1 makes the range inclusive: (1, 7) gives 1
    ''' to 7.
    ''' </summary>
    Public Function GetRandomNumber(ByVal Low As Integer, ByVal High As Integer) As Integer

        'Random Number From Low to High
        GetRandomNumber = objRandom.Next(Low, High + 1)

    End Function

    ''' <summary>
    ''' These class-level fields are shared by every timed loop: StartmS is set at the start of a
    ''' step and DelaymS holds the remaining wait.
    ''' </summary>
    Dim StartmS As Integer
    Dim FinishmS As Integer
    Dim TimeTakenmS As Integer
    Dim DelaymS As Integer

    ''' <summary>
    ''' Milliseconds since the last StartmS.
    ''' </summary>
    Public Function GetTimeTaken() As Integer
        FinishmS = timeGetTime()
        TimeTakenmS = FinishmS - StartmS
        Return TimeTakenmS
    End Function

    ''' <summary>
    ''' Fills PieceData(shape, x, y) for shapes 0 to 14: 0 the square, 1 to 4 the L, 5 to 8 the
    ''' reverse L, 9 and 10 Z, 11 and 12 S, 13 and 14 I. The drawings read rows top to bottom with x
    ''' across; each rotation rule in ProcessPlayerInput depends on this order.
    ''' </summary>
    Public Sub LoadPieceData()
        'Generate Piece Positions
        'Block
        'XX
        'XX
        PieceData(0, 0, 0) = 1
        PieceData(0, 1, 0) = 1
        PieceData(0, 2, 0) = 0
        PieceData(0, 3, 0) = 0
        PieceData(0, 0, 1) = 1
        PieceData(0, 1, 1) = 1
        PieceData(0, 2, 1) = 0
        PieceData(0, 3, 1) = 0
        PieceData(0, 0, 2) = 0
        PieceData(0, 1, 2) = 0
        PieceData(0, 2, 2) = 0
        PieceData(0, 3, 2) = 0
        PieceData(0, 0, 3) = 0
        PieceData(0, 1, 3) = 0
        PieceData(0, 2, 3) = 0
        PieceData(0, 3, 3) = 0

        'L, Rotation 1
        'XX
        '.X
        '.X
        PieceData(1, 0, 0) = 1
        PieceData(1, 1, 0) = 1
        PieceData(1, 2, 0) = 0
        PieceData(1, 3, 0) = 0
        PieceData(1, 0, 1) = 0
        PieceData(1, 1, 1) = 1
        PieceData(1, 2, 1) = 0
        PieceData(1, 3, 1) = 0
        PieceData(1, 0, 2) = 0
        PieceData(1, 1, 2) = 1
        PieceData(1, 2, 2) = 0
        PieceData(1, 3, 2) = 0
        PieceData(1, 0, 3) = 0
        PieceData(1, 1, 3) = 0
        PieceData(1, 2, 3) = 0
        PieceData(1, 3, 3) = 0

        'L, Rotation 2
        'XXX
        'X..
        PieceData(2, 0, 0) = 1
        PieceData(2, 1, 0) = 1
        PieceData(2, 2, 0) = 1
        PieceData(2, 3, 0) = 0
        PieceData(2, 0, 1) = 1
        PieceData(2, 1, 1) = 0
        PieceData(2, 2, 1) = 0
        PieceData(2, 3, 1) = 0
        PieceData(2, 0, 2) = 0
        PieceData(2, 1, 2) = 0
        PieceData(2, 2, 2) = 0
        PieceData(2, 3, 2) = 0
        PieceData(2, 0, 3) = 0
        PieceData(2, 1, 3) = 0
        PieceData(2, 2, 3) = 0
        PieceData(2, 3, 3) = 0

        'L, Rotation 3
        'X.
        'X.
        'XX
        PieceData(3, 0, 0) = 1
        PieceData(3, 1, 0) = 0
        PieceData(3, 2, 0) = 0
        PieceData(3, 3, 0) = 0
        PieceData(3, 0, 1) = 1
        PieceData(3, 1, 1) = 0
        PieceData(3, 2, 1) = 0
        PieceData(3, 3, 1) = 0
        PieceData(3, 0, 2) = 1
        PieceData(3, 1, 2) = 1
        PieceData(3, 2, 2) = 0
        PieceData(3, 3, 2) = 0
        PieceData(3, 0, 3) = 0
        PieceData(3, 1, 3) = 0
        PieceData(3, 2, 3) = 0
        PieceData(3, 3, 3) = 0

        'L, Rotation 4
        '..X
        'XXX
        PieceData(4, 0, 0) = 0
        PieceData(4, 1, 0) = 0
        PieceData(4, 2, 0) = 1
        PieceData(4, 3, 0) = 0
        PieceData(4, 0, 1) = 1
        PieceData(4, 1, 1) = 1
        PieceData(4, 2, 1) = 1
        PieceData(4, 3, 1) = 0
        PieceData(4, 0, 2) = 0
        PieceData(4, 1, 2) = 0
        PieceData(4, 2, 2) = 0
        PieceData(4, 3, 2) = 0
        PieceData(4, 0, 3) = 0
        PieceData(4, 1, 3) = 0
        PieceData(4, 2, 3) = 0
        PieceData(4, 3, 3) = 0

        'L Reverse, Rotation 1
        'XX
        'X.
        'X.
        PieceData(5, 0, 0) = 1
        PieceData(5, 1, 0) = 1
        PieceData(5, 2, 0) = 0
        PieceData(5, 3, 0) = 0
        PieceData(5, 0, 1) = 1
        PieceData(5, 1, 1) = 0
        PieceData(5, 2, 1) = 0
        PieceData(5, 3, 1) = 0
        PieceData(5, 0, 2) = 1
        PieceData(5, 1, 2) = 0
        PieceData(5, 2, 2) = 0
        PieceData(5, 3, 2) = 0
        PieceData(5, 0, 3) = 0
        PieceData(5, 1, 3) = 0
        PieceData(5, 2, 3) = 0
        PieceData(5, 3, 3) = 0

        'L Reverse, Rotation 2
        'X..
        'XXX
        PieceData(6, 0, 0) = 1
        PieceData(6, 1, 0) = 0
        PieceData(6, 2, 0) = 0
        PieceData(6, 3, 0) = 0
        PieceData(6, 0, 1) = 1
        PieceData(6, 1, 1) = 1
        PieceData(6, 2, 1) = 1
        PieceData(6, 3, 1) = 0
        PieceData(6, 0, 2) = 0
        PieceData(6, 1, 2) = 0
        PieceData(6, 2, 2) = 0
        PieceData(6, 3, 2) = 0
        PieceData(6, 0, 3) = 0
        PieceData(6, 1, 3) = 0
        PieceData(6, 2, 3) = 0
        PieceData(6, 3, 3) = 0

        'L Reverse, Rotation 3
        '.X
        '.X
        'XX
        PieceData(7, 0, 0) = 0
        PieceData(7, 1, 0) = 1
        PieceData(7, 2, 0) = 0
        PieceData(7, 3, 0) = 0
        PieceData(7, 0, 1) = 0
        PieceData(7, 1, 1) = 1
        PieceData(7, 2, 1) = 0
        PieceData(7, 3, 1) = 0
        PieceData(7, 0, 2) = 1
        PieceData(7, 1, 2) = 1
        PieceData(7, 2, 2) = 0
        PieceData(7, 3, 2) = 0
        PieceData(7, 0, 3) = 0
        PieceData(7, 1, 3) = 0
        PieceData(7, 2, 3) = 0
        PieceData(7, 3, 3) = 0

        'L Reverse, Rotation 4
        'XXX
        '..X
        PieceData(8, 0, 0) = 1
        PieceData(8, 1, 0) = 1
        PieceData(8, 2, 0) = 1
        PieceData(8, 3, 0) = 0
        PieceData(8, 0, 1) = 0
        PieceData(8, 1, 1) = 0
        PieceData(8, 2, 1) = 1
        PieceData(8, 3, 1) = 0
        PieceData(8, 0, 2) = 0
        PieceData(8, 1, 2) = 0
        PieceData(8, 2, 2) = 0
        PieceData(8, 3, 2) = 0
        PieceData(8, 0, 3) = 0
        PieceData(8, 1, 3) = 0
        PieceData(8, 2, 3) = 0
        PieceData(8, 3, 3) = 0

        'Z, Rotation 1
        'XX.
        '.XX
        PieceData(9, 0, 0) = 1
        PieceData(9, 1, 0) = 1
        PieceData(9, 2, 0) = 0
        PieceData(9, 3, 0) = 0
        PieceData(9, 0, 1) = 0
        PieceData(9, 1, 1) = 1
        PieceData(9, 2, 1) = 1
        PieceData(9, 3, 1) = 0
        PieceData(9, 0, 2) = 0
        PieceData(9, 1, 2) = 0
        PieceData(9, 2, 2) = 0
        PieceData(9, 3, 2) = 0
        PieceData(9, 0, 3) = 0
        PieceData(9, 1, 3) = 0
        PieceData(9, 2, 3) = 0
        PieceData(9, 3, 3) = 0

        'Z, Rotation 2
        '.X
        'XX
        'X.
        PieceData(10, 0, 0) = 0
        PieceData(10, 1, 0) = 1
        PieceData(10, 2, 0) = 0
        PieceData(10, 3, 0) = 0
        PieceData(10, 0, 1) = 1
        PieceData(10, 1, 1) = 1
        PieceData(10, 2, 1) = 0
        PieceData(10, 3, 1) = 0
        PieceData(10, 0, 2) = 1
        PieceData(10, 1, 2) = 0
        PieceData(10, 2, 2) = 0
        PieceData(10, 3, 2) = 0
        PieceData(10, 0, 3) = 0
        PieceData(10, 1, 3) = 0
        PieceData(10, 2, 3) = 0
        PieceData(10, 3, 3) = 0


        'S, Rotation 1
        '.XX
        'XX.
        PieceData(11, 0, 0) = 0
        PieceData(11, 1, 0) = 1
        PieceData(11, 2, 0) = 1
        PieceData(11, 3, 0) = 0
        PieceData(11, 0, 1) = 1
        PieceData(11, 1, 1) = 1
        PieceData(11, 2, 1) = 0
        PieceData(11, 3, 1) = 0
        PieceData(11, 0, 2) = 0
        PieceData(11, 1, 2) = 0
        PieceData(11, 2, 2) = 0
        PieceData(11, 3, 2) = 0
        PieceData(11, 0, 3) = 0
        PieceData(11, 1, 3) = 0
        PieceData(11, 2, 3) = 0
        PieceData(11, 3, 3) = 0


        'S, Rotation 2
        'X.
        'XX
        '.X
        PieceData(12, 0, 0) = 1
        PieceData(12, 1, 0) = 0
        PieceData(12, 2, 0) = 0
        PieceData(12, 3, 0) = 0
        PieceData(12, 0, 1) = 1
        PieceData(12, 1, 1) = 1
        PieceData(12, 2, 1) = 0
        PieceData(12, 3, 1) = 0
        PieceData(12, 0, 2) = 0
        PieceData(12, 1, 2) = 1
        PieceData(12, 2, 2) = 0
        PieceData(12, 3, 2) = 0
        PieceData(12, 0, 3) = 0
        PieceData(12, 1, 3) = 0
        PieceData(12, 2, 3) = 0
        PieceData(12, 3, 3) = 0

        'I, Rotation 1
        'XXXX
        PieceData(13, 0, 0) = 1
        PieceData(13, 1, 0) = 1
        PieceData(13, 2, 0) = 1
        PieceData(13, 3, 0) = 1
        PieceData(13, 0, 1) = 0
        PieceData(13, 1, 1) = 0
        PieceData(13, 2, 1) = 0
        PieceData(13, 3, 1) = 0
        PieceData(13, 0, 2) = 0
        PieceData(13, 1, 2) = 0
        PieceData(13, 2, 2) = 0
        PieceData(13, 3, 2) = 0
        PieceData(13, 0, 3) = 0
        PieceData(13, 1, 3) = 0
        PieceData(13, 2, 3) = 0
        PieceData(13, 3, 3) = 0

        'I, Rotation 2
        'X
        'X
        'X
        'X
        PieceData(14, 0, 0) = 1
        PieceData(14, 1, 0) = 0
        PieceData(14, 2, 0) = 0
        PieceData(14, 3, 0) = 0
        PieceData(14, 0, 1) = 1
        PieceData(14, 1, 1) = 0
        PieceData(14, 2, 1) = 0
        PieceData(14, 3, 1) = 0
        PieceData(14, 0, 2) = 1
        PieceData(14, 1, 2) = 0
        PieceData(14, 2, 2) = 0
        PieceData(14, 3, 2) = 0
        PieceData(14, 0, 3) = 1
        PieceData(14, 1, 3) = 0
        PieceData(14, 2, 3) = 0
        PieceData(14, 3, 3) = 0

    End Sub

    ''' <summary>
    ''' Writes the five names and scores as ten lines in the format LoadScoreTable reads;
    ''' FormClosing calls it only when Save High Scores is checked.
    ''' </summary>
    Public Sub SaveHighScores()
        Dim path As String
        Dim en As System.Text.ASCIIEncoding
        Dim bytes() As Byte
        Dim LineContents As String
        Dim i As Integer

        path = CurDir() & "\high scores.txt"
        Dim fs As System.IO.FileStream = System.IO.File.Create(path)
        en = New System.Text.ASCIIEncoding()

        For i = 0 To 4
            LineContents = Top5PlayerName(i)
            LineContents = LineContents & vbCrLf
            ReDim bytes(LineContents.Length - 1)
            en.GetBytes(LineContents, 0, LineContents.Length, bytes, 0)
            fs.Write(bytes, 0, bytes.Length)

            LineContents = Top5PlayerScore(i)
            LineContents = LineContents & vbCrLf
            ReDim bytes(LineContents.Length - 1)
            en.GetBytes(LineContents, 0, LineContents.Length, bytes, 0)
            fs.Write(bytes, 0, bytes.Length)
        Next i
        fs.Close()
    End Sub

#End Region

#Region "User Interface - Window"
    ''' <summary>
    ''' Copies the back buffer to the screen; runs when the Invalidate calls are processed during
    ''' DoEvents.
    ''' </summary>
    Private Sub PlayField_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) _
        Handles PlayField.Paint

        'Draw Backbuffer
        e.Graphics.DrawImage(ScrnBufferBmp, 0, 0)
    End Sub

    Private Sub frmGame_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
        Handles Me.KeyDown
        ' Mono's DoEvents, which runs the whole game loop, does not act on menu shortcut keys, so
        ' F1, F2 and F5 are handed to their menu items here. Windows acts on them before KeyDown.
        ' Mono also takes the keyboard focus from the form when a dialog closes: Me.Focus() follows each.
        For Each Item As ToolStripMenuItem In New ToolStripMenuItem() {MenuNew, MenuPause, MenuScreenMode}
            ' Only enabled items are triggered, so F2 does nothing while Pause is disabled.
            If Item.ShortcutKeys = e.KeyData AndAlso Item.Enabled Then Item.PerformClick()
        Next
    End Sub

    ''' <summary>
    ''' Closing takes two steps: the first request clears AppRunning, cancels itself, restores the
    ''' display resolution if in full screen, and saves settings and scores; Delay and Main then
    ''' unwind, and Main's own Close call passes through.
    ''' </summary>
    Private Sub frmGame_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) _
        Handles Me.FormClosing
        If AppRunning Then
            AppRunning = False      'Disable GDI+ Rendering and Sound
            ' Paused is cleared so Main's pause loop exits.
            Paused = False
            e.Cancel = True        'Temporary Cancel Closing Form
            ' The item reads Window Mode while full screen is on.
            If MenuScreenMode.Text = "Window Mode" Then
                ChangeScrnRes(ScrnRes.Width, ScrnRes.Height)
            End If
            SaveConfig()


            If MenuSettingsSaveHighScores.Checked Then
                SaveHighScores()
            End If

        End If
    End Sub

    ''' <summary>
    ''' End stops the process at once, after the buffers and play area are disposed.
    ''' </summary>
    Private Sub frmGame_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) _
        Handles Me.FormClosed
        PlayField.Dispose()
        ScrnBufferBmp.Dispose()
        GraphicsBuffer.Dispose()

        Me.Dispose()
        End
    End Sub
#End Region

#Region "User Interface - Menu"
    ''' <summary>
    ''' Each caller checks one item afterwards, so only one difficulty is checked at a time.
    ''' </summary>
    Public Sub DifficultyMenuRemoveChecks()
        MenuDifficultyEasy.Checked = False
        MenuDifficultyNorm.Checked = False
        MenuDifficultyHard.Checked = False
    End Sub

    ''' <summary>
    ''' Setting both flags makes any running animation or Delay return, and the next pass of Main
    ''' takes the reset branch.
    ''' </summary>
    Private Sub MenuNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuNew.Click
        'Issue A New Game Flag When User Presses New From Game Menu
        InitNewgame = True
        GameOver = False
    End Sub

    ''' <summary>
    ''' Main's pause loop flashes text until this handler runs again.
    ''' </summary>
    Private Sub MenuPause_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuPause.Click
        Paused = Not Paused
        If Paused Then
            MenuPause.Text = "Resume"
        Else
            MenuPause.Text = "Pause"
        End If
    End Sub
    Private Sub MenuDifficultyEasy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuDifficultyEasy.Click
        'Easy Mode - No S or Z Pieces
        DifficultyMenuRemoveChecks()
        MenuDifficultyEasy.Checked = True
    End Sub

    Private Sub MenuDifficultyNorm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuDifficultyNorm.Click
        'Normal Mode - All Pieces
        DifficultyMenuRemoveChecks()
        MenuDifficultyNorm.Checked = True
    End Sub

    Private Sub MenuDifficultyHard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuDifficultyHard.Click
        'Hard Mode - No Block or I Pieces
        DifficultyMenuRemoveChecks()
        ' The checks were all cleared first, so Not False makes Hard checked on every click.
        MenuDifficultyHard.Checked = Not MenuDifficultyHard.Checked
    End Sub

    Private Sub MenuSettingsPlayMusic_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuSettingsPlayMusic.Click
        MenuSettingsPlayMusic.Checked = Not MenuSettingsPlayMusic.Checked
        ' The title screen, before or after a game, has the title track.
        If GameOver Then
            If MenuSettingsPlayMusic.Checked = True Then
                BkMusic1.PlayLooping()
            Else
                BkMusic1.Stop()
            End If
            Exit Sub
        End If
        ' During play it toggles the track for the current level, using the same mapping as
        ' InitNextLevel.
        Select Case Level
            Case 1, 4, 7, 10
                If MenuSettingsPlayMusic.Checked = True Then
                    BkMusic2.PlayLooping()
                Else
                    BkMusic2.Stop()
                End If
            Case 2, 5, 8
                If MenuSettingsPlayMusic.Checked = True Then
                    BkMusic3.PlayLooping()
                Else
                    BkMusic3.Stop()
                End If
            Case 3, 6, 9
                If MenuSettingsPlayMusic.Checked = True Then
                    BkMusic4.PlayLooping()
                Else
                    BkMusic4.Stop()
                End If
        End Select
    End Sub

    Private Sub MenuSettingsPlaySounds_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuSettingsPlaySounds.Click
        MenuSettingsPlaySounds.Checked = Not MenuSettingsPlaySounds.Checked
    End Sub

    Private Sub MenuSettingsSaveHighScores_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuSettingsSaveHighScores.Click
        MenuSettingsSaveHighScores.Checked = Not MenuSettingsSaveHighScores.Checked
    End Sub

    ''' <summary>
    ''' Goes through FormClosing, so settings and scores are saved.
    ''' </summary>
    Private Sub MenuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuExit.Click
        Me.Close()
    End Sub

    Private Sub MenuAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuAbout.Click
        Dim strMessageText As String
        Dim strMessageCaption As String
        strMessageText = "Beta Rev 0.3, 11/09/08. Produced by Sam Carter." & vbCrLf & "Email: sam.carter@mail.example"
        strMessageCaption = "About"
        MessageBox.Show(strMessageText, strMessageCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Me.Focus()
    End Sub

    Private Sub MenuGameInstructions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuGameInstructions.Click
        Dim strMessageText As String
        Dim strMessageCaption As String
        strMessageText = "Left and Right move the piece, Down drops it faster, Up or Space rotates it." & vbCrLf & _
            "F1 starts a new game, F2 pauses, F5 switches full screen." & vbCrLf & _
            "Full rows clear and score; two or more at once give a bonus." & vbCrLf & _
            "Each level needs its rows cleared. The game ends after level 10, or when the stack reaches the top." & vbCrLf & _
            "Easy deals no S or Z pieces, Hard no block or I pieces."
        strMessageCaption = "Game Instructions"
        MessageBox.Show(strMessageText, strMessageCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Me.Focus()
    End Sub

    ''' <summary>
    ''' Full screen sets the display to 800 by 600, removes the border, maximizes the form and
    ''' centres PlayField; the other branch undoes this and restores the resolution captured at
    ''' start.
    ''' </summary>
    Private Sub MenuScreenMode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuScreenMode.Click
        If MenuScreenMode.Text = "Full Screen Mode" Then
            ChangeScrnRes(800, 600)
            FormBorderStyle = Windows.Forms.FormBorderStyle.None
            WindowState = FormWindowState.Maximized
            PlayField.Left = ((Me.Width / 2) - (PlayField.Width / 2))
            PlayField.Top = ((Me.Height / 2) - (PlayField.Height / 2))
            MenuScreenMode.Text = "Window Mode"
        Else
            PlayField.Left = 1
            PlayField.Top = 22
            WindowState = FormWindowState.Normal
            FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
            ChangeScrnRes(ScrnRes.Width, ScrnRes.Height)
            MenuScreenMode.Text = "Full Screen Mode"
        End If
    End Sub

    Private Sub GameToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GameToolStripMenuItem.Click
    End Sub

    Private Sub PlayField_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PlayField.Click

    End Sub
#End Region

End Class
