''' <summary>Play, from a new game to the high score table.</summary>
Public Class PlayTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test and disposes it after that test, so
    ''' the forms a test opened are gone before the next test shows its own.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        DisposeForms()
    End Sub

    ''' <summary>
    ''' The grid is an array, so the reference returned here is the form's live board: writes
    ''' through it, as Put makes, change what the game itself checks.
    ''' </summary>
    Private Shared Function Board(ByVal form As frmGame) As Block(,)
        Return GetField(form, "Board")
    End Function

    ''' <summary>A locked block of the stack, or of a full row.</summary>
    Private Shared Sub Put(ByVal form As frmGame, ByVal x As Integer, ByVal y As Integer)
        ' Field cells run x 0 to 10 and y 0 to 20, with row 20 at the bottom and the wall from
        ' column 11. A block put here reads back as not active, as a locked one does.
        Board(form)(x, y) = New Block(GetField(form, "Blocks"), "Red", False)
    End Sub

    ''' <summary>A form as a new game leaves it: the wall built and a piece with its colours.</summary>
    Private Shared Function InGame() As frmGame
        ' The empty folder must come before Ready, so that the load reads no config or scores left
        ' by another test.
        NewFolder()
        Dim form As frmGame = Ready()
        ' Builds the wall in columns 11 to 20 that bounds the field on the right, as a new game
        ' does.
        Run(form, "InitInfoArea")
        ' These give every test a defined level and colours before a piece is drawn. Tests that
        ' need a particular piece set PieceInUse and NextPiece themselves.
        For Each Name As String In {"Level", "NextPiece", "NextPieceColor", "PieceColor"}
            SetField(form, Name, 1)
        Next
        Return form
    End Function

    ''' <summary>Sets a flag as ScanKeyboard does and lets ProcessPlayerInput act on it.</summary>
    Private Shared Sub Press(ByVal form As frmGame, ByVal Flag As String)
        ' Setting the flag directly lets a key press be tested with no keyboard and no running
        ' loop.
        SetField(form, Flag, True)
        Run(form, "ProcessPlayerInput")
    End Sub

    ''' <summary>Runs the row scan and fade phases of Main until no full row is left.</summary>
    Private Shared Sub ClearRows(ByVal form As frmGame)
        ' Each pass does one step of the work that Main's loop does. While DestructingRow is set,
        ' it advances the fade of RowToDestruct; otherwise it scans again. The loop ends only when
        ' both flags are clear, so two full rows are handled one after the other.
        SetField(form, "CheckRows", True)
        Do While GetField(form, "CheckRows") OrElse GetField(form, "DestructingRow")
            If GetField(form, "DestructingRow") Then
                Run(form, "DestructRow", GetField(form, "RowToDestruct"))
            Else
                Run(form, "CheckCompletedRows")
            End If
        Loop
    End Sub

    <Fact>
    Public Sub NewGameResetsScoreAndLevelAndBuildsTheWall()
        NewFolder()
        ' The first step sets a score and level that a new game must reset, then chooses Game >
        ' New. The second step returns False on each tick until InitNewgame clears, so the asserts
        ' see the board after setup has finished.
        Dim form As frmGame = Play(Function(f)
                                       SetField(f, "Score", 990)
                                       SetField(f, "Level", 4)
                                       f.MenuNew.PerformClick()
                                       Return True
                                   End Function,
                                   Function(f) Not GetField(f, "InitNewgame"))
        Assert.Equal(0, GetField(form, "Score"))
        Assert.Equal(1, GetField(form, "Level"))
        Assert.False(GetField(form, "GameOver"))
        Assert.True(form.MenuPause.Enabled)
        ' The wall: columns 11 to 20 hold locked blocks, grey but for the next piece shown among them.
        For y = 0 To 20
            For x = 11 To 20
                Assert.False(Board(form)(x, y).IsActive())
            Next
        Next
    End Sub

    <Fact>
    Public Sub PiecesMoveAndRotateWithinWallsAndStack()
        Dim form As frmGame = InGame()
        ' Piece 0 at index 0 is the 2 x 2 block. From x 1, the first MoveLeft reaches 0 and the
        ' second is refused at the edge.
        SetField(form, "PieceInUse", 0)
        SetField(form, "PieceIndex", 0)
        SetField(form, "PlayerX", 1)
        SetField(form, "PlayerY", 5)
        Press(form, "MoveLeft")
        Press(form, "MoveLeft")
        Assert.Equal(0, GetField(form, "PlayerX"))
        Press(form, "MoveDown")
        Assert.Equal(6, GetField(form, "PlayerY"))

        ' The block fills columns 9 and 10, beside the wall at 11.
        SetField(form, "PlayerX", 9)
        Press(form, "MoveRight")
        Assert.Equal(9, GetField(form, "PlayerX"))
        ' This block sits just left of the piece's left column at row 6, so moving left from x 5
        ' is refused.
        Put(form, 4, 6)
        SetField(form, "PlayerX", 5)
        Press(form, "MoveLeft")
        Assert.Equal(5, GetField(form, "PlayerX"))

        ' L: 4 wraps to 1.
        SetField(form, "PieceInUse", 1)
        SetField(form, "PieceIndex", 4)
        Press(form, "Rotate")
        Assert.Equal(1, GetField(form, "PieceIndex"))

        ' An upright I (14) turning flat (13) at row 6 meets the block at (4, 6) and stays upright.
        SetField(form, "PieceInUse", 5)
        SetField(form, "PieceIndex", 14)
        SetField(form, "PlayerX", 2)
        Press(form, "Rotate")
        Assert.Equal(14, GetField(form, "PieceIndex"))
        Assert.Equal(2, GetField(form, "PlayerX"))
    End Sub

    ''' <summary>
    ''' Row 19 is the lowest row the 2 x 2 block can hold. When asked for row 20, PlayerPiece does
    ''' not move it; it locks the block at rows 19 and 20 instead.
    ''' </summary>
    <Fact>
    Public Sub ALandedPieceLocksScores10AndTheNextComesIn()
        Dim form As frmGame = InGame()
        SetField(form, "PieceInUse", 0)
        SetField(form, "PieceIndex", 0)
        ' Piece 2 must then take over at index 5, x 5, row 0, with 10 points scored and CheckRows
        ' set for the row scan.
        SetField(form, "NextPiece", 2)
        SetField(form, "PlayerX", 5)
        SetField(form, "PlayerY", 19)
        Run(form, "PlayerPiece")
        Assert.True(Board(form)(5, 19).IsActive())
        SetField(form, "PlayerY", 20)
        Run(form, "PlayerPiece")

        For Each Cell As Point In {New Point(5, 19), New Point(6, 19), New Point(5, 20), New Point(6, 20)}
            Assert.False(Board(form)(Cell.X, Cell.Y).IsActive())
        Next
        Assert.Equal(10, GetField(form, "Score"))
        Assert.Equal(2, GetField(form, "PieceInUse"))
        Assert.Equal(5, GetField(form, "PieceIndex"))
        Assert.Equal(5, GetField(form, "PlayerX"))
        Assert.Equal(0, GetField(form, "PlayerY"))
        Assert.True(GetField(form, "CheckRows"))
    End Sub

    <Fact>
    Public Sub FullRowsScoreAndTheRowsAboveDrop()
        Dim form As frmGame = InGame()
        ' Row 20 is full, scoring 100. The block at (3, 19) then drops into the emptied row,
        ' leaving (4, 20) empty.
        For x = 0 To 10
            Put(form, x, 20)
        Next
        Put(form, 3, 19)
        ClearRows(form)
        Assert.Equal(100, GetField(form, "Score"))
        Assert.Null(Board(form)(3, 19))
        Assert.NotNull(Board(form)(3, 20))
        Assert.Null(Board(form)(4, 20))

        ' Two rows at once: 2 x 100, and the bonus of 2 x 500.
        For x = 0 To 10
            Put(form, x, 19)
            If x <> 3 Then Put(form, x, 20)
        Next
        Put(form, 7, 18)
        ClearRows(form)
        Assert.Equal(100 + 200 + 1000, GetField(form, "Score"))
        Assert.NotNull(Board(form)(7, 20))
        Assert.Null(Board(form)(3, 20))
        Assert.Equal(3, GetField(form, "TotalRowCleared"))
    End Sub

    <Fact>
    Public Sub LevelsAddTheBonusForBlocksLeftAndLevel10EndsTheGame()
        Dim form As frmGame = InGame()
        ' GameOver is cleared first, so that the level 10 case shows LevelHandler setting it.
        SetField(form, "GameOver", False)
        Put(form, 0, 20)
        Put(form, 1, 20)
        Put(form, 5, 12)
        SetField(form, "TotalRowCleared", 5)
        ' Five rows cleared moves level 1 to 2. The bonus of 25000 loses 100 for each of the three
        ' blocks left: 24700. The second call scores the full 25000, so no blocks remained after
        ' the first call.
        Run(form, "LevelHandler")
        Assert.Equal(25000 - 3 * 100, GetField(form, "Score"))
        Assert.Equal(2, GetField(form, "Level"))
        Assert.Equal(11, GetField(form, "GameSpeed"))

        SetField(form, "Score", 0)
        SetField(form, "TotalRowCleared", 10)
        Run(form, "LevelHandler")
        Assert.Equal(25000, GetField(form, "Score"))
        Assert.Equal(3, GetField(form, "Level"))

        ' 25000 beats no entry of the Top 5, so no name is asked for.
        SetField(form, "Score", 0)
        SetField(form, "Level", 10)
        SetField(form, "TotalRowCleared", 100)
        Run(form, "LevelHandler")
        Assert.True(GetField(form, "GameOver"))
        Assert.Equal(10, GetField(form, "Level"))
    End Sub

    ''' <summary>Types the name into the high-score dialog once it is shown, and clicks OK.</summary>
    Private Shared Sub EnterName(ByVal Name As String)
        ' Register this before the call that shows the dialog. The dialog's modal loop runs the
        ' polling timer, which fills in the name and clicks OK.
        WhenShown(GetType(frmNameEntry), Sub(Dialog)
                                             DirectCast(Dialog, frmNameEntry).txtName.Text = Name
                                             DirectCast(Dialog, frmNameEntry).btnOK.PerformClick()
                                         End Sub)
    End Sub

    <Fact>
    Public Sub AStackAtTheSpawnPointEndsTheGameAndAHighScoreTakesItsPlace()
        Dim form As frmGame = InGame()
        SetField(form, "GameOver", False)
        SetField(form, "Score", 62000)
        SetField(form, "PieceInUse", 0)
        SetField(form, "NextPiece", 0)
        SetField(form, "PlayerX", 5)
        ' The stack in column 5 covers rows 2 to 20. A block placed at row 1 fills rows 1 and 2,
        ' so it collides right at the spawn point and ends the game.
        Run(form, "PlayerPiece")
        For y = 2 To 20
            Put(form, 5, y)
        Next
        SetField(form, "PlayerY", 1)
        EnterName("Ada")
        Run(form, "PlayerPiece")
        Assert.True(GetField(form, "GameOver"))
        ' Among the default scores 75000, 67500, 60000, 52500 and 45000, a score of 62000 ranks
        ' third. The last entry, 45000, drops out of the Top 5.
        Dim Names As String() = GetField(form, "Top5PlayerName")
        Dim Scores As Integer() = GetField(form, "Top5PlayerScore")
        Assert.Equal({"Tetris Superstar", "Tetris Superstar", "Ada", "Tetris Superstar", "Tetris Superstar"}, Names.Take(5))
        Assert.Equal({75000, 67500, 62000, 60000, 52500}, Scores.Take(5))

        ' 70000 lies between 75000 and 67500, so it takes index 1. The arrays read above are the
        ' form's own, so they show this entry.
        SetField(form, "Score", 70000)
        EnterName("")
        Run(form, "CheckForNewHighScore")
        Assert.Equal("Anonymous", Names(1))
        Assert.Equal(70000, Scores(1))
    End Sub

    <Fact>
    Public Sub PauseStopsPlayAndResumeGoesOn()
        NewFolder()
        Dim PausedAt As Date
        Dim PausedY As Integer
        Dim YWhilePaused As Integer
        Dim TextWhilePaused As String = Nothing
        ' Each step re-runs on the Play timer until it returns True. The last step waits until the
        ' piece falls past the row where it was paused, which shows that play has resumed.
        Play(Function(f)
                 f.MenuNew.PerformClick()
                 Return True
             End Function,
             Function(f)
                 If GetField(f, "InitNewgame") Then Return False
                 f.MenuPause.PerformClick()
                 PausedAt = Now
                 PausedY = GetField(f, "PlayerY")
                 Return True
             End Function,
             Function(f)
                 ' Unpaused, the piece falls a row every 0.9 s on level 1.
                 If Now < PausedAt.AddSeconds(2) Then Return False
                 YWhilePaused = GetField(f, "PlayerY")
                 TextWhilePaused = f.MenuPause.Text
                 f.MenuPause.PerformClick()
                 Return True
             End Function,
             Function(f) GetField(f, "PlayerY") > PausedY)
        Assert.Equal(PausedY, YWhilePaused)
        Assert.Equal("Resume", TextWhilePaused)
    End Sub

    ''' <summary>400 pieces in a row, as FetchNewPiece deals them.</summary>
    Private Shared Function Deal(ByVal form As frmGame) As List(Of Integer)
        ' Run returns Object, so each pick is converted before it is collected.
        Return Enumerable.Range(1, 400).Select(Function(i) CInt(Run(form, "FetchNewPiece"))).ToList()
    End Function

    <Fact>
    Public Sub DifficultyChoosesThePiecesDealt()
        Dim form As frmGame = InGame()
        form.MenuDifficultyEasy.PerformClick()
        Dim Picks As List(Of Integer) = Deal(form)
        Assert.DoesNotContain(3, Picks)
        Assert.DoesNotContain(4, Picks)
        ' Checks each neighbouring pair, 1 to 399: the same piece is never dealt twice in a row.
        Assert.All(Enumerable.Range(1, 399), Sub(i) Assert.NotEqual(Picks(i - 1), Picks(i)))
        ' Four pieces are allowed, so the block comes about one time in four, not every other time.
        Assert.InRange(Picks.Where(Function(p) p = 0).Count(), 50, 150)

        form.MenuDifficultyHard.PerformClick()
        Picks = Deal(form)
        Assert.DoesNotContain(0, Picks)
        Assert.DoesNotContain(5, Picks)
        Assert.All(Enumerable.Range(1, 399), Sub(i) Assert.NotEqual(Picks(i - 1), Picks(i)))

        form.MenuDifficultyNorm.PerformClick()
        ' On Normal, 400 deals must include every piece from 0 to 5 and no other value.
        Assert.Equal({0, 1, 2, 3, 4, 5}, Deal(form).Distinct().OrderBy(Function(p) p))
    End Sub
End Class
